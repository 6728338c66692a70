' Shows a short info text in L_InfoText and keeps its own height and width equal to the label's.
' One overload reads the picked entity's layer in a short read-only transaction; the other shows
' the caller's text unchanged.
Imports TORTERIO.TORTERIOAcadConn
Imports Teigha.DatabaseServices
Namespace Global.TORTERIO
Public Class F_CycleQuickInfo

    Public Sub displayEntityInfos(ByRef PickedEntID As Teigha.DatabaseServices.ObjectId)
        Dim trans As Teigha.DatabaseServices.Transaction = Nothing
        Dim newEnt As Teigha.DatabaseServices.Entity = Nothing
        Try
            ' Any failure is swallowed and leaves the old text; the transaction is only disposed,
            ' never committed.
            trans = PickedEntID.Database.TransactionManager.StartTransaction
            newEnt = trans.GetObject(PickedEntID, Teigha.DatabaseServices.OpenMode.ForRead)
            L_InfoText.Text = "Layer: " & newEnt.Layer
        Catch ex As Exception

        Finally
            If Not trans Is Nothing Then
                trans.Dispose()
                trans = Nothing
            End If
        End Try

    End Sub

    Public Sub displayEntityInfos(ByVal InfoText As String)
        L_InfoText.Text = InfoText
    End Sub

    Private Sub L_InfoText_Resize(sender As Object, e As EventArgs) Handles L_InfoText.Resize
        Me.Height = L_InfoText.Height
        Me.Width = L_InfoText.Width
    End Sub
End Class
End Namespace
