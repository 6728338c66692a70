' Declares a public class with no members in the global TORTERIO namespace.
Imports TORTERIO.TORTERIOAcadConn
Namespace Global.TORTERIO
Public Class temp_TORTERIODwgQuery

End Class

End Namespace
