' Builds three stages on top of each other: an outline polyline grown around the data points from
' readDgmPoints, a regular XY grid of points clipped to that outline and turned by AngRad, and Z
' values for that grid taken from nearby data points. updateDgm_GridZ calls updateDgm_GridXY when
' IsValid_GridXY is False, and that calls getDgmOutline when IsValid_Outline is False, so a stage
' is rebuilt only when its flag says it is stale. Later stages find the outline again through
' OutlineObjHandle. The grid travels as a 2D point array saved by saveDgmDetails_Grid and read
' back by readDgmGrid. Grid cells outside the outline hold Point3d.Origin, and the height step
' skips them.
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOTools
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports TeighaDb = Teigha.DatabaseServices
Imports TeighaGe = Teigha.Geometry
Imports BricscadAppServices = Bricscad.ApplicationServices
Imports System.Math
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Partial Public Class TORTERIODgmRaster

#Region "Outline"
    ''' <summary>
    ''' Grows a closed polyline around the data points and adds it to model space, returning its
    ''' ObjectId. It returns ObjectId.Null when there are no points or any step throws. It starts
    ''' from the extreme points, pulls in the first outside point it finds, and restarts the scan
    ''' after every change, then widens the result by the largest per-point value.
    ''' </summary>
    Private Function getOutlineAutomatically(ByRef TrAct As Transaction, ByRef DB As Database) As ObjectId
        getOutlineAutomatically = ObjectId.Null
        Dim doactivate As Boolean = True

        ' The value stored with each point is a distance: its maximum becomes the offset below,
        ' and containingDataPnts uses it as a radius around that point.
        Dim DgmPoints As Dictionary(Of Point3d, Double) = readDgmPoints(TrAct, DB)
        If DgmPoints.Count <= 0 Then
            doactivate = False
        End If

        If doactivate Then
            Try
                'get modelspace with WRITE!!!
                Dim ModelSpace As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForWrite)

                If doactivate Then
                    Dim DgmPnts As New List(Of VPoint)
                    Dim maxdist As Double = 0
                    For Each dgmptitem In DgmPoints
                        DgmPnts.Add(New VPoint(dgmptitem.Key))
                        ' maxdist ends as the largest value, e.g. values 0.5, 2 and 1.2 give an
                        ' offset of 2.
                        If dgmptitem.Value > maxdist Then maxdist = dgmptitem.Value
                    Next

                    If DgmPnts.Count > 0 Then
                        ' getNWSEPolyline removes the points it uses from DgmPnts, so the loop
                        ' below tests only the remaining points; the removed ones are already
                        ' vertices.
                        Dim NWSEPoly As Polyline = getNWSEPolyline(DgmPnts)
                        Dim drehen As Boolean = True
                        Dim MPoly As MPolygon_TORTERIO = New MPolygon_TORTERIO(NWSEPoly)
                        Dim Plne = New Plane
                        ' Each pass rebuilds MPoly from the current polyline and handles at most
                        ' one outside point. The loop ends when a whole pass changes nothing or
                        ' the polyline fails validPolyline.
                        While drehen
                            MPoly = New MPolygon_TORTERIO(NWSEPoly)
                            drehen = False
                            If Not MPoly Is Nothing Then
                                For Each DgmPnt In DgmPnts
                                    Dim Pnt = DgmPnt.Point3D
                                    ' A point lying exactly on a vertex counts as covered even if
                                    ' isInside2D rejects it.
                                    If Not MPoly.isInside2D(Pnt, 0) AndAlso Not isVertOfPolyline(Pnt, NWSEPoly) Then
                                        'now find closest segment of the polyline and add the pnt there
                                        Dim CloseSeg As Integer = 0
                                        Dim CloseSegPnt As Point3d
                                        Dim CloseSegPntDist As Double = Double.MaxValue
                                        ' For a closed polyline the segment count equals the
                                        ' vertex count, so index NumberOfVertices-1 is the closing
                                        ' segment back to vertex 0.
                                        For Segn As Integer = 0 To NWSEPoly.NumberOfVertices - 1
                                            Dim Seg = NWSEPoly.GetLineSegmentAt(Segn)
                                            Dim newCloseSegPnt As Point3d = Seg.GetClosestPointTo(Pnt).Point
                                            Dim newCloseSegPntDist As Double = newCloseSegPnt.DistanceTo(Pnt)
                                            If newCloseSegPntDist < CloseSegPntDist Then
                                                CloseSegPnt = newCloseSegPnt
                                                CloseSegPntDist = newCloseSegPntDist
                                                CloseSeg = Segn
                                            End If
                                        Next
                                        ' If the nearest point on the nearest segment is itself a
                                        ' vertex, the outside point replaces that vertex and the
                                        ' count stays the same. Otherwise the point is inserted
                                        ' after the segment's start vertex, e.g. nearest segment 2
                                        ' runs from vertex 2 to 3, so the point becomes the new
                                        ' vertex 3 and later vertices shift up.
                                        If isVertOfPolyline(CloseSegPnt, NWSEPoly) Then
                                            'segment directly crosses the polyline. Find index and modify this vertex
                                            For i As Integer = 0 To (NWSEPoly.NumberOfVertices - 1)
                                                If NWSEPoly.GetPoint3dAt(i).IsEqualTo(CloseSegPnt) Then
                                                    'modify this vertex
                                                    NWSEPoly.SetPointAt(i, Pnt.Convert2d(Plne))
                                                    drehen = True
                                                    DgmPnt.isInside = True
                                                    Exit For
                                                End If
                                            Next
                                        Else
                                            'add a new vertex
                                            NWSEPoly.AddVertexAt(CloseSeg + 1, Pnt.Convert2d(Plne), 0, 0, 0)
                                            drehen = True
                                            DgmPnt.isInside = True
                                        End If
                                    Else
                                        DgmPnt.isInside = True
                                    End If
                                    ' Leaving the For after any change makes the While rebuild
                                    ' MPoly, so the inside test always runs against the updated
                                    ' shape.
                                    If drehen Then
                                        Exit For
                                    End If
                                Next
                            Else
                                TORTERIOMessaging.MessageAdd2("Borderpoly was nothing", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                Exit While
                            End If
                            ' Growth stops once a change makes the shape self-crossing, open or
                            ' zero-area; that last change stays in the polyline.
                            If Not validPolyline(NWSEPoly) Then
                                Exit While
                            End If
                        End While
                        Dim DgmOutline As Polyline = NWSEPoly
                        ' Of the offset curves, only one whose area exceeds the current outline
                        ' and that passes validPolyline replaces it; otherwise the unoffset
                        ' polyline is kept.
                        Dim offsetcurve = NWSEPoly.GetOffsetCurves(maxdist)
                        For Each offsetcrv As Curve In offsetcurve
                            If offsetcrv.Area > DgmOutline.Area Then
                                If validPolyline(offsetcrv) Then
                                    DgmOutline = offsetcrv
                                End If
                            End If
                        Next
                        ' The outline goes onto the layer pDgmOutlineLayer, which createLayer
                        ' supplies, before it is added to the database.
                        DgmOutline.LayerId = createLayer(TrAct, DB, pDgmOutlineLayer, 7, -1, 0, "", True, True, 0)

                        Dim Blk As BlockTableRecord = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)
                        ' The new entity gets a usable ObjectId only after it is appended to model
                        ' space and registered with the transaction.
                        ModelSpace.AppendEntity(DgmOutline)
                        TrAct.AddNewlyCreatedDBObject(DgmOutline, True)
                        getOutlineAutomatically = DgmOutline.ObjectId
                    Else
                        TORTERIOMessaging.MessageAdd2("No points found", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        doactivate = False
                    End If
                End If
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Function error: " & ex.Message, Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                doactivate = False
            End Try
        End If

    End Function

    ''' <summary>
    ''' Matches by XY only: each vertex is compared with Pnt at Z = 0 using the default tolerance of
    ''' IsEqualTo, so a data point at any elevation matches a vertex at the same X and Y.
    ''' </summary>
    Private Function isVertOfPolyline(ByVal Pnt As Point3d, ByVal Polyline As Polyline) As Boolean
        isVertOfPolyline = False
        For k = 0 To Polyline.NumberOfVertices - 1
            If Polyline.GetPoint3dAt(k).IsEqualTo(New Point3d(Pnt.X, Pnt.Y, 0)) Then
                isVertOfPolyline = True
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Picks the points with the largest Y, smallest X, smallest Y and largest X, and joins them in
    ''' that order into a closed polyline. Strict comparisons keep the earliest point on ties. The
    ''' chosen points are removed from the caller's list. An empty list throws at PntColl(0).
    ''' </summary>
    Private Function getNWSEPolyline(ByRef PntColl As List(Of VPoint)) As Polyline
        getNWSEPolyline = New Polyline

        Dim Nord As VPoint = PntColl(0)
        Dim West As VPoint = PntColl(0)
        Dim South As VPoint = PntColl(0)
        Dim East As VPoint = PntColl(0)
        Dim Plne As New Plane

        For Each Pnt In PntColl
            If Pnt.Point3D.Y > Nord.Point3D.Y Then Nord = Pnt
            If Pnt.Point3D.X > East.Point3D.X Then East = Pnt
            If Pnt.Point3D.Y < South.Point3D.Y Then South = Pnt
            If Pnt.Point3D.X < West.Point3D.X Then West = Pnt
        Next

        ' After a removal Contains is False for that point, so a point that is extreme in two
        ' directions (e.g. both northmost and westmost) yields one vertex; the result has one to
        ' four vertices.
        If PntColl.Contains(Nord) Then
            PntColl.Remove(Nord)
            getNWSEPolyline.AddVertexAt(getNWSEPolyline.NumberOfVertices, Nord.Point3D.Convert2d(Plne), 0, 0, 0)
        End If
        If PntColl.Contains(West) Then
            PntColl.Remove(West)
            getNWSEPolyline.AddVertexAt(getNWSEPolyline.NumberOfVertices, West.Point3D.Convert2d(Plne), 0, 0, 0)
        End If
        If PntColl.Contains(South) Then
            PntColl.Remove(South)
            getNWSEPolyline.AddVertexAt(getNWSEPolyline.NumberOfVertices, South.Point3D.Convert2d(Plne), 0, 0, 0)
        End If
        If PntColl.Contains(East) Then
            PntColl.Remove(East)
            getNWSEPolyline.AddVertexAt(getNWSEPolyline.NumberOfVertices, East.Point3D.Convert2d(Plne), 0, 0, 0)
        End If
        getNWSEPolyline.Closed = True

    End Function

    ''' <summary>
    ''' Returns False for Nothing, for an open polyline, for zero or negative Area, or when
    ''' intersecting it with itself gives more points than it has vertices.
    ''' </summary>
    Private Function validPolyline(ByVal Polyline As Polyline) As Boolean
        validPolyline = True
        If Not Polyline Is Nothing Then
            Dim intersects As Point3dCollection = New Point3dCollection
            ' Adjacent segments meet at their shared vertices, so a count above the vertex count
            ' is treated as segments crossing each other.
            Polyline.IntersectWith(Polyline, Intersect.OnBothOperands, intersects, IntPtr.Zero, IntPtr.Zero)
            If intersects.Count > Polyline.NumberOfVertices Then validPolyline = False
            If Not Polyline.Closed Then validPolyline = False
            If Polyline.Area <= 0 Then validPolyline = False
        Else
            validPolyline = False
        End If
    End Function
#End Region

#Region "Grid XY"
    ''' <summary>
    ''' Returns IsValid_GridXY. The outline is built first only when IsValid_Outline is False, and
    ''' the grid only when IsValid_GridXY is False; with no open document the flag is returned
    ''' unchanged.
    ''' </summary>
    Private Function updateDgm_GridXY(ByRef TrAct As Transaction) As Boolean
        Dim doActivate As Boolean = True
        Dim AcadDoc As BricscadAppServices.Document = getAcadDoc()
        If Not AcadDoc Is Nothing Then

            If Not IsValid_Outline Then
                'create outline
                doActivate = getDgmOutline(TrAct, False, "", pDgmOutlineLayer, False, True)
            End If

            If doActivate Then
                'outline valid
                If Not IsValid_GridXY Then
                    'create the grid
                    Dim GridPnts(,) As Point3d = createGrid(AcadDoc, TrAct)
                    ' A missing or empty grid leaves IsValid_GridXY as it was.
                    If Not GridPnts Is Nothing AndAlso GridPnts.Length > 0 Then
                        IsValid_GridXY = saveDgmDetails_Grid(TrAct, GridPnts)
                    Else
                        'no pnts found
                        TORTERIOMessaging.MessageAdd2("", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If
            Else
                'outline not valid
                IsValid_GridXY = False
            End If

        End If
        Return IsValid_GridXY
    End Function

    ''' <summary>
    ''' Reads the outline through OutlineObjHandle, turns it by -AngRad about the origin, and shifts
    ''' it so its extents start at the origin; getGridPnts then lays the grid along the axes and
    ''' maps each point back. It returns Nothing with a message when the handle, the polyline or its
    ''' area is unusable, or when anything throws.
    ''' </summary>
    Private Function createGrid(ByRef AcadDoc As BricscadAppServices.Document, ByRef TrAct As Transaction) As Point3d(,)
        'this one actually creates the grid after the Pnts have been created
        createGrid = Nothing
        Dim DB As Database = AcadDoc.Database
        Dim ED As Editor = AcadDoc.Editor
        Dim activate As Boolean = True
        If activate Then
            Try

                If Not OutlineObjHandle = Nothing Then
                    Dim Outline As Polyline = TryCast(TrAct.GetObject(DB.GetObjectId(False, OutlineObjHandle, 0), OpenMode.ForRead), Polyline)
                    If Not Outline Is Nothing Then
                        ' A zero-area outline clears activate, so the grid step below is skipped.
                        If Outline.Area <= 0 Then
                            activate = False
                            createGrid = Nothing
                            TORTERIOMessaging.MessageAdd2("Border could not be converted to polyline. Grid was not created.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If

                        Dim AngRad As Double = Me.AngRad

                        'Now rotate the Border so the SE Point is closests to the orign

                        If activate Then
                            Dim MinAngNew As Double = 0
                            Dim MaxAngNew As Double = 0
                            If AngRad > 3 * PI / 2 OrElse (AngRad <= PI AndAlso AngRad > PI / 2) Then
                                MinAngNew = AngRad
                                MaxAngNew = AngRad + PI / 2
                            Else
                                MaxAngNew = AngRad
                                MinAngNew = AngRad + PI / 2
                            End If
                            ' Rotating by -AngRad makes the AngRad direction the X axis, e.g.
                            ' AngRad = PI/6 turns the outline 30 degrees clockwise.
                            Dim RotMatrix As Matrix3d = Matrix3d.Rotation(-AngRad, Vector3d.ZAxis, Point3d.Origin)

                            Dim OuterCurve00 As Curve = DirectCast(Outline.GetTransformedCopy(RotMatrix), Curve)
                            Dim Extents As Extents3d = OuterCurve00.GeometricExtents
                            ' After this shift the extents start at (0,0), so a grid index times
                            ' PntDist is its coordinate in this frame.
                            Dim DisplMatrix As Matrix3d = Matrix3d.Displacement(Extents.MinPoint.GetVectorTo(Point3d.Origin))
                            OuterCurve00.TransformBy(DisplMatrix)

                            Extents = OuterCurve00.GeometricExtents

                            Dim PntDist As Double = pGridSize
                            ' A non-positive pGridSize means the spacing is derived from one
                            ' fiftieth of the extents' diagonal, rounded to two significant
                            ' figures and stored back in pGridSize for later calls. E.g. diagonal
                            ' 1234 gives 24.68, scaled to 246.8 (Count 1), then to 24.68 (Count
                            ' 0), rounded to 25.
                            If PntDist <= 0 Then
                                PntDist = Extents.MaxPoint.DistanceTo(Extents.MinPoint) / 50
                                Dim Count As Integer = 0
                                While PntDist < 100
                                    PntDist = PntDist * 10
                                    Count += 1
                                End While
                                While PntDist > 100
                                    PntDist = PntDist / 10
                                    Count -= 1
                                End While
                                ' Count undoes the scaling: e.g. diagonal 5 gives 0.1, scaled up
                                ' to 100 with Count 3, then 100 × 10^-3 = 0.1.
                                PntDist = Round(PntDist, 0) * 10 ^ -Count
                                pGridSize = PntDist
                            End If

                            Dim ExtPoly As Polyline = New Polyline(4)
                            'create polyline to align the grid
                            ExtPoly.AddVertexAt(0, New Point2d(Extents.MinPoint.X, Extents.MinPoint.Y), 0, 0, 0)
                            ExtPoly.AddVertexAt(1, New Point2d(Extents.MinPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
                            ExtPoly.AddVertexAt(2, New Point2d(Extents.MaxPoint.X, Extents.MaxPoint.Y), 0, 0, 0)
                            ExtPoly.AddVertexAt(3, New Point2d(Extents.MaxPoint.X, Extents.MinPoint.Y), 0, 0, 0)
                            ExtPoly.Closed = True

                            Dim StartPnt As Point3d = Point3d.Origin
                            Dim MinVec As Vector3d = StartPnt.GetVectorTo(getPolarPoint(StartPnt, PntDist, MaxAngNew))
                            Dim MaxVec As Vector3d = StartPnt.GetVectorTo(getPolarPoint(StartPnt, PntDist, MinAngNew))

                            ' getGridPnts needs both matrices to send each grid point back to
                            ' drawing coordinates.
                            createGrid = getGridPnts(TrAct, Extents, ExtPoly, OuterCurve00, RotMatrix, DisplMatrix, PntDist)
                        Else
                            createGrid = Nothing
                            TORTERIOMessaging.MessageAdd2("Unknown error during grid creation. Grid was not created.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("Border could not be converted to polyline. Grid was not created.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        createGrid = Nothing
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Border Handle was invalid. Grid was not created.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    createGrid = Nothing
                End If
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Error running grid creation function. Grid was not created.", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                createGrid = Nothing
            End Try

        End If
    End Function

    ''' <summary>
    ''' Fills an array with points spaced PntDist in the shifted frame, starting at
    ''' Extents.MinPoint. Points inside OuterCurve00 are stored after mapping back through the
    ''' inverse displacement and inverse rotation; points outside are stored as Point3d.Origin.
    ''' Returns Nothing if any step throws.
    ''' </summary>
    Private Function getGridPnts(ByRef TrAct As Transaction,
          ByVal Extents As Extents3d,
          ByRef ExtPoly As Polyline,
          ByRef OuterCurve00 As Curve,
          ByVal RotMatrix As Matrix3d,
          ByVal DisplMatrix As Matrix3d,
          ByVal PntDist As Double) As Point3d(,)

        Dim GridArr = New With {.Arr = Nothing}
        ' Counts include both end lines. E.g. width 95, height 40 and PntDist 10 give Round(9.5) =
        ' 10 (Math.Round sends halves to even), plus 1, so 11 columns and 5 rows; the last column
        ' lies at 100, past the extents.
        Dim Countx As Integer = Round((Extents.MaxPoint.X - Extents.MinPoint.X) / PntDist, 0) + 1
        Dim County As Integer = Round((Extents.MaxPoint.Y - Extents.MinPoint.Y) / PntDist, 0) + 1
        ' VB array bounds are upper indices, so this holds Countx+1 by County+1 cells. The loops
        ' write only indices below Countx and County, so the last column and row keep the default
        ' Point3d, which equals Point3d.Origin. The first index is the column j (X), the second
        ' the row i (Y).
        GridArr.Arr = New Point3d(Countx, County) {}

        ' Only vertices are collected, so isInsidePoly treats bulged segments as straight chords.
        Dim OuterPoly As Polyline = TryCast(OuterCurve00, Polyline)
        Dim OuterPnts As Point3dCollection = New Point3dCollection
        For i = 0 To OuterPoly.NumberOfVertices - 1
            OuterPnts.Add(OuterPoly.GetPoint3dAt(i))
        Next

        Dim outerDesiredZ As Point3d = Point3d.Origin
        Dim StrtPnt As Point3d = Extents.MinPoint

        Try
            If Not pMultithreading Then
                For i = 0 To County - 1
                    For j = 0 To Countx - 1
                        Dim NewPntNoMtx As Vector3d = New Vector3d(j * PntDist, i * PntDist, 0)
                        Dim PntOutput As Point3d = StrtPnt.TransformBy(Matrix3d.Displacement(NewPntNoMtx))
                        Dim PntEndCoord As Point3d = PntOutput.TransformBy(DisplMatrix.Inverse)
                        ' Inverse displacement comes first, then inverse rotation, undoing the
                        ' rotate-then-shift order used in createGrid.
                        PntEndCoord = PntEndCoord.TransformBy(RotMatrix.Inverse)

                        ' The inside test uses PntOutput, in the shifted frame, because OuterPnts
                        ' come from the shifted copy.
                        Dim PntIsInsideOuter As Boolean = isInsidePoly(OuterPnts, PntOutput)

                        If Not PntIsInsideOuter Then
                            PntEndCoord = outerDesiredZ
                        End If
                        GridArr.Arr.SetValue(PntEndCoord, j, i)

                    Next
                Next
            Else
                ' Each (i, j) pair writes only its own cell and reads only shared inputs, so
                ' iterations don't depend on each other.
                Parallel.For(0, County, Sub(i)
                                                  Parallel.For(0, Countx, Sub(j)
                                                                              Dim NewPntNoMtx As Vector3d = New Vector3d(j * PntDist, i * PntDist, 0)
                                                                              Dim PntOutput As Point3d = StrtPnt.TransformBy(Matrix3d.Displacement(NewPntNoMtx))
                                                                              Dim PntEndCoord As Point3d = PntOutput.TransformBy(DisplMatrix.Inverse)
                                                                              PntEndCoord = PntEndCoord.TransformBy(RotMatrix.Inverse)

                                                                              Dim PntIsInsideOuter As Boolean = isInsidePoly(OuterPnts, PntOutput)

                                                                              If Not PntIsInsideOuter Then
                                                                                  PntEndCoord = outerDesiredZ
                                                                              End If
                                                                              GridArr.Arr.SetValue(PntEndCoord, j, i)

                                                                          End Sub)
                                              End Sub)

            End If

        Catch ex As System.Exception

            TORTERIOMessaging.MessageAdd2("Error calculating grid points: ", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            GridArr.Arr = Nothing
        End Try
        getGridPnts = GridArr.Arr
    End Function


    ''' <summary>
    ''' Winding test: sums getAngleDiff between the directions from Pnt to each pair of consecutive
    ''' vertices, including the closing pair back to vertex 0, then divides by 2π. An empty
    ''' collection throws at Item(0).
    ''' </summary>
    Private Function isInsidePoly(ByRef CurvePnts As Point3dCollection, ByRef Pnt As Point3d) As Boolean
        isInsidePoly = False
        Dim Pi2angSum As Double = 0
        Dim startangle As Double = getAngle(Pnt, CurvePnts.Item(0))
        Dim DeltaAng As Double = 0
        If Pnt.X = 18 AndAlso Pnt.Y = 6 Then
            Debug.Print("")
        End If
        For i = 1 To CurvePnts.Count - 1
            'now calculate the angle since the point and the others in the collection
            DeltaAng = getAngle(Pnt, CurvePnts(i))
            Pi2angSum += getAngleDiff(DeltaAng, startangle)
            startangle = DeltaAng
        Next
        DeltaAng = getAngle(Pnt, CurvePnts(0))
        Pi2angSum += getAngleDiff(DeltaAng, startangle)
        Pi2angSum /= (PI * 2)
        ' Inside only when the total is one full turn in either direction, within 0.0001; totals
        ' near zero or two turns count as outside.
        If Abs(Abs(Pi2angSum) - 1) < 0.0001 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Grid_Z"
    ''' <summary>
    ''' Returns IsValid_GridZ. The XY grid is built first when IsValid_GridXY is False, and heights
    ''' are recomputed only when IsValid_GridZ is False.
    ''' </summary>
    Private Function updateDgm_GridZ(ByRef TrAct As Transaction) As Boolean
        Dim doActivate As Boolean = True
        Dim AcadDoc As BricscadAppServices.Document = getAcadDoc()
        If Not AcadDoc Is Nothing Then
            If Not IsValid_GridXY Then
                'create the grid
                doActivate = updateDgm_GridXY(TrAct)
            End If
            If doActivate Then
                'gridXY valid
                If Not IsValid_GridZ Then
                    'create the heights
                    IsValid_GridZ = adjustGridHeights(AcadDoc, TrAct)
                End If
            Else
                'GridXY not valid
                IsValid_GridZ = False
            End If
        End If
        Return IsValid_GridZ
    End Function

    ''' <summary>
    ''' Loads the outline via OutlineObjHandle, the data points and the saved grid. It sets the Z of
    ''' every grid point not at Point3d.Origin from its closest data points, then saves the grid. It
    ''' returns the save result, or False when the outline is erased or missing, there are no data
    ''' points, no grid is stored, or anything throws.
    ''' </summary>
    Private Function adjustGridHeights(ByRef AcadDoc As BricscadAppServices.Document, ByRef TrAct As Transaction) As Boolean

        Dim doactivate As Boolean = True
        Dim DB As Database = AcadDoc.Database
        Dim ED As Editor = AcadDoc.Editor

        If doactivate Then
            Try
                Dim ModelSpace As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForRead)

                Dim olGridPoly As Polyline = TrAct.GetObject(DB.GetObjectId(False, OutlineObjHandle, 0), OpenMode.ForRead)
                Dim olGridCurve As Curve = Nothing
                If Not olGridPoly Is Nothing AndAlso Not olGridPoly.IsErased Then
                    olGridCurve = olGridPoly
                Else
                    doactivate = False
                End If
                If doactivate AndAlso olGridCurve Is Nothing Then doactivate = False

                If doactivate Then
                    Dim MPoly As New MPolygon_TORTERIO(olGridCurve)

                    Dim DgmPoints As Dictionary(Of Point3d, Double) = readDgmPoints(TrAct, DB)

                    If DgmPoints.Count <= 0 Then
                        TORTERIOMessaging.MessageAdd2("No Data points found", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        doactivate = False
                    End If

                    ' A Nothing result leaves doactivate False, so no heights are set and nothing
                    ' is saved.
                    Dim DgmGrid As myArrayPnt(,) = readDgmGrid(TrAct, DB)
                    If DgmGrid Is Nothing Then
                        'probably no dgm created
                        doactivate = False
                    End If
                    If doactivate Then
                        If pMultithreading Then
                            Parallel.For(0, DgmGrid.GetLength(0),
                                         Sub(i)
                                             Parallel.For(0, DgmGrid.GetLength(1),
                                                     Sub(j)
                                                         Dim gridpnt As Point3d = DgmGrid(i, j).Pnt
                                                         ' Origin marks cells outside the outline and
                                                         ' unwritten cells; they keep zero height.
                                                         If Not gridpnt.IsEqualTo(Point3d.Origin) Then
                                                             ' pPointsForZEval sets how many neighbours are
                                                             ' requested from getClosestDataPnts.
                                                             Dim closestDGMPnts As Dictionary(Of Point3d, Double) = getClosestDataPnts(DgmGrid(i, j).Pnt, DgmPoints, pPointsForZEval)
                                                             ' With no neighbours the grid point keeps its
                                                             ' current Z.
                                                             If closestDGMPnts Is Nothing OrElse closestDGMPnts.Count = 0 Then
                                                                 'skip this point, if no dgm point is present
                                                             Else
                                                                 Dim newheight As Double = getNewZ1(DgmGrid(i, j).Pnt, closestDGMPnts)
                                                                 Dim newgridpnt As Point3d = New Point3d(gridpnt.X, gridpnt.Y, newheight)
                                                                 ' Only X and Y are carried over; the cell is written
                                                                 ' by this iteration alone.
                                                                 DgmGrid(i, j).Pnt = newgridpnt
                                                             End If
                                                         End If
                                                     End Sub)
                                         End Sub)

                        Else
                            ' Same per-cell work as the parallel branch, done in order, assigning
                            ' the new point through each element's Pnt property.
                            For Each DgmGridPnt In DgmGrid
                                Dim gridpnt As Point3d = DgmGridPnt.Pnt
                                'now from these points, find the closest
                                If Not gridpnt.IsEqualTo(Point3d.Origin) Then
                                    Dim closestDGMPnts As Dictionary(Of Point3d, Double) = getClosestDataPnts(DgmGridPnt.Pnt, DgmPoints, pPointsForZEval)
                                    If closestDGMPnts Is Nothing OrElse closestDGMPnts.Count = 0 Then
                                        'skip this point, if no dgm point is present
                                    Else
                                        Dim newheight As Double = getNewZ1(DgmGridPnt.Pnt, closestDGMPnts)
                                        Dim newgridpnt As Point3d = New Point3d(gridpnt.X, gridpnt.Y, newheight)
                                        DgmGridPnt.Pnt = newgridpnt
                                    End If
                                End If
                            Next
                        End If
                    End If
                    If doactivate Then
                        'Save the DGM System variable
                        doactivate = saveDgmDetails_Grid(TrAct, DgmGrid)
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Border line invalid", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("function error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                doactivate = False
            End Try

        End If
        Return doactivate
    End Function

    ''' <summary>
    ''' Returns a height for Pnt using only its XY position. If Pnt lies within the radius
    ''' (dictionary value) of any data points, the lowest of their Z values wins. Otherwise it uses
    ''' inverse-distance weighting, measuring distance from each point's radius edge. Returns 0 if
    ''' anything throws.
    ''' </summary>
    Private Function getNewZ1(ByVal Pnt As Point3d, ByVal DataPnts As Dictionary(Of Point3d, Double)) As Double
        getNewZ1 = 0
        Try

            'calculate the new Pnt based on IDW
            Dim Plne = New Plane
            ' A default Plane is the XY plane, so Convert2d here just drops Z.
            Dim Pnt2d = Pnt.Convert2d(Plne)

            'there are 2 options now to calculate the height reference value from the closest dgm point:
            'creating an average between the surrounding points
            'taking the lowest value from the surrounding points

            Const AVG_CONST As Integer = 1
            Const LOWEST_CONST As Integer = 2
            Select Case LOWEST_CONST
                Case AVG_CONST
                    Dim sumval As Double = 0
                    Dim sumz As Double = 0
                    Dim sp As Double = 0
                    For Each DataPnt In DataPnts.Keys
                        sp = DataPnt.Convert2d(Plne).GetDistanceTo(Pnt2d)
                        If sp < 0.0000001 Then sp = 0.0000001 'if zero then overrule to value very close to 0
                        sumval += 1 / (sp)
                        sumz += (Pnt.Z) / (sp)
                    Next
                    getNewZ1 = sumz / sumval
                Case LOWEST_CONST
                    ' Keeps points whose horizontal distance to Pnt is at most their value, e.g. a
                    ' point 1.5 away with value 2 counts.
                    Dim li_pnts As Dictionary(Of Point3d, Double) = containingDataPnts(Pnt, DataPnts)
                    If li_pnts.Count > 0 Then
                        'point is within one point at least
                        Dim lowestZ As Double = Double.MaxValue
                        For Each pnt_sel In li_pnts.Keys
                            If pnt_sel.Z < lowestZ Then lowestZ = pnt_sel.Z
                        Next
                        getNewZ1 = lowestZ
                    Else
                        'use inverse distance weight idw to determine the new value of the point
                        Dim sumval As Double = 0
                        Dim sumz As Double = 0
                        For Each DataPnt In DataPnts
                            ' Subtracting the value lets a large radius pull the result toward
                            ' that point's height. Points covering Pnt were handled above, so sp1
                            ' is normally positive; exactly zero makes that point's Z the whole
                            ' result.
                            Dim sp1 As Double = DataPnt.Key.Convert2d(Plne).GetDistanceTo(Pnt2d) - DataPnt.Value
                            Dim lz As Double = DataPnt.Key.Z
                            If sp1 = 0 Then
                                sumval = 1
                                sumz = lz
                                Exit For
                            End If
                            ' E.g. A at distance 5, value 1, Z 10 weighs 1/4; B at distance 3,
                            ' value 0, Z 20 weighs 1/3. The result is (2.5 + 6.667) / 0.5833 ≈
                            ' 15.71.
                            Dim inv As Double = 1 / sp1
                            sumz += inv * lz
                            sumval += inv
                        Next
                        ' An empty DataPnts gives 0/0 = NaN; adjustGridHeights calls this only
                        ' with a non-empty set.
                        getNewZ1 = sumz / sumval
                    End If
            End Select
        Catch ex As System.Exception
            Debug.Print("")

        End Try
    End Function

    ''' <summary>
    ''' Returns a new dictionary of the data points whose XY distance from Pnt is at most their own
    ''' value; Z is ignored on both sides and neither argument is changed.
    ''' </summary>
    Private Function containingDataPnts(ByRef Pnt As Point3d, ByRef DataPnts As Dictionary(Of Point3d, Double)) As Dictionary(Of Point3d, Double)
        containingDataPnts = New Dictionary(Of Point3d, Double)
        Dim projPnt As Point3d = New Point3d(Pnt.X, Pnt.Y, 0)
        For Each DataPnt In DataPnts
            Dim projPntData As Point3d = New Point3d(DataPnt.Key.X, DataPnt.Key.Y, 0)
            Dim dist As Double = projPnt.DistanceTo(projPntData)
            If dist <= DataPnt.Value Then
                containingDataPnts.Add(DataPnt.Key, DataPnt.Value)
            End If
        Next
    End Function

#End Region

End Class
