' Computes contour lines on triangle faces and joins them, checks contour intervals, draws a
' colour legend block, and refreshes or removes face colours, faces and contours, with helper
' types for grid points, edges and sub-faces. calculateContours slices one face at every
' minor-interval height and returns one polyline per height it touches. connectContours groups
' polylines by height and joins each group in parallel into closed polylines. The colour code
' reads class-level settings (pGridColMin, pGridColMax, colorTriangleDefault) and validity flags
' (IsValid_Colors, IsValid_Triangle). updateDgm_Color rebuilds triangles before colouring them.
Imports System.Collections.Concurrent

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Imports System.Drawing

Partial Public Class TORTERIODgmRaster


#Region "Contours"

    ''' <summary>
    ''' Slices one face with horizontal planes spaced by pContourDistMinor. It returns one polyline
    ''' per plane that meets the face, lifted to that plane's height. Faces with no readable vertex,
    ''' or with all vertices at one height, give an empty collection.
    ''' </summary>
    Private Function calculateContours(Face As Face) As DBObjectCollection
        Dim contourLines As New DBObjectCollection

        Dim doContour As Boolean = True
        Dim maxZ As Double = Double.MinValue
        Dim minZ As Double = Double.MaxValue
        Dim dictPnt As New Point3dCollection
        Dim pnt As Point3d
        ' Reads up to four vertices. A vertex that throws is skipped, so the face keeps whatever
        ' points could be read.
        For i = 0 To 3
            Try
                pnt = Face.GetVertexAt(CShort(i))
                ' A vertex is added only if no equal point is stored yet, so a triangle stored as
                ' a four-vertex face yields three points. Stored points are rounded to four
                ' decimals.
                If Not dictPnt.Contains(pnt) Then dictPnt.Add(New Point3d(Math.Round(pnt.X, 4), Math.Round(pnt.Y, 4), Math.Round(pnt.Z, 4)))
            Catch ex As Exception

            End Try
        Next
        Dim pntID As Point3d
        ' Extremes are rounded to eight decimals, so the flat-face test below ignores tiny binary
        ' differences.
        For Each pntID In dictPnt
            If pntID.Z > maxZ Then
                maxZ = Math.Round(pntID.Z, 8)
            End If
            If pntID.Z < minZ Then
                minZ = Math.Round(pntID.Z, 8)
            End If
        Next

        ' Both sentinels are still in place only when no vertex was read. In that case there is
        ' nothing to slice.
        If maxZ = Double.MinValue OrElse minZ = Double.MaxValue Then
            doContour = False
        End If

        ' A horizontal face lies wholly on one height and gets no contour.
        If minZ = maxZ Then
            doContour = False
        End If
        If doContour = True Then
            ' The first level is one interval below the floor multiple of minZ. For minZ 12.3 and
            ' interval 0.5, Floor(24.6) = 24, minus 1 gives 23, so the first level is 11.5. Levels
            ' below minZ meet no edge and add nothing.
            Dim contourDist As Double = Math.Round((Math.Floor(minZ / pContourDistMinor) - 1) * pContourDistMinor, 8)
            Dim dictFacePnts As DBObjectCollection = New DBObjectCollection
            ' Builds a closed ring of edges from consecutive stored points, with the last point
            ' joined back to the first.
            For i As Integer = 0 To dictPnt.Count - 1
                If i = dictPnt.Count - 1 Then
                    dictFacePnts.Add(New Teigha.DatabaseServices.Line(dictPnt.Item(i), dictPnt.Item(0)))
                Else
                    dictFacePnts.Add(New Teigha.DatabaseServices.Line(dictPnt.Item(i), dictPnt.Item(i + 1)))
                End If

            Next
            ' The loop runs while the level is below maxZ, so a level exactly at the face's top is
            ' never sliced.
            While contourDist < maxZ
                Dim contLine As New Polyline()
                ' With the plane's normal along Z, Convert2d keeps X and Y, and the polyline is
                ' built flat. The displacement further down then lifts it to the level's height.
                Dim plane As New Plane(New Point3d(0, 0, contourDist), Vector3d.ZAxis)
                Dim num As Integer = 0
                ' skipEnd lets only the first vertex that sits exactly on the level be added. Two
                ' edges share each vertex, so without it the same point would be added twice.
                Dim skipEnd As Boolean = False
                For Each line As Teigha.DatabaseServices.Line In dictFacePnts
                    Dim pnt1IsHigher As Boolean = False
                    Dim pnt1 As Point3d = line.StartPoint
                    Dim pnt2 As Point3d = line.EndPoint
                    Dim zVal1 As Double = Math.Round(pnt1.Z, 8)
                    Dim zVal2 As Double = Math.Round(pnt2.Z, 8)
                    Dim zValMax As Double = Double.MinValue
                    Dim zValMin As Double = Double.MaxValue
                    ' Both extremes start from the end point. pnt1IsHigher marks that the start point
                    ' is the higher end, which the interpolation below relies on.
                    zValMax = zVal2
                    zValMin = zVal2

                    'Wert des zVal1 wert größer zValMax
                    If zVal1 > zValMax Then
                        zValMax = zVal1
                        pnt1IsHigher = True
                    End If

                    'Wert des zVal1 wert kleiner zValMin
                    If zVal1 < zValMin Then
                        zValMin = zVal1
                    End If
                    zValMax = Math.Round(zValMax, 8)
                    zValMin = Math.Round(zValMin, 8)
                    'liegt Contourwert des DGM, zwischen den z-Werten der Linie
                    If zValMax >= contourDist AndAlso contourDist >= zValMin Then
                        Dim stepWidth As Double = 1

                        'Beide Punkte liegen auf einer Höhe
                        If zValMax = zValMin Then
                            ' An edge lying flat at the level becomes the whole contour for this
                            ' level. The loop ends at once with num set to 2.
                            contLine = New Polyline
                            contLine.AddVertexAt(contLine.NumberOfVertices, pnt1.Convert2d(plane), 0, 0, 0)
                            contLine.AddVertexAt(contLine.NumberOfVertices, pnt2.Convert2d(plane), 0, 0, 0)
                            num = 2
                            Exit For
                        End If

                        'ein Punkt liegt genau auf eine Höhe vom contourDist
                        If zVal1 = contourDist Then
                            ' The edge only touches the level at its start point. No interpolation
                            ' is needed.
                            If skipEnd = False Then
                                contLine.AddVertexAt(contLine.NumberOfVertices, pnt1.Convert2d(plane), 0, 0, 0)
                                skipEnd = True
                            End If

                        ElseIf zVal2 = contourDist Then
                            If skipEnd = False Then
                                contLine.AddVertexAt(contLine.NumberOfVertices, pnt2.Convert2d(plane), 0, 0, 0)
                                skipEnd = True
                            End If

                        Else
                            'ein Punkt liegt über und der andere unter der Höhe vom contourDist, Linie anteilig ermitteln
                            stepWidth = (contourDist - zValMin) / (zValMax - zValMin)
                            ' stepWidth is first measured from the lower end. It is flipped when
                            ' the start point is the higher end, because the parameter runs from
                            ' the start. Start z 12, end z 10, level 11.5: (11.5-10)/2 = 0.75,
                            ' flipped to 0.25, which is 0.5 below the start.
                            If pnt1IsHigher = True Then
                                stepWidth = 1 - stepWidth
                            End If
                            ' For a Line the parameter range equals its length, so scaling the
                            ' range by stepWidth gives the crossing point along the edge.
                            contLine.AddVertexAt(contLine.NumberOfVertices, line.GetPointAtParameter((line.EndParam - line.StartParam) * stepWidth).Convert2d(plane), 0, 0, 0)
                        End If
                        ' num counts edges that touched the level. A level that reaches the face
                        ' only at one vertex still has num 1 and adds a one-vertex polyline.
                        ' connectContours later drops such polylines, since their start equals
                        ' their end.
                        num += 1

                    End If
                    ' A face edge ring crosses a plane at two points at most, so collecting stops
                    ' once the segment has both ends.
                    If Not contLine Is Nothing AndAlso contLine.NumberOfVertices = 2 Then
                        Exit For
                    End If

                Next
                Try
                    If num > 0 Then
                        ' Moves the flat polyline up to the level's height. The try block reports
                        ' a failure for this level only, and the loop goes on to the next level.
                        contLine.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, contourDist)))

                        contourLines.Add(contLine)
                    End If
                Catch ex As Exception
                    MessageAdd2("Error while calculating contours", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End Try
                ' Levels advance by adding the interval each time, so they stay multiples of it
                ' only up to floating-point drift.
                contourDist += pContourDistMinor
            End While

        End If
        Return contourLines

    End Function

    ''' <summary>
    ''' Groups the input polylines by their MyContourLine.ZLevel and joins each group in parallel.
    ''' Each height gives at most one polyline, because one MyContourLine is built per group and
    ''' added once, and only when it ends up valid and closed. Open chains are dropped.
    ''' </summary>
    Private Function connectContours(ByRef ContourLineColl As ConcurrentBag(Of Teigha.DatabaseServices.DBObject)) As DBObjectCollection
        Dim returnColl As New DBObjectCollection
        Dim resultColl As New ConcurrentBag(Of Teigha.DatabaseServices.DBObject)


        Dim dictZValueContour As New Dictionary(Of Double, List(Of MyContourLine))
        Dim pl As Polyline
        ' Items are read as Polyline, so any other object in the bag throws and is skipped by the
        ' catch. Polylines whose start equals their end are left out, which removes single-point
        ' segments.
        For Each pl In ContourLineColl
            Try
                If Not pl.StartPoint.IsEqualTo(pl.EndPoint) Then
                    Dim contLine As New MyContourLine(pl)
                    If Not dictZValueContour.ContainsKey(contLine.ZLevel) Then
                        dictZValueContour.Add(contLine.ZLevel, New List(Of MyContourLine))
                    End If
                    dictZValueContour(contLine.ZLevel).Add(contLine)
                End If
            Catch ex As Exception
                Debug.Print("")
            End Try
        Next

        Dim parallelOptions As New ParallelOptions()
        ' Leaves two cores free on machines with more than three cores, and uses at least one
        ' thread.
        parallelOptions.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 2)

        ' Each height is handled by its own body with its own working lists. Only resultColl is
        ' shared, which is why it is a ConcurrentBag.
        Parallel.ForEach(dictZValueContour, parallelOptions, Sub(kvp As KeyValuePair(Of Double, List(Of MyContourLine)))
                                                                 Dim addContours As New List(Of MyContourLine)
                                                                 Dim newContourLine As New MyContourLine

                                                                 newContourLine.addMyContourLines(kvp.Value, addContours, newContourLine)
                                                                 ' addMyContourLines is called repeatedly on the same
                                                                 ' group until the line reports closed or invalid.
                                                                 ' The loop ends only through those two flags.
                                                                 While newContourLine.IsClosed = False AndAlso newContourLine.IsValid = True
                                                                     addContours.Clear()
                                                                     newContourLine.addMyContourLines(kvp.Value, addContours, newContourLine)
                                                                 End While
                                                                 If newContourLine.IsValid AndAlso newContourLine.IsClosed Then
                                                                     resultColl.Add(newContourLine.newContourPolyline)
                                                                 End If
                                                             End Sub)

        ' Copies the thread-safe bag into the collection type the caller uses. The order follows
        ' the bag's enumeration, not the heights.
        For Each dbObj As Teigha.DatabaseServices.DBObject In resultColl
            returnColl.Add(dbObj)
        Next

        Return returnColl
    End Function

    Private Function contIntervalValid(MjrInterval As Double, MnrInterval As Double) As Boolean

        ' Both intervals are scaled by a million and rounded to whole numbers before the
        ' remainder test, so 2.05 and 0.41 compare without binary noise. Major 2.5 with minor 0.5
        ' gives 2500000 Mod 500000 = 0, which is valid. Major 1 with minor 0.3 leaves 100000,
        ' which is invalid. A minor interval of zero makes the Mod NaN, so the result is False.
        Return (Math.Round(MjrInterval * 1000000) Mod Math.Round(MnrInterval * 1000000) = 0)
    End Function
