Namespace Global.TORTERIO.TORTERIOTools
Public NotInheritable Class TORTERIOString

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The part of Text at Index when it is split at Delimiter; -1 gives the last part. An index
    ''' past the parts gives an empty string.
    ''' </summary>
    Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Delimiter As String) As String
        Dim Parts As String() = If(Text, "").Split(New String() {Delimiter}, StringSplitOptions.None)
        If Index < 0 Then Index = Parts.Length + Index
        If Index < 0 OrElse Index >= Parts.Length Then Return ""
        Return Parts(Index)
    End Function

End Class
End Namespace
