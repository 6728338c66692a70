' These are BricsCAD commands that export the paper-space layouts of the active drawing as DWF
' and/or PDF files into a folder tree that mirrors the drawing's place under a source path. Each
' command asks for a source path and a target path, then hands a layout filter and output flags to
' ExportLayouts. ExportLayouts does its work under a document lock and a single transaction. It
' clears the drawing's earlier output, makes each matching layout current, and measures it with
' GetLayoutExtents. It then exports the layout through Teigha and can rewrite the PDF's first
' MediaBox from those extents. drawTempBox and removeTempBox add and erase a polyline outlining a
' layout's limits on a layer of its own.
Imports System.IO
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports System.Text
Imports Teigha.Export_Import

Public Class cMain

	''' <summary>
	''' The prompts ask for the source path first and the target path second. An empty answer makes
	''' ExportLayouts fall back to folders next to the drawing.
	''' </summary>
	<CommandMethod("TORTERIO_Layouts2DWF")>
	Public Sub TORTERIO_Layouts2DWF()
		Dim doc As Document
		doc = Application.DocumentManager.MdiActiveDocument

		Dim tsearchpath As String
		tsearchpath = doc.Editor.GetString("Suchpfad eingeben").StringResult

		Dim tworkpath As String
		tworkpath = doc.Editor.GetString("Zielpfad eingeben").StringResult

		' "*" matches every layout except Model. This command writes DWF only.
		ExportLayouts("*", False, True, tworkpath, tsearchpath)

	End Sub
	<CommandMethod("TORTERIO_Layouts2PDF")>
	Public Sub TORTERIO_Layouts2PDF()

		Dim doc As Document
		doc = Application.DocumentManager.MdiActiveDocument

		Dim tsearchpath As String
		tsearchpath = doc.Editor.GetString("Suchpfad eingeben").StringResult

		Dim tworkpath As String
		tworkpath = doc.Editor.GetString("Zielpfad eingeben").StringResult

		ExportLayouts("*", True, False, tworkpath, tsearchpath)
	End Sub
	<CommandMethod("TORTERIO_Layouts2DWFPDF")>
	Public Sub TORTERIO_Layouts2DWFPDF()

		Dim doc As Document
		doc = Application.DocumentManager.MdiActiveDocument

		Dim tsearchpath As String
		tsearchpath = doc.Editor.GetString("Suchpfad eingeben").StringResult

		Dim tworkpath As String
		tworkpath = doc.Editor.GetString("Zielpfad eingeben").StringResult

		ExportLayouts("*", True, True, tworkpath, tsearchpath)
	End Sub
	<CommandMethod("TORTERIO_Layouts2DWFPDFFilterLayout")>
	Public Sub TORTERIO_Layouts2DWFPDFFilterLayout()

		Dim doc As Document
		doc = Application.DocumentManager.MdiActiveDocument

		Dim tsearchpath As String
		tsearchpath = doc.Editor.GetString("Suchpfad eingeben").StringResult

		Dim tworkpath As String
		tworkpath = doc.Editor.GetString("Zielpfad eingeben").StringResult

		Dim LayoutFilter As String
		' The entered name is compared to each layout name without regard to case. An empty entry
		' becomes "BPL" in ExportLayouts.
		LayoutFilter = doc.Editor.GetString("Layoutname eingeben").StringResult
		ExportLayouts(LayoutFilter, True, True, tworkpath, tsearchpath)
	End Sub
	Public Sub TORTERIO_Layouts2PDFNoCut()

		Dim doc As Document
		doc = Application.DocumentManager.MdiActiveDocument

		Dim tsearchpath As String
		tsearchpath = doc.Editor.GetString("Suchpfad eingeben").StringResult

		Dim tworkpath As String
		tworkpath = doc.Editor.GetString("Zielpfad eingeben").StringResult

		' With CutPDF False, ExportLayouts copies the exported PDF unchanged and does not rewrite
		' its MediaBox.
		ExportLayouts("*", True, False, tworkpath, tsearchpath, False)
	End Sub
	<CommandMethod("TORTERIO_Layouts2Bmp")>
	Public Sub TORTERIO_LayoutBMP()
		Teigha.Export_Import.Export_Import.ExportBitmap(Nothing, "C:\temp\TEST.bmp")

	End Sub

	''' <summary>
	''' Joins the geometric extents of the layout block's visible entities. Xref block references,
	''' viewports, entities new in this transaction and entities on frozen or non-plottable layers
	''' are left out.
	''' </summary>
	Private Function GetLayoutExtents(ByVal tlayout As Layout, ByVal ta As Transaction) As Extents3d
		GetLayoutExtents = New Extents3d()
		Dim layoutBlock As BlockTableRecord = ta.GetObject(tlayout.BlockTableRecordId, OpenMode.ForWrite)
		For Each ID As ObjectId In layoutBlock
			Dim o As Entity = ta.GetObject(ID, OpenMode.ForRead)
			' A Teigha exception raised for one entity only leaves that entity out of the extents;
			' the loop goes on.
			Try
				Dim IsVisible As Boolean = True

				If TypeOf o Is BlockReference Then
					Dim br As BlockReference = o
					Dim ab As BlockTableRecord = ta.GetObject(br.BlockTableRecord, OpenMode.ForRead)
					If ab.IsFromExternalReference = True Then
						IsVisible = False
					End If
				ElseIf TypeOf o Is Viewport Then
					IsVisible = False

				ElseIf o.IsNewObject = True Then
					IsVisible = False
				End If

				' The layer test applies to every entity and can hide one that the type tests let
				' through.
				Dim tl As LayerTableRecord = ta.GetObject(o.LayerId, OpenMode.ForRead)
				If tl.IsFrozen OrElse Not tl.IsPlottable Then
					IsVisible = False
				End If

				If IsVisible Then GetLayoutExtents.AddExtents(o.GeometricExtents)

			Catch ex As Teigha.Runtime.Exception
			End Try

		Next

	End Function

	Public Sub ExportLayouts(ByVal Namefilter As String, ByVal writePDF As Boolean, ByVal WriteDWF As Boolean, ByVal tdestpath As String, ByVal tSourcepath As String, Optional ByVal CutPDF As Boolean = True)

		Dim doc As Document
		Dim ta As Transaction = Nothing
		Dim dl As DocumentLock = Nothing

		Try

			doc = Application.DocumentManager.MdiActiveDocument
			dl = doc.LockDocument
			ta = doc.TransactionManager.StartTransaction()
			' This default ends with "\", as the concatenation below needs.
			If tdestpath = String.Empty Then tdestpath = Path.GetDirectoryName(doc.Name) & "\PDF\"
			If tSourcepath = String.Empty Then tSourcepath = Path.GetDirectoryName(doc.Name)
			If Namefilter = String.Empty Then Namefilter = "BPL"

			Dim layoutmgr As LayoutManager = LayoutManager.Current
			Dim layoutDictionary As DBDictionary = ta.GetObject(doc.Database.LayoutDictionaryId, OpenMode.ForRead)


			' Builds the subfolder relative to the source path. Source "c:\proj" and drawing
			' "C:\Proj\A\B\x.dwg" give "a\b". The result is lower-case, and tdestpath must end
			' with "\" because it is joined by plain concatenation. A drawing directly in the source
			' path gives "".
			Dim tpath As String = doc.Name.ToLower.Replace(tSourcepath.ToLower, "")
			' LastIndexOf cuts off the file name. Math.Max turns a missing backslash into an empty
			' subfolder instead of a negative length.
			tpath = tpath.Substring(0, Math.Max(0, tpath.LastIndexOf("\")))
			If tpath.StartsWith("\") Then tpath = tpath.Substring(1)

			Dim finalpath As String
			finalpath = tdestpath & tpath
			If Not Directory.Exists(tdestpath & tpath) Then System.IO.Directory.CreateDirectory(finalpath)

			Dim files As String()
			' Removes every file matching "<drawing>_*", both DWF and PDF, so the later Move, Copy
			' and CreateNew calls find no target in the way. This also matches files whose names
			' only begin with this drawing's name followed by "_".
			files = Directory.GetFiles(finalpath, Path.GetFileNameWithoutExtension(doc.Name) & "_*")
			If Not files Is Nothing AndAlso files.Length > 0 Then
				For Each tfile As String In files
					File.Delete(tfile)
				Next
			End If

			For Each dbEntry As DBDictionaryEntry In layoutDictionary

				Dim tlayout As Layout = ta.GetObject(dbEntry.Value, OpenMode.ForRead)

				' The Model layout is always skipped, whatever the filter.
				If tlayout.LayoutName.ToUpper = "MODEL" Then

				ElseIf Namefilter = "*" OrElse tlayout.LayoutName.ToUpper = Namefilter.ToUpper Then

					' Makes the layout current before it is measured and exported.
					layoutmgr.CurrentLayout = tlayout.LayoutName

					Dim spaceb As BlockTableRecord = ta.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForWrite, False)

					Dim EXT As Extents3d = GetLayoutExtents(tlayout, ta)
					' Temporary names depend only on the layout name, so each matching layout
					' reuses and replaces them.
					Dim DWFTmpfilename As String = Path.Combine(Path.GetTempPath(), tlayout.LayoutName & ".dwf")
					Dim PDFTmpfilename As String = Path.Combine(Path.GetTempPath(), tlayout.LayoutName & ".pdf")
					' The tab index is reduced by one and padded to three digits. For drawing
					' "plan.dwg", a layout "A1" with TabOrder 3 gives "plan_002_A1".
					Dim tFilName As String = Path.GetFileNameWithoutExtension(doc.Name) & "_" & (tlayout.TabOrder - 1).ToString("000") & "_" & tlayout.LayoutName
					Dim tFilNameDWF As String = tFilName & ".dwf"
					Dim tFilNamePDF As String = tFilName & ".pdf"
					tFilNameDWF = Path.Combine(finalpath, tFilNameDWF)
					tFilNamePDF = Path.Combine(finalpath, tFilNamePDF)

					If WriteDWF Then

						Dim DwfParams = New mDwfExportParams With {
							.Database = doc.Database,
							.FileName = DWFTmpfilename,
							.ColorMapOptimize = False,
							.Format = DwfFormat.Binary_R2010,
							.Version = DwfVersion.AutoCAD2010
						}

						' A single page entry restricts the DWF to this layout.
						Dim tPD As New DWFPageData
						tPD.Layout = tlayout.LayoutName
						Dim tPDC As New DwfPageDataCollection
						tPDC.Add(tPD)
						DwfParams.PageData = tPDC
						Teigha.Export_Import.Export_Import.ExportDwf(DwfParams)

						' The export goes to the temp file first, which is then moved over any
						' existing final file.
						If File.Exists(tFilNameDWF) Then System.IO.File.Delete(tFilNameDWF)
						File.Move(DWFTmpfilename, tFilNameDWF)

					End If

					If writePDF Then

						' The PDF parameters name no layout, so the layout is made active through
						' the COM document before the export.
						Dim ad As BricscadApp.AcadDocument = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(doc, False)
						Dim Layout As BricscadDb.AcadLayout = CType(tlayout.AcadObject, BricscadDb.AcadLayout)
						ad.ActiveLayout = Layout
						' The final PDF was deleted earlier, so this normally creates an empty
						' temp file for FileStreamBuf to open.
						If Not System.IO.File.Exists(tFilNamePDF) Then
							File.Create(PDFTmpfilename).Close()
						End If

						Dim fileStreamBuf As New FileStreamBuf(PDFTmpfilename, False, FileShareMode.SharedRead)
						Using pdfExportParams As New mPDFExportParams()
							pdfExportParams.Archived = PDF_A_mode.NonePDF_A
							pdfExportParams.GradientHatchesExportType = ExportHatchesType.Image
							pdfExportParams.OtherHatchesExportType = ExportHatchesType.Image
							pdfExportParams.SolidHatchesExportType = ExportHatchesType.Image
							pdfExportParams.Database = doc.Database
							pdfExportParams.CropImages = True
							pdfExportParams.hatchDPI = 144
							pdfExportParams.Versions = PDFExportVersions.Pdf_15_Version
							pdfExportParams.OutputStream = fileStreamBuf
							pdfExportParams.Flags = (PDFExportFlags.PlotPdfToFile Or PDFExportFlags.PlotWithLineweights Or PDFExportFlags.PlotByLineweight Or PDFExportFlags.EnableHidePlot)

							Teigha.Export_Import.Export_Import.ExportPDF(pdfExportParams)
						End Using
						' The stream is released here so the temp file can be reopened for read
						' and write below.
						fileStreamBuf.Dispose()

						If CutPDF Then

							' Extents are read as millimetres and turned into PDF points (72 per
							' inch, 25.4 mm per inch), rounded, plus 2. For example, 420 mm gives
							' 1190.55, which rounds to 1191, so boxWidth = 1193. Only MaxPoint is used,
							' so the box is measured from the origin.
							Dim boxWidth As Integer = CInt(CDbl((EXT.MaxPoint.X / 25.4 * 72).ToString("0")) + 2)
							Dim boxHeight As Integer = CInt(CDbl((EXT.MaxPoint.Y / 25.4 * 72).ToString("0")) + 2)

							' The new box runs from -10,-10 to width+20 and height+10. With boxWidth =
							' 1193 and boxHeight = 845, this gives "/MediaBox [-10 -10 1213 855]".
							Dim tbb As String = "/MediaBox [-10 -10 " & boxWidth + 20 & " " & boxHeight + 10 & "]"
							Dim data() As Byte = Encoding.ASCII.GetBytes(tbb)

							Dim tmbfirst As Integer = 0
							Dim tmblast As Integer = 0

							Using fs As New FileStream(PDFTmpfilename, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite)

								Dim inBuffer(8) As Byte
								Dim tread As String

								' Reads a 9-byte window at each offset, matching the length of
								' "/mediabox". It records the first match, then stops at the first
								' window beginning with "]". A match at offset 0 is not accepted.
								For tpos As Long = 0 To fs.Length - 1
									fs.Position = tpos
									fs.Read(inBuffer, 0, inBuffer.Length)
									tread = System.Text.Encoding.ASCII.GetString(inBuffer)
									If tread.ToLower = "/mediabox" Then
										tmbfirst = tpos
									ElseIf tmbfirst > 0 AndAlso tread.StartsWith("]") Then
										tmblast = tpos
										Exit For
									End If
								Next

								' Writes the bytes before "/MediaBox", then the new box, then
								' everything after the closing "]", whose cross-reference offsets
								' and startxref move by the change in the box's length. CreateNew
								' throws if the target exists, which the earlier deletion of the
								' drawing's files prevents.
								Using fs1 As New FileStream(tFilNamePDF, System.IO.FileMode.CreateNew, System.IO.FileAccess.ReadWrite)
									fs.Position = 0
									Dim tout(tmbfirst - 1) As Byte
									fs.Read(tout, 0, tout.Length)
									fs1.Write(tout, 0, tout.Length)
									fs1.Write(data, 0, data.Length)
									fs.Position = tmblast + 1
									Dim tanz As Integer = fs.Length - fs.Position
									Dim tout1(tanz - 1) As Byte
									fs.Read(tout1, 0, tanz)
									' The change in length between the new box and the replaced
									' span, which includes the "]". A 30-byte span replaced by 33
									' bytes gives tshift = 3.
									Dim tshift As Integer = data.Length - (tmblast + 1 - tmbfirst)
									' Code page 28591 is ISO-8859-1, which maps every byte to one
									' character. Binary stream data therefore survives the round
									' trip through a string unchanged.
									Dim ttail As String = Encoding.GetEncoding(28591).GetString(tout1)
									' Cross-reference entries have the form "0000001234 00000 n".
									' Only offsets past the box start move, so a 1234 with tshift
									' 3 becomes "0000001237". Offsets before the box stay as they
									' are.
									ttail = RegularExpressions.Regex.Replace(ttail, "(\d{10})( \d{5} n)", Function(m) (CLng(m.Groups(1).Value) + If(CLng(m.Groups(1).Value) > tmbfirst, tshift, 0)).ToString("0000000000") & m.Groups(2).Value)
									' The cross-reference table lies after the box, so startxref
									' always moves by tshift.
									ttail = RegularExpressions.Regex.Replace(ttail, "(startxref\s+)(\d+)", Function(m) m.Groups(1).Value & (CLng(m.Groups(2).Value) + tshift).ToString())
									tout1 = Encoding.GetEncoding(28591).GetBytes(ttail)
									fs1.Write(tout1, 0, tout1.Length)
									fs1.Flush()
								End Using


							End Using


						Else

							' File.Copy does not overwrite here; it relies on the deletion of the
							' drawing's files earlier.
							System.IO.File.Copy(PDFTmpfilename, tFilNamePDF)

						End If


					End If


				End If
			Next

		Catch ex As Teigha.Runtime.Exception
			' Only Teigha exceptions are caught. Others pass through the Finally block to the
			' caller. The transaction is never committed, so disposing it rolls back anything
			' opened for write.
			If ta IsNot Nothing Then ta.Dispose()
			dl.Dispose()
			MsgBox("Es ist folgender Fehler aufgetreten:" & vbNewLine & ex.ToString())
		Finally
			If ta IsNot Nothing Then ta.Dispose()
			If dl IsNot Nothing Then dl.Dispose()
		End Try

	End Sub


	''' <summary>
	''' Draws a white four-vertex polyline along the layout limits on layer "XXTMPXX", which is kept
	''' thawed and plottable. Because the polyline is new in the transaction, GetLayoutExtents
	''' ignores it. With no layout, the polyline is never added to the database, and its id is
	''' returned unset.
	''' </summary>
	Private Function drawTempBox(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal doc As Document, ByRef space As BlockTableRecord, ByVal Layout As Layout) As ObjectId
		Dim pln As New Polyline()
		If Layout IsNot Nothing Then
			Dim mx As Point2d = Layout.Limits.MaxPoint
			Dim mn As Point2d = Layout.Limits.MinPoint
			pln.Color = Teigha.Colors.Color.FromRgb(255, 255, 255)
			pln.AddVertexAt(pln.NumberOfVertices, mn, 0, 0, 0)
			pln.AddVertexAt(pln.NumberOfVertices, New Point2d(mx.X, mn.Y), 0, 0, 0)
			pln.AddVertexAt(pln.NumberOfVertices, mx, 0, 0, 0)
			pln.AddVertexAt(pln.NumberOfVertices, New Point2d(mn.X, mx.Y), 0, 0, 0)
			Dim tLayerID As ObjectId = Nothing
			tLayerID = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(ta, doc.Database, "XXTMPXX", 7, -1, 0, "", True, True, 0)
			Dim cLayer As LayerTableRecord = ta.GetObject(tLayerID, OpenMode.ForWrite)
			cLayer.IsFrozen = False
			cLayer.IsPlottable = True
			pln.LayerId = tLayerID
			space.AppendEntity(pln)
			ta.AddNewlyCreatedDBObject(pln, True)
		End If
		Return pln.ObjectId
	End Function

	''' <summary>
	''' Erases the box only when its id is valid and not yet erased. An unset id from drawTempBox is
	''' therefore passed over.
	''' </summary>
	Private Sub removeTempBox(ByRef ta As Teigha.DatabaseServices.Transaction, ByVal BoxID As ObjectId)
		If BoxID.IsErased = False AndAlso BoxID.IsValid = True Then
			Dim o As DBObject = ta.GetObject(BoxID, OpenMode.ForWrite)
			If o IsNot Nothing Then
				If o.IsErased = False Then o.Erase()
				o = Nothing
			End If
		End If
	End Sub

End Class