#End Region

#Region " Farbkodierung "

    ''' <summary>
    ''' Asks for an insertion point and fills a block named BlockName, or TORTERIO_Legende, with ten
    ''' colour boxes and three attribute definitions. It then inserts a reference to that block in
    ''' model space. It returns False if the point prompt is cancelled or anything throws. In both
    ''' cases the transaction is not committed.
    ''' </summary>
    Public Function addColorKey(ByRef AcadDoc As Document, Optional BlockName As String = "", Optional BlockInsLayer As String = "") As Boolean
        Dim returnValue As Boolean = True
        'array that holds my values
        Dim legendNameDefault As String = "TORTERIO_Legende"
        If Not String.IsNullOrWhiteSpace(BlockName) Then
            legendNameDefault = BlockName
        End If
        Dim legendInsertLayerName As String = "TORTERIO_Legende"
        If Not String.IsNullOrWhiteSpace(BlockInsLayer) Then
            legendInsertLayerName = BlockInsLayer
        End If

        ' Layout units: each box is lengthStep wide and heightStep tall, and cntSteps boxes are
        ' stacked from y = 0 upward.
        Dim lengthTotal As Double = 20
        Dim lengthStep As Double = 10
        Dim heightStep As Double = 1
        Dim cntSteps As Integer = 10
        Dim strMin As String = "min. Depthtotal"
        Dim strMax As String = "max. DepthTotal"
        Dim strLegende As String = "Legende:"
        Dim success As Boolean = True

        Dim AcadDb As Database = AcadDoc.Database
        Dim AcadEd As Editor = AcadDoc.Editor
        Dim docLock As DocumentLock = Nothing
        Dim AcadTr As Transaction = Nothing
        ' The document lock and the transaction are both released in Finally. A transaction
        ' disposed without Commit is rolled back, which undoes the erased and added entities on
        ' failure.
        Try
            'lock document
            docLock = AcadDoc.LockDocument
            'start Transaction
            AcadTr = AcadDoc.Database.TransactionManager.StartTransaction
            'Öffnen der BlockTable
            Dim AcadBt As BlockTable = AcadTr.GetObject(AcadDb.BlockTableId, OpenMode.ForWrite)
            'Lesen des Modelspace
            Dim acadMs As BlockTableRecord = getModelSpace(AcadTr, AcadDb, OpenMode.ForWrite)
            ' Grid points supply the height range. Cells that are Nothing, or not marked inside,
            ' are ignored below.
            Dim myDgmArray(,) As myArrayPnt = readDgmGrid(AcadTr, AcadDb)

            'Prompt
            Dim PntMsg As String = "Einfügepunkt wählen: "
            'Insert Point for Block
            Dim LegendInsLocation As New Point3d
            'Get Insert Point for Entities
            If getPoint(AcadEd, PntMsg, LegendInsLocation) = True Then

                'empty Block if exists
                If AcadBt.Has(legendNameDefault) = True Then
                    ' The old definition keeps its name and is emptied, and is filled again below,
                    ' so legends that earlier calls inserted keep their definition and show the new
                    ' one.
                    Dim btrRemove As BlockTableRecord = AcadTr.GetObject(AcadBt.Item(legendNameDefault), OpenMode.ForWrite)
                    ' Every entity of the existing definition is erased, including attribute
                    ' definitions. The boxes and attributes are then appended again to the same
                    ' record.
                    For Each entRemove As ObjectId In btrRemove
                        AcadTr.GetObject(entRemove, OpenMode.ForWrite).Erase()
                    Next


                End If

                ' Extremes come only from grid points inside the model, and the colours that
                ' getColor gives the lowest and highest point over that range become the legend's
                ' end colours. getColor runs from its ColMax at ZMin to its ColMin at ZMax, so the
                ' model's min colour goes in as ColMax, as the faces have it. If no point is
                ' inside, both colours keep their default value.
                Dim zMin As Double = Double.MaxValue
                Dim zMax As Double = Double.MinValue
                Dim colorMinZ As System.Drawing.Color
                Dim colorMaxZ As System.Drawing.Color
                Dim pntMinZ As myArrayPnt = Nothing
                Dim pntMaxZ As myArrayPnt = Nothing
                For Each row As myArrayPnt In myDgmArray
                    If Not row Is Nothing Then
                        If row.IsInside Then
                            If row.Pnt.Z < zMin Then
                                zMin = row.Pnt.Z
                                pntMinZ = row
                            End If
                            If row.Pnt.Z > zMax Then
                                zMax = row.Pnt.Z
                                pntMaxZ = row
                            End If
                        End If
                    End If
                Next
                If Not pntMinZ Is Nothing Then
                    pntMinZ.getColor(zMin, zMax, pGridColMax, pGridColMin)
                    pntMaxZ.getColor(zMin, zMax, pGridColMax, pGridColMin)
                    colorMinZ = pntMinZ.Color
                    colorMaxZ = pntMaxZ.Color
                End If

                'Create Block for insert
                Dim btrLegende As New BlockTableRecord
                'block definition name
                btrLegende.Name = legendNameDefault
                'register block definition, or take the emptied one of an earlier call
                Dim Legende_ID As ObjectId
                ' On a second call the emptied record is reused, and the new BlockTableRecord
                ' created just above is left unused.
                If AcadBt.Has(legendNameDefault) = True Then
                    Legende_ID = AcadBt.Item(legendNameDefault)
                    btrLegende = AcadTr.GetObject(Legende_ID, OpenMode.ForWrite)
                Else
                    Legende_ID = AcadBt.Add(btrLegende)
                    AcadTr.AddNewlyCreatedDBObject(btrLegende, True)
                End If

                ' The title sits at y = 10 × 1.1 = 11, above the top box, which ends at 10. The
                ' min label sits at x = 11, y = 9, beside the top box, and the max label at x =
                ' 11, y = 0, beside the bottom box.
                Dim attDefPosLegende As New Point3d(0, heightStep * cntSteps * (1.1), 0)
                Dim attDefPosMin As New Point3d(lengthStep * (1.1), heightStep * (cntSteps - 1), 0)
                Dim attDefPosMax As New Point3d(lengthStep * (1.1), 0, 0)

                Dim attDefNameMin As String = "Min_Depth"
                Dim attDefMin As New Teigha.DatabaseServices.AttributeDefinition
                attDefMin.Tag = attDefNameMin
                attDefMin.TextString = strMin
                attDefMin.Height = heightStep
                attDefMin.Position = attDefPosMin

                Dim attDefNameMax As String = "Max_Depth"
                Dim attDefMax As New Teigha.DatabaseServices.AttributeDefinition()
                attDefMax.Tag = attDefNameMax
                attDefMax.TextString = strMax
                attDefMax.Height = heightStep
                attDefMax.Position = attDefPosMax


                Dim attDefNameLegende As String = "Legende"
                Dim attDefLegende As New Teigha.DatabaseServices.AttributeDefinition()
                attDefLegende.Tag = attDefNameLegende
                attDefLegende.TextString = strLegende
                attDefLegende.Height = heightStep
                attDefLegende.Position = attDefPosLegende

                Dim idLayerLegendeAttrib As ObjectId = createLayer(AcadTr, AcadDb, legendInsertLayerName & "_Attribute")
                ' Falls back to the current layer when createLayer returns an invalid id. The line
                ' and hatch layers below are used without this check.
                If idLayerLegendeAttrib.IsValid = False Then
                    idLayerLegendeAttrib = AcadDb.Clayer
                End If

                'insert Attribute into Block Definition
                attDefLegende.LayerId = idLayerLegendeAttrib
                attDefMin.LayerId = idLayerLegendeAttrib
                attDefMax.LayerId = idLayerLegendeAttrib
                btrLegende.AppendEntity(attDefMin)
                AcadTr.AddNewlyCreatedDBObject(attDefMin, True)
                btrLegende.AppendEntity(attDefMax)
                AcadTr.AddNewlyCreatedDBObject(attDefMax, True)
                btrLegende.AppendEntity(attDefLegende)
                AcadTr.AddNewlyCreatedDBObject(attDefLegende, True)


                ' Box i spans heights i to i+1 times heightStep, so i = 0 is the bottom box.
                For i As Integer = 0 To cntSteps - 1
                    Dim polyLegende As New Teigha.DatabaseServices.Polyline
                    polyLegende.AddVertexAt(0, New Point2d(0, (i + 1) * heightStep), 0, 0, 0)
                    polyLegende.AddVertexAt(1, New Point2d(lengthStep, (i + 1) * heightStep), 0, 0, 0)
                    polyLegende.AddVertexAt(2, New Point2d(lengthStep, i * heightStep), 0, 0, 0)
                    polyLegende.AddVertexAt(3, New Point2d(0, i * heightStep), 0, 0, 0)
                    polyLegende.Closed = True

                    'add line to block definition
                    Dim idLayerLegendeLines As ObjectId = createLayer(AcadTr, AcadDb, legendInsertLayerName & "_Lines")
                    ' Each box is appended to the block first, because the hatch loop needs the
                    ' polyline's ObjectId.
                    polyLegende.LayerId = idLayerLegendeLines
                    Dim Legende_Line As ObjectId = btrLegende.AppendEntity(polyLegende)
                    AcadTr.AddNewlyCreatedDBObject(polyLegende, True)

                    'define object collection for boundary of hatch
                    Dim colLoop As New ObjectIdCollection
                    colLoop.Add(Legende_Line)

                    ' Differences run from the max-height colour to the min-height colour, so the
                    ' colours run from colorMaxZ at the bottom box to colorMinZ at the top box.
                    Dim colorDifferentR As Double = Val(colorMinZ.R) - Val(colorMaxZ.R)
                    Dim colorDifferentG As Double = Val(colorMinZ.G) - Val(colorMaxZ.G)
                    Dim colorDifferentB As Double = Val(colorMinZ.B) - Val(colorMaxZ.B)

                    ' hatch color 
                    Dim newColorHatch As New Teigha.Colors.Color()
                    Dim newLegendRed As Byte
                    Dim newLegendGreen As Byte
                    Dim newLegendBlue As Byte
                    Try

                        ' The colour moves from colorMaxZ toward colorMinZ in cntSteps-1 equal
                        ' steps. If red goes from 0 to 255, each step is 255 / 9 ≈ 28.33, so box 3
                        ' gets Round(85) = 85 and box 9 gets 255.
                        newLegendRed = Convert.ToByte(Math.Round(colorMaxZ.R + i * (colorDifferentR / (cntSteps - 1)), 0))
                        newLegendGreen = Convert.ToByte(Math.Round(colorMaxZ.G + i * (colorDifferentG / (cntSteps - 1)), 0))
                        newLegendBlue = Convert.ToByte(Math.Round(colorMaxZ.B + i * (colorDifferentB / (cntSteps - 1)), 0))
                        newColorHatch = Teigha.Colors.Color.FromRgb(newLegendRed, newLegendGreen, newLegendBlue)
                    Catch ex As Exception
                        ' A conversion that throws gives the box the default triangle colour, and
                        ' the legend carries on.
                        newColorHatch = colorTriangleDefault
                    End Try

                    'create hatch
                    Dim dbHatch As New Hatch()
                    Dim idLayerLegendeHatch As ObjectId = createLayer(AcadTr, AcadDb, legendInsertLayerName & "_Hatch")
                    dbHatch.LayerId = idLayerLegendeHatch
                    Dim Legende_Hatch As ObjectId = btrLegende.AppendEntity(dbHatch)
                    AcadTr.AddNewlyCreatedDBObject(dbHatch, True)
                    ' SetDatabaseDefaults, the pattern and the boundary are applied after the
                    ' hatch joins the block's database, which is needed for the associative loop
                    ' below.
                    dbHatch.SetDatabaseDefaults()
                    dbHatch.SetHatchPattern(HatchPatternType.PreDefined, "SOLID")
                    dbHatch.Color = newColorHatch
                    dbHatch.Associative = True
                    ' The loop refers to the box polyline by id, so the associative hatch follows
                    ' that polyline.
                    dbHatch.AppendLoop(HatchLoopTypes.Default, colLoop)
                    dbHatch.EvaluateHatch(True)
                Next

                'insert block reference
                Dim idLayerLegendeRef As ObjectId = createLayer(AcadTr, AcadDb, legendInsertLayerName)
                ' The reference layer gets the same current-layer fallback as the attribute layer.
                If idLayerLegendeRef.IsValid = False Then
                    idLayerLegendeRef = AcadDb.Clayer
                End If
                ' The reference uses the picked point with no rotation and a scale of one, so one
                ' legend unit equals one drawing unit.
                Dim Legende_Ref As New BlockReference(LegendInsLocation, Legende_ID)
                Legende_Ref.LayerId = idLayerLegendeRef
                acadMs.AppendEntity(Legende_Ref)
                AcadTr.AddNewlyCreatedDBObject(Legende_Ref, True)
                ' The reference gets an attribute for each of the three definitions, so the title
                ' and the min/max labels show on the legend.
                For Each attDefRef As AttributeDefinition In {attDefMin, attDefMax, attDefLegende}
                    Dim attRef As New AttributeReference
                    attRef.SetAttributeFromBlock(attDefRef, Legende_Ref.BlockTransform)
                    Legende_Ref.AttributeCollection.AppendAttribute(attRef)
                    AcadTr.AddNewlyCreatedDBObject(attRef, True)
                Next

            Else
                ' A cancelled or failed point prompt skips the commit, so the erased old
                ' definition is restored when the transaction is disposed.
                success = False
                returnValue = False
            End If

            'commit transaction
            If success = True Then
                AcadTr.Commit()
            End If

        Catch ex As Exception
            MessageAdd2("Funktion fehlgeschlagen", ex)
            success = False
            returnValue = False

        Finally
            'Dispose of the transaction
            If AcadTr IsNot Nothing Then
                ' Disposing here ends the transaction whether or not it was committed. The lock is
                ' released only after that.
                AcadTr.Dispose()
                AcadTr = Nothing
            End If
            'dispose documentlock
            If docLock IsNot Nothing Then
                docLock.Dispose()
                docLock = Nothing
            End If
        End Try

        Return returnValue


    End Function
