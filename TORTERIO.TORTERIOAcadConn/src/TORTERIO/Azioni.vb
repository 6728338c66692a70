' Helpers for the partial Azioni class: one moves a 3D point onto the elevation of the current
' user coordinate system's origin, and the CStr_DaPunto overloads turn 2D or 3D points into text
' by formatting each coordinate with AdattaStringaNro and joining them with " , ".
Imports TORTERIO.TORTERIOAcadConn
Imports BricscadDb, BricscadApp, BrxMgd
Imports TD = Teigha.DatabaseServices
Imports TG = Teigha.Geometry

Namespace Global.TORTERIO
Partial Public Class Azioni


    ''' <summary>
    ''' dato un punto lo reimposta muovendolo sul piano del viewport attivo se questo non è quello 
    ''' di costruzione
    ''' </summary>
    Public Function CoordSuPiano(ByVal ptCoord As TG.Point3d) As TG.Point3d
        Dim CS As TD.CoordinateSystem3d = aDoc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d
        ' Only Z is replaced; X and Y are kept as given, so (5, 3, 12) with a UCS origin at Z 0
        ' becomes (5, 3, 0).
        If Not ptCoord.Z = CS.Origin.Z Then
            ptCoord = New TG.Point3d(ptCoord.X, ptCoord.Y, CS.Origin.Z)
        End If
        Return ptCoord
    End Function

    Public Function CStr_DaPunto(ByVal Punto As TG.Point2d) As String
        Dim Risp As String
        Risp = AdattaStringaNro(Punto.X) & " , " & AdattaStringaNro(Punto.Y)

        Return Risp
    End Function
    Public Function CStr_DaPunto(ByVal Punto As TG.Point3d) As String
        Dim Risp As String
        Risp = AdattaStringaNro(Punto.X) & " , " & AdattaStringaNro(Punto.Y) & " , " & AdattaStringaNro(Punto.Z)
        Return Risp
    End Function

End Class
End Namespace
