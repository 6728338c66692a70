' Two overloads, one taking a segment size, both pass the outline query for a hatch to
' AcadVersionSpecific.getHatchOutlines and turn any exception into a logged message that carries
' the hatch handle in hex.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class TORTERIOAcHatch

    Public Shared Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch) As DBObjectCollection
        Dim retColl As New DBObjectCollection
        Try
            retColl = AcadVersionSpecific.getHatchOutlines(TrAct, Hatch)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage der Outlines für Schraffur (Handle '&h" & Hex(Hatch.Handle.Value) & "')", ex)
        End Try
        ' If the call failed, retColl is still the empty collection created above, so the caller
        ' gets an empty result instead of an exception.
        Return retColl
    End Function

    Public Shared Function getHatchOutlines(ByRef TrAct As Transaction, ByRef Hatch As Hatch, ByVal SegSize As Double) As DBObjectCollection
        Dim retColl As New DBObjectCollection
        Try
            retColl = AcadVersionSpecific.getHatchOutlines(TrAct, Hatch, SegSize)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Abfrage der Outlines für Schraffur (Handle '&h" & Hex(Hatch.Handle.Value) & "')", ex)
        End Try
        Return retColl
    End Function


End Class
