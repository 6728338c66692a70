Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices

''' <summary>The library's document and editor event handlers, and its quick info window.</summary>
Public Class EventTests

    <Fact>
    Public Sub CycleQuickInfo_ShowsTheLayerOfAnEntityOrATextAndFollowsItsLabel()
        Using d As New TestDrawing("LAYER name=Walls" & vbLf & "MODEL" & vbLf & "  LINE 100 start=0,0 end=10,0 layer=Walls" & vbLf)
            Dim doc As Document = Application.DocumentManager.Open(d.Name)
            Try
                Dim id As ObjectId
                doc.Database.TryGetObjectId(New Handle(&H100), id)
                Using form As New Global.TORTERIO.F_CycleQuickInfo()
                    form.Show()
                    Dim label As System.Windows.Forms.Control = form.Controls(0)
                    form.displayEntityInfos(id)
                    Assert.Equal("Layer: Walls", label.Text)
                    Dim small As Integer = form.Height
                    form.displayEntityInfos("Layer: Walls" & vbCrLf & "a second, longer line of text")
                    Assert.Equal("Layer: Walls" & vbCrLf & "a second, longer line of text", label.Text)
                    Assert.Equal(label.Size, form.Size)
                    Assert.True(form.Height > small)
                End Using
            Finally
                Application.DocumentManager.Close(doc)
            End Try
        End Using
    End Sub

End Class
