' Renders the contents of a block table record into a bitmap file through an off-screen graphics
' device of the active document. Inside a transaction on the block's database, attribute
' definitions are erased or replaced by plain text. The view window is then made square around the
' given or computed extents, and a device, view and model are set up, drawn and exported. The
' transaction is never committed, and the graphics objects and the transaction are disposed in
' Finally on success and on failure. The result is True only when the export finishes without an
' exception.
Imports Bricscad.ApplicationServices
Imports Bricscad.Windows
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface

Public Class TORTERIOAcadTools_DwgToImage
    Public Shared Function DwgToBMP(  _
                        ByVal BlTabRecID As Teigha.DatabaseServices.ObjectId _
                        , ByVal FileName As String _
                        , ByVal OverwriteFileIfExisting As Boolean _
                        , ByVal SizeInPixel As System.Drawing.Size _
                        , ByVal ZoomWindow As Extents3d _
                        , ByVal ZoomExtentsFactor As Double _
                        , ByVal UpVector As Vector3d _
                        , ByVal ShowImage As Boolean _
                        , ByVal OutputErrMsg As Boolean _
                        , ByVal recalcExtents As Boolean _
                        , ByVal excludeAttributes As Boolean _
                        , Optional ByVal LineweightFactor As Double = 0.25D _
                        , Optional ByVal LinetypeFactor As Double = 1.0 _
                        , Optional ByVal changeColorByBlockToBlack As Boolean = False _
                        ) As Boolean
        ' The graphics manager comes from the active document, even when the block belongs to
        ' another database.
        Dim doc As Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim myT As Transaction = Nothing
        Dim myModel As Teigha.GraphicsSystem.Model = Nothing
        Dim myDev As Teigha.GraphicsSystem.Device = Nothing
        Dim myView As Teigha.GraphicsSystem.View = Nothing
        Dim retVal As Boolean = False
        Try
            ' An existing file is deleted only when OverwriteFileIfExisting is set; otherwise the
            ' check below sends control to the error branch and False is returned.
            If My.Computer.FileSystem.FileExists(FileName) = True Then
                If OverwriteFileIfExisting = True Then
                    My.Computer.FileSystem.DeleteFile(FileName)
                End If
            End If
            If My.Computer.FileSystem.FileExists(FileName) = False Then
                'init values and objects
                Dim ZoomExtFactor As Double = ZoomExtentsFactor
                Dim extMin As Point3d = ZoomWindow.MinPoint
                Dim extMax As Point3d = ZoomWindow.MaxPoint

                'application
                Dim AcadManager As Bricscad.GraphicsSystem.Manager = doc.GraphicsManager


                'Open the block definition
                myT = BlTabRecID.Database.TransactionManager.StartTransaction()
                Dim myBT As BlockTableRecord = DirectCast(myT.GetObject(BlTabRecID, OpenMode.ForRead), BlockTableRecord)

                'exclude attributes (set text-strings to be text)
                Using myEnum As BlockTableRecordEnumerator = myBT.GetEnumerator()
                    While myEnum.MoveNext()
                        Dim objId As ObjectId = myEnum.Current
                        ' Attribute definitions are recognised by their DXF class name, so no
                        ' entity has to be opened just to test its type.
                        If objId.ObjectClass.DxfName = "ATTDEF" Then
                            If excludeAttributes = True Then
                                'erase
                                Dim attDef As AttributeDefinition = DirectCast(myT.GetObject(objId, OpenMode.ForWrite), AttributeDefinition)
                                attDef.Erase()
                                ' An erased definition needs nothing more, so the loop goes on to
                                ' the next entity.
                                Continue While
                            Else
                                'transform to text
                                Dim attDef As AttributeDefinition = DirectCast(myT.GetObject(objId, OpenMode.ForWrite), AttributeDefinition)
                                Dim dbt As DBText = New DBText
                                'copy some values
                                dbt.SetPropertiesFrom(attDef)
                                dbt.TextStyleId = attDef.TextStyleId
                                dbt.Position = attDef.Position
                                dbt.Rotation = attDef.Rotation
                                dbt.Height = attDef.Height
                                dbt.WidthFactor = attDef.WidthFactor
                                dbt.Justify = attDef.Justify
                                'set text
                                If String.IsNullOrWhiteSpace(attDef.TextString) Then
                                    dbt.TextString = attDef.Tag
                                Else
                                    dbt.TextString = attDef.TextString
                                End If
                                ' For left-baseline text, Position is the anchor; every other
                                ' justification places the text by AlignmentPoint.
                                If attDef.Justify <> AttachmentPoint.BaseLeft Then
                                    dbt.AlignmentPoint = attDef.AlignmentPoint
                                End If
                                'erase
                                attDef.Erase()
                                'save
                                If myBT.IsWriteEnabled = False Then
                                    myBT.UpgradeOpen()
                                End If
                                myBT.AppendEntity(dbt)
                                myT.AddNewlyCreatedDBObject(dbt, True)
                            End If
                        End If
                    End While
                End Using

                ' A near-zero zoom window, with a diagonal under 0.00001, means the extents must
                ' be found another way: from the block geometry when recalcExtents is set,
                ' otherwise from the database's stored Extmin and Extmax.
                If extMin.DistanceTo(extMax) < 0.00001 Then
                    If recalcExtents = True Then
                        Dim CalcExtents As Extents3d = TORTERIOAcTools.BlockDefExtents2(myT, BlTabRecID, True, False)
                        extMin = CalcExtents.MinPoint
                        extMax = CalcExtents.MaxPoint
                    Else
                        extMin = BlTabRecID.Database.Extmin
                        extMax = BlTabRecID.Database.Extmax
                    End If
                End If

                'Get the center point of the bounding box
                Dim curCenter As Point3d = New Point3d((extMin.X + extMax.X) / 2.0, _
                       (extMin.Y + extMax.Y) / 2.0, _
                       (extMin.Z + extMax.Z) / 2.0)
                Dim x_len As Double = extMax.X - extMin.X
                Dim y_len As Double = extMax.Y - extMin.Y
                ' The longer side of the box becomes the side of a square window, so the drawing
                ' fits whatever its proportions.
                Dim extLen As Double = x_len
                If (y_len > x_len) Then
                    extLen = y_len
                End If
                ' A zero or negative factor falls back to 1, which also keeps the division below
                ' from dividing by zero.
                If (ZoomExtFactor <= 0.0) Then
                    ZoomExtFactor = 1.0
                End If

                ' Worked example: extents (0,0)-(10,4) give center (5,2) and extLen 10, and with
                ' factor 2 the window becomes (2.5,-0.5)-(7.5,4.5). The Z values keep those of the
                ' original extents.
                extMin = New Point3d( _
                        curCenter.X - (extLen / 2.0) / ZoomExtFactor, _
                        curCenter.Y - (extLen / 2.0) / ZoomExtFactor, _
                        extMin.Z)

                extMax = New Point3d( _
                        curCenter.X + (extLen / 2.0) / ZoomExtFactor, _
                        curCenter.Y + (extLen / 2.0) / ZoomExtFactor, _
                        extMax.Z)

                'OffScreen device - create and initialize with image size
                myDev = AcadManager.CreateAutoCADOffScreenDevice()
                ' The device size sets the pixel size of the exported bitmap.
                myDev.OnSize(SizeInPixel)

                'Off Screen view - create and initialize
                myView = myDev.CreateView()
                ' Pixel coordinates run from 0 to size minus 1, so the viewport covers the whole
                ' device.
                myView.Viewport = New Extents2d(0, 0, SizeInPixel.Width - 1, SizeInPixel.Height - 1)
                ' A camera at (0,0,1) looking at the origin gives a plan view from +Z, and
                ' UpVector decides which drawing direction points up in the image.
                myView.SetView(New Point3d(0, 0, 1), New Point3d(0, 0, 0), UpVector, 1, 1)
                myView.ZoomExtents(extMin, extMax)
                ' The window above was already shrunk by this factor, and here the view is zoomed
                ' by the same factor again.
                If (ZoomExtFactor > 0.0) Then
                    myView.Zoom(ZoomExtFactor)
                End If

                myView.LinetypeScaleMultiplier = LinetypeFactor
                myView.LineweightToDcScale = LineweightFactor
                myView.VisualStyle = New VisualStyle() '2dwireframe

                'Set background tranparent
                myDev.BackgroundColor = Drawing.Color.Transparent

                'Off Screen model - create and initialize with block
                myModel = AcadManager.CreateAutoCADModel()
                ' The view draws the block table record itself through the model, so the attribute
                ' changes made in myT show in the image.
                myView.Add(myBT, myModel)

                'rotate it around the center of the block !
                myModel.Transform = myModel.Transform * Matrix3d.Rotation(Math.PI / 4, New Vector3d(0, 0, 1), curCenter)

                'draw boarder around block definition
                myView.ViewportBorderVisibility = True
                myView.ViewportBorderProperties = New Teigha.GraphicsSystem.ViewportBorderProperties(Drawing.Color.Blue, 2)

                'Generate the image
                ' myT stays uncommitted: disposing it in Finally undoes the erasures and texts made for the image only.
                myDev.Add(myView)
                ' Update draws the scene on the device, and ExportBitmap then writes the device
                ' contents to FileName.
                myDev.Update()
                Teigha.Export_Import.Export_Import.ExportBitmap(myDev, FileName)

                'everything done OK? -> set Retval=True !
                retVal = True

                If retVal = True Then
                    If ShowImage = True Then
                        If My.Computer.FileSystem.FileExists(FileName) Then
                            ' Process.Start opens the file with the application registered for its
                            ' type.
                            Process.Start(FileName)
                        End If
                    End If
                End If
            Else
                retVal = False
                If OutputErrMsg = True Then
                    ' OutputErrMsg only decides which MessageAdd2 call is made; the message text
                    ' is the same in both.
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating image, file exists already")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", Nothing, 160)
                End If
            End If
        Catch ex As Exception
            If OutputErrMsg = True Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", ex)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating image, file exists already", ex, 160)
            End If
            retVal = False
        Finally
            ' Each object is disposed only if it was created, so a failure at any step still
            ' cleans up whatever exists.
            If Not myDev Is Nothing Then
                myDev.Dispose()
                myDev = Nothing
            End If
            If Not myView Is Nothing Then
                myView.Dispose()
                myView = Nothing
            End If
            If Not myModel Is Nothing Then
                myModel.Dispose()
                myModel = Nothing
            End If
            If Not myT Is Nothing Then
                myT.Dispose()
                myT = Nothing
            End If
        End Try
        ' False covers both an existing file that was not overwritten and any exception during
        ' rendering.
        Return retVal

    End Function

End Class
