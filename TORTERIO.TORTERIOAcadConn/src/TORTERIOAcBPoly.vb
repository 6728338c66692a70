' Builds a closed boundary polyline around a point the user picks inside a drawn area and appends
' it to model space. createBPoly asks for the point and uses the visible screen area as a crossing
' polygon to select objects. prepareBaseSelection breaks those objects into lines and arcs and
' feeds every pair of them to BPolyData. BPolyData records intersection and end points as
' BPolyPoint nodes and curves as BPolyEnt entries, both keyed by rounded coordinate strings, cuts
' each curve into BPolySegment pieces between its sorted points and prunes dead ends. findOutline
' then walks from node to node, each time taking the piece with the smallest counter-clockwise
' turn, until the polyline closes around the picked point. Everything runs in one transaction that
' createBPoly opens, commits only after appending the result, and disposes along with the
' temporary geometry.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports BricscadGeometry = Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports BricscadApp
Imports Teigha.Colors


Public Class TORTERIOAcBPoly
    ''' <summary>
    ''' Runs the whole command on the given document. Every failure ends in a message through
    ''' MessageAdd2 and not in an exception to the caller, including a cancelled point pick, which
    ''' getInnerPoint and getActiveViewPortCorners raise as exceptions.
    ''' </summary>
    Public Shared Sub createBPoly(ByRef AcadDoc As Document)
        Dim lastErrSysStartID As Long = MessagesLastID(MsgTypes.All)
        If AcadDoc Is Nothing Then
            MessageAdd2("No Document specified", Nothing, MsgTypes.All, False, Nothing)
            Exit Sub
        End If

        Dim TrAct As Transaction = Nothing
        Dim BaseData As BPolyData = Nothing

        Try
            ' Reading the selection and writing the result share this one transaction; if Commit
            ' is never reached, disposing it in Finally discards the change to model space.
            TrAct = AcadDoc.TransactionManager.StartTransaction

            'get innerpointadd
            Dim InnerPoint As Point3d = getInnerPoint(AcadDoc, "Punkt in Fläche zeigen: ", "Ungültiger Punkt oder Punktwahl abgebrochen")
            ' The four world-coordinate corners of the visible screen area bound the selection, so
            ' only objects touching the current view can form part of the boundary.
            Dim ActViewPorts As Point3dCollection = getActiveViewPortCorners(AcadDoc, TrAct, "Ungültige Koordinatenermittlung der Limits der aktuellen Ansicht")
            'Einen Bereich selektieren der das Innenpoly beinhaltet

            Dim RefSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
            ' Returns Nothing rather than an empty collection when nothing usable was selected,
            ' hence the double check below.
            Dim BaseSelection As ObjectIdCollection = getBaseSelection(AcadDoc, TrAct, ActViewPorts)
            If BaseSelection IsNot Nothing AndAlso BaseSelection.Count > 0 Then
                BaseData = prepareBaseSelection(AcadDoc, TrAct, BaseSelection)
            Else
                MessageAdd2("Keine Grenzelemente wählbar", Nothing, MsgTypes.All, False, Nothing)
            End If


            ' The first isReady call also builds and prunes the segments; findOutline calls it
            ' again, but the pSegmentsEvaluated flag makes that work happen only once.
            If BaseData IsNot Nothing AndAlso BaseData.isReady Then
                Dim GrenzPoly As Curve = findOutline(AcadDoc, TrAct, InnerPoint, BaseData)
                If GrenzPoly IsNot Nothing Then
                    ' The polyline from findOutline is not in the database yet; it is appended and
                    ' registered with the transaction before Commit, so from here on the
                    ' transaction owns it.
                    RefSpace.AppendEntity(GrenzPoly)
                    TrAct.AddNewlyCreatedDBObject(GrenzPoly, True)
                    TrAct.Commit()
                Else
                    MessageAdd2("Grenzpolylinie nicht erstellbar", Nothing, MsgTypes.All, False, Nothing)
                End If
            Else
                MessageAdd2("Geometrieelemente konnten nicht aufbereitet werden", Nothing, MsgTypes.All, False, Nothing)
            End If
        Catch ex As System.Exception
            MessageAdd2("Unbekannter Fehler aufgetreten", ex, MsgTypes.All, False, Nothing)
        Finally
            If BaseData IsNot Nothing Then
                ' Disposes the segment pieces and the temporary curves built from circles and
                ' exploded objects before the transaction goes away.
                BaseData.myFinalize()
                BaseData = Nothing
            End If

            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Tries intersection points as start vertices in rising distance from InnerPoint and returns
    ''' the first closed walk accepted as containing InnerPoint, or Nothing when every candidate
    ''' fails. Each rejected polyline is disposed here, so the caller receives at most one polyline
    ''' and must add it to the database or dispose it.
    ''' </summary>
    Public Shared Function findOutline(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef InnerPoint As Point3d, ByRef BaseData As BPolyData) As Curve
        Dim resCurve As Curve = Nothing

        If BaseData IsNot Nothing AndAlso BaseData.isReady Then
            ' Holds the distance of the start point just tried; each pass takes the nearest point
            ' strictly farther than this, so points at exactly the same distance as the previous
            ' candidate are passed over. Example: candidates at 2, 5, 5 and 9 are tried as 2, 5
            ' and 9.
            Dim lastDistRead As Double = 0
            While True
                Dim newDist As Double = Double.MaxValue
                Dim NearestPoint As BPolyPoint = Nothing

                For Each bpp As BPolyPoint In BaseData.pInterSectionPntColl
                    ' Only points still joined to at least two valid segments after pruning can
                    ' lie on a closed loop.
                    If bpp.SegmentsExisting > 1 Then
                        Dim distToInnerPnt As Double = bpp.getDistTo(InnerPoint)
                        'nur eins weiter, den nähesten finden
                        If distToInnerPnt < newDist AndAlso distToInnerPnt > lastDistRead Then
                            newDist = distToInnerPnt
                            NearestPoint = bpp
                        End If
                    End If
                Next
                If NearestPoint IsNot Nothing Then
                    lastDistRead = newDist
                    'Innen und aussen Point
                    Dim RefPoint As Point3d = InnerPoint
                    ' The first reference direction runs from the start vertex toward the point
                    ' halfway to InnerPoint, so the first turn is measured from the side of the
                    ' picked point.
                    Dim MidPoint As New Point3d((RefPoint.X + NearestPoint.pPnt.X) / 2, (RefPoint.Y + NearestPoint.pPnt.Y) / 2, (RefPoint.Z + NearestPoint.pPnt.Z) / 2)
                    Dim currBPP As BPolyPoint = NearestPoint
                    Dim pPoly As New Polyline
                    pPoly.AddVertexAt(pPoly.NumberOfVertices, New Point2d(currBPP.pPnt.X, currBPP.pPnt.Y), 0, 0, 0)

                    ' Each pass appends one segment. The walk stops when the polyline closes, when
                    ' no segment can be chosen, or when appending fails; the last two cases leave
                    ' pPoly as Nothing.
                    Do While pPoly IsNot Nothing AndAlso pPoly.Closed = False AndAlso currBPP IsNot Nothing
                        ' getBestSegment measures its turn from this vector, so it must point from
                        ' the current vertex back toward where the walk came from.
                        Dim lastVector As Vector3d = currBPP.pPnt.GetVectorTo(MidPoint)
                        Dim BestSegment As BPolySegment = currBPP.getBestSegment(lastVector)
                        If BestSegment IsNot Nothing Then
                            If BestSegment.addSegmetToPoly(pPoly) = False Then
                                pPoly.Dispose()
                                pPoly = Nothing
                            Else

                                If pPoly.Closed = True Then
                                    'fertig
                                Else
                                    ' Stops a walk that never closes: beyond 10000 vertices this
                                    ' attempt is dropped and the next start point is tried.
                                    If pPoly.NumberOfVertices > 10000 Then
                                        Debug.Print("")
                                        pPoly.Dispose()
                                        pPoly = Nothing
                                    Else
                                        ' From now on the reference runs from the new vertex back
                                        ' to the middle of the segment just walked, so the next
                                        ' pick is the first exit counter-clockwise from the
                                        ' incoming piece. Example: incoming midpoint due west (180
                                        ' degrees); an exit whose midpoint lies north gives 90-180
                                        ' = -90, normalised to 270, and one lying south gives 90,
                                        ' so the south exit is taken.
                                        MidPoint = BestSegment.PntMid
                                        RefPoint = pPoly.GetPoint3dAt(pPoly.NumberOfVertices - 2)
                                        ' The new end vertex is looked up by its rounded key and
                                        ' must already be a recorded point; a missing key makes
                                        ' the collection lookup throw, and the command then ends
                                        ' in createBPoly's handler.
                                        currBPP = BaseData.pInterSectionPntColl(BPolyPoint.getKey(pPoly.GetPoint3dAt(pPoly.NumberOfVertices - 1)))
                                    End If
                                End If
                            End If
                        Else
                            pPoly.Dispose()
                            pPoly = Nothing
                        End If
                    Loop
                    If pPoly IsNot Nothing AndAlso pPoly.Closed = True Then
                        ' The closed walk is kept only when isInside2D on this wrapper returns
                        ' True for InnerPoint with tolerance 0.01; otherwise it is disposed and
                        ' the next start point is tried.
                        Dim NewMPoly As New MPolygon_TORTERIO(CType(pPoly, Curve))
                        If NewMPoly.isInside2D(InnerPoint, 0.01) = True Then
                            resCurve = pPoly
                            'erstellung Start abbruch nach gefundenem polygon
                            Exit While
                        Else
                            pPoly.Dispose()
                        End If
                    Else
                        If pPoly IsNot Nothing Then pPoly.Dispose()
                    End If
                Else
                    Exit While
                End If
            End While


        Else
            MessageAdd2("Geometrieelemente konnten nicht aufbereitet werden", Nothing, MsgTypes.All, False, Nothing)
        End If


        Return resCurve
    End Function

    ''' <summary>
    ''' Holds the graph the outline search runs on. pInterSectionPntColl maps rounded point keys to
    ''' BPolyPoint nodes and pInterSectionEntColl maps curve keys to BPolyEnt entries. Data comes in
    ''' pair by pair through addData, segments are built once by evalSegments, and myFinalize must
    ''' run at the end because the segment pieces and the split or exploded curves are not in the
    ''' database.
    ''' </summary>
    Public Class BPolyData
        Friend pInterSectionPntColl As New Collection
        Friend pInterSectionEntColl As New Collection

        ''' <summary>
        ''' Set after the first evalSegments so that later isReady calls return at once and do not
        ''' add every segment a second time.
        ''' </summary>
        Private pSegmentsEvaluated As Boolean = False
        Friend Sub New()

        End Sub
        Public Sub myFinalize()
            ' The pieces built for the segments are disposed first, then the curves.
            If pInterSectionPntColl IsNot Nothing Then
                For Each Bpnt As BPolyPoint In pInterSectionPntColl
                    Bpnt.myFinalize()
                Next
            End If
            If pInterSectionEntColl IsNot Nothing AndAlso pInterSectionEntColl.Count > 0 Then
                For Each Bent As BPolyEnt In pInterSectionEntColl
                    Bent.myFinalize()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Records the two curves only if they intersect each other, counting only intersections
        ''' that lie on both curves. A pair without intersections adds nothing, so a curve that
        ''' crosses or touches no other selected curve never enters the graph. For an intersecting
        ''' pair, both curves, each intersection point and all four end points are registered, and
        ''' each point and curve is linked to the other.
        ''' </summary>
        Friend Sub addData(ByRef Ent1 As Curve, ByRef Ent2 As Curve)
            Dim intPnts As Point3dCollection = TORTERIOAcTools.getIntersectPoints(Ent1, Ent2, Intersect.OnBothOperands)
            If intPnts IsNot Nothing AndAlso intPnts.Count > 0 Then
                ' Curves of the same type whose rounded end and middle points agree share one
                ' BPolyEnt. An identical copy of a curve is therefore treated as the same curve,
                ' even when it is drawn in the opposite direction.
                Dim Ent1Key As String = BPolyEnt.getKey(Ent1)
                Dim Ent1B As BPolyEnt = Nothing
                If pInterSectionEntColl.Contains(Ent1Key) Then
                    Ent1B = pInterSectionEntColl(Ent1Key)
                Else
                    Ent1B = New BPolyEnt(Ent1)
                    pInterSectionEntColl.Add(Ent1B, Ent1B.Key)
                End If
                Dim Ent2Key As String = BPolyEnt.getKey(Ent2)
                Dim Ent2B As BPolyEnt = Nothing
                If pInterSectionEntColl.Contains(Ent2Key) Then
                    Ent2B = pInterSectionEntColl(Ent2Key)
                Else
                    Ent2B = New BPolyEnt(Ent2)
                    pInterSectionEntColl.Add(Ent2B, Ent2B.Key)
                End If

                'Intersections Points aufzeichnen
                For Each pIntersectionPoint As Point3d In intPnts
                    Dim PointsKey As String = BPolyPoint.getKey(pIntersectionPoint)
                    Dim pIntersectionBPP As BPolyPoint = Nothing
                    ' An existing point with the same rounded key is reused, so a spot where three
                    ' or more curves cross collects all of them on one node.
                    If pInterSectionPntColl.Contains(PointsKey) Then
                        pIntersectionBPP = pInterSectionPntColl.Item(PointsKey)
                        pIntersectionBPP.addEntity(Ent1B)
                        pIntersectionBPP.addEntity(Ent2B)
                    Else
                        pIntersectionBPP = New BPolyPoint(pIntersectionPoint, Ent1B, Ent2B)
                        pInterSectionPntColl.Add(pIntersectionBPP, PointsKey)
                    End If
                    Ent1B.addPnt(pIntersectionBPP)
                    Ent2B.addPnt(pIntersectionBPP)
                Next

                'Punkte recorden
                For PntCode = 0 To 3
                    Dim CurrEnt As BPolyEnt = Nothing
                    Dim PointTaken As Point3d
                    Select Case PntCode
                        Case 0
                            PointTaken = Ent1.StartPoint
                            CurrEnt = Ent1B
                        Case 1
                            PointTaken = Ent1.EndPoint
                            CurrEnt = Ent1B
                        Case 2
                            PointTaken = Ent2.StartPoint
                            CurrEnt = Ent2B
                        Case 3
                            PointTaken = Ent2.EndPoint
                            CurrEnt = Ent2B
                    End Select
                    Dim PointsKey As String = BPolyPoint.getKey(PointTaken)
                    Dim pEndPointBPP As BPolyPoint = Nothing
                    If pInterSectionPntColl.Contains(PointsKey) Then
                        pEndPointBPP = pInterSectionPntColl.Item(PointsKey)
                        pEndPointBPP.addEntity(CurrEnt)
                    Else
                        pEndPointBPP = New BPolyPoint(PointTaken, CurrEnt)
                        pInterSectionPntColl.Add(pEndPointBPP, PointsKey)
                    End If
                    CurrEnt.addPnt(pEndPointBPP)
                Next
            Else
                'keine Break weil ohne Schnittpunkt die Geometry nicht gültig ist
            End If

        End Sub

        ''' <summary>
        ''' Returns True only when at least one curve and one point were recorded and evalSegments
        ''' succeeded. The first call therefore builds the segments, which is why it must come
        ''' before findOutline.
        ''' </summary>
        Public Function isReady() As Boolean
            Dim resBool As Boolean = True
            If resBool = True Then
                resBool = pInterSectionEntColl IsNot Nothing AndAlso pInterSectionEntColl.Count > 0
            End If
            If resBool = True Then
                resBool = pInterSectionPntColl IsNot Nothing AndAlso pInterSectionPntColl.Count > 0
            End If
            If resBool = True Then
                resBool = evalSegments()
            End If
            Return resBool
        End Function
        ''' <summary>
        ''' For each curve, the points on it are sorted by distance along the curve, and every
        ''' neighbouring pair becomes one BPolySegment registered at both its ends. Example: a line
        ''' of length 10 with ends at 0 and 10 and a crossing at 3 yields the pieces 0-3 and 3-10.
        ''' </summary>
        Friend Function evalSegments() As Boolean
            'Segmentliste erstellen sortiert nach Punkterste
            'von Punkt zu Punkt gehen und nächstes Segment suchen
            'Bis sich die Punkte schliessen
            If pSegmentsEvaluated = False Then
                For Each BEnt As BPolyEnt In pInterSectionEntColl
                    ' SortedList.Add throws on a key already present, so of two points at the same
                    ' distance along the curve only the first is kept; the second is skipped in
                    ' the empty Catch.
                    Dim SEntSegPnts As New System.Collections.Generic.SortedList(Of Double, BPolySegmentVertex)()
                    For Each PntA As BPolyPoint In BEnt.Pnts
                        Dim PntAP As New BPolySegmentVertex(BEnt, PntA)
                        Try
                            SEntSegPnts.Add(PntAP.DistOnEnt, PntAP)
                        Catch ex As System.Exception
                            'doppelte werte provozieren einen fehler
                        End Try
                    Next
                    'Segmente definieren
                    Dim SEntSegPntsEnumerator As System.Collections.Generic.IEnumerator(Of System.Collections.Generic.KeyValuePair(Of Double, BPolySegmentVertex)) = SEntSegPnts.GetEnumerator()
                    Dim SPntP1 As BPolySegmentVertex = Nothing
                    Dim SPntP2 As BPolySegmentVertex = Nothing
                    While (SEntSegPntsEnumerator.MoveNext())
                        Dim SPntCurr As BPolySegmentVertex = SEntSegPntsEnumerator.Current.Value
                        ' The first element has no predecessor yet, so no segment is made for it;
                        ' every later element closes a segment with the one before it.
                        If SPntP2 Is Nothing Then
                            SPntP1 = SPntCurr
                        Else
                            Dim BPSeg As New BPolySegment(BEnt, SPntP2.Pnt, SPntCurr.Pnt)
                            ' Both ends are found through the rounded keys of the new piece's own
                            ' start and end points, so these must round to the same values as the
                            ' recorded points or the lookup throws.
                            Dim StartPoi As BPolyPoint = pInterSectionPntColl.Item(BPolyPoint.getKey(BPSeg.PntStart))
                            StartPoi.addSegment(BPSeg)
                            Dim EndPoi As BPolyPoint = pInterSectionPntColl.Item(BPolyPoint.getKey(BPSeg.PntEnd))
                            EndPoi.addSegment(BPSeg)
                        End If
                        SPntP2 = SPntCurr
                    End While

                Next

                'erkennen der Geometrieelemente mit nur einem Segment und ausserhalb der Bestfitgrenze erfolgt automatisch weil Fehler ok
                'Auflösen der Punkte mit nur einem Segment solange als minimum einer besitzt so wird die Schleife fortgesetzt.
                Dim NeedCleanup As Boolean = True
                Dim FoundNoSegment As Boolean = True
                While (NeedCleanup = True AndAlso FoundNoSegment = True)
                    NeedCleanup = False
                    FoundNoSegment = False
                    For Each pPnt As BPolyPoint In pInterSectionPntColl
                        Select Case pPnt.SegmentsExisting
                            Case 0 'seltsam weil vorher ein Segment vorhanden war
                            Case 1
                                ' The segment object is shared with the point at its other end, so
                                ' that point sees one valid segment fewer in this pass or the
                                ' next.
                                pPnt.disableLastSeg()
                                NeedCleanup = True
                            Case Is > 1
                                FoundNoSegment = True
                        End Select
                    Next
                End While
                ' This is set even when pruning leaves no point with two or more segments;
                ' findOutline then finds no start point and returns Nothing.
                pSegmentsEvaluated = True

            End If
            Return pSegmentsEvaluated
        End Function
    End Class

    ''' <summary>
    ''' A node of the graph: one recorded location, the curves through it and the segment pieces
    ''' that start or end there. Its identity is its rounded key, so separate calculations that land
    ''' on the same five-decimal coordinates share one node.
    ''' </summary>
    Private Class BPolyPoint
        ''' <summary>
        ''' Coordinates are rounded to this many decimals, both for keys and for merging points; two
        ''' points merge only when all three rounded coordinates agree. Example: x values of
        ''' 1.000004 and 0.999996 both round to 1.00000 and merge.
        ''' </summary>
        Private Const RoundDigits As Integer = 5
        Friend pPnt As Point3d
        Private pPntTolerance As Point3d
        Private pEntColl As New Collection
        Friend pSegColl As New Collection

        Friend Sub New(ByRef Pnt As Point3d, ByRef Ent As BPolyEnt)
            pPnt = Pnt
            addEntity(Ent)
        End Sub
        Friend Sub New(ByRef Pnt As Point3d, ByRef Ent1 As BPolyEnt, ByRef Ent2 As BPolyEnt)
            pPnt = Pnt
            pPntTolerance = getPntRounded(Pnt)
            addEntity(Ent1)
            addEntity(Ent2)
        End Sub
        Friend Sub myFinalize()
            If pSegColl IsNot Nothing Then
                For Each psEnt As BPolySegment In pSegColl
                    'Entitäten
                    psEnt.myFinalize()
                Next
            End If
        End Sub
        Friend Sub addEntity(ByRef Ent As BPolyEnt)
            'kann auch mehrere male mit der selben Enity aufgerufen werden
            If pEntColl.Contains(Ent.Key) = False Then pEntColl.Add(Ent, Ent.Key)
        End Sub
        ''' <summary>
        ''' Segments are not checked for duplicates here; evalSegments calls this once for each end
        ''' of a piece.
        ''' </summary>
        Friend Sub addSegment(ByRef BPolySeg As BPolySegment)
            pSegColl.Add(BPolySeg)
        End Sub
        Friend Function Key() As String
            Return getKey(pPnt)
        End Function
        Friend Function getDistTo(ByRef Pnt As Point3d) As Double
            Return Pnt.DistanceTo(pPnt)
        End Function
        ''' <summary>
        ''' Measures in the XY plane the counter-clockwise angle from LastVec to the direction
        ''' toward each valid segment's midpoint, normalised to 0 to 2 pi. It returns the segment
        ''' with the smallest angle above 0.000001, or Nothing if none qualifies. The lower limit
        ''' excludes a segment whose midpoint lies exactly along LastVec, which after the first step
        ''' is the segment just walked.
        ''' </summary>
        Friend Function getBestSegment(LastVec As Vector3d) As BPolySegment
            'liefert das Segment denn den kleinsten Winkel von allen im Uhrzeigersinn zurück, geht von einem Pointer1 bis 2 aus
            Dim resSegment As BPolySegment = Nothing
            Dim Angle As Double = Double.MaxValue
            ' New Plane is the world XY plane, so AngleOnPlane yields the direction angle
            ' counter-clockwise from the X axis.
            Dim lastAngle As Double = LastVec.AngleOnPlane(New Plane)

            For Each pSeg As BPolySegment In pSegColl
                If pSeg.pIsValid = True Then
                    Dim CurrVect As Vector3d = pPnt.GetVectorTo(pSeg.PntMid)
                    Dim CurrAngle As Double = CurrVect.AngleOnPlane(New Plane)
                    Dim newAngle As Double = CurrAngle - lastAngle
                    'Anfang oder Ende des Segments? spielt keine Rolle
                    Do While newAngle > 2 * Math.PI : newAngle = newAngle - 2 * Math.PI : Loop 'keine Rückwärtsbogen
                    ' Example: a last direction of 300 degrees and a segment direction of 30
                    ' degrees give -270, which becomes 90.
                    Do While newAngle < 0 : newAngle = newAngle + 2 * Math.PI : Loop  'kleinster Winkel soll gewählt werden
                    If newAngle > 0.000001 Then
                        If newAngle < Angle Then
                            Angle = newAngle
                            resSegment = pSeg
                        End If
                    End If
                End If
            Next
            Return resSegment
        End Function

        ''' <summary>
        ''' Counts only segments not yet disabled by pruning; both the pruning loop and the
        ''' start-point choice in findOutline rely on this count.
        ''' </summary>
        Friend Function SegmentsExisting() As Integer
            Dim resInt As Integer = 0
            If pSegColl IsNot Nothing Then
                For Each pSeg As BPolySegment In pSegColl
                    If pSeg.pIsValid Then
                        resInt = resInt + 1
                    End If
                Next
            End If
            Return resInt
        End Function

        ''' <summary>
        ''' Acts only on a point with exactly one valid segment and invalidates that segment, which
        ''' is the same object held by the point at its other end.
        ''' </summary>
        Friend Sub disableLastSeg()
            If SegmentsExisting() = 1 Then
                If pSegColl IsNot Nothing Then
                    For Each pSeg As BPolySegment In pSegColl
                        If pSeg.pIsValid Then
                            pSeg.pIsValid = False
                            Exit For
                        End If
                    Next
                End If
            End If
        End Sub


        Friend Shared Function getPntRounded(ByRef Pnt As Point3d) As Point3d
            Dim resPnt As New Point3d(Math.Round(Pnt.X, RoundDigits), Math.Round(Pnt.Y, RoundDigits), Math.Round(Pnt.Z, RoundDigits))
            Return resPnt
        End Function
        ''' <summary>
        ''' Joins the rounded X, Y and Z with '|', each written with five decimals in the current
        ''' culture's number format. Example: (2.5, 1.2345678, 0) becomes 2.50000|1.23457|0.00000
        ''' where the decimal separator is a point.
        ''' </summary>
        Friend Shared Function getKey(ByRef Pnt As Point3d) As String
            Dim resPnt As Point3d = getPntRounded(Pnt)
            Dim resStr As String = ""
            resStr = resStr & Format(resPnt.X, "0." & StrDup(RoundDigits, "0"))
            resStr = resStr & "|"
            resStr = resStr & Format(resPnt.Y, "0." & StrDup(RoundDigits, "0"))
            resStr = resStr & "|"
            resStr = resStr & Format(resPnt.Z, "0." & StrDup(RoundDigits, "0"))

            Return resStr
        End Function
    End Class

    ''' <summary>
    ''' Wraps one line or arc taking part in the graph, together with the points recorded on it. It
    ''' is keyed by type and geometry, so equal curves collapse into one entry.
    ''' </summary>
    Private Class BPolyEnt
        Friend pCurve As Curve
        Private pPnts As New Collection
        Private pSegmentVertizes As System.Collections.Generic.SortedList(Of Double, BPolySegmentVertex) = Nothing
        Friend Sub New(ByRef Curve As Curve)
            pCurve = Curve
        End Sub
        ''' <summary>
        ''' Only curves without a valid ObjectId are disposed, meaning the arcs made from circles
        ''' and the pieces from exploding; curves opened from the database belong to the
        ''' transaction.
        ''' </summary>
        Friend Sub myFinalize()
            If pCurve IsNot Nothing AndAlso Not pCurve.ObjectId.IsValid Then
                If Not pCurve.IsDisposed Then pCurve.Dispose()
            End If
        End Sub

        Friend Sub addPnt(ByRef Pnt As BPolyPoint)
            If pPnts.Contains(Pnt.Key) = False Then pPnts.Add(Pnt, Pnt.Key)
        End Sub
        Friend Function Key() As String
            Return getKey(pCurve)
        End Function
        Friend ReadOnly Property Pnts As Collection
            Get
                Return pPnts
            End Get
        End Property
        ''' <summary>
        ''' Orders the end points by X, and by Y when the X values are equal, so the key is the same
        ''' whichever way the curve runs. The point at the middle parameter tells apart, for
        ''' example, two arcs that share both ends but bulge to opposite sides. Example: lines
        ''' (5,0)-(0,0) and (0,0)-(5,0) both give Line, then the rounded (0,0,0), (2.5,0,0) and
        ''' (5,0,0).
        ''' </summary>
        Friend Shared Function getKey(ByRef Curve As Curve) As String
            Dim resStr As String = ""
            Dim pStart As Point3d = Curve.StartPoint
            Dim pEnd As Point3d = Curve.EndPoint
            Dim pMid As Point3d = Curve.GetPointAtParameter((Curve.StartParam + Curve.EndParam) / 2)
            Dim pA As Point3d
            Dim pB As Point3d
            If pStart.X < pEnd.X Then
                pA = pStart
                pB = pEnd
            ElseIf pStart.X = pEnd.X Then
                If pStart.Y < pEnd.Y Then
                    pA = pStart
                    pB = pEnd
                Else
                    pA = pEnd
                    pB = pStart
                End If
            Else
                pA = pEnd
                pB = pStart
            End If
            resStr = Curve.GetType.Name
            resStr = resStr & "|"
            resStr = resStr & BPolyPoint.getKey(pA)
            resStr = resStr & "|"
            resStr = resStr & BPolyPoint.getKey(pMid)
            resStr = resStr & "|"
            resStr = resStr & BPolyPoint.getKey(pB)
            Return resStr
        End Function

    End Class
    ''' <summary>
    ''' Pairs a recorded point with its position along one curve; evalSegments uses that position as
    ''' the sort value that fixes the order in which the curve is cut.
    ''' </summary>
    Private Class BPolySegmentVertex
        Private pBaseEnt As BPolyEnt = Nothing
        Private pPnt As Point3d
        Private pDistOnEnt As Double
        Friend Sub New(ByRef BaseEnt As BPolyEnt, ByRef Pnt As BPolyPoint)
            pBaseEnt = BaseEnt
            pPnt = Pnt.pPnt
            Try
                ' The distance along the curve is the sort key for splitting. A point whose
                ' projection falls within 0.00001 of the start but lies off the curve gets
                ' minus its distance to the start point, so it sorts before the start. Likewise
                ' within 0.00001 of the end the gap to the end point is added, so it sorts
                ' after. Example: on a line of length 10, a point 0.3 past the end
                ' projects to 10 and gets 10.3; a point 0.2 before the start gets -0.2.
                pDistOnEnt = BaseEnt.pCurve.GetDistAtPoint(BaseEnt.pCurve.GetClosestPointTo(pPnt, False))
                If pDistOnEnt < 0.00001 Then
                    Dim D2Start As Double = BaseEnt.pCurve.StartPoint.DistanceTo(pPnt)
                    If Not D2Start = pDistOnEnt Then
                        pDistOnEnt = -1 * D2Start
                    End If
                ElseIf pDistOnEnt > TORTERIOAcTools.CurveLength(BaseEnt.pCurve) - 0.00001 Then
                    Dim D2End As Double = BaseEnt.pCurve.EndPoint.DistanceTo(pPnt)
                    If Not D2End = pDistOnEnt Then
                        pDistOnEnt = pDistOnEnt + D2End
                    End If
                End If
            Catch ex As System.Exception
                ' On failure pDistOnEnt keeps the value it had reached, 0 if the first lookup
                ' threw, so evalSegments may then drop the point as a duplicate distance.
                Debug.Print("")
                '(Geometry.GeometryException, pnt nicht auf Curve war ev Fehler beim Aufrufer HatchLoops)
            End Try
        End Sub
        Friend ReadOnly Property DistOnEnt As Double
            Get
                Return pDistOnEnt
            End Get
        End Property
        Friend ReadOnly Property Pnt As Point3d
            Get
                Return pPnt
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A new Line or Arc outside the database covering the part of a curve between two neighbouring
    ''' recorded points, with its midpoint cached. Pruning clears pIsValid, and both the walk and
    ''' the segment counts skip invalid pieces.
    ''' </summary>
    Private Class BPolySegment
        Private pSegEnt As Curve = Nothing
        Private pSegDistStart As Double
        Private pSegDistEnd As Double
        Private pMidPoint As Point3d
        Friend pIsValid As Boolean = True
        Friend Sub New(ByRef BaseEnt As BPolyEnt, ByRef PntStart As Point3d, ByRef PntEnd As Point3d)
            pSegDistStart = BaseEnt.pCurve.GetDistAtPoint(BaseEnt.pCurve.GetClosestPointTo(PntStart, False))
            pSegDistEnd = BaseEnt.pCurve.GetDistAtPoint(BaseEnt.pCurve.GetClosestPointTo(PntEnd, False))
            ' Only lines and arcs need handling because explodeEnts passes nothing else on. The
            ' new arc keeps the base arc's centre, normal and radius and takes its start and end
            ' angles from TORTERIOAcTools.getAngle for each point.
            Select Case BaseEnt.pCurve.GetType.Name
                Case GetType(Line).Name
                    pSegEnt = New Line(PntStart, PntEnd)
                Case GetType(Arc).Name
                    Dim baseEntArc As Arc = BaseEnt.pCurve
                    pSegEnt = New Arc(baseEntArc.Center, baseEntArc.Normal, baseEntArc.Radius, TORTERIOAcTools.getAngle(baseEntArc.Center, PntStart), TORTERIOAcTools.getAngle(baseEntArc.Center, PntEnd))
            End Select
            ' getBestSegment aims at this midpoint, and findOutline uses it as the next reference
            ' point after the piece is walked.
            pMidPoint = pSegEnt.GetPointAtParameter((pSegEnt.StartParam + pSegEnt.EndParam) / 2)
        End Sub
        Friend Sub myFinalize()
            ' A piece is registered at both of its end points, so it may come here twice.
            If Not pSegEnt.IsDisposed AndAlso Not pSegEnt.IsTransactionResident Then pSegEnt.Dispose()
        End Sub
        Friend ReadOnly Property SegDistStart As Double
            Get
                Return pSegDistStart
            End Get
        End Property
        Friend ReadOnly Property SegEnt As Curve
            Get
                Return pSegEnt
            End Get
        End Property
        Friend ReadOnly Property PntStart As Point3d
            Get
                Return pSegEnt.StartPoint
            End Get
        End Property
        Friend ReadOnly Property PntMid As Point3d
            Get
                Return pMidPoint
            End Get
        End Property
        Friend ReadOnly Property PntEnd As Point3d
            Get
                Return pSegEnt.EndPoint
            End Get
        End Property

        ''' <summary>
        ''' Appends this piece to the walk: whichever end is farther from the last vertex becomes
        ''' the new vertex, so a piece can be walked in either direction. Any exception returns
        ''' False, and findOutline then drops the polyline.
        ''' </summary>
        Friend Function addSegmetToPoly(ByRef Poly As Polyline) As Boolean
            Dim resBool As Boolean = True
            Dim lastPnt As Point3d = Poly.GetPoint3dAt(Poly.NumberOfVertices - 1)
            Dim newPnt As Point2d
            'wenn das CurpntEnd inkl  einer kleinen Toleranz gleich mit dem Startpnt des Polys ist der Poly geschlossen.

            Dim BulgeFactor As Double = 1
            Try
                If PntStart.DistanceTo(lastPnt) < PntEnd.DistanceTo(lastPnt) Then
                    newPnt = New Point2d(PntEnd.X, PntEnd.Y)
                    BulgeFactor = 1
                Else
                    newPnt = New Point2d(PntStart.X, PntStart.Y)
                    BulgeFactor = -1
                End If
                ' When the new vertex lies within 0.00001 of the first vertex, nothing is
                ' appended; the closing piece's bulge goes on the last vertex and the polyline is
                ' marked closed instead.
                If newPnt.GetDistanceTo(Poly.GetPoint2dAt(0)) < 0.00001 Then
                    'Poly schliessen
                    If Me.pSegEnt.GetType.Equals(GetType(Arc)) Then
                        Dim CurrBulge As Double = 0
                        Dim CurrArc As Arc = CType(Me.pSegEnt, Arc)
                        Dim Angle As Double = CurrArc.TotalAngle
                        ' Bulge is the tangent of a quarter of the included angle, signed by the
                        ' arc normal's Z and by the walking direction. Example: a half circle
                        ' (total angle pi) with normal +Z gives tan(pi/4) = 1 walked forward and
                        ' -1 walked backwards.
                        CurrBulge = Math.Tan(Angle / 4) * CurrArc.Normal.Z * BulgeFactor
                        Poly.SetBulgeAt(Poly.NumberOfVertices - 1, CurrBulge)
                    End If
                    Poly.Closed = True
                Else
                    If Me.pSegEnt.GetType.Equals(GetType(Arc)) Then
                        Dim CurrBulge As Double = 0
                        Dim CurrArc As Arc = CType(Me.pSegEnt, Arc)
                        Dim Angle As Double = CurrArc.TotalAngle
                        ' Set on the vertex where the piece begins, before the end vertex is
                        ' appended, because a bulge describes the segment that follows its vertex.
                        CurrBulge = Math.Tan(Angle / 4) * CurrArc.Normal.Z * BulgeFactor
                        Poly.SetBulgeAt(Poly.NumberOfVertices - 1, CurrBulge)
                    End If
                    Poly.AddVertexAt(Poly.NumberOfVertices, newPnt, 0, 0, 0)
                End If
            Catch ex As System.Exception
                resBool = False
            End Try

            Return resBool
        End Function
    End Class

    ''' <summary>
    ''' Explodes each selected object into lines and arcs, then passes every unordered pair to
    ''' addData once, so n curves cost n(n-1)/2 intersection tests, for example 6 for four curves.
    ''' Curves whose EndParam is not above 0.0001 take no part. A BPolyData is always returned, even
    ''' an empty one, and isReady tells whether it holds anything.
    ''' </summary>
    Public Shared Function prepareBaseSelection(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BaseObjIDs As ObjectIdCollection) As BPolyData
        Dim resBPolyData As New BPolyData()
        Dim Success As Boolean = True
        If TrAct Is Nothing Then
            MessageAdd2("Keine Transaction übergeben, Abbruch dieser Funktion", Nothing, MsgTypes.All, False, Nothing)
            Success = False
        Else
            Success = True
        End If

        If BaseObjIDs.Count > 0 Then
            Dim lstOfExplEnts As New DBObjectCollection()
            For Each ID As ObjectId In BaseObjIDs
                explodeEnts(TrAct.GetObject(ID, OpenMode.ForRead), lstOfExplEnts)
            Next
            If lstOfExplEnts IsNot Nothing AndAlso lstOfExplEnts.Count > 0 Then
                For pCrvI1 As Integer = 0 To lstOfExplEnts.Count - 1
                    Dim pCrv1 As Curve = lstOfExplEnts(pCrvI1)
                    If pCrv1.EndParam > 0.0001 Then
                        For pCrvI2 As Integer = pCrvI1 + 1 To lstOfExplEnts.Count - 1
                            Dim pCrv2 As Curve = lstOfExplEnts(pCrvI2)
                            'wichtig ob kein Schnitt im Punkt vorhanden ist
                            If pCrv2.EndParam > 0.0001 Then
                                resBPolyData.addData(pCrv1, pCrv2)
                            Else
                                Debug.Print("")
                            End If
                        Next
                    Else
                        Debug.Print("")
                    End If

                Next
            End If
        End If
        Return resBPolyData
    End Function
    ''' <summary>
    ''' Reduces an entity to lines and arcs in DestExplodedEnts, recursing through exploded pieces.
    ''' Lines and arcs with EndParam above 0.0001 go in as they are, circles become two half arcs,
    ''' and hatches, points, attribute definitions and texts are ignored. Any other type is exploded
    ''' through a public method named Explode, found by reflection. Returns True only when such an
    ''' explosion produced pieces, which tells a recursive caller that the exploded piece is not
    ''' kept.
    ''' </summary>
    Private Shared Function explodeEnts(ByRef Ent As Entity, ByRef DestExplodedEnts As DBObjectCollection) As Boolean
        Dim resExploded As Boolean = False
        Select Case Ent.GetType.Name
            Case GetType(Line).Name
                'bereits exploded
                If CType(Ent, Curve).EndParam > 0.0001 Then
                    DestExplodedEnts.Add(Ent)
                End If
            Case GetType(Arc).Name
                'bereits exploded
                If CType(Ent, Curve).EndParam > 0.0001 Then
                    DestExplodedEnts.Add(Ent)
                End If
            Case GetType(Circle).Name
                'die Segmente sind nicht als solches zu sehen
                'One Circle make two arcs
                Dim pCircle As Circle = Ent
                ' A circle has no separate ends, so it is split into halves from 0 to pi and from
                ' pi to 2 pi; their shared ends become recorded points the walk can pass through.
                Dim pArc1 As Arc = New Arc(pCircle.Center, pCircle.Normal, pCircle.Radius, 0, Math.PI)
                Dim pArc2 As Arc = New Arc(pCircle.Center, pCircle.Normal, pCircle.Radius, Math.PI, 2 * Math.PI)
                DestExplodedEnts.Add(pArc1)
                DestExplodedEnts.Add(pArc2)
                ' A circle that is itself a piece of an exploded object is disposed here, because
                ' only its two arcs are kept.
                If Ent.IsTransactionResident = False Then Ent.Dispose()
            Case GetType(Hatch).Name 'oder Punktobjekte nicht behandeln da sie nicht so wahr genommen werden 'werden erst gar nicht gefunden
            Case GetType(AttributeDefinition).Name 'Punktobjekte nicht behandeln da sie nicht so wahr genommen werden 'werden erst gar nicht gefunden
            Case GetType(DBPoint).Name 'Punktobjekte nicht behandeln da sie nicht so wahr genommen werden 'werden erst gar nicht gefunden
            Case GetType(DBText).Name 'Elemente nicht behandeln da sie nicht so wahr genommen werden 'werden erst gar nicht gefunden
            Case GetType(MText).Name 'Elemente nicht behandeln da sie nicht so wahr genommen werden 'werden erst gar nicht gefunden
            Case Else
                ' Array.Find returns the first public method named Explode in any letter case. It
                ' is invoked with one new collection to fill, so a first match with a different
                ' signature fails in Invoke and leads to the message below.
                Dim ExplodeMethods() As System.Reflection.MethodInfo = Ent.GetType.GetMethods
                Dim Methode As System.Reflection.MethodInfo = Array.Find(Of System.Reflection.MethodInfo)(ExplodeMethods, AddressOf compareMethodExplode)
                If Methode IsNot Nothing Then
                    Try
                        Dim resObjColl As New DBObjectCollection()
                        Methode.Invoke(Ent, New Object() {resObjColl})
                        If resObjColl IsNot Nothing AndAlso resObjColl.Count > 0 Then
                            resExploded = True

                            For Each explEnt As Entity In resObjColl
                                'marker cleanup wenn nicht schon im document vorhanden dann lescheen
                                ' A piece that was itself exploded, or that is not kept (text,
                                ' points, a circle already split), is disposed here.
                                If explodeEnts(explEnt, DestExplodedEnts) = True OrElse Not DestExplodedEnts.Contains(explEnt) Then
                                    If Not explEnt.IsDisposed AndAlso Not explEnt.IsTransactionResident Then explEnt.Dispose()
                                End If

                            Next
                        End If
                    Catch ex As System.Exception
                        TORTERIOAcConn.AcSendMessage(vbCr & Ent.GetType.Name & " konnte nicht explodiert werden", True, False, True)
                    End Try
                Else
                    TORTERIOAcConn.AcSendMessage(vbCr & Ent.GetType.Name & " konnte nicht explodiert werden", True, False, True)
                End If
        End Select
        Return resExploded
    End Function
    ''' <summary>
    ''' Match test for Array.Find: compares the upper-cased method name with EXPLODE.
    ''' </summary>
    Private Shared Function compareMethodExplode(ByVal Method As System.Reflection.MethodInfo) As Boolean
        Return Method.Name.ToUpper = "EXPLODE"
    End Function


    ''' <summary>
    ''' Prompts for a point. Any status other than OK, including a cancel, is raised as an exception
    ''' carrying ErrReturnText, which the caller's handler reports.
    ''' </summary>
    Public Shared Function getInnerPoint(ByRef AcadDoc As Document, ByVal MsgText As String, ByVal ErrReturnText As String) As Point3d
        Dim InnerPoint As Point3d
        Dim ptResult As PromptPointResult = AcadDoc.Editor.GetPoint(MsgText)
        If ptResult IsNot Nothing AndAlso ptResult.Status = PromptStatus.OK Then
            InnerPoint = ptResult.Value
        Else
            Throw New System.Exception(ErrReturnText)
        End If
        Return InnerPoint
    End Function

    ''' <summary>
    ''' Finds the world coordinates of the visible area's corners: it takes the view centre,
    ''' converts it to screen pixels, offsets it by half the screen size in each direction, and
    ''' converts the four pixel positions back to world points. They come back as bottom left,
    ''' bottom right, top right, top left, an order that forms a polygon for the crossing selection.
    ''' Any exception is replaced by one carrying ErrReturnText.
    ''' </summary>
    Public Shared Function getActiveViewPortCorners(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByVal ErrReturnText As String) As Point3dCollection
        Dim resPtCollection As New Point3dCollection
        Try
            Dim pAcadDoc As IAcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
            'ViewCenter und Zoomfactor/Grösse holen
            Dim savedViewctr As Double()
            'ist der Punkt in ViewCenter Koordinaten vom sichtbaren View
            savedViewctr = pAcadDoc.GetVariable("VIEWCTR")
            Dim ScreenSize As Double()
            'der sichtbare Screenausschnitt in pixeln von View
            ScreenSize = pAcadDoc.GetVariable("SCREENSIZE")
            ' VIEWCTR is held in UCS coordinates, so it is translated to world coordinates before
            ' being turned into a screen position.
            Dim ViewCenterPoint As Double() = pAcadDoc.Utility.TranslateCoordinates(savedViewctr, BricscadDb.AcCoordinateSystem.acUCS, BricscadDb.AcCoordinateSystem.acWorld, 0)
            'World Coord des Viewceners
            If pAcadDoc.ActiveLayout.ModelType Then
                'msp
                Debug.Print("")
            Else
                'pap
                Debug.Print("")
                ' In a paper-space layout, MSpace is switched off briefly so that VIEWCTR and
                ' SCREENSIZE are read for paper space, and then set back to its previous value;
                ' the centre is then translated from paper-space to display coordinates.
                Dim VSpaceCurr As Boolean = pAcadDoc.MSpace
                pAcadDoc.MSpace = False
                Dim papSavedViewctr As Double() = pAcadDoc.GetVariable("VIEWCTR")
                Dim papScreenSize As Double() = pAcadDoc.GetVariable("SCREENSIZE")
                pAcadDoc.MSpace = VSpaceCurr
                ViewCenterPoint = pAcadDoc.Utility.TranslateCoordinates(papSavedViewctr, BricscadDb.AcCoordinateSystem.acPaperSpaceDCS, BricscadDb.AcCoordinateSystem.acDisplayDCS, 0)
            End If

            Dim pCenter As Drawing.Point = TORTERIOAcConn.getScreenCoordsFromWorldCoords(New Point3d(ViewCenterPoint))
            ' SCREENSIZE gives width and height in pixels, and pixel Y grows downward, so adding
            ' half the height yields the bottom corners. Example: a centre at pixel (500, 400)
            ' with size 1000 by 800 gives corners (0,0), (1000,0), (0,800) and (1000,800).
            Dim pViewCornersTopL As New Drawing.Point(CInt(pCenter.X - ScreenSize(0) / 2), CInt(pCenter.Y - ScreenSize(1) / 2))
            Dim pViewCornersTopR As New Drawing.Point(CInt(pCenter.X + ScreenSize(0) / 2), CInt(pCenter.Y - ScreenSize(1) / 2))
            Dim pViewCornersBottomL As New Drawing.Point(CInt(pCenter.X - ScreenSize(0) / 2), CInt(pCenter.Y + ScreenSize(1) / 2))
            Dim pViewCornersBottomR As New Drawing.Point(CInt(pCenter.X + ScreenSize(0) / 2), CInt(pCenter.Y + ScreenSize(1) / 2))

            Dim pViewCornersBottomL_WP As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pViewCornersBottomL.X, pViewCornersBottomL.Y)
            Dim pViewCornersBottomR_WP As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pViewCornersBottomR.X, pViewCornersBottomR.Y)
            Dim pViewCornersTopR_WP As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pViewCornersTopR.X, pViewCornersTopR.Y)
            Dim pViewCornersTopL_WP As Point3d = TORTERIOAcConn.getWorldCoordsFromScreenCoords(pViewCornersTopL.X, pViewCornersTopL.Y)
            resPtCollection.Add(pViewCornersBottomL_WP)
            resPtCollection.Add(pViewCornersBottomR_WP)
            resPtCollection.Add(pViewCornersTopR_WP)
            resPtCollection.Add(pViewCornersTopL_WP)
        Catch ex As System.Exception
            Throw New System.Exception(ErrReturnText)
        End Try
        Return resPtCollection
    End Function

    ''' <summary>
    ''' Selects everything inside or crossing the polygon BorderCoords, filtered by DXF type name
    ''' and layer name as wildcard patterns; a blank filter argument falls back to * and matches
    ''' all. Only valid, non-erased ids are kept, and Nothing is returned in place of an empty
    ''' collection.
    ''' </summary>
    Public Shared Function getBaseSelection(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BorderCoords As Point3dCollection, Optional ByVal ObjectTypeFilterStr As String = "*", Optional ByVal LayerNameFilterStr As String = "*") As ObjectIdCollection
        Dim resObjIDs As ObjectIdCollection = Nothing

        Dim objType As String = "*"
        If ObjectTypeFilterStr.Trim.Length > 0 Then objType = ObjectTypeFilterStr.Trim
        Dim layerName As String = "*"
        If LayerNameFilterStr.Trim.Length > 0 Then layerName = LayerNameFilterStr.Trim

        Dim tvs As TypedValue() = New TypedValue() {New TypedValue(DxfCode.Start, objType), New TypedValue(DxfCode.LayerName, layerName)}
        Dim selFil As New SelectionFilter(tvs)
        Dim pses As PromptSelectionResult = AcadDoc.Editor.SelectCrossingPolygon(BorderCoords, selFil)

        If pses IsNot Nothing AndAlso pses.Status = PromptStatus.OK Then
            If pses.Value.GetObjectIds.GetUpperBound(0) >= 0 Then
                If resObjIDs Is Nothing Then resObjIDs = New ObjectIdCollection()
                For Each oid As ObjectId In pses.Value.GetObjectIds
                    If oid.IsValid AndAlso Not oid.IsErased Then
                        resObjIDs.Add(oid)
                    End If
                Next
            End If
        End If
        If resObjIDs IsNot Nothing AndAlso resObjIDs.Count = 0 Then
            resObjIDs = Nothing
        End If
        Return resObjIDs
    End Function

End Class