#End Region

#Region "Loeschen"
    ''' <summary>
    ''' Does work only while triangles are shown and a document is active. It rebuilds triangles
    ''' when IsValid_Triangle is False, then colours the faces or clears them, depending on
    ''' pShowColors.
    ''' </summary>
    Private Function updateDgm_Color(ByRef TrAct As Transaction) As Boolean
        Dim success As Boolean = True
        If pShowTriang = True Then
            Dim acadDoc As Document = getAcadDoc()
            If Not acadDoc Is Nothing Then
                If Not IsValid_Triangle Then
                    success = updateDgm_Triangle(TrAct)
                End If
                If success Then
                    If pShowColors = True Then
                        If Not IsValid_Colors Then
                            IsValid_Colors = colorDGM(TrAct, acadDoc.Database)
                        End If
                    Else
                        clearColors(TrAct)
                        IsValid_Colors = False
                    End If
                End If
            End If
        End If
        ' Returns the colour flag, not success. If triangles are hidden or no document is active,
        ' the flag is returned unchanged.
        Return IsValid_Colors
    End Function


    ''' <summary>
    ''' Two passes: the first finds the range of face mid-heights and the second colours each face
    ''' within that range. It returns True in every case, and an empty face collection leaves
    ''' everything unchanged.
    ''' </summary>
    Private Function colorDGM(ByRef TrAct As Transaction, ByRef DB As Database) As Boolean
        Dim success As Boolean = True

        Dim dictFaces As DBObjectCollection = readDgmFaces(TrAct, DB)
        Dim zMaxAll As Double = Double.MinValue
        Dim zMinAll As Double = Double.MaxValue
        Dim zMiddle As Double
        For Each face As Face In dictFaces
            ' A face's height is the middle of its bounding box in Z. A face from 10 to 14 counts
            ' as 12.
            zMiddle = (face.GeometricExtents.MaxPoint.Z + face.GeometricExtents.MinPoint.Z) / 2
            If zMiddle > zMaxAll Then
                zMaxAll = zMiddle
            End If
            If zMiddle < zMinAll Then
                zMinAll = zMiddle
            End If
        Next

        ' The second pass uses the finished range, so the lowest face gets scale 0 and the highest
        ' gets scale 1 in assignColor.
        For Each face As Face In dictFaces
            zMiddle = (face.GeometricExtents.MaxPoint.Z + face.GeometricExtents.MinPoint.Z) / 2
            face.Color = assignColor(zMiddle, zMaxAll, zMinAll)
        Next

        Return success
    End Function

    ''' <summary>
    ''' Blends linearly from pGridColMin at ZMin to pGridColMax at ZMax. A range that collapses to
    ''' one height gives pGridColMax. Values outside the range, or any conversion error, give
    ''' colorTriangleDefault.
    ''' </summary>
    Private Function assignColor(ZValue As Double, ZMax As Double, ZMin As Double) As Teigha.Colors.Color
        Dim returnColor As New Teigha.Colors.Color
        Try

            ' Comparing rounded ends avoids a division by a near-zero range below.
            If Math.Round(ZMin, 8) = Math.Round(ZMax, 8) Then
                returnColor = Teigha.Colors.Color.FromRgb(pGridColMax.R, pGridColMax.G, pGridColMax.B)
                Exit Try
            End If

            Dim colorDifferentR As Double = Val(pGridColMin.R) - Val(pGridColMax.R)
            Dim colorDifferentG As Double = Val(pGridColMin.G) - Val(pGridColMax.G)
            Dim colorDifferentB As Double = Val(pGridColMin.B) - Val(pGridColMax.B)

            'ergibt einen Wert zwischen 0 und 1
            Dim scale As Double = (ZValue - ZMin) / (ZMax - ZMin)

            ' With red going from 0 at the min colour to 200 at the max colour, and ZMin 10, ZMax
            ' 20, ZValue 15: scale 0.5, difference -200, red = 0 - 0.5 × (-200) = 100.
            If scale >= 0 AndAlso scale <= 1 Then
                Dim newRED As Byte = Convert.ToByte(Math.Round(pGridColMin.R - scale * colorDifferentR))
                Dim newGreen As Byte = Convert.ToByte(Math.Round(pGridColMin.G - scale * colorDifferentG))
                Dim newBlue As Byte = Convert.ToByte(Math.Round(pGridColMin.B - scale * colorDifferentB))
                returnColor = Teigha.Colors.Color.FromRgb(newRED, newGreen, newBlue)
            Else
                returnColor = colorTriangleDefault
            End If
        Catch ex As Exception
            ' A failed colour is also reported by message, with the height that caused it.
            returnColor = colorTriangleDefault
            MessageAdd2("Color could not be assigned, value: " & ZValue.ToString, Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
        End Try
        Return returnColor
    End Function

    ''' <summary>
    ''' Erases every face that readDgmFaces returns for the active document, within the caller's
    ''' transaction.
    ''' </summary>
    Private Sub clearFaces(ByRef TrAct As Transaction)
        Dim acadDoc As Document = getAcadDoc()
        Dim dictFaces As DBObjectCollection
        dictFaces = readDgmFaces(TrAct, acadDoc.Database)
        For Each dbObj As DBObject In dictFaces
            dbObj.Erase()
            dbObj.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Erases every contour that readDgmContours returns for the active document, within the
    ''' caller's transaction.
    ''' </summary>
    Private Sub clearContours(ByRef TrAct As Transaction)
        Dim acadDoc As Document = getAcadDoc()
        Dim dictContours As DBObjectCollection
        dictContours = readDgmContours(TrAct, acadDoc.Database)
        For Each dbObj As DBObject In dictContours
            dbObj.Erase()
            dbObj.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Keeps the faces and only resets their colour to colorTriangleDefault.
    ''' </summary>
    Private Sub clearColors(ByRef TrAct As Transaction)
        Dim db As Database = getAcadDoc().Database
        Dim dictFaces As DBObjectCollection = readDgmFaces(TrAct, db)
        For Each face As Face In dictFaces
            face.Color = colorTriangleDefault
        Next
    End Sub

