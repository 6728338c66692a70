' Turns CAD curves into ordered point lists and, for splines, into a straight-segment lightweight
' polyline. Chord-height segmentation samples the geometry curve behind a database curve, or a 2D
' geometry curve. Count-based sampling returns a fixed number of evenly spread points. An
' angle-snap variant dispatches on the curve's runtime type and breaks arcs at multiples of a
' fixed angle. Every path except the Polyline3d branch feeds its points through addToPntToColl,
' which creates the collection on first use and drops a point lying within a tolerance of the
' previous one. The point functions other than the ObjectId overload of CurveToPoints return
' Nothing rather than an empty collection, so callers must test for Nothing.
Imports Bricscad.ApplicationServices
Imports Bricscad.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports BricscadApplication = Bricscad.ApplicationServices.Application
Imports TeighaDb = Teigha.DatabaseServices
Imports TD = Teigha
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools


Public Class TORTERIOCurveSegmented

    ''' <summary>
    ''' Samples the curve by chord height, tries two ways of bounding the sampling, and accepts a
    ''' result only when it runs from the curve's start point to its end point; otherwise it reports
    ''' an error and returns Nothing.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly(ByRef Curve As TD.DatabaseServices.Curve, ByVal ChordHeight As Double, ByVal Tolerance As Double) As Point3dCollection


        '*** returns Point3dCollection containing all vertices 
        '*** of "Curve" additionally including segmented arcs (if any)
        '*** Lines will return the start and endpoint of the line.
        '*** So, no segmentation is performed on lines.
        '*** Arcs are segmented with a given "ChordHeight". So the 
        '*** point-distance along the arc depends on the length of the arc
        '***
        '*** if "Curve" is a single piece Spline it will be segmented as well.
        '*** the result will be the same as for Arcs.
        '***
        '*** if you need ONLY POINTS for segmented curves use "CurveToPoints"

        Dim stP As Point3dCollection = Nothing

        ' A zero-length curve passes none of the ElseIf branches below, so it gets no message and
        ' simply yields Nothing.
        If Not Curve Is Nothing AndAlso ChordHeight > 0.0 AndAlso Curve.IsPlanar AndAlso Curve.GetDistanceAtParameter(Curve.EndParam) > 0.0 Then
            Dim SPts() As PointOnCurve3d = Nothing

            Try
                Dim isOk = False

                ' This first attempt passes arc lengths as the sampling bounds, which only lands
                ' on the true ends when the curve's parameter equals its length.
                SPts = Curve.GetGeCurve.GetSamplePoints(Curve.GetDistanceAtParameter(Curve.StartParam), Curve.GetDistanceAtParameter(Curve.EndParam), ChordHeight)
                'Check if segmentation is ok. If it is in reverse order fix it
                If Not SPts Is Nothing Then
                    ' The result counts as valid only if the first sample lies within 0.0001 of
                    ' StartPoint and the last sample lies within 0.0001 of EndPoint; a reversed or
                    ' truncated result fails this check.
                    If CType(SPts(0), TD.Geometry.PointEntity3d).GetPoint.DistanceTo(Curve.StartPoint) <= 0.0001 Then
                        If CType(SPts(SPts.GetUpperBound(0)), TD.Geometry.PointEntity3d).GetPoint.DistanceTo(Curve.EndPoint) <= 0.0001 Then
                            isOk = True
                        End If
                    End If
                End If
                'Check if segmentation is ok. If it is in reverse order fix it
                If Not isOk Then
                    ' The retry samples over the curve's own parameter range instead. Any
                    ' exception here, including one from an empty result, goes to the Catch below.
                    SPts = Curve.GetGeCurve.GetSamplePoints(Curve.StartParam, Curve.EndParam, ChordHeight)
                    If CType(SPts(0), TD.Geometry.PointEntity3d).GetPoint.DistanceTo(Curve.StartPoint) <= 0.0001 Then
                        If CType(SPts(SPts.GetUpperBound(0)), TD.Geometry.PointEntity3d).GetPoint.DistanceTo(Curve.EndPoint) <= 0.0001 Then
                            isOk = True
                        End If
                    End If
                End If

                If isOk Then
                    Dim rPt As Point3d
                    Dim i As Integer = 0
                    For Each SPt As TD.Geometry.PointOnCurve3d In SPts
                        ' Every sample but the last is thinned with Tolerance. The last is added
                        ' with tolerance 0.0, so the true end point is kept even when it lies
                        ' within Tolerance of the previous sample.
                        If i < SPts.GetUpperBound(0) Then
                            rPt = SPt.Point
                            addToPntToColl(rPt, stP, Tolerance)
                        Else
                            rPt = SPt.Point
                            addToPntToColl(rPt, stP, 0.0)
                        End If
                        i = i + 1
                    Next
                Else
                    TORTERIOMessaging.MessageAdd2("Error during segmentation of curve (A)")
                End If

            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error during segmentation of curve", ex)
            End Try

        ElseIf Curve Is Nothing Then
            TORTERIOMessaging.MessageAdd2("Error: no valid Curve-object")
        ElseIf Not Curve.IsPlanar Then
            TORTERIOMessaging.MessageAdd2("Error: no valid Curve-object, curve is not 2D")
        ElseIf ChordHeight <= 0.0 Then
            TORTERIOMessaging.MessageAdd2("Error: chord-height has to be > 0.0")
        End If

        ' An empty collection is disposed and turned into Nothing, so callers never receive an
        ' empty result.
        If Not stP Is Nothing Then
            If stP.Count = 0 Then
                stP.Dispose()
                stP = Nothing
            End If
        End If

        Return stP
    End Function

    ''' <summary>
    ''' 2D overload: samples the whole interval of GeCurve and lifts each point to Z = 0.0.
    ''' ChordHeight is not validated here, and the end point is thinned with Tolerance like every
    ''' other point.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly(ByRef GeCurve As TD.Geometry.Curve2d, ByVal ChordHeight As Double, ByVal Tolerance As Double) As Point3dCollection

        '*** returns Point3dCollection containing all vertices 
        '*** of "Curve" additionally including segmented arcs (if any)
        '*** Lines will return the start and endpoint of the line.
        '*** So, no segmentation is performed on lines.
        '*** Arcs are segmented with a given "ChordHeight". So the 
        '*** point-distance along the arc depends on the length of the arc
        '***
        '*** if "Curve" is a single piece Spline it will be segmented as well.
        '*** the result will be the same as for Arcs.
        '***
        '*** if you need ONLY POINTS for segmented curves use "CurveToPoints"

        Dim stP As Point3dCollection = Nothing

        Try
            Try

                ' The primary attempt samples by chord height over the full parameter interval.
                Dim SPts() As PointOnCurve2d = GeCurve.GetSamplePoints(GeCurve.GetInterval.LowerBound, GeCurve.GetInterval.UpperBound, ChordHeight)

                For Each SPt As PointOnCurve2d In SPts
                    Dim rPt As Point3d = New Teigha.Geometry.Point3d(SPt.Point.X, SPt.Point.Y, 0.0)
                    addToPntToColl(rPt, stP, Tolerance)
                Next

            Catch ex As Exception

                ' If that throws, it falls back to a fixed sample count of interval length /
                ' (ChordHeight * 10). For example, a length of 20 with ChordHeight 0.1 gives 20
                ' samples. A failure here is caught by the outer Try and reported.
                Dim SPts() As Point2d = GeCurve.GetSamplePoints(CInt(GeCurve.GetInterval.Length / (ChordHeight * 10.0)))

                For Each SPt As Point2d In SPts
                    Dim rPt As Point3d = New Teigha.Geometry.Point3d(SPt.X, SPt.Y, 0.0)
                    addToPntToColl(rPt, stP, Tolerance)
                Next

            End Try

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during segmentation of curve", ex)
        End Try

        If Not stP Is Nothing Then
            If stP.Count = 0 Then
                stP.Dispose()
                stP = Nothing
            End If
        End If

        Return stP
    End Function

    ''' <summary>
    ''' Builds a new Polyline that is not added to any database, so the caller owns it. Each vertex
    ''' takes only the X and Y of a sample point, with zero bulge and zero widths, so the spline is
    ''' approximated by straight segments.
    ''' </summary>
    Public Shared Function getLwPLineFromSpline(ByRef Spline As TD.DatabaseServices.Spline, ByVal ChordHeight As Double, ByVal Tolerance As Double) As TD.DatabaseServices.Polyline

        '*** returns complete Polyline (LwPline) for a 
        '*** Spline object (or nothing in error case)

        Dim LwPline As TD.DatabaseServices.Polyline = Nothing

        If Not Spline Is Nothing AndAlso ChordHeight > 0.0 Then

            Dim SPtsColl As Point3dCollection = CurveToPoints_SegArcsOnly(CType(Spline, TD.DatabaseServices.Curve), ChordHeight, Tolerance)

            If Not SPtsColl Is Nothing AndAlso SPtsColl.Count > 0 Then

                LwPline = New TD.DatabaseServices.Polyline

                For Each pPt As Point3d In SPtsColl
                    ' Passing NumberOfVertices as the index appends each vertex at the end, which
                    ' keeps the sample order.
                    LwPline.AddVertexAt(LwPline.NumberOfVertices, New Teigha.Geometry.Point2d(pPt.X, pPt.Y), 0, 0, 0)
                Next

                ' Only the closed flag is copied from the spline; the points themselves already
                ' follow the spline from start to end.
                If Spline.Closed Then
                    LwPline.Closed = True
                End If

            Else
                TORTERIOMessaging.MessageAdd2("Error segmenting spline")
            End If

        ElseIf Spline Is Nothing Then
            TORTERIOMessaging.MessageAdd2("No valid object(spline) defined")
        ElseIf ChordHeight <= 0.0 Then
            TORTERIOMessaging.MessageAdd2("Error: chord-height has to be > 0.0")
        End If

        Return LwPline

    End Function

    ''' <summary>
    ''' Opens the curve inside the caller's transaction and delegates to the Curve overload. Any
    ''' exception, such as an id that is not a curve, is swallowed, and the result is then an empty
    ''' collection rather than Nothing.
    ''' </summary>
    Public Shared Function CurveToPoints(ByRef TrAct As TD.DatabaseServices.Transaction, ByRef ObjID As TD.DatabaseServices.ObjectId, ByVal Count As Integer, ByVal StartAt0 As Boolean) As Point3dCollection
        '*** returns Point3dCollection containing "Counts" points of a curve
        '*** if "StartAt0" is set to TRUE the points are distributed evenly starting
        '*** with Point 0 (start of the curve), otherwize "StartAt0" has to be
        '*** set to FALSE

        Dim stP As New Point3dCollection

        Try
            ' The trailing arguments are openErased = False and forceOpenOnLockedLayer = True, so
            ' curves on locked layers can still be read.
            Dim Curve As TD.DatabaseServices.Curve = TrAct.TransactionManager.GetObject(ObjID, TD.DatabaseServices.OpenMode.ForRead, False, True)

            stP = CurveToPoints(Curve, Count, StartAt0)

            Curve = Nothing
        Catch ex As Exception

        End Try

        Return stP
    End Function


    ''' <summary>
    ''' There is no null or Count check, so exceptions propagate to the caller. Points are added
    ''' with tolerance 0.0, so only exact consecutive repeats are dropped.
    ''' </summary>
    Public Shared Function CurveToPoints(ByRef Curve As TD.DatabaseServices.Curve, ByVal Count As Integer, ByVal StartAt0 As Boolean) As Point3dCollection

        '*** returns Point3dCollection containing "Counts" points of a curve
        '*** if "StartAt0" is set to TRUE the points are distributed evenly starting
        '*** with Point 0 (start of the curve), otherwize "StartAt0" has to be
        '*** set to FALSE

        Dim stP As Point3dCollection = Nothing
        If StartAt0 Then

            ' Count + 1 samples include both ends. For example, Count = 4 gives 5 points, dividing
            ' the curve into 4 equal steps.
            Dim SPts() As TD.Geometry.PointOnCurve3d = Curve.GetGeCurve.GetSamplePoints(Count + 1)

            For Each SPt As TD.Geometry.PointOnCurve3d In SPts
                Dim rPt As Point3d = SPt.Point
                addToPntToColl(rPt, stP, 0.0)
            Next

        Else
            ' Takes 2 * Count + 3 samples and keeps the odd indices, giving Count + 1 points with
            ' a half step kept clear of both ends. For example, Count = 2 gives 7 samples, indices
            ' 0 to 6, and keeps indices 1, 3 and 5, at 1/6, 3/6 and 5/6 of the range.
            Dim SPts() As TD.Geometry.PointOnCurve3d = Curve.GetGeCurve.GetSamplePoints(2 * Count + 3)
            Dim i As Integer = 0
            For Each SPt As TD.Geometry.PointOnCurve3d In SPts
                If i Mod 2 = 1 Then
                    Dim rPt As Point3d = SPt.Point
                    addToPntToColl(rPt, stP, 0.0)
                End If
                i = i + 1
            Next
        End If

        If Not stP Is Nothing Then
            If stP.Count = 0 Then
                stP.Dispose()
                stP = Nothing
            End If
        End If

        Return stP
    End Function

    ''' <summary>
    ''' Builds the point list by curve type, with arcs and arc segments broken at multiples of
    ''' AngleSnapDegree. Bad input throws an exception instead of adding a message, and an
    ''' unsupported type also throws.
    ''' </summary>
    Public Shared Function CurveToPoints_SegArcsOnly_AngleSnap_dontUse(ByRef Curve As TD.DatabaseServices.Curve, ByVal AngleSnapDegree As Double, ByVal Tolerance As Double) As Point3dCollection

        Dim StP As New Point3dCollection

        If Not Curve Is Nothing AndAlso Curve.GetDistanceAtParameter(Curve.EndParam) > 0.0 _
        AndAlso AngleSnapDegree > 0.0 Then
            Dim CurveNameType As String = Curve.GetType.FullName

            ' The comparison uses the exact runtime type name, so a subclass of a listed type goes
            ' to the final Else and throws.
            If CurveNameType = GetType(TD.DatabaseServices.Line).FullName Then
                Dim CurveCasted As TD.DatabaseServices.Line = CType(Curve, TD.DatabaseServices.Line)

                With CurveCasted
                    Dim pt As Point3d = .StartPoint
                    addToPntToColl(pt, StP, Tolerance)

                    pt = .EndPoint
                    addToPntToColl(pt, StP, Tolerance)
                End With

            ElseIf CurveNameType = GetType(TD.DatabaseServices.Arc).FullName Then
                Dim CurveCasted As TD.DatabaseServices.Arc = CType(Curve, TD.DatabaseServices.Arc)

                CurveToPoints_SegArcsOnly_AngleSnap(CurveCasted, AngleSnapDegree, StP, Tolerance)

            ElseIf CurveNameType = GetType(TD.DatabaseServices.Circle).FullName Then
                Dim CurveCasted As TD.DatabaseServices.Circle = CType(Curve, TD.DatabaseServices.Circle)

                Dim deltaAngle As Double = AngleSnapDegree * PI / 180.0

                ' The circle is walked from angle 0 in steps of deltaAngle. For example, 90
                ' degrees gives points at 0, PI/2, PI and 3*PI/2, plus 2*PI only if the
                ' accumulated Double stays at or below 2*PI.
                For i As Double = 0.0 To 2.0 * PI Step deltaAngle

                    Dim ctr As Point3d = CurveCasted.Center
                    Dim pt As Point3d = getPolarPoint(ctr, CurveCasted.Radius, i)

                    addToPntToColl(pt, StP, Tolerance)

                Next

            ElseIf CurveNameType = GetType(TD.DatabaseServices.Polyline).FullName Then
                Dim CurveCasted As TD.DatabaseServices.Polyline = CType(Curve, TD.DatabaseServices.Polyline)

                ' Ecs maps the polyline's 2D vertex coordinates, taken at its Elevation, into
                ' world coordinates. It is applied only when the normal is not the world Z axis.
                Dim Mat As TD.Geometry.Matrix3d = CurveCasted.Ecs
                Dim AA As Integer

                For AA = 0 To CurveCasted.NumberOfVertices - 1

                    Select Case CurveCasted.GetSegmentType(AA)
                        Case Teigha.DatabaseServices.SegmentType.Arc
                            ' The start and end angles are measured from the arc center to the
                            ' points at the interval bounds, rather than taken from the interval
                            ' values directly.
                            Dim CA2D As Teigha.Geometry.CircularArc2d = CurveCasted.GetArcSegment2dAt(AA)
                            Dim CASInt As Teigha.Geometry.Interval = CA2D.GetInterval
                            Dim StpAng As Double = CASInt.LowerBound
                            Dim EndAng As Double = CASInt.UpperBound
                            Dim StP2D As Teigha.Geometry.Point2d = CA2D.EvaluatePoint(StpAng)
                            Dim EndP2D As Teigha.Geometry.Point2d = CA2D.EvaluatePoint(EndAng)
                            Dim Cen2D As Teigha.Geometry.Point2d = CA2D.Center
                            Dim StAng As Double = New Teigha.Geometry.Line2d(Cen2D, StP2D).Direction.Angle
                            EndAng = New Teigha.Geometry.Line2d(Cen2D, EndP2D).Direction.Angle
                            Dim Cen3D As New Teigha.Geometry.Point3d(Cen2D.X, Cen2D.Y, CurveCasted.Elevation)
                            If CurveCasted.Normal <> Teigha.Geometry.Vector3d.ZAxis Then
                                Cen3D = Cen3D.TransformBy(Mat)
                            End If
                            ' An Arc entity always runs counter-clockwise around its normal. A
                            ' clockwise segment is therefore built around the opposite normal, whose
                            ' own angles are PI minus these, so its points still run from the
                            ' segment's start vertex toward its end vertex.
                            If CA2D.IsClockWise Then
                                Dim Ar As New TD.DatabaseServices.Arc(Cen3D, CurveCasted.Normal.Negate, CA2D.Radius, PI - StAng, PI - EndAng)
                                CurveToPoints_SegArcsOnly_AngleSnap(Ar, AngleSnapDegree, StP, Tolerance)
                                ' The temporary Arc is never added to a database, so it is
                                ' disposed right after its points are copied.
                                Ar.Dispose()
                            Else
                                Dim Ar As New TD.DatabaseServices.Arc(Cen3D, CurveCasted.Normal, CA2D.Radius, StAng, EndAng)
                                CurveToPoints_SegArcsOnly_AngleSnap(Ar, AngleSnapDegree, StP, Tolerance)
                                Ar.Dispose()
                            End If
                        ' Coincident, Empty and Point segments only print a debug line and add no
                        ' points.
                        Case Teigha.DatabaseServices.SegmentType.Coincident
                            Debug.Print("not handled yet")
                        Case Teigha.DatabaseServices.SegmentType.Empty
                            Debug.Print("not handled yet")
                        Case Teigha.DatabaseServices.SegmentType.Line
                            Dim LS As New Teigha.Geometry.Point3d(CurveCasted.GetPoint2dAt(AA).X, CurveCasted.GetPoint2dAt(AA).Y, CurveCasted.Elevation)
                            ' The Mod wraps the last index to vertex 0, so the closing segment of
                            ' a closed polyline ends at the first vertex.
                            Dim LE As New Teigha.Geometry.Point3d(CurveCasted.GetPoint2dAt((AA + 1) Mod CurveCasted.NumberOfVertices).X, CurveCasted.GetPoint2dAt((AA + 1) Mod CurveCasted.NumberOfVertices).Y, CurveCasted.Elevation)
                            If CurveCasted.Normal <> Teigha.Geometry.Vector3d.ZAxis Then
                                LS = LS.TransformBy(Mat)
                                LE = LE.TransformBy(Mat)
                            End If

                            addToPntToColl(LS, StP, Tolerance)
                            addToPntToColl(LE, StP, Tolerance)
                        Case Teigha.DatabaseServices.SegmentType.Point
                            Debug.Print("not handled yet")

                    End Select
                Next

            ElseIf CurveNameType = GetType(TD.DatabaseServices.Polyline2d).FullName Then

                Dim CurveCasted As TD.DatabaseServices.Polyline2d = CType(Curve, TD.DatabaseServices.Polyline2d)

                ' Polyline2d is sampled with a fixed chord height of 0.05 over length bounds,
                ' ignoring AngleSnapDegree, and without the parameter retry used in
                ' CurveToPoints_SegArcsOnly.
                Dim SPts() As TD.Geometry.PointOnCurve3d = Curve.GetGeCurve.GetSamplePoints(CurveCasted.GetDistanceAtParameter(CurveCasted.StartParam), CurveCasted.GetDistanceAtParameter(CurveCasted.EndParam), 0.05)

                For Each SPt As TD.Geometry.PointOnCurve3d In SPts
                    Dim rPt As Point3d = SPt.Point
                    addToPntToColl(rPt, StP, Tolerance)
                Next

            ElseIf CurveNameType = GetType(TD.DatabaseServices.Polyline3d).FullName Then

                Dim CurveCasted As TD.DatabaseServices.Polyline3d = CType(Curve, TD.DatabaseServices.Polyline3d)

                ' GetStretchPoints appends the vertices straight into StP, bypassing the tolerance
                ' thinning of addToPntToColl.
                CurveCasted.GetStretchPoints(StP)

            Else
                Throw New Exception("no valid curve-type for segmentation ('" & Curve.GetType.Name & "'), Source: TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints_SegArcsOnly_AngleSnap")
            End If

        ElseIf Curve Is Nothing Then
            Throw New Exception("no valid curve, Source: TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints_SegArcsOnly_AngleSnap")
        ElseIf AngleSnapDegree <= 0.0 Then
            Throw New Exception("no valid angle-snap value (" & Format(AngleSnapDegree, "0.000") & "), Source: TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.CurveToPoints_SegArcsOnly_AngleSnap")
        End If


        ' A curve of zero length passes none of the branches above, so it ends here and yields
        ' Nothing.
        If StP.Count = 0 Then
            StP.Dispose()
            StP = Nothing
        End If

        Return StP
    End Function

    ''' <summary>
    ''' Appends the arc's start point, then every point whose angle is a whole multiple of the snap
    ''' angle and lies strictly inside the arc, then the end point. Because the multiples are
    ''' counted from angle 0, neighbouring arcs share one angular grid.
    ''' </summary>
    Private Shared Sub CurveToPoints_SegArcsOnly_AngleSnap(ByRef Arc As TD.DatabaseServices.Arc, ByVal AngleSnapDegree As Double, ByRef DestPntColl As Point3dCollection, ByVal Tolerance As Double)

        If Not Arc Is Nothing AndAlso AngleSnapDegree > 0.0 Then

            If DestPntColl Is Nothing Then
                DestPntColl = New Point3dCollection
            End If

            Dim rpt As Point3d = Arc.StartPoint
            addToPntToColl(rpt, DestPntColl, Tolerance)

            '*** check if start/endp are at lowest/highest point
            '*** so that segmentation is optimal

            Dim ctr As Point3d = Arc.Center
            Dim RadArc As Double = Arc.Radius
            Dim SAng As Double = Arc.StartAngle
            Dim EAng As Double = Arc.EndAngle

            Dim MidA As Double = (EAng + SAng) / 2.0
            Dim OppA As Double = MidA + Math.PI

            Dim MidPt As Point3d = TORTERIOAcTools.getPolarPoint(ctr, RadArc, MidA)
            Dim OppPt As Point3d = TORTERIOAcTools.getPolarPoint(ctr, RadArc, OppA)
            Dim act As Point3d
            Dim distA As Double = Arc.GetClosestPointTo(MidPt, False).DistanceTo(MidPt)
            Dim distB As Double = Arc.GetClosestPointTo(OppPt, False).DistanceTo(OppPt)

            Dim WinkelSchr As Double = AngleSnapDegree * PI / 180.0

            ' For an upward normal the angles are walked upward. The other branch mirrors them
            ' with PI minus angle and walks downward, so points still run from StartPoint toward
            ' EndPoint.
            If Arc.Normal.Z > 0.0 Then
                ' Normalises SAng into (0, 2*PI] and raises EAng until it is at least SAng, so an
                ' arc crossing angle 0 becomes one increasing range.
                While SAng <= 0.0
                    SAng += 2 * PI
                End While
                While EAng < SAng
                    EAng += 2 * PI
                End While

                ' Finds the first multiple of the step strictly greater than SAng, so a grid angle
                ' that equals the start is not added twice.
                Dim i As Double = 0.0
                While i <= SAng
                    i += WinkelSchr
                End While

                ' Example: with a 15-degree step, SAng = 20 degrees and EAng = 100 degrees, i
                ' starts at 30 and adds 30, 45, 60, 75 and 90, then stops at 105.
                While i < EAng
                    act = TORTERIOAcTools.getPolarPoint(ctr, RadArc, i)
                    addToPntToColl(act, DestPntColl, Tolerance)
                    i += WinkelSchr
                End While
            Else
                ' This is the first branch mirrored: SAng is pushed below 0, EAng at or below
                ' SAng, and i steps down to the first multiple strictly below SAng.
                SAng = PI - SAng
                EAng = PI - EAng

                While SAng >= 0.0
                    SAng -= 2 * PI
                End While
                While EAng > SAng
                    EAng -= 2 * PI
                End While

                Dim i As Double = 0.0
                While i >= SAng
                    i -= WinkelSchr
                End While

                While i > EAng
                    act = TORTERIOAcTools.getPolarPoint(ctr, RadArc, i)
                    addToPntToColl(act, DestPntColl, Tolerance)
                    i -= WinkelSchr
                End While
            End If

            ' The exact end point closes the list, because the loop stops before reaching EAng.
            rpt = Arc.EndPoint
            addToPntToColl(rpt, DestPntColl, Tolerance)
        End If
    End Sub

    ''' <summary>
    ''' DestPntColl is ByRef, so a collection created here replaces the caller's Nothing. A point is
    ''' compared only with the last point added, so a repeat that is not consecutive is kept.
    ''' </summary>
    Private Shared Sub addToPntToColl(ByRef Pnt As Point3d, ByRef DestPntColl As Point3dCollection, ByVal Tolerance As Double)

        If DestPntColl Is Nothing Then
            DestPntColl = New Point3dCollection
        End If

        If DestPntColl.Count = 0 Then
            DestPntColl.Add(Pnt)
        Else
            ' A point is kept only when it is farther than Tolerance from the last point. For
            ' example, with Tolerance 0.01 and last point (0,0,0), the point (0.005,0,0) is
            ' dropped and (0.02,0,0) is added. With Tolerance 0.0, any point that differs at all
            ' is added.
            If DestPntColl.Item(DestPntColl.Count - 1).DistanceTo(Pnt) > Tolerance Then
                DestPntColl.Add(Pnt)
            End If
        End If
    End Sub

End Class
