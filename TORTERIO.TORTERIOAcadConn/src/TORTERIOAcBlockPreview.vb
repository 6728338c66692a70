' Produces bitmaps of drawing content in three ways: it scales a block definition's stored preview
' icon, renders a chosen area of a space through an off-screen graphics device and a temporary
' bitmap file, or takes snapshots of the current viewport zoomed to each entity's extents. Each
' method opens its own transaction and disposes it, along with the graphics objects it created, in
' its Finally block. Exceptions are caught and reported through TORTERIOMessaging, and the caller
' receives Nothing. Where sendErrMsgAsCritical is present, it chooses between the default message
' type and a warning.
Imports TORTERIO.TORTERIOTools

Imports System.Drawing
Imports System.Drawing.Imaging

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.GraphicsSystem
Imports Teigha.Geometry
Imports Teigha.DatabaseServices

Public Class TORTERIOAcBlockPreview
  Private Shared pMessageIsSent As Boolean = False

  ''' <summary>
  ''' Looks up the block definition by name and returns its stored preview icon resized to ImgSize.
  ''' Returns Nothing when the document is Nothing, the name is blank, the block is not found, or it
  ''' has no preview icon.
  ''' </summary>
  Public Shared Function getImage(ByRef AcadDoc As Document, ByRef BlockName As String, ImgSize As System.Drawing.Size, IncludeAttDefs As Boolean) As Bitmap
    Dim aImg As Bitmap = Nothing
    If Not AcadDoc Is Nothing AndAlso BlockName.Trim.Length > 0 Then
      Dim acEd As Editor = Nothing, acTrans As Transaction = Nothing
      Dim aDevice As Device = Nothing
      Dim aView As View = Nothing
      Dim aModel As Model = Nothing
      Try
        acEd = AcadDoc.Editor
        acTrans = AcadDoc.Database.TransactionManager.StartTransaction()
        Dim btr As BlockTableRecord = TORTERIOAcTools.getBlockDef(acTrans, AcadDoc.Database, BlockName, OpenMode.ForRead)
        If Not btr Is Nothing Then
          If btr.HasPreviewIcon Then
            Dim anImage As System.Drawing.Image = btr.PreviewIcon()
            ' This Bitmap constructor stretches the icon to ImgSize without keeping its aspect
            ' ratio.
            aImg = New Bitmap(anImage, ImgSize)
          End If
        End If
      Catch ex As Exception
        TORTERIOMessaging.MessageAdd2("Unknown Error getting Block-PreviewImage")
        aImg = Nothing
      Finally
        ' The transaction is only read from, so it is disposed without a Commit.
        If Not acTrans Is Nothing Then
          acTrans.Dispose()
          acTrans = Nothing
        End If
        If Not aDevice Is Nothing Then aDevice.EraseAll()
        If Not aView Is Nothing Then aView.EraseAll()
        If Not aDevice Is Nothing Then
          aDevice.Dispose()
          aDevice = Nothing
        End If
        If Not aView Is Nothing Then
          aView.EraseAll()
          aView.Dispose()
          aView = Nothing
        End If
        If Not aModel Is Nothing Then
          aModel.Dispose()
          aModel = Nothing
        End If
      End Try
    End If
    Return aImg
  End Function

  ''' <summary>
  ''' Renders the area PntMin to PntMax of the BlockTableRecord SpaceID into an off-screen device of
  ''' ImgSize pixels. It exports that to a temporary .bmp and loads the result into memory. Only the
  ''' X span sets the scale, so PntMin and PntMax should match the image's aspect ratio.
  ''' </summary>
  Public Shared Function getImage(ByRef AcadDoc As Document, SpaceID As ObjectId, PntMin As Point3d, PntMax As Point3d, ImgSize As System.Drawing.Size, Optional sendErrMsgAsCritical As Boolean = True, Optional LayerIDsToFreeze As ObjectIdCollection = Nothing, Optional LineweightDcScale As Double = 0.1) As Bitmap
    Dim aImg As Bitmap = Nothing

    If Not AcadDoc Is Nothing Then
      'Initialization
      Dim aMan As Bricscad.GraphicsSystem.Manager = Nothing
      Dim acTrans As Transaction = Nothing
      Dim aDevice As Device = Nothing
      Dim aView As View = Nothing
      Dim aModel As Model = Nothing

      Dim strFileName As String = ""

      Try
        ' GetTempFileName creates an empty .tmp file. Only its unique name is kept, with a .bmp
        ' extension, as the export target.
        strFileName = My.Computer.FileSystem.GetTempFileName.Replace(".tmp", ".bmp")
        ' The empty .tmp file that the name request created is not needed.
        My.Computer.FileSystem.DeleteFile(IO.Path.ChangeExtension(strFileName, ".tmp"))
        If My.Computer.FileSystem.FileExists(strFileName) Then
          My.Computer.FileSystem.DeleteFile(strFileName)
        End If
        ' If a leftover .bmp of that name could not be deleted, the export would land on an
        ' existing file, so rendering is skipped.
        If My.Computer.FileSystem.FileExists(strFileName) Then
          If sendErrMsgAsCritical Then
            TORTERIOMessaging.MessageAdd2("Temorary file can't be created")
          Else
            TORTERIOMessaging.MessageAdd2("Temorary file can't be created", TORTERIOMessaging.MsgTypes.Warning)
          End If
        Else
          'Initialize device
          aMan = AcadDoc.GraphicsManager
          aDevice = aMan.CreateAutoCADOffScreenDevice()
          aDevice.OnSize(ImgSize)
          aDevice.BackgroundColor = System.Drawing.Color.White

          'Initialize view
          acTrans = AcadDoc.Database.TransactionManager.StartTransaction()
          Dim btr As BlockTableRecord = TryCast(acTrans.GetObject(SpaceID, OpenMode.ForRead), BlockTableRecord)
          If btr Is Nothing Then
            If sendErrMsgAsCritical Then
              TORTERIOMessaging.MessageAdd2("Invalid Space to create an Image from.")
            Else
              TORTERIOMessaging.MessageAdd2("Invalid Space to create an Image from.", TORTERIOMessaging.MsgTypes.Warning)
            End If
          Else
            aModel = aMan.CreateAutoCADModel()
            ' Each *= appends on the right, so points are mirrored first, then scaled, then
            ' shifted. Example: with PntMin (10,20), PntMax (110,70) and width 200, aRelation is
            ' 2. The point (60,30) mirrors about y=45 to (60,60), scales about (10,20) to
            ' (110,100), and shifts to (100,80).
            Dim acVec3dModelInView As New Teigha.Geometry.Vector3d(-PntMin.X, -PntMin.Y, 0)
            aModel.Transform *= Teigha.Geometry.Matrix3d.Displacement(acVec3dModelInView)
            ' Pixels per drawing unit. PntMax.X must be greater than PntMin.X for a positive,
            ' finite scale.
            Dim aRelation As Double = ImgSize.Width / (PntMax.X - PntMin.X)
            aModel.Transform *= Teigha.Geometry.Matrix3d.Scaling(aRelation, New Teigha.Geometry.Point3d(PntMin.X, PntMin.Y, 0))
            Dim acPntMirrAxisPnt1 As New Teigha.Geometry.Point3d(0, (PntMin.Y + PntMax.Y) / 2, 0)
            Dim acPntMirrAxisPnt2 As New Teigha.Geometry.Point3d(acPntMirrAxisPnt1.X + 1, acPntMirrAxisPnt1.Y, 0)
            aModel.Transform *= Teigha.Geometry.Matrix3d.Mirroring(New Teigha.Geometry.Line3d(acPntMirrAxisPnt1, acPntMirrAxisPnt2))

            aView = aDevice.CreateView()
            aView.Add(btr, aModel)
            ' The viewport spans the whole device in pixel coordinates.
            aView.Viewport = New Extents2d(New Point2d(0, 0), New Point2d(ImgSize.Width, ImgSize.Height))
            '
            If Not LayerIDsToFreeze Is Nothing Then
              For Each lyId As ObjectId In LayerIDsToFreeze
                ' Invalid or erased layer IDs are skipped so that only existing layers reach
                ' FreezeLayer.
                If lyId.IsValid AndAlso Not lyId.IsErased Then
                  aView.FreezeLayer(lyId)
                End If
              Next
            End If
            '
            aView.LinetypeScaleMultiplier = 1 * aRelation
            aView.LineweightToDcScale = LineweightDcScale * aRelation
            '
            acTrans.Commit()
            ' The transaction is closed here, before the view is updated and exported.
            acTrans.Dispose() : acTrans = Nothing
            aView.Update()
            aDevice.Add(aView)
            ' Makes the view just added, which sits at the last index, the current one.
            aDevice.ViewAt(aDevice.NumViews - 1)
            aDevice.Update()
            'Export
            Teigha.Export_Import.Export_Import.ExportBitmap(aDevice, strFileName)
            ''
            If My.Computer.FileSystem.FileExists(strFileName) Then
              ' A Bitmap loaded from a file keeps that file locked. Copying it into a new Bitmap
              ' and disposing the loaded one lets the temporary file be deleted.
              Dim anImage As System.Drawing.Image = New Bitmap(strFileName)
              If Not anImage Is Nothing Then
                aImg = New Bitmap(anImage)
                anImage.Dispose() : anImage = Nothing
              End If
              My.Computer.FileSystem.DeleteFile(strFileName)
            Else
              If sendErrMsgAsCritical Then
                TORTERIOMessaging.MessageAdd2("Unknown Error creating Block-PreviewImage")
              Else
                TORTERIOMessaging.MessageAdd2("Unknown Error creating Block-PreviewImage", TORTERIOMessaging.MsgTypes.Warning)
              End If
            End If
          End If
        End If
      Catch ex As Exception
        If sendErrMsgAsCritical Then
          TORTERIOMessaging.MessageAdd2("Unknown Error creating Block-PreviewImage", ex)
        Else
          TORTERIOMessaging.MessageAdd2("Unknown Error creating Block-PreviewImage", ex, TORTERIOMessaging.MsgTypes.Warning)
        End If
        aImg = Nothing
      Finally
        If Not acTrans Is Nothing Then
          acTrans.Dispose()
          acTrans = Nothing
        End If
        If Not aModel Is Nothing Then
          aModel.Dispose()
          aModel = Nothing
        End If
        If Not aView Is Nothing Then
          aView.Dispose()
          aView = Nothing
        End If
        If Not aDevice Is Nothing Then
          aDevice.Dispose()
          aDevice = Nothing
        End If
      End Try
    Else
    End If
    Return aImg
  End Function

  ''' <summary>
  ''' Zooms the live view of the active viewport to each entity's extents and snapshots the full
  ''' viewport. Afterwards it restores the saved camera and background color. Repeated entities, and
  ''' those whose extents cannot be obtained, are skipped, so the dictionary can hold fewer entries
  ''' than ents. On an exception it returns Nothing, not the partial dictionary.
  ''' </summary>
  Public Shared Function getImages(ByRef AcadDoc As Document, SpaceID As ObjectId, ents As List(Of Entity), ImgSize As System.Drawing.Size, ScreenshotBackgroundColor As System.Drawing.Color, Optional sendErrMsgAsCritical As Boolean = True) As Dictionary(Of Entity, Bitmap)
    Dim aImg As New Dictionary(Of Entity, Bitmap)
    ' When ents is Nothing, ents?.Count > 0 evaluates to Nothing, which If treats as False.
    If Not AcadDoc Is Nothing AndAlso ents?.Count > 0 Then 'Initialization
      If Application.Version.ToString >= "20.1" Then
        Dim AcTrans As Transaction = Nothing
        Try
          'Initialization
          AcTrans = AcadDoc.Database.TransactionManager.StartTransaction

          ' CVPORT identifies the active viewport, whose view is the one zoomed and captured.
          Dim CurrentViewPortNumber As Integer = CInt(Application.GetSystemVariable("CVPORT"))
          Dim aView As View = AcadDoc.GraphicsManager.GetGsView(CurrentViewPortNumber, True)
          ' The camera is saved here so SetView can put the user's view back after the snapshots.
          Dim viewPosition As Point3d = aView.Position
          Dim viewTarget As Point3d = aView.Target
          Dim viewUp As Vector3d = aView.UpVector
          Dim LenFieldWidth As Double = aView.FieldWidth
          Dim LenFieldHeight As Double = aView.FieldHeight
          'background color of Screenshot to restore
          Dim curBackGrOfScreenShot As System.Drawing.Color = aView.Device.BackgroundColor
          aView.Device.BackgroundColor = ScreenshotBackgroundColor
          ' Snapshot rectangle in viewport pixels. Abs keeps it positive whatever the corner
          ' order; a viewport from (0,600) to (800,0) gives 800 x 600.
          Dim vprct As New System.Drawing.Rectangle(0, 0, Math.Abs(CInt(aView.Viewport.MaxPoint.X - aView.Viewport.MinPoint.X)), Math.Abs(CInt(aView.Viewport.MaxPoint.Y - aView.Viewport.MinPoint.Y)))

          For Each ent As Entity In ents
            If Not ent Is Nothing Then
              Dim MinPnt As Point3d
              Dim MaxPnt As Point3d
              If TORTERIOAcTools.getObjectExtents(ent, MinPnt, MaxPnt) Then
                ' ContainsKey drops repeated entities, so each is zoomed and captured once.
                If Not aImg.ContainsKey(ent) Then
                  aView.ZoomExtents(MinPnt, MaxPnt)
                  Dim aImage As System.Drawing.Bitmap = aView.GetSnapshot(vprct)
                  aImg.Add(ent, aImage)
                End If
              End If
            End If
          Next
          'Restore changes from entity collection extents
          aView.Device.BackgroundColor = curBackGrOfScreenShot
          aView.SetView(viewPosition, viewTarget, viewUp, LenFieldWidth, LenFieldHeight)
          aView.Update()
          'Dispose
          aView.Dispose()
          AcTrans.Commit()
          AcTrans.Dispose() : AcTrans = Nothing
          AcadDoc.Editor.UpdateScreen()
        Catch ex As Exception
          If sendErrMsgAsCritical Then
            TORTERIOMessaging.MessageAdd2("Unknown Error getting Block-PreviewImage", ex)
          Else
            TORTERIOMessaging.MessageAdd2("Unknown Error getting Block-PreviewImage", ex, TORTERIOMessaging.MsgTypes.Warning)
          End If
          ' The caller receives Nothing instead of the images captured before the error.
          aImg = Nothing
        Finally
          If Not AcTrans Is Nothing Then
            AcTrans.Dispose()
            AcTrans = Nothing
          End If
        End Try
      Else
        If sendErrMsgAsCritical Then
          TORTERIOMessaging.MessageAdd2("This function is not supported for this CAD-type/release (min: BricsCAD V19.2)")
        Else
          TORTERIOMessaging.MessageAdd2("This function is not supported for this CAD-type/release (min: BricsCAD V19.2)", , TORTERIOMessaging.MsgTypes.Warning)
        End If
      End If

    End If
    Return aImg
  End Function

End Class