#End Region

#Region "aktuller Coad"
    ''' <summary>
    ''' Returns the active document, or Nothing when there is none, when it has no database, or when
    ''' reading it throws.
    ''' </summary>
    Private Function getAcadDoc() As Document
        Dim acadDoc As Document = Nothing
        Try
            acadDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If Not acadDoc Is Nothing Then
                If acadDoc.Database Is Nothing Then
                    acadDoc = Nothing
                End If
            End If

        Catch ex As Exception
            acadDoc = Nothing
        End Try
        Return acadDoc
    End Function

#End Region

    ''' <summary>
    ''' Pairs a fixed point with an inside flag that the caller sets after construction. The flag
    ''' starts as False.
    ''' </summary>
    Private Class VPoint
        'private internal vars
        Private pPnt As Point3d
        Private pIsInside As Boolean = False

        'constructors
        Friend Sub New(Pnt As Point3d)
            'set property vars
            pPnt = Pnt
        End Sub

        'properties
        Friend ReadOnly Property Point3D As Point3d
            Get
                Return pPnt
            End Get
        End Property

        Friend Property isInside As Boolean
            Get
                Return pIsInside
            End Get
            Set(ByVal value As Boolean)
                pIsInside = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' One edge between two grid points. It records the IDs of its end points and the sub-faces
    ''' that share it, so a neighbouring sub-face can be found from either side.
    ''' </summary>
    Friend Class my3DEdge
        Private pID As Integer
        Private pFaces As Dictionary(Of Integer, my3DSubFace)
        Private pLine As Line
        Private pPnt1 As Point3d
        Private pPnt2 As Point3d

        Private pPnt1ID As Integer
        Private pPnt2ID As Integer

        Private pPnts As List(Of Integer)

        ''' <summary>
        ''' Shared by all edges, so each new edge gets the next number in creation order.
        ''' </summary>
        Private Shared pNextID As Integer = 0

        Public Sub New(Pnt1 As myArrayPnt, Pnt2 As myArrayPnt)
            pID = pNextID
            pNextID += 1
            pPnts = New List(Of Integer)

            pPnt1 = Pnt1.Pnt
            ' Point IDs are kept in the order the points were passed, first point then second.
            pPnts.Add(Pnt1.ID)
            pPnt2 = Pnt2.Pnt
            pPnts.Add(Pnt2.ID)

            pFaces = New Dictionary(Of Integer, my3DSubFace)
        End Sub

        ''' <summary>
        ''' Adding a sub-face whose ID is already stored does nothing, so each sub-face is held at
        ''' most once.
        ''' </summary>
        Friend Sub addFace(ByRef Face As my3DSubFace)
            If pFaces.ContainsKey(Face.ID) = False Then
                pFaces.Add(Face.ID, Face)
            End If
        End Sub

        ''' <summary>
        ''' Returns the first valid sub-face whose ID differs from the given one. It returns Nothing
        ''' when the edge has no such neighbour.
        ''' </summary>
        Friend Function getOpposite(SubFaceID As Integer) As my3DSubFace
            Dim oppositeSubFace As my3DSubFace = Nothing
            For Each kvp As KeyValuePair(Of Integer, my3DSubFace) In pFaces
                If kvp.Key <> SubFaceID AndAlso kvp.Value.isValid Then
                    'this is the other
                    oppositeSubFace = kvp.Value
                    Exit For
                End If
            Next

            Return oppositeSubFace
        End Function

        'Properties
        Public ReadOnly Property Points As List(Of Integer)
            Get
                Return pPnts
            End Get
        End Property

        Public ReadOnly Property ID As Integer
            Get
                Return pID

            End Get
        End Property

        ''' <summary>
        ''' The Line is built on first use and then cached. Both end points are set only in the
        ''' constructor, so the cached Line always matches them.
        ''' </summary>
        Public ReadOnly Property Line As Line
            Get
                If pLine Is Nothing Then
                    pLine = New Line(pPnt1, pPnt2)
                End If
                Return pLine
            End Get
        End Property

        Public ReadOnly Property SubFaces As Dictionary(Of Integer, my3DSubFace)
            Get
                Return pFaces
            End Get
        End Property

        Public ReadOnly Property Pnt1 As Point3d
            Get
                Return pPnt1
            End Get
        End Property

        Public ReadOnly Property Pnt2 As Point3d
            Get
                Return pPnt2
            End Get
        End Property


    End Class

    Partial Friend Class my3DSubFace
        ''' <summary>
        ''' Instance number taken from the shared counter below.
        ''' </summary>
        Private pID As Integer

        ''' <summary>
        ''' Edges of this sub-face, keyed by edge ID.
        ''' </summary>
        Private pEdges As Dictionary(Of Integer, my3DEdge)
        Private pColor As Teigha.Colors.Color
        Private pFace As Face

        ''' <summary>
        ''' Shared by all sub-faces, so numbers count up across every instance created.
        ''' </summary>
        Private Shared pNextID As Integer = 0


    End Class

End Class
