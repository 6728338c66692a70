Imports System.Math
Imports BricscadApp
Imports BricscadDb
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOStringTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOMathTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOSystemTools

Partial Public Class TORTERIOAcTools

    ''' <summary>
    '''     Returns all Points of a Curve-Segment ( GetPointAt ... ), with specified maximal distance between segments,
    '''     optionally optimizes start and end.
    ''' </summary>
    '''
    ''' <param name="Curve">Curve-Object to be segmented</param>
    ''' <param name="Dist">maximum distance between 2 points of the segmented curve</param>
    ''' <param name="OptimizeStartEnd">
    '''     default: False<br /> if true, the distance in the point sequence on the curve will be
    '''     recalculated so that start and end is at the curve start and end
    ''' </param>
    ''' <param name="StartAt0">
    '''     default: False<br /> if true, the sequence will start at 0<br /> if false it will start at 0,5 x <paramref name="Dist" />
    ''' </param>
    ''' <returns>Point3dCollection of Points, that make out the segmented Curve</returns>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints(ByRef Curve As Curve, ByVal Dist As Double,
                                         Optional ByVal OptimizeStartEnd As Boolean = False,
                                         Optional ByVal StartAt0 As Boolean = False) As Point3dCollection
        ' Steps along the curve by a fixed Dist measured from its start. With StartAt0 the points
        ' lie at 0, Dist, 2·Dist, and so on; otherwise at 0.5·Dist, 1.5·Dist, and so on. A point
        ' is only taken while its distance is below the length, so the curve end itself is never
        ' sampled. A curve not longer than Dist yields an empty collection.
        Dim PtsFromCurve As New Point3dCollection

        Dim Length As Double, Cnt As Double

        Length = CurveLength(Curve)

        If Length > Dist Then
            If OptimizeStartEnd Then
                ' CInt yields an Integer, so this resolves to the Count overload with StartAt0
                ' False. Example: Length 10 and Dist 3 give Count 3, a spacing of 10/4 = 2.5 and
                ' points at 1.25, 3.75, 6.25 and 8.75.
                PtsFromCurve = CurveToPoints(Curve, CInt(Length / Dist))
            Else
                Cnt = IIf(StartAt0, 0.0, 0.5)
                ' Example without StartAt0: Length 10 and Dist 3 give points at 1.5, 4.5 and 7.5;
                ' the next candidate, 10.5, ends the loop. With StartAt0 the points are 0, 3, 6
                ' and 9.
                While Cnt * Dist < Length
                    Try
                        ' A point that cannot be evaluated is skipped silently; Cnt still
                        ' advances, so the later points keep their spacing.
                        PtsFromCurve.Add(Curve.GetPointAtDist(Cnt * Dist))
                    Catch ex As Exception

                    End Try
                    Cnt += 1
                End While
            End If
        End If

        Return PtsFromCurve
    End Function

    ''' <summary>
    ''' Opens the object for read in the given transaction (not when erased, but even on a locked
    ''' layer) and samples it by count. Any failure, including an object that is not a Curve, yields
    ''' an empty collection.
    ''' </summary>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints(ByRef TransAct As Teigha.DatabaseServices.Transaction, ByRef ObjID As ObjectId, ByVal Count As Integer) As Point3dCollection
        Dim retCol As New Point3dCollection

        Try
            Dim Curve As Curve = CType(TransAct.TransactionManager.GetObject(ObjID, OpenMode.ForRead, False, True), Curve)
            ' Count is an Integer, so this calls the Count overload with its StartAt0 default of
            ' False.
            retCol = CurveToPoints(Curve, Count)
            Curve = Nothing
        Catch ex As Exception
        End Try

        Return retCol
    End Function

    ''' <summary>
    ''' Divides the curve into evenly spaced points from a count. Without StartAt0 the spacing is
    ''' Length/(Count+1) and the points sit half a step in; with StartAt0 the spacing is
    ''' Length/Count and the first point is the curve start. A zero length or a non-positive Count
    ''' returns an empty collection.
    ''' </summary>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints(ByRef Curve As Curve, ByVal Count As Integer,
                                         Optional ByVal StartAt0 As Boolean = False) As Point3dCollection
        Dim PtsFromCurve As New Point3dCollection

        Dim Cnt As Double = IIf(StartAt0, 0.0, 0.5)
        Dim Length As Double = CurveLength(Curve)
        Dim Dist As Double

        If Length > 0 AndAlso Count > 0 Then
            ' Example without StartAt0: Length 10 and Count 4 give a spacing of 2 and points at 1,
            ' 3, 5, 7 and 9, which is Count+1 points, none of them at the ends.
            Dist = Length / (Count + 1)

            ' Example with StartAt0: Length 10 and Count 4 give a spacing of 2.5 and points at 0,
            ' 2.5, 5, 7.5 and 10. The end is only reached when the floating-point product does not
            ' exceed Length.
            If StartAt0 Then Dist = Length / Count

            ' The test uses <=, unlike the Dist overload, so a point lying exactly at the curve
            ' end is kept.
            While Cnt * Dist <= Length
                Try
                    PtsFromCurve.Add(Curve.GetPointAtDist(Cnt * Dist))
                Catch ex As Exception
                End Try

                Cnt += 1
            End While
        End If

        Return PtsFromCurve

    End Function

    ''' <summary>
    ''' Produces pairs of points: each pair starts at a multiple of Dist1, and its second point lies
    ''' Dist2 further along. It needs Dist1 &gt; Dist2 &gt; 0 and a curve longer than Dist2.
    ''' Otherwise an error message is queued and an empty collection is returned.
    ''' </summary>
    Public Shared Function CurveToPoints2(ByRef Curve As Curve, ByVal Dist1 As Double, ByVal Dist2 As Double) As Point3dCollection
        Dim PtsFromCurve As New Point3dCollection

        Dim Length As Double, Cnt As Double

        Length = CurveLength(Curve)

        If Length > Dist2 AndAlso Dist1 > Dist2 AndAlso Dist2 > 0 Then
            Cnt = 0
            ' A pair is only started if its second point fits within the length minus 0.0001.
            ' Example: Length 10, Dist1 4 and Dist2 1 give the pairs 0/1, 4/5 and 8/9; the next
            ' pair would end at 13.
            While Cnt * Dist1 + Dist2 <= Length - 0.0001
                Try
                    ' If the second GetPointAtDist fails, the first point of that pair is already
                    ' in the collection, which can then hold an odd number of points.
                    PtsFromCurve.Add(Curve.GetPointAtDist(Cnt * Dist1))
                    PtsFromCurve.Add(Curve.GetPointAtDist(Cnt * Dist1 + Dist2))
                Catch ex As Exception

                End Try
                Cnt += 1
            End While
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("falsche Angaben", errlev:=TORTERIOTools.TORTERIOMessaging.MsgTypes.Error)
        End If

        Return PtsFromCurve
    End Function

    ''' <summary>
    ''' Places points with gaps that alternate between SegLong − SegShort and SegShort, ignoring the
    ''' signs of Dist1 and Dist2. The pattern is offset to fit the length, and the list begins with
    ''' the curve start and ends with the curve end. SegLong must exceed SegShort; otherwise an
    ''' error message is queued and the result is empty.
    ''' </summary>
    Public Shared Function CurveToPoints3(ByRef Curve As Curve, ByVal Dist1 As Double, ByVal Dist2 As Double) As Point3dCollection
        Dim PtsFromCurve As New Point3dCollection

        Dim Length As Double, Cnt As Double
        Dim SegLong As Double, SegShort As Double
        Dim SegDist As Double, SegPt As Double, SegPtLast As Double

        SegLong = Abs(Dist1)
        SegShort = Abs(Dist2)
        ' SegDist is the long gap; one long gap plus one short gap make up one SegLong period.
        SegDist = SegLong - SegShort
        Length = CurveLength(Curve)

        If SegLong > SegShort AndAlso (Length > SegDist OrElse Length > SegShort) Then
            ' Int(Cnt) full periods fit into the length, and SegPtLast is the leftover, which sets
            ' the offset of the first pattern point. A leftover shorter than SegDist gives
            ' (leftover + SegDist)/2 whatever the parity of Int(Cnt); any other leftover gives
            ' (leftover − SegDist)/2.
            Cnt = Length / SegLong
            SegPt = SegLong * Int(Cnt)
            SegPtLast = Length - SegPt
            ' Example: Dist1 5, Dist2 1 and Length 23 give SegDist 4 and Cnt 4.6. Four periods
            ' cover 20, and the leftover 3 is below 4, so the offset is (3 + 4)/2 = 3.5.
            If SegPtLast + 0.001 < SegDist Then
                If Int(Cnt) Mod 2 = 0 Then
                    SegPtLast = (SegPtLast + SegDist) / 2
                Else
                    SegPtLast = (SegPtLast + SegDist) / 2
                End If
            Else
                SegPtLast = (SegPtLast - SegDist) / 2
            End If
            ' A negative offset is clamped to 0. In that case no separate offset point is added,
            ' because the start point already stands there.
            If SegPtLast < 0 Then SegPtLast = 0
            PtsFromCurve.Add(Curve.StartPoint)
            Cnt = SegPtLast
            If SegPtLast > 0 Then PtsFromCurve.Add(Curve.GetPointAtDist(Cnt))

            Dim blnLongdist As Boolean = True

            ' Continuing the example: after 3.5 the loop adds 7.5, 8.5, 12.5, 13.5, 17.5, 18.5 and
            ' 22.5. The step to 23.5 passes the length and is not added, and the end point at 23
            ' closes the list.
            While Cnt < Length
                If blnLongdist Then
                    Cnt += SegDist
                Else
                    Cnt += SegShort
                End If
                blnLongdist = Not blnLongdist
                If Cnt < Length Then PtsFromCurve.Add(Curve.GetPointAtDist(Cnt))
            End While

            ' The end point is only appended when the collection does not already contain it, so a
            ' last step landing exactly on the end does not add it twice.
            If PtsFromCurve.Contains(Curve.EndPoint) = False Then PtsFromCurve.Add(Curve.EndPoint)

        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("falsche Angaben", errlev:=TORTERIOTools.TORTERIOMessaging.MsgTypes.Error)
        End If

        Return PtsFromCurve
    End Function

    ''' <summary>
    ''' Keeps the vertices of the straight segments of a Polyline or Polyline2d and samples only its
    ''' arc segments (non-zero bulge) every Dist. Stretch points serve as vertices, and the bulge is
    ''' read per index, through the COM object for a Polyline2d. Any other curve type drops ptCol
    ''' and falls back to the Dist overload of CurveToPoints, which samples from 0.5·Dist.
    ''' </summary>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints_SegArcsOnly_noExplode(ByRef Curve As Curve, ByVal Dist As Double) As Point3dCollection
        Dim retCol As Point3dCollection = Nothing

        Dim ptCol As New Point3dCollection
        Dim retArcCol As New Point3dCollection

        Try
            Curve.GetStretchPoints(ptCol)
        Catch ex As Exception
        End Try

        For i = 0 To ptCol.Count - 1
            Dim Bulge As Double = 0
            Select Case Curve.GetType.ToString
                Case GetType(Teigha.DatabaseServices.Polyline).ToString
                    Bulge = DirectCast(Curve, Teigha.DatabaseServices.Polyline).GetBulgeAt(i)
                Case GetType(Teigha.DatabaseServices.Polyline2d).ToString
                    Bulge = DirectCast(CType(Curve.AcadObject, AcadPolyline), IAcadPolyline).GetBulge(i)
                Case Else
                    ptCol.Dispose()
                    ptCol = Nothing
                    Exit For
            End Select

            If Bulge <> 0 Then
                Dim dStart As Double = 0
                ' A vertex after the first that coincides with vertex 0 is the closing vertex. Its
                ' distance is taken as the full curve length instead of being looked up from the
                ' point.
                If i > 0 AndAlso ptCol(i).DistanceTo(ptCol(0)) < 0.0001 Then
                    dStart = Curve.GetDistanceAtParameter(Curve.EndParam)
                Else
                    dStart = Curve.GetDistAtPoint(ptCol(i))
                End If
                Dim dEnd As Double = 0
                ' On a closed curve the last vertex starts an arc that runs to the full length. On
                ' an open curve the loop stops here, so that vertex is not added.
                If i = ptCol.Count - 1 Then
                    If Curve.Closed Then
                        dEnd = Curve.GetDistanceAtParameter(Curve.EndParam)
                    Else
                        Exit For
                    End If
                Else
                    ' The same rule applies to the next vertex: if it coincides with vertex 0, the
                    ' arc ends at the full curve length.
                    If i > 0 AndAlso ptCol(i + 1).DistanceTo(ptCol(0)) < 0.0001 Then
                        dEnd = Curve.GetDistanceAtParameter(Curve.EndParam)
                    Else
                        dEnd = Curve.GetDistAtPoint(ptCol(i + 1))
                    End If
                End If
                Debug.Print("Vertex: " & i.ToString & "    Start: " & Format(dStart, "#.00") & "   /   End: " & Format(dEnd, "#.00"))
                ' Samples dStart, dStart+Dist, and so on, strictly below dEnd. The arc end is left
                ' to the next vertex, which adds it either as a vertex or as the start of the next
                ' arc. A failed evaluation ends the sampling of this arc.
                Do While dStart < dEnd
                    Try
                        retArcCol.Add(Curve.GetPointAtDist(dStart))
                    Catch ex As Exception
                        Exit Do
                    End Try
                    dStart += Dist
                Loop

                ' A first arc shorter than Dist gives only its start, so its end is added.
                If retArcCol.Count = 1 Then
                    retArcCol.Add(Curve.GetPointAtDist(dEnd))
                End If
            Else
                ' A straight segment contributes only its start vertex.
                retArcCol.Add(ptCol(i))
            End If
        Next

        If Not ptCol Is Nothing Then
            If Not Curve.Closed Then
                Try
                    ptCol.Add(Curve.EndPoint)
                Catch ex As Exception
                End Try
            End If

            ' Only retArcCol is returned. An empty stretch-point list therefore gives an empty
            ' result rather than the fallback.
            retCol = retArcCol
        Else
            retCol = CurveToPoints(Curve, Dist)
        End If

        Return retCol
    End Function

    ''' <summary>
    ''' Samples a curve so that straight segments keep only their end points and arcs get points
    ''' every Dist. Circles, arcs and splines go to the non-exploding variant, as do curves that
    ''' cannot be exploded or explode into nothing. Other curves are exploded, and their pieces are
    ''' walked in order against the curve's stretch points. The exploded pieces are disposed before
    ''' returning.
    ''' </summary>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function CurveToPoints_SegArcsOnly(ByRef Curve As Curve, ByVal Dist As Double) As Point3dCollection
        Dim retCol As New Point3dCollection
        Dim LineName As String = GetType(Teigha.DatabaseServices.Line).ToString
        Dim ArcName As String = GetType(Teigha.DatabaseServices.Arc).ToString
        ' The tolerance scales with Dist (Dist 2 gives 0.002) and decides whether an arc continues
        ' from the last collected point.
        Dim Tolerance As Double = Dist / 1000

        Dim MultiSegArc As Boolean = False
        Dim ExtMain As Extents3d = getAcadOrigExtents3D(DirectCast(Curve, Entity))

        Dim BlnCallNoExplode As Boolean = False

        Dim ObjColExpl As New DBObjectCollection
        Try
            If Curve.GetType.Equals(GetType(Teigha.DatabaseServices.Circle)) OrElse
                    Curve.GetType.Equals(GetType(Teigha.DatabaseServices.Arc)) Then
                BlnCallNoExplode = True
            ElseIf Curve.GetType.Equals(GetType(Teigha.DatabaseServices.Spline)) Then
                BlnCallNoExplode = True
            Else
                Curve.Explode(ObjColExpl)
                If ObjColExpl Is Nothing OrElse ObjColExpl.Count = 0 Then BlnCallNoExplode = True
            End If
        Catch ex As Exception
            BlnCallNoExplode = True
        End Try

        If BlnCallNoExplode Then
            retCol = CurveToPoints_SegArcsOnly_noExplode(Curve, Dist)
        Else
            Try

                Dim PtsFromCurve As New Point3dCollection
                Try
                    Curve.GetStretchPoints(PtsFromCurve)

                    If MultiSegArc Then
                        Dim PtsFromCurveNew As New Point3dCollection
                        For Each Pt3d As Point3d In PtsFromCurve
                            If Abs(Pt3d.Z - ExtMain.MinPoint.Z) < 0.01 Then
                                PtsFromCurveNew.Add(Pt3d)
                            End If
                        Next
                        If PtsFromCurveNew.Count = 0 Then
                            PtsFromCurveNew.Add(PtsFromCurve(0))
                            PtsFromCurveNew.Add(PtsFromCurve(PtsFromCurve.Count - 1))
                        End If
                        PtsFromCurve.Dispose()
                        PtsFromCurve = Nothing
                        PtsFromCurve = PtsFromCurveNew
                    End If

                    Dim I As Integer = 0
                    For Each bCurve As Curve In ObjColExpl
                        Dim Pt1 As Point3d = PtsFromCurve(0)
                        Dim Pt2 As Point3d
                        If I < PtsFromCurve.Count - 1 Then
                            Pt2 = PtsFromCurve(I + 1)
                        Else
                            Pt2 = PtsFromCurve(0)
                        End If
                        Select Case bCurve.GetType.ToString
                            Case LineName
                                If I = 0 Then
                                    retCol.Add(Pt1)
                                End If
                                retCol.Add(Pt2)
                            Case ArcName
                                Dim ArcN As Arc = CType(bCurve, Arc)
                                Dim ArcNDstStart As Double = 0
                                Dim ArcNDstEnd As Double = ArcN.GetDistAtPoint(ArcN.EndPoint)
                                Dim Dst As Double = Dist
                                If Not retCol Is Nothing AndAlso retCol.Count > 0 Then
                                    ' Arc entities run counterclockwise, so an exploded arc can
                                    ' start at either end of its segment. If its start meets the
                                    ' last collected point, the arc is walked forward from 0 to
                                    ' its length; otherwise it is walked backward from its length
                                    ' to 0 with a negative step.
                                    If ArcN.StartPoint.DistanceTo(retCol(retCol.Count - 1)) < Tolerance Then
                                        retCol.Add(ArcN.StartPoint)
                                    Else
                                        If ArcN.StartPoint.DistanceTo(retCol(retCol.Count - 1)) > Tolerance Then
                                            ArcNDstStart = ArcNDstEnd
                                            ArcNDstEnd = 0
                                            Dst = -1 * Dst
                                        End If
                                    End If
                                Else
                                    ' For a leading arc, the first stretch point decides. A start
                                    ' there is added and walked forward; a start away from the
                                    ' last stretch point is walked backward; a start at the last
                                    ' stretch point is walked forward without adding it.
                                    If ArcN.StartPoint.DistanceTo(PtsFromCurve(0)) < Tolerance Then
                                        retCol.Add(ArcN.StartPoint)
                                    Else
                                        If ArcN.StartPoint.DistanceTo(PtsFromCurve(PtsFromCurve.Count - 1)) > Tolerance Then
                                            ArcNDstStart = ArcNDstEnd
                                            ArcNDstEnd = 0
                                            Dst = -1 * Dst
                                        End If
                                    End If
                                End If
                                ' Example: arc length 10 and Dist 3 give 3, 6 and 9 and then the
                                ' end point when walking forward, or 7, 4 and 1 and then the start
                                ' point when walking backward. Either way the points follow the
                                ' order of the segments.
                                For J As Double = ArcNDstStart + Dst To ArcNDstEnd Step Dst
                                    retCol.Add(ArcN.GetPointAtDist(J))
                                Next

                                If Dst > 0 Then
                                    retCol.Add(ArcN.EndPoint)
                                Else
                                    retCol.Add(ArcN.StartPoint)
                                End If
                        End Select
                        I += 1
                    Next

                    If Curve.Closed AndAlso
                                retCol(retCol.Count - 1).DistanceTo(retCol(0)) > Tolerance Then _
                        retCol.Add(retCol(0)) 'On closed curves add first point as last!

                Catch ex As Exception
                    MessageAdd2("Error calculating segmentation for curve &h" & Hex(Curve.Handle.Value), ex, errlev:=MsgTypes.Exception)
                End Try

            Finally
            End Try
        End If

        ' The pieces from Explode are new objects that are not in the drawing, so each one is
        ' disposed here.
        If Not ObjColExpl Is Nothing AndAlso ObjColExpl.Count > 0 Then
            While ObjColExpl.Count > 0
                ObjColExpl(0).Dispose()
                ObjColExpl.RemoveAt(0)
            End While
        End If

        Return retCol
    End Function

    ''' <summary>
    ''' Returns the length as the distance at the end parameter. It returns 0 when that call fails,
    ''' for example on Nothing, because the result is only assigned when Err.Number stays 0.
    ''' </summary>
    Public Shared Function CurveLength(ByRef Curve As Curve) As Double
        Dim retVal As Double = 0
        On Error Resume Next
        retVal = Curve.GetDistanceAtParameter(Curve.EndParam)
        If Err.Number = 0 Then
            CurveLength = retVal
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Returns the angle in radians of the curve tangent at Pnt, measured in the default XY plane
    ''' through the origin. A failed derivative also gives 0, which looks the same as a tangent
    ''' along +X.
    ''' </summary>
    Public Shared Function CurvePointAngle(ByRef Curve As Curve, ByRef Pnt As Point3d) As Double
        Dim retVal As Double = 0
        Try
            retVal = Curve.GetFirstDerivative(Pnt).AngleOnPlane(New Plane())
        Catch ex As Exception
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' Classifies closure: 0 for Nothing or an open curve, 1 when the Closed flag is set, and 2
    ''' when the flag is not set but the first and last of more than two stretch points lie within
    ''' Tolerance. A two-point curve, such as a line, can therefore never be type 2.
    ''' </summary>
    Public Shared Function CurveClosedType(ByRef Curve As Curve, ByVal Tolerance As Double) As Integer
        On Error Resume Next
        Dim retVal As Integer = 0

        If Not Curve Is Nothing Then
            If Curve.Closed Then
                retVal = 1
            Else
                Dim Coll As New Point3dCollection
                Curve.GetStretchPoints(Coll)
                If Not Coll Is Nothing AndAlso Coll.Count > 2 Then
                    Dim Pnt1 As Point3d = Coll(0)
                    Dim Pnt2 As Point3d = Coll(Coll.Count - 1)
                    If Pnt1.DistanceTo(Pnt2) <= Tolerance Then
                        retVal = 2
                    End If
                End If
            End If

        End If

        CurveClosedType = retVal
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Projects an entity that is a Curve onto Plane along Direction and returns the new curve. It
    ''' returns Nothing for a non-curve or a null projection, and also on an error, which is
    ''' reported. A lightweight Polyline is first converted to a Polyline2d with ConvertTo(False),
    ''' and that object is projected.
    ''' </summary>
    Public Overloads Shared Function CurveProject(ByRef Ent As Entity, ByVal Plane As Plane, ByVal Direction As Vector3d) As Curve
        Dim retCurve As Curve = Nothing

        If Not Ent Is Nothing Then
            Dim Crv As Curve = TryCast(Ent, Curve)
            If Not Crv Is Nothing Then
                If Crv.GetType.Equals(GetType(Teigha.DatabaseServices.Polyline)) Then Crv = DirectCast(Crv, Teigha.DatabaseServices.Polyline).ConvertTo(False)
                Try
                    Dim ProPoly As Curve = Crv.GetProjectedCurve(Plane, Direction)
                    If Not ProPoly Is Nothing Then retCurve = ProPoly
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Projizieren eines Elements", ex, errlev:=MsgTypes.Error)
                End Try
            End If
        End If

        Return retCurve
    End Function

    Public Overloads Shared Function CurveProject(ByRef Ent As Entity) As Curve
        ' Default projection: onto the XY plane through the origin, straight along Z.
        Return CurveProject(Ent, New Plane, New Vector3d(0, 0, 1))
    End Function

    ''' <summary>
    ''' Splits against the document's database.
    ''' </summary>
    Public Overloads Shared Function getSplitCurves(ByRef TrAct As Transaction, ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                    ByRef Curve As Curve, Pnts As Point3dCollection,
                                                    ByVal Tolerance As Double, ByVal SplineSegDist As Double) As DBObjectCollection
        Return getSplitCurves(TrAct, AcadDoc.Database, Curve, Pnts, Tolerance, SplineSegDist)
    End Function
    ''' <summary>
    ''' Splits Curve at Pnts and returns the pieces. The curve is broken into lines and arcs,
    ''' rebuilt as one Polyline2d, appended to model space in TrAct, split, and erased again. A
    ''' spline is first approximated by a polyline with SplineSegDist steps, and is skipped when
    ''' SplineSegDist is not positive. Pnts is changed in place: points that match the ends are
    ''' removed from the caller's collection. A missing Curve or Pnts, or nothing to rebuild, gives
    ''' an empty result.
    ''' </summary>
    Public Overloads Shared Function getSplitCurves(ByRef TrAct As Transaction, ByRef AcadDocDB As Database,
                                                    ByRef Curve As Curve, Pnts As Point3dCollection,
                                                    ByVal Tolerance As Double, ByVal SplineSegDist As Double) As DBObjectCollection
        Dim retColSplitCurves As New DBObjectCollection
        Dim tmpColToSplit As New DBObjectCollection

        'Tolerance: Punkt-Toleranz (in Pixel auf dem Schirm) dei dei Funktion GUI.GetPointLine zurückgegeben wird

        If Not Curve Is Nothing AndAlso
            Not Pnts Is Nothing AndAlso
            Pnts.Count > 0 Then

            'Polylinien die aufgeteilt werden sollen, zuerst (temporär) in Standard-Segmente (Linie & Kreisbogen) zerlegen

            Try
                Dim PolyLwToSplit As Polyline2d = Nothing

                If Curve.GetType.Equals(GetType(Teigha.DatabaseServices.Spline)) Then
                    If SplineSegDist > 0 Then
                        ' The approximating polyline is exploded into line pieces and then
                        ' disposed; only the pieces are kept.
                        Dim SplinePline As Polyline = getLwPLineFromSpline(Curve, SplineSegDist)
                        If Not SplinePline Is Nothing Then SplinePline.Explode(tmpColToSplit) : SplinePline.Dispose()
                    End If
                Else
                    Try
                        If Curve.GetType.Equals(GetType(Teigha.DatabaseServices.Line)) Then
                            ' Lines and arcs are cloned, as is a curve that cannot be exploded,
                            ' because everything in tmpColToSplit is disposed at the end.
                            tmpColToSplit.Add(DirectCast(Curve.Clone, Teigha.DatabaseServices.Line))
                        ElseIf Curve.GetType.Equals(GetType(Teigha.DatabaseServices.Arc)) Then
                            tmpColToSplit.Add(DirectCast(Curve.Clone, Teigha.DatabaseServices.Arc))
                        Else
                            Curve.Explode(tmpColToSplit)
                        End If

                    Catch ex As Exception
                        tmpColToSplit.Add(Curve.Clone)
                    End Try

                End If

                If (Not tmpColToSplit Is Nothing AndAlso tmpColToSplit.Count > 0) OrElse (Not PolyLwToSplit Is Nothing) Then
                    If PolyLwToSplit Is Nothing Then
                        ' The pieces go to getPline2DFromCurves with Tolerance; a Nothing result
                        ' leaves the returned collection empty.
                        PolyLwToSplit = getPline2DFromCurves(tmpColToSplit, Tolerance)
                    End If

                    If Not PolyLwToSplit Is Nothing Then
                        'in Drawing übertragen
                        Try
                            ' The polyline is added to the database in the caller's transaction
                            ' before splitting, and the Finally below erases it.
                            Dim spaceModel As BlockTableRecord = getModelSpace(TrAct, AcadDocDB, OpenMode.ForWrite)
                            Dim ObjID As ObjectId = spaceModel.AppendEntity(PolyLwToSplit)
                            TrAct.AddNewlyCreatedDBObject(PolyLwToSplit, True)

                            Dim startPoint As Point3d = PolyLwToSplit.StartPoint
                            Dim endPoint As Point3d = PolyLwToSplit.EndPoint

                            'letzten Pkt. in Liste testen
                            Dim distToEndPoint As Double = getDistance2D(Pnts(Pnts.Count - 1), endPoint)
                            ' A point within 0.000001 (in 2D) of either polyline end is not a
                            ' split location, so a matching last or first point is dropped.
                            ' Example: for points at the start, middle and end, only the middle
                            ' point remains.
                            If distToEndPoint < 0.000001 Then
                                Pnts.RemoveAt(Pnts.Count - 1)
                            Else
                                Dim distToStartPoint As Double = getDistance2D(Pnts(Pnts.Count - 1), startPoint)
                                If distToStartPoint < 0.000001 Then
                                    Pnts.RemoveAt(Pnts.Count - 1)
                                End If
                            End If

                            '1. Pkt. in Liste testen
                            Dim distFirstToStart As Double = getDistance2D(Pnts(0), startPoint)
                            ' If the removals leave Pnts empty, reading Pnts(0) throws and the
                            ' fallback runs with no points, which returns an empty collection.
                            If distFirstToStart < 0.000001 Then
                                Pnts.RemoveAt(0)
                            Else
                                Dim distFirstToEnd As Double = getDistance2D(Pnts(0), endPoint)
                                If distFirstToEnd < 0.000001 Then Pnts.RemoveAt(0)
                            End If

                            'Aufteilung der Kurve
                            retColSplitCurves = PolyLwToSplit.GetSplitCurves(Pnts)
                        Catch exErr As Exception
                            Try
                                'neu ab 15.11.2023
                                Dim newPts As New Point3dCollection
                                ' Fallback after a failed split: each point, from last to first,
                                ' is snapped to the nearest point on the polyline. Snapped points
                                ' lying exactly at its start or end are left out.
                                For I As Integer = Pnts.Count - 1 To 0 Step -1
                                    Dim Pt As Point3d = Pnts(I)
                                    Try
                                        Dim PtClose As Point3d = PolyLwToSplit.GetClosestPointTo(Pt, False)
                                        If PtClose.DistanceTo(PolyLwToSplit.StartPoint) > 0.0 AndAlso
                                            PtClose.DistanceTo(PolyLwToSplit.EndPoint) > 0.0 Then _
                                        newPts.Add(PtClose)
                                    Catch ex As Exception
                                    End Try
                                Next
                                If newPts.Count > 0 Then
                                    Dim retColSplitCurvPrev As DBObjectCollection = PolyLwToSplit.GetSplitCurves(newPts)
                                    If Not retColSplitCurvPrev Is Nothing AndAlso
                                            retColSplitCurvPrev.Count > 0 Then
                                        ' The first piece is appended and each further piece is
                                        ' inserted at index 0. The pieces therefore come back in
                                        ' the reverse of the order GetSplitCurves produced them.
                                        For Each ObjP As DBObject In retColSplitCurvPrev
                                            If retColSplitCurves.Count = 0 Then
                                                retColSplitCurves.Add(ObjP)
                                            Else
                                                retColSplitCurves.Insert(0, ObjP)
                                            End If
                                        Next
                                    End If
                                End If
                            Catch ex2 As Exception
                            End Try
                        Finally
                            ' Runs whether or not the split worked and removes the helper polyline
                            ' from the drawing. The returned pieces are separate objects.
                            PolyLwToSplit.Erase()
                        End Try
                    End If
                End If
            Catch ex As Exception
                MessageAdd2("Fehler bei Umrechnung komplexe Polylinie auf Standard-Polylinie", ex, errlev:=MsgTypes.Error)
            Finally
                ' Every temporary piece (a clone or an explode result) was created in this method,
                ' so all of them are disposed.
                If Not tmpColToSplit Is Nothing Then
                    While tmpColToSplit.Count > 0
                        tmpColToSplit(0).Dispose()
                        tmpColToSplit.RemoveAt(0)
                    End While
                End If
            End Try
        End If

        Return retColSplitCurves
    End Function

    ''' <summary>
    ''' Approximates a spline by a lightweight polyline of straight segments. The points come from
    ''' CurveToPoints at 0, SegDist, 2·SegDist, and so on, below the length. A Nothing spline or a
    ''' non-positive SegDist is reported and returns Nothing. A spline not longer than SegDist
    ''' yields no points and also returns Nothing.
    ''' </summary>
    <Obsolete("look to TORTERIOCurvesSegmented instead")>
    Public Shared Function getLwPLineFromSpline(ByRef Spline As Teigha.DatabaseServices.Spline, ByVal SegDist As Double) As Polyline
        Dim retPline As Teigha.DatabaseServices.Polyline = Nothing

        If Not Spline Is Nothing AndAlso SegDist > 0 Then
            Dim Curve As Teigha.DatabaseServices.Curve = Spline
            Dim SegPts As Point3dCollection = CurveToPoints(Curve, SegDist, False, True)

            If Not SegPts Is Nothing AndAlso SegPts.Count > 0 Then
                Dim plPts As Point3dCollection = New Point3dCollection
                If SegPts(0) <> Spline.StartPoint Then plPts.Add(Spline.StartPoint)
                For Each pt As Point3d In SegPts
                    plPts.Add(pt)
                Next
                ' The last sample is dropped before the spline end is added, so the final segment
                ' is longer than SegDist and at most 2·SegDist. Example: length 10 and SegDist 3
                ' give the samples 0, 3, 6 and 9, which become the vertices 0, 3, 6 and the end at
                ' 10.
                plPts.RemoveAt(plPts.Count - 1)
                If SegPts(SegPts.Count - 1) <> Spline.EndPoint Then plPts.Add(Spline.EndPoint)

                'in Polyline umwandeln
                retPline = New Teigha.DatabaseServices.Polyline(plPts.Count - 1)

                For Each pt As Point3d In plPts
                    ' Each vertex keeps only X and Y, with bulge and widths of 0, so the spline's
                    ' Z values are lost.
                    retPline.AddVertexAt(retPline.NumberOfVertices, New Point2d(pt.X, pt.Y), 0, 0, 0)
                Next
            End If
        Else
            If Spline Is Nothing Then
                MessageAdd2("Spline kann nicht segmentiert werden, kein Spline übergeben", errlev:=MsgTypes.Exception)
            Else
                MessageAdd2("Spline kann nicht segmentiert werden, Segmentierungsdistanz " & SegDist.ToString & " ungültig",
                            errlev:=MsgTypes.Exception)
            End If
        End If

        Return retPline
    End Function

End Class
