' Opens the drawing-query form for a destination document, pre-fills its source directory and
' layer fields, and returns the number of objects the form reports as queried. Shared fields
' remember the last entered directory and layer text for later calls in the same process.
Imports Bricscad.Ribbon
Imports TORTERIO.TORTERIOTools
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class TORTERIODwgQuery

    Private Shared pSourceDir As String = "" 'Verzeichnis, in dem die Quell-Zeichnungen stehen
    Private Shared pLayerNamesStr As String = ""

    Public Overloads Sub myFinalize()

    End Sub

    ''' <summary>
    ''' An argument with text wins, else the stored default if showPreviousDefaults, else the form's
    ''' own value. automaticStart shows the form modelessly and runs the query at once; otherwise a
    ''' modal dialog is shown and 0 is returned unless it closes with OK.
    ''' </summary>
    Public Function showDialog(ByRef DestDoc As Bricscad.ApplicationServices.Document, ByVal SourceDir As String, ByVal LayerNamesStr As String, ByVal showPreviousDefaults As Boolean, ByVal ShowErr As Boolean, ByVal automaticStart As Boolean, ByVal dialogDebugClose As Boolean) As Integer
        showDialog = 0
        ' Only messages added after this ID are shown at the end.
        Dim ErrCount As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.NoMsg)
        Dim UIForm As New F_DwgQuery
        'Initialisierungen
        UIForm.AcadDoc = DestDoc
        If SourceDir.Trim.Length > 0 Then UIForm.TXT_DwgDirSelect.Text = SourceDir.Trim _
        Else If showPreviousDefaults Then UIForm.TXT_DwgDirSelect.Text = pSourceDir
        If LayerNamesStr.Trim.Length > 0 Then UIForm.TXT_LayerNames.Text = LayerNamesStr.Trim _
        Else If showPreviousDefaults Then UIForm.TXT_LayerNames.Text = pLayerNamesStr

        If automaticStart Then
            UIForm.Show()
            UIForm.BringToFront()
            UIForm.runQuery()
            showDialog = UIForm.ObjectsQueried
        Else
            UIForm.runInDebugMode = dialogDebugClose
            If Bricscad.ApplicationServices.Application.ShowModalDialog(UIForm) = DialogResult.OK Then
                If UIForm.runInDebugMode Then UIForm.runQuery()
                showDialog = UIForm.ObjectsQueried
            End If
        End If
        ' Saved even when the dialog was cancelled.
        pSourceDir = UIForm.TXT_DwgDirSelect.Text
        pLayerNamesStr = UIForm.TXT_LayerNames.Text
        If UIForm.Visible Then UIForm.Close()
        UIForm.Dispose()
        UIForm = Nothing
        If ShowErr Then
            If TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.NoMsg) > ErrCount Then TORTERIOMessaging.MessagesShow(ErrCount, TORTERIOMessaging.MsgTypes.NoMsg, Nothing, False, False, False)
        End If
    End Function

End Class
