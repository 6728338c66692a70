' Inserts a raster image into a block table record, placing it by the midpoint of its lower edge,
' scaling it to a given width and rotating it about that point. The public insertRasterImageRef
' checks the file first. getRasterImageDef then reuses or creates the image definition in the
' drawing's image dictionary, using getRasterDict and a key built by getImageNamePrefix. The
' private overload builds, places and appends the RasterImage and links it to that definition. All
' objects are created in the caller's transaction, so they persist only if the caller commits it,
' and errors are rethrown wrapped with the file name.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class TORTERIOAcImage

#Region "insertRasterImageRef"
    Public Shared Function insertRasterImageRef(ByRef TrAct As Transaction, _
                                                ByRef InsSpace As BlockTableRecord, _
                                                ByRef LayerID As ObjectId, _
                                                ByVal FullFileName As String, _
                                                ByVal BCInsPnt As Geometry.Point3d, _
                                                ByVal Width As Double, _
                                                ByVal Rot As Double) As RasterImage
        Dim retImg As RasterImage = Nothing
        ' A null, blank or missing path is rejected with an exception before any database object
        ' is touched.
        If Not FullFileName Is Nothing AndAlso FullFileName.Trim.Length > 0 AndAlso My.Computer.FileSystem.FileExists(FullFileName) = True Then
            Try
                ' The definition is looked up before the image is built, so inserting the same
                ' file twice reuses one definition.
                Dim RasterImageDef As RasterImageDef = getRasterImageDef(TrAct, InsSpace.Database, FullFileName, True, OpenMode.ForRead)
                retImg = insertRasterImageRef(TrAct, InsSpace, LayerID, RasterImageDef, BCInsPnt, Width, Rot)
            Catch ex As Exception
                Throw New System.Exception("Error inserting Rasterimage: '" & FullFileName & "' (TORTERIO.TORTERIOAcadConn.TORTERIOAcImage.insertRasterImageRef)", ex)
            End Try
        Else
            Throw New System.Exception("File does not exist: '" & FullFileName & "' (TORTERIO.TORTERIOAcadConn.TORTERIOAcImage.insertRasterImageRef)")
        End If
        Return retImg
    End Function

    Private Shared Function insertRasterImageRef(ByRef TrAct As Transaction, _
                                                 ByRef InsSpace As BlockTableRecord, _
                                                 ByRef LayerID As ObjectId, _
                                                 ByRef RasterImageDef As RasterImageDef, _
                                                 ByVal InsPnt As Teigha.Geometry.Point3d, _
                                                 ByVal Width As Double, _
                                                 ByVal Rot As Double) As RasterImage
        Dim retImg As RasterImage = Nothing
        Try
            Dim RastImg As New Teigha.DatabaseServices.RasterImage
            RastImg.ImageDefId = RasterImageDef.ObjectId
            RastImg.ShowImage = True

            'Get the default values which makes it easy to insert the
            'raster image into Cad.
            RastImg.SetDatabaseDefaults()

            'Set the layer that you want
            If LayerID.IsValid() = True Then
                RastImg.LayerId = LayerID
            End If
            'Orientation('rotation', 'insertion point')
            'Insertion (BoundaryX of Image, Boundary of Image, 0)

            Dim InsertionPoint As New Point3d(InsPnt.X - (Width / 2), InsPnt.Y, InsPnt.Z)
            Dim ImgWidth As Double = RastImg.Width
            Dim ImgHeight As Double = RastImg.Height
            ' The fallback reads the size from the bounding box's max corner, which assumes the
            ' image still has its lower-left corner at the origin, before Orientation is set.
            If ImgWidth = 1 Then
                'Somehow, in Bricscad V17, we get wrong values for width and 'Height
                Debug.Print("wrong image width")
                ImgWidth = RastImg.Bounds.Value.MaxPoint.X
                ImgHeight = RastImg.Bounds.Value.MaxPoint.Y
            End If
            ' Both axis vectors use the same factor, so the aspect ratio is kept: a 200 x 100
            ' image with Width 4 gives factor 0.02 and axis lengths 4 and 2.
            Dim factor As Double = Width / ImgWidth
            RastImg.Orientation = New CoordinateSystem3d(InsertionPoint, _
                                                          Vector3d.XAxis * ImgWidth * factor, _
                                                          Vector3d.YAxis * ImgHeight * factor)

            ' The rotation is in radians about the Z axis through InsPnt, so the midpoint of the
            ' lower edge stays where it is.
            RastImg.TransformBy(Matrix3d.Rotation(Rot, New Vector3d(0, 0, 1), InsPnt))

            ' The space may have been opened for read, and AppendEntity needs it open for write.
            If InsSpace.IsWriteEnabled = False Then
                InsSpace.UpgradeOpen()
            End If
            InsSpace.AppendEntity(RastImg)
            ' The entity is appended to its owner first and only then registered with the
            ' transaction.
            TrAct.AddNewlyCreatedDBObject(RastImg, True)
            ' Associate the image & definition.

            If RasterImageDef.IsWriteEnabled = False Then
                RasterImageDef.UpgradeOpen()
            End If

            ' Runs once the image is in the database, with the definition already opened for write
            ' above.
            RastImg.AssociateRasterDef(RasterImageDef)
            retImg = RastImg
        Catch ex As Exception
            Throw New System.Exception("Error creating Image-Reference: '" & RasterImageDef.SourceFileName & "' (TORTERIO.TORTERIOAcadConn.TORTERIOAcImage.insertRasterRef)", ex)
        End Try
        Return retImg
    End Function


    ''' <summary>
    ''' Looks for a definition whose active file name matches FullFileName, ignoring case, or adds a
    ''' new one. Keys are tried in order as prefix, prefix0001, prefix0002 and so on, and a new
    ''' definition takes the first free key: "plan.jpg", with "plan" held by another file, ends up
    ''' as "plan0001".
    ''' </summary>
    Private Shared Function getRasterImageDef(ByRef TrAct As Transaction, _
                                               ByRef AcadDocDB As Database, _
                                               ByVal FullFileName As String, _
                                               ByVal createIfMissing As Boolean, _
                                               ByVal OpenMode As OpenMode) As RasterImageDef
        Dim retImgDef As RasterImageDef = Nothing
        Try
            Dim RasterDict As DBDictionary = getRasterDict(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForRead)
            Dim ImgNamePrefix As String = getImageNamePrefix(FullFileName)
            Dim IndexCounter As Integer = 0
            Dim ImgName As String = ImgNamePrefix

            While RasterDict.Contains(ImgName) = True
                Dim tmpEntId As ObjectId = RasterDict.GetAt(ImgName)
                ' An invalid or erased entry is skipped, but its key still counts as taken, so the
                ' search moves on to the next number.
                If tmpEntId.IsValid = True AndAlso tmpEntId.IsErased = False Then
                    Dim tmpImgDef As RasterImageDef = TrAct.GetObject(tmpEntId, OpenMode)
                    If tmpImgDef.ActiveFileName.ToUpper = FullFileName.ToUpper Then
                        If OpenMode = Teigha.DatabaseServices.OpenMode.ForWrite Then
                            tmpImgDef.UpgradeOpen()
                        End If
                        retImgDef = tmpImgDef
                        Exit While
                    End If
                    ' Definitions that do not match are released at once, before the next key is
                    ' tried.
                    tmpImgDef.Dispose()
                    tmpImgDef = Nothing
                End If
                IndexCounter += 1
                ImgName = ImgNamePrefix & Format(IndexCounter, "0000")
            End While
            If retImgDef Is Nothing Then
                Dim tmpImgDef As New RasterImageDef
                tmpImgDef.SourceFileName = FullFileName
                ' The dictionary was opened for read and must be writable before a new entry can
                ' be added.
                RasterDict.UpgradeOpen()
                Dim res As ObjectId = RasterDict.SetAt(ImgName, tmpImgDef)
                TrAct.AddNewlyCreatedDBObject(tmpImgDef, True)
                retImgDef = tmpImgDef
            End If
        Catch ex As Exception
            Throw New System.Exception("Error creating Image-Reference: '" & FullFileName & "' (TORTERIO.TORTERIOAcadConn.TORTERIOAcImage.getRasterImageDef)", ex)
        End Try
        Return retImgDef
    End Function

    ''' <summary>
    ''' e.g. "x.jpg" -&gt; "x"
    ''' </summary>
    ''' <param name="FullFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function getImageNamePrefix(ByVal FullFileName As String) As String
        ' Only the last extension is removed, so "C:\x\plan.v2.jpg" gives "plan.v2"; a name
        ' without an extension comes back unchanged.
        Dim FI As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(FullFileName)
        Dim Name As String = FI.Name
        If Name.EndsWith(FI.Extension) = True Then
            Name = Left(Name, Name.Length - FI.Extension.Length)
        End If
        Return Name
    End Function

    Private Shared Function getRasterDict(ByRef TrAct As Transaction, _
                                                 ByRef AcadDocDB As Database, _
                                                 ByVal OpenMode As OpenMode) As DBDictionary
        ' Returns the drawing's image dictionary, creating it if none exists or the existing one
        ' is erased.
        Dim RasterDictID As ObjectId = RasterImageDef.GetImageDictionary(AcadDocDB)
        If RasterDictID.IsValid = False OrElse RasterDictID.IsErased = True Then
            RasterDictID = Teigha.DatabaseServices.RasterImageDef.CreateImageDictionary(AcadDocDB)
        End If
        Return TrAct.GetObject(RasterDictID, OpenMode)
    End Function
#End Region

End Class
