' Converts arcs, circles, lines and 2D polylines into lightweight polylines in the XY plane of
' WCS, reverses lightweight polylines, offsets curves, finds which offset sign points outward, and
' adds spike vertices at sharp corners of wide polylines. PolyOffset and
' PolyOffset_getOffSetToOuterSign both build on offsetCurve. offsetCurve tries a plain offset
' first. It then retries with the document's OFFSETGAPTYPE system variable toggled through COM,
' then with recursive half-distance steps, and at the outermost call with a rebuilt
' straight-segment polyline. OFFSETGAPTYPE is restored right after each toggled retry. Newly
' created curves go to the caller, who owns them; the conversion helpers, revertLwPoly and
' offsetCurve log failures through MessageAdd2 and return Nothing.
#Region "Imports"
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices

Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
#End Region


Public Class TORTERIOAcPLine

#Region "lw polylines"

    ''' <summary>
    ''' Converts an arc into a two-vertex polyline whose first segment carries the arc's bulge,
    ''' using only X and Y of the end points. Returns Nothing when the arc collapses to a point or
    ''' when an exception is logged.
    ''' </summary>
    Shared Function createLwPolyWCS(ByRef Arc As Arc) As Polyline
        Dim Result As Polyline = Nothing
        Try
            Result = New Polyline

            Dim sa As Double = Arc.StartAngle
            Dim ea As Double = Arc.EndAngle

            ' Makes the sweep ea - sa positive when the arc crosses angle zero: start 3π/2 and end
            ' π/2 become start -π/2 and a sweep of π.
            If sa > ea Then
                sa = sa - 2 * Math.PI
            Else

            End If

            ' The bulge is the tangent of a quarter of the sweep: a quarter arc (sweep π/2) gives
            ' tan(π/8) ≈ 0.414, and a half circle gives 1.
            Result.AddVertexAt(0, _
                               New Point2d(Arc.StartPoint.X, Arc.StartPoint.Y), _
                               Math.Tan((ea - sa) / 4), _
                               0, 0)
            Result.AddVertexAt(1, _
                               New Point2d(Arc.EndPoint.X, Arc.EndPoint.Y), _
                               0, _
                               0, 0)


            ' A nonzero area means the bulged segment really encloses a region, so the polyline is
            ' kept as the arc.
            If Result.Area > 0.0 Then
                'Polylinie entspricht dem Bogen (WCS)
                '(und ist bereits vollständig erstellt)
                createLwPolyWCS = Result
                'Unterschied approximierende Polylinie und Bogen groß genug?
            ElseIf Result.StartPoint.DistanceTo(Result.EndPoint) > 0.0 Then
                ' With no area but distinct end points, the bulge is dropped so the result is a
                ' plain straight segment between the arc's end points.
                Result.SetBulgeAt(0, 0)
                'ok nächster Punkt kann angehängt werden
                createLwPolyWCS = Result
            Else
                ' Start and end coincide, so nothing usable remains; the polyline is disposed and
                ' the caller gets Nothing.
                createLwPolyWCS = Nothing
                Result.Dispose()
            End If

        Catch ex As System.Exception
            ' The function value is not set on this path, so the caller receives Nothing.
            MessageAdd2("Fehler bei Erstellung von Polylinie aus Bogen", ex, MsgTypes.Err, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Represents the circle as two semicircular segments with bulge 1 each, running between its
    ''' leftmost and rightmost points and closed back to the start, with Z dropped. A zero radius
    ''' gives zero area, so that polyline is disposed and Nothing is returned.
    ''' </summary>
    Shared Function createLwPolyWCS(ByRef Circle As Circle) As Polyline
        Dim Result As Polyline = Nothing
        Try
            Result = New Polyline
            Result.AddVertexAt(0, _
                               New Point2d(Circle.Center.X - Circle.Radius, Circle.Center.Y), _
                               1, _
                               0, 0)
            Result.AddVertexAt(1, _
                               New Point2d(Circle.Center.X + Circle.Radius, Circle.Center.Y), _
                               1, _
                               0, 0)
            Result.Closed = True

            If Result.Area > 0.0 Then
                createLwPolyWCS = Result
            Else
                createLwPolyWCS = Nothing
                Result.Dispose()
            End If
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellung von Polylinie aus Kreis", ex, MsgTypes.Err, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Copies the line's start and end X and Y into a straight two-vertex polyline. Unlike the arc
    ''' and circle overloads there is no area or length check, so a zero-length line still yields a
    ''' polyline.
    ''' </summary>
    Shared Function createLwPolyWCS(ByRef Line As Teigha.DatabaseServices.Line) As Polyline
        Dim Result As Polyline = Nothing
        Try
            Result = New Polyline
            Result.AddVertexAt(0, _
                               New Point2d(Line.StartPoint.X, Line.StartPoint.Y), _
                               0, _
                               0, 0)
            Result.AddVertexAt(1, _
                               New Point2d(Line.EndPoint.X, Line.EndPoint.Y), _
                               0, _
                               0, 0)
            createLwPolyWCS = Result

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellung von Polylinie aus Linie", ex, MsgTypes.Err, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds a heavyweight 2D polyline vertex by vertex, taking coordinates and bulges from its
    ''' COM object and the closed flag from the entity, with all widths zero. On failure the partial
    ''' result is disposed and Nothing is returned.
    ''' </summary>
    Shared Function createLwPolyWCS(ByRef PLine2D As Polyline2d) As Polyline
        Dim result As Polyline = Nothing
        Try
            result = New Polyline

            ' Vertex data comes through COM. Coordinates is a flat x, y, z array, so each vertex
            ' takes three entries and i / 3 is its vertex index for AddVertexAt and GetBulge.
            With CType(PLine2D.AcadObject, BricscadDb.AcadPolyline)
                Dim ACoords As Double() = CType(.Coordinates, Double())
                For i As Integer = 0 To ACoords.GetUpperBound(0) Step 3
                    ' Steps of i = 0, 3, 6 map to vertices 0, 1, 2; the Z entry at i + 2 is
                    ' ignored.
                    result.AddVertexAt(CInt(i / 3), _
                                       New Point2d(ACoords(i), ACoords(i + 1)), _
                                       .GetBulge(CInt(i / 3)), _
                                       0, 0)
                Next

                result.Closed = PLine2D.Closed

            End With

            createLwPolyWCS = result
        Catch ex As System.Exception
            MessageAdd2("Fehler bei Erstellung von Polylinie aus 2D-Polylinie", ex, MsgTypes.Err, False, Nothing)
            If result IsNot Nothing Then result.Dispose()
        End Try
    End Function
    'Ausgangswerte = Achsrichtung von gegeben bis neu

    Shared Function revertLwPoly(ByRef SourcePoly As Polyline) As Polyline
        ' Builds a new polyline with the vertex order reversed and leaves the source untouched;
        ' the caller owns the result. A null or zero-length source yields Nothing.
        Dim result As Polyline = Nothing, NewPoly As Polyline = Nothing

        If SourcePoly IsNot Nothing AndAlso TORTERIOAcTools.CurveLength(SourcePoly) > 0.0 Then

            Try
                Dim ePt As Integer = SourcePoly.NumberOfVertices - 1
                NewPoly = New Polyline(ePt + 1)
                ' New vertex ePt - i takes source point i. The segment leaving it runs back to
                ' source point i - 1, which is the source segment stored at i - 1 traversed
                ' backwards, so that bulge is negated to keep the arc on the same side. With three
                ' vertices: new 0 = P2 with -b1, new 1 = P1 with -b0, new 2 = P0 with -b2.
                For i As Integer = ePt To 0 Step -1
                    ' Source vertex 0 is now the last vertex, and its outgoing segment is the
                    ' closing one, whose bulge the source stores at its last vertex ePt; it only
                    ' takes effect when the polyline is closed.
                    If i = 0 Then
                        'Startpunkt der Polylinie
                        NewPoly.AddVertexAt(ePt - i, SourcePoly.GetPoint2dAt(i), -1.0 * SourcePoly.GetBulgeAt(ePt), 0.0, 0.0)
                    Else
                        NewPoly.AddVertexAt(ePt - i, SourcePoly.GetPoint2dAt(i), -1.0 * SourcePoly.GetBulgeAt(i - 1), 0.0, 0.0)
                    End If
                Next

                ' Carrying the closed flag over makes the reversed closing segment, stored at the
                ' last vertex, part of the outline.
                If SourcePoly.Closed = True Then
                    NewPoly.Closed = True
                End If

                result = NewPoly


            Catch ex As System.Exception
                MessageAdd2("Error reverting the Polyline", ex, MsgTypes.Seriously, False, Nothing)
                If NewPoly IsNot Nothing Then
                    NewPoly.Dispose()
                    NewPoly = Nothing
                End If
            End Try

        End If
        Return result
    End Function


    'DIESE 2 Funktionen in Verwendung!!!
    Shared Function offsetCurve(ByRef AcadDoc As Document, _
                            ByRef BaseCurve As Curve, _
                            ByVal Dist As Double, _
                            ByVal SendErrMsg As Boolean, _
                            Optional ByVal recursiveDepth As Integer = 0, _
                            Optional ByVal MinResultingArea As Double = -1.0) _
                            As DBObjectCollection


        ' Returns offset curves of BaseCurve at Dist, trying heavier strategies only while nothing
        ' usable has been found. Curves with Area below MinResultingArea are dropped; the default
        ' -1.0 also passes zero-area curves. Returns Nothing after a logged exception or when the
        ' last strategy yields no curves; the caller owns the returned curves.
        Dim ResultList As DBObjectCollection = Nothing
        Dim acCurve As Curve = Nothing

        Try
            ' First attempt: the library offset at the requested distance.
            Dim ResultOffsetList As DBObjectCollection = BaseCurve.GetOffsetCurves(Dist)

            If ResultOffsetList IsNot Nothing AndAlso ResultOffsetList.Count > 0 Then
                If ResultList Is Nothing Then
                    ResultList = New DBObjectCollection()
                End If

                For Each offCurve As Curve In ResultOffsetList
                    '//Mindestens genauso groß wie die Ausgangsfläche muss die resultierende Fläche schon sein
                    If offCurve.Area >= MinResultingArea Then
                        ' For a closed base only closed offsets are kept; an open base keeps every
                        ' offset that passes the area test.
                        If BaseCurve.Closed = True Then '//Äußerer Offset

                            'nicht geschlossene (nur bei geometrisch winzigen Bezugsobjekten sollte das Ergebnis offen sein) Objekte
                            '           wegwerfen, denn sie sind nur als Ergebnis geschlossener Objekte sinnvoll
                            If offCurve.Closed = True Then
                                ResultList.Add(offCurve)
                            End If
                        Else
                            ResultList.Add(offCurve)
                        End If
                    End If
                Next
            End If

            'Offset mit dem von Autocad erzeugten Bezugsobjekt läuft nicht ordentlich.
            'Daher Bezugselement in Polylinie wandeln und Offset mit selbst errechnetem Abstand durchführen.

            'Versuchen, mit gedrehter "OFFSETGAPTYPE" den Offsetversatz zu positivem Ergebnis zu bringen
            If ResultList Is Nothing OrElse ResultList.Count = 0 Then
                ' Second attempt: toggles OFFSETGAPTYPE through the COM document, turning 0 into 1
                ' and any other value into 0, and repeats the same offset and filters.
                Dim acadDocCOM As BricscadApp.IAcadDocument = _
                        AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)

                Dim oldOffsetGapType As Integer = _
                        CInt(acadDocCOM.GetVariable("OFFSETGAPTYPE"))

                If oldOffsetGapType = 0 Then
                    acadDocCOM.SetVariable("OFFSETGAPTYPE", 1)
                Else
                    acadDocCOM.SetVariable("OFFSETGAPTYPE", 0)
                End If

                ResultOffsetList = BaseCurve.GetOffsetCurves(Dist)

                If ResultOffsetList IsNot Nothing AndAlso ResultOffsetList.Count > 0 Then
                    If ResultList Is Nothing Then
                        ResultList = New DBObjectCollection()
                    End If

                    For Each offCurve As Curve In ResultOffsetList
                        '//Mindestens genauso groß wie die Ausgangsfläche muss die resultierende Fläche schon sein
                        If offCurve.Area >= MinResultingArea Then
                            If BaseCurve.Closed = True Then '//Äußerer Offset

                                'nicht geschlossene (nur bei geometrisch winzigen Bezugsobjekten sollte das Ergebnis offen sein) Objekte
                                '           wegwerfen, denn sie sind nur als Ergebnis geschlossener Objekte sinnvoll
                                If offCurve.Closed = True Then
                                    ResultList.Add(offCurve)
                                End If
                            Else
                                ResultList.Add(offCurve)
                            End If
                        End If
                    Next
                End If

                ' Restoring here limits the toggled setting to this single retry.
                acadDocCOM.SetVariable("OFFSETGAPTYPE", oldOffsetGapType)
            End If

            'Versuch, Lösung durch rekursiven Aufruf mit halbiertem Versatz zu finden
            If (ResultList Is Nothing OrElse ResultList.Count = 0) Then
                ' Third attempt, limited to five levels of nesting. The base is offset by half the
                ' distance, and each intermediate curve is then offset by the other half, so Dist
                ' = 2 becomes two steps of 1. Each nested call can halve again (2, then 1, then
                ' 0.5), and nested calls skip the fourth attempt because their depth is above
                ' zero.
                If recursiveDepth < 5 Then

                    Dim RecOffsetList As DBObjectCollection = _
                            offsetCurve(AcadDoc, BaseCurve, 0.5 * Dist, SendErrMsg, recursiveDepth + 1, MinResultingArea)

                    If RecOffsetList IsNot Nothing AndAlso RecOffsetList.Count > 0 Then

                        Dim acCurve2 As Curve
                        For Each recCurve As Curve In RecOffsetList
                            Dim ResultOffsetList2 As DBObjectCollection = _
                                offsetCurve(AcadDoc, recCurve, 0.5 * Dist, SendErrMsg, recursiveDepth + 1, MinResultingArea)

                            If ResultOffsetList2 IsNot Nothing AndAlso RecOffsetList.Count > 0 Then
                                ResultOffsetList = ResultOffsetList2
                                If ResultList Is Nothing Then
                                    ResultList = New DBObjectCollection()
                                End If

                                ' Curves from the second half-step are filtered only by area,
                                ' without the closed-only rule of the first two attempts.
                                For Each acCurve2 In ResultOffsetList2
                                    '//Mindestens genauso groß wie die Ausgangsfläche muss die resultierende Fläche schon sein
                                    If acCurve2.Area >= MinResultingArea Then
                                        ResultList.Add(acCurve2)
                                    End If
                                Next
                            End If
                        Next

                        'nicht anfallende Objekte freigeben
                        Dim Poly As DBObject
                        ' The intermediate half-distance curves are no longer needed once the
                        ' second step has been taken from them.
                        For Each Poly In RecOffsetList
                            Poly.Dispose()
                        Next

                    End If
                End If
            End If

            'Versuch, Lösung durch Umwandlung des Basiselements in eine LwPolyline herbei zu führen
            If (ResultList Is Nothing OrElse ResultList.Count = 0) AndAlso _
                    recursiveDepth = 0 Then

                'Erstellen einer LwPolyline aus der BaseCurve-Polyline
                Dim BaseCurveLwPoly As New Polyline
                ' Fourth attempt, only at the outermost call. The base is rebuilt as a polyline
                ' from its stretch points with zero bulges, so only the point positions survive
                ' and every segment is straight.
                Dim gp3c As New Point3dCollection()

                BaseCurve.GetStretchPoints(gp3c)
                Dim pt0 As New Point2d
                Dim pt1 As New Point2d
                Dim gp3c_len As Integer = gp3c.Count - 1

                For i As Integer = 0 To gp3c_len
                    pt0 = New Point2d(gp3c(i).X, gp3c(i).Y)
                    If i = 0 Then
                        BaseCurveLwPoly.AddVertexAt(0, pt0, 0.0, 0.0, 0.0)
                    Else
                        ' Points within 0.00001 of the preceding stretch point are skipped; pt1
                        ' moves on even for a skipped point.
                        If pt0.GetDistanceTo(pt1) > 0.00001 Then
                            ' Each point is inserted at index 0, so the rebuilt polyline runs
                            ' opposite to the stretch-point order; the offsets below use -Dist to
                            ' match.
                            BaseCurveLwPoly.AddVertexAt(0, pt0, 0.0, 0.0, 0.0)
                        Else
                            Debug.Print("doppelt")
                        End If
                    End If
                    pt1 = pt0
                Next

                BaseCurveLwPoly.Closed = BaseCurve.Closed

                ' Offsets of the rebuilt polyline face only the area filter; open results are
                ' accepted even for a closed base.
                Dim LwOffsetList As DBObjectCollection = BaseCurveLwPoly.GetOffsetCurves(-1.0 * Dist)

                If LwOffsetList IsNot Nothing AndAlso LwOffsetList.Count > 0 Then
                    If ResultList Is Nothing Then
                        ResultList = New DBObjectCollection()
                    End If

                    For Each offCurve As Curve In LwOffsetList
                        '//Mindestens genauso groß wie die Ausgangsfläche muss die resultierende Fläche schon sein
                        If offCurve.Area >= MinResultingArea Then
                            ResultList.Add(offCurve)
                        End If
                    Next
                End If

                If ResultList Is Nothing OrElse ResultList.Count = 0 Then
                    ' Same OFFSETGAPTYPE toggle and restore as the second attempt, applied to the
                    ' rebuilt polyline.
                    Dim acadDocCOM As BricscadApp.IAcadDocument = _
                            AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)

                    Dim oldOffsetGapType As Integer = _
                            CInt(acadDocCOM.GetVariable("OFFSETGAPTYPE"))

                    If oldOffsetGapType = 0 Then
                        acadDocCOM.SetVariable("OFFSETGAPTYPE", 1)
                    Else
                        acadDocCOM.SetVariable("OFFSETGAPTYPE", 0)
                    End If

                    LwOffsetList = BaseCurveLwPoly.GetOffsetCurves(-1.0 * Dist)

                    If LwOffsetList IsNot Nothing AndAlso LwOffsetList.Count > 0 Then
                        If ResultList Is Nothing Then
                            ResultList = New DBObjectCollection()
                        End If

                        For Each offCurve As Curve In LwOffsetList
                            '//Mindestens genauso groß wie die Ausgangsfläche muss die resultierende Fläche schon sein
                            If offCurve.Area >= MinResultingArea Then
                                ResultList.Add(offCurve)
                            End If
                        Next
                    End If

                    acadDocCOM.SetVariable("OFFSETGAPTYPE", oldOffsetGapType)
                End If

                ' When the last list of rebuilt-polyline offsets is empty, the method reports (if
                ' SendErrMsg) and returns Nothing. Offsets that existed but all failed the area
                ' test leave an empty collection instead.
                If LwOffsetList Is Nothing OrElse LwOffsetList.Count = 0 Then

                    Dim MsgStr As String = _
                            "Fehler bei AutoCAD-Offset-Rechnung (voraussichtlich Flächenpolygon zu eng für Offset)"

                    If BaseCurve.Handle.IsOne = True Then
                        MsgStr += vbNewLine + "Handle: " + Hex(BaseCurve.Handle.Value) + " Dist: " & Dist.ToString
                    End If
                    If SendErrMsg = True Then
                        MessageAdd2("Fehler bei AutoCAD-Offset-Rechnung (voraussichtlich Flächenpolygon zu eng für Offset)", Nothing, MsgTypes.Err, False, Nothing)
                    End If
                    ResultList = Nothing
                End If

                ' The rebuilt polyline is a temporary that this code never adds to a database, so
                ' it is disposed here.
                If BaseCurveLwPoly IsNot Nothing Then
                    'freigeben
                    BaseCurveLwPoly.Dispose()
                    BaseCurveLwPoly = Nothing
                End If
            End If

        Catch ex As System.Exception
            MessageAdd2("Fehler bei Offset", ex, MsgTypes.Seriously, False, Nothing)
            ResultList = Nothing
        Finally
            If acCurve IsNot Nothing Then
                acCurve.Dispose()
                acCurve = Nothing
            End If
        End Try
        Return ResultList

    End Function

    ''' <summary>
    ''' Offsets Poly by Dist. When HandleAsClosedCurve is set, it checks by area that the result
    ''' grew for a positive Dist or shrank for a negative one, and tries the opposite sign when the
    ''' first result goes the wrong way. A zero distance returns a copy instead, and a null Poly
    ''' returns an empty collection. The result is Nothing when no offset qualifies; the caller owns
    ''' the returned curves.
    ''' </summary>
    Shared Function PolyOffset(ByRef AcadDoc As Document, _
                               ByRef Poly As Curve, _
                               ByVal Dist As Double, _
                               ByVal HandleAsClosedCurve As Boolean) As DBObjectCollection

        ' Stays an empty collection on the zero-distance path for unsupported types, and after an
        ' exception in the outer block before the final assignment.
        Dim ResultList As DBObjectCollection = New DBObjectCollection() 'Liste mit allen resultierenden Offset-Kurven

        If Poly IsNot Nothing AndAlso Math.Abs(Dist) > 0.0 Then

            'Variablendeklaration
            Dim FromOffset As DBObjectCollection = Nothing
            Dim ToOffset As DBObjectCollection = Nothing
            Dim FromResultList As DBObjectCollection = Nothing
            '
            Try
                ' Exceptions in either attempt are swallowed, so the disposal of unused results
                ' below still runs.
                Try
                    'Erst im Versuch der "vorwärts"-Offset, falls dabei keine Fläche erzeugt wurde, dann "rückwärts"
                    FromOffset = offsetCurve(AcadDoc, Poly, Dist, True, 0, -1.0)

                    ' Only the first curve's area is compared. For a 10 × 10 square (area 100) and
                    ' Dist = 1, a first result of area 64 is rejected, because a positive Dist
                    ' needs a larger area.
                    If HandleAsClosedCurve Then
                        If FromOffset IsNot Nothing AndAlso FromOffset.Count > 0 Then
                            If CType(FromOffset(0), Teigha.DatabaseServices.Curve).Area > Poly.Area AndAlso Dist > 0.0 Then
                                ToOffset = FromOffset
                            ElseIf CType(FromOffset(0), Teigha.DatabaseServices.Curve).Area < Poly.Area AndAlso Dist < 0.0 Then
                                ToOffset = FromOffset
                            Else

                            End If
                        Else

                        End If
                    Else
                        ' Open curves skip the area comparison, so the forward result is taken as
                        ' is and no reverse attempt is made.
                        ToOffset = FromOffset
                    End If


                Catch ex As System.Exception
                End Try

                Try
                    If HandleAsClosedCurve AndAlso (ToOffset Is Nothing OrElse ToOffset.Count = 0) Then

                        ' Reverse attempt with -Dist, judged against the sign of the requested
                        ' Dist. For the same square and Dist = 1, this now accepts an offset whose
                        ' area exceeds 100.
                        FromResultList = offsetCurve(AcadDoc, Poly, -1.0 * Dist, True, 0, -1.0)

                        If FromResultList IsNot Nothing AndAlso FromResultList.Count > 0 Then
                            If CType(FromResultList(0), Teigha.DatabaseServices.Curve).Area > Poly.Area AndAlso Dist > 0.0 Then
                                ToOffset = FromResultList
                            ElseIf CType(FromResultList(0), Teigha.DatabaseServices.Curve).Area < Poly.Area AndAlso Dist < 0.0 Then
                                ToOffset = FromResultList
                            Else

                            End If
                        Else

                        End If

                    Else

                    End If

                Catch ex As System.Exception
                End Try

                'nicht verwendete Offset-Ergebnisse freigeben
                If FromOffset IsNot Nothing Then
                    ' Every offset curve not kept in ToOffset is disposed. Since ToOffset is one
                    ' of the two lists, the kept list stays whole.
                    For Each obj As DBObject In FromOffset
                        If ToOffset Is Nothing OrElse Not ToOffset.Contains(obj) Then
                            obj.Dispose()
                        End If
                    Next
                End If

                If FromResultList IsNot Nothing Then
                    For Each obj As DBObject In FromResultList
                        If ToOffset Is Nothing OrElse Not ToOffset.Contains(obj) Then
                            obj.Dispose()
                        End If
                    Next
                End If

                ' Nothing when neither attempt qualified.
                ResultList = ToOffset

            Catch ex As System.Exception
                MessageAdd2("Offset failed for Polyline (Handle: " + Hex(Poly.Handle.Value) + ")", ex, MsgTypes.Seriously, False, Nothing)

                ' After a failure, the curves of all three lists are disposed.
                If ToOffset IsNot Nothing AndAlso ToOffset.Count > 0 Then
                    For Each obj As DBObject In ToOffset
                        obj.Dispose()
                    Next
                End If

                If FromOffset IsNot Nothing AndAlso FromOffset.Count > 0 Then
                    For Each obj As DBObject In FromOffset
                        obj.Dispose()
                    Next
                End If

                If FromResultList IsNot Nothing AndAlso FromResultList.Count > 0 Then
                    For Each obj As DBObject In FromResultList
                        obj.Dispose()
                    Next
                End If
            Finally
            End Try

        ElseIf Poly IsNot Nothing AndAlso Math.Abs(Dist) = 0.0 Then

            'Kopie und keine Offsetkurve
            Dim TypeOfPoly As String = Poly.GetType.ToString

            ' Compares exact runtime type names, so only Polyline and Polyline2d are copied, each
            ' into a new entity via CopyFrom; other curve types leave the collection empty.
            If TypeOfPoly = GetType(Teigha.DatabaseServices.Polyline).ToString Then
                Dim NewPoly As New Teigha.DatabaseServices.Polyline()
                NewPoly.CopyFrom(Poly)
                ResultList.Add(NewPoly)
            ElseIf TypeOfPoly = GetType(Teigha.DatabaseServices.Polyline2d).ToString Then
                Dim NewPoly2D As New Teigha.DatabaseServices.Polyline2d()
                NewPoly2D.CopyFrom(Poly)
                ResultList.Add(NewPoly2D)
            End If

        End If

        PolyOffset = ResultList
    End Function

    ''' <summary>
    ''' Returns the sign, 1.0 or -1.0, that makes an offset of Curve grow outward. It judges this by
    ''' test offsets at increasing distances, first positive, then negative. Falls back to 1.0 with
    ''' a message when no test gives a usable answer.
    ''' </summary>
    Shared Function PolyOffset_getOffSetToOuterSign(ByRef AcadDoc As Document, ByRef Curve As Curve, ByVal TestOffsetDist As Double) As Double
        'Keine Kreis-Offset-Versuche für flächengleiche Formen - grundsendlicher Ausschluss

        Dim Result As Double = 1.0
        ' Test results must keep at least 95% of the original area: for area 100 only results of
        ' 95 or more pass. Offsets that shrink by more than 5% are therefore filtered out.
        Dim MyMinArea As Double = Curve.Area * 0.95


        'Dist zum Curve bestimmmen: Einwärts --> negativ, Auswärts --> positiv

        Try
            Dim ResultFoundByPosOffset As Boolean = False
            ' Distances start at a tenth of TestOffsetDist and grow tenfold over six tries; for
            ' 1.0 that is 0.1, 1, 10, 100, 1000 and 10000. Math.Abs discards the sign of
            ' TestOffsetDist.
            Dim TeiledOffsetDist As Double = TestOffsetDist / 10
            For i As Integer = 0 To 5

                Dim ResultOffsetList As DBObjectCollection = _
                        offsetCurve(AcadDoc, Curve, Math.Abs(TeiledOffsetDist), False, 0, MyMinArea)
                Dim maxRelArea As Double = 0.0

                ' With several results the largest area is used.
                If ResultOffsetList IsNot Nothing Then
                    If ResultOffsetList.Count > 1 Then
                        For Each rCrv As Curve In ResultOffsetList
                            If rCrv.Area > maxRelArea Then
                                maxRelArea = rCrv.Area
                            End If
                        Next
                    ElseIf ResultOffsetList.Count = 1 Then
                        maxRelArea = DirectCast(ResultOffsetList(0), Curve).Area
                    End If
                End If

                ' A positive offset whose largest area is below the original means positive points
                ' inward, so outward is negative. Area 100 with a result of 97 gives -1.0, while a
                ' result above 100 leaves 1.0.
                If ResultOffsetList IsNot Nothing AndAlso ResultOffsetList.Count > 0 AndAlso maxRelArea > 0.0 Then
                    If maxRelArea < Curve.Area Then
                        Result = -1.0
                    End If
                    ResultFoundByPosOffset = True

                    ' Disposed here because Exit For skips the disposal at the end of the loop
                    ' body.
                    For Each Poly As DBObject In ResultOffsetList
                        Poly.Dispose()
                    Next

                    Exit For
                Else
                    If ResultOffsetList IsNot Nothing AndAlso ResultOffsetList.Count > 0 Then
                        ' Positiver Offset war formal ok, aber die Fläche passt
                        ' nicht zur Ausgangsfläche.
                        TeiledOffsetDist *= 10
                    Else
                        ' Positiver Offset lieferte kein Ergebnis.
                        TeiledOffsetDist *= 10
                    End If
                End If

                If ResultOffsetList IsNot Nothing Then
                    For Each Poly As DBObject In ResultOffsetList
                        Poly.Dispose()
                    Next
                End If
            Next

            If Not ResultFoundByPosOffset Then
                TeiledOffsetDist = TestOffsetDist / 10
                ' The negative pass runs only when the positive pass found nothing. A negative
                ' offset with a larger area, such as 121 against 100, means negative points
                ' outward and gives -1.0.
                For i As Integer = 0 To 5
                    Dim ResultOffsetList As DBObjectCollection = _
                        offsetCurve(AcadDoc, Curve, -1.0 * Math.Abs(TeiledOffsetDist), False, 0, MyMinArea)
                    Dim maxRelArea As Double = 0.0

                    If ResultOffsetList IsNot Nothing Then
                        If ResultOffsetList.Count > 1 Then
                            For Each rCrv As Curve In ResultOffsetList
                                If rCrv.Area > maxRelArea Then
                                    maxRelArea = rCrv.Area
                                End If
                            Next
                        ElseIf ResultOffsetList.Count = 1 Then
                            maxRelArea = DirectCast(ResultOffsetList(0), Curve).Area
                        End If
                    End If

                    If ResultOffsetList IsNot Nothing AndAlso ResultOffsetList.Count > 0 AndAlso maxRelArea > 0.0 Then
                        If maxRelArea > Curve.Area Then
                            Result = -1.0
                        End If
                        ResultFoundByPosOffset = True

                        For Each Poly As DBObject In ResultOffsetList
                            Poly.Dispose()
                        Next

                        Exit For
                    Else
                        If ResultOffsetList IsNot Nothing AndAlso ResultOffsetList.Count > 0 Then
                            ' Negativer Offset war formal ok, aber die Fläche passt
                            ' nicht zur Ausgangsfläche.
                            TeiledOffsetDist *= 10
                        Else
                            ' Negativer Offset lieferte kein Ergebnis.
                            TeiledOffsetDist *= 10
                        End If
                    End If

                    If ResultOffsetList IsNot Nothing Then
                        For Each Poly As DBObject In ResultOffsetList
                            Poly.Dispose()
                        Next
                    End If
                Next
            End If

            ' No usable test result in either direction: report and keep the default sign.
            If Not ResultFoundByPosOffset Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Testversatz des Basiselements (Handle: '" + Hex(Curve.Handle.Value) + "')", Nothing, MsgTypes.Seriously, False, Nothing)
                Result = 1.0
            End If

        Catch ex As System.Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Testversatz des Basiselements (Handle: '" + Hex(Curve.Handle.Value) + "')", ex, MsgTypes.Seriously, False, Nothing)
            Result = 1.0
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Works on polylines with at least three vertices and a continuous or blank linetype. Each
    ''' vertex where the two legs fold back within 30 degrees becomes a spike out to a peak point,
    ''' provided the peak lies closer than MaxPeakLength. PLine is changed in place.
    ''' </summary>
    Shared Sub PLineWidthCorr(ByRef PLine As Polyline, ByVal MaxPeakLength As Double)

        ' π/6, i.e. 30 degrees, is the widest fold still treated as a sharp corner.
        Dim MaxDiffBetween2PBuisUGs As Double = Math.PI / 6

        If PLine IsNot Nothing AndAlso PLine.NumberOfVertices > 2 AndAlso PLine.ConstantWidth >= 0.0 Then

            Dim fl_nURG As Boolean = False

            If PLine.Linetype.ToUpper = "CONTINUOUS" Then
                fl_nURG = True
            ElseIf PLine.Linetype.ToUpper = "" Then
                fl_nURG = True
            Else

            End If

            If fl_nURG Then
                Dim GesBreite As Double = PLine.ConstantWidth
                Dim AussenBreite As Double = GesBreite / 2.0

                Dim i As Integer = 1

                ' The bound is re-read on each pass because the vertex count grows as vertices are
                ' inserted. An open polyline stops at its last vertex, which has no successor. A
                ' closed one also handles the last vertex (next is 0) and, at i =
                ' NumberOfVertices, vertex 0 itself, with the last vertex before it.
                While i <= PLine.NumberOfVertices
                    Dim p1 As Teigha.Geometry.Point2d
                    Dim p2 As Teigha.Geometry.Point2d
                    Dim p3 As Teigha.Geometry.Point2d

                    If i < PLine.NumberOfVertices - 1 Then
                        p1 = PLine.GetPoint2dAt(i - 1)
                        p2 = PLine.GetPoint2dAt(i + 0)
                        p3 = PLine.GetPoint2dAt(i + 1)
                    ElseIf i = PLine.NumberOfVertices - 1 AndAlso PLine.Closed Then
                        p1 = PLine.GetPoint2dAt(i - 1)
                        p2 = PLine.GetPoint2dAt(i + 0)
                        p3 = PLine.GetPoint2dAt(0)
                    ElseIf i = PLine.NumberOfVertices AndAlso PLine.Closed Then
                        p1 = PLine.GetPoint2dAt(i - 1)
                        p2 = PLine.GetPoint2dAt(0)
                        p3 = PLine.GetPoint2dAt(1)
                    Else
                        Exit While
                    End If

                    Dim a12 As Double = TORTERIOAcTools.getAngle(p2, p1)
                    Dim a23 As Double = TORTERIOAcTools.getAngle(p2, p3)

                    ' Differences near ±2π are wrapped by 2π so a nearly folded corner ends up
                    ' near zero either way; 2π - 0.1 becomes -0.1.
                    Dim DiffAngle As Double = a23 - a12
                    If DiffAngle > 2 * Math.PI - MaxDiffBetween2PBuisUGs Then
                        DiffAngle = -2 * Math.PI + DiffAngle
                    End If

                    If DiffAngle < -2 * Math.PI + MaxDiffBetween2PBuisUGs Then
                        DiffAngle = 2 * Math.PI + DiffAngle
                    End If

                    If Math.Abs(DiffAngle) < MaxDiffBetween2PBuisUGs Then
                        ' Distance from corner to peak is half the width over cos((π - |diff|)/2).
                        ' For width 2 and a 20-degree fold, (180 - 20)/2 = 80 degrees and cos 80°
                        ' ≈ 0.174, so peakLength ≈ 5.76.
                        Dim peakLength As Double = AussenBreite / Math.Cos((Math.PI - Math.Abs(DiffAngle)) / 2)
                        If peakLength < MaxPeakLength Then

                            'Peakpunkt außen berechnen:
                            Dim aPeak As Double = 1.5 * Math.PI - (a12 + DiffAngle / 2)

                            ' The peak lies peakLength from the corner, with Sin feeding X and Cos
                            ' feeding Y for the angle aPeak.
                            Dim p4 As New Teigha.Geometry.Point2d(p2.X + peakLength * Math.Sin(aPeak), p2.Y + peakLength * Math.Cos(aPeak))

                            'Knickpunkt entfernen und durch 3 Punkte ersetzen
                            Dim offs As Integer = 4
                            ' In the wrap-around case the corner is vertex 0, which is kept, and
                            ' the three new vertices are appended at the end instead of replacing
                            ' one; hence a step of 4 instead of 3.
                            If i < PLine.NumberOfVertices Then
                                PLine.RemoveVertexAt(i)
                                offs = 3
                            End If

                            'für den betrachteten Punkt, der entfernt wurde Punkt2 mit bulge 0 hinzufügen.
                            Dim corrWidth As Double = GesBreite / Math.Cos(DiffAngle / 2)
                            ' The corner becomes three vertices. The corner tapers from corrWidth
                            ' to 0 at the peak, the peak widens back from 0 to corrWidth, and the
                            ' corner repeats with the constant width for the following leg.
                            PLine.AddVertexAt(i + 0, p2, 0.0, corrWidth, 0.0)

                            'Den neuen Peakpunkt in die Polylinie einfügen
                            PLine.AddVertexAt(i + 1, p4, 0.0, 0.0, corrWidth)

                            PLine.AddVertexAt(i + 2, p2, 0.0, GesBreite, GesBreite)

                            ' Skips the inserted vertices so i lands on the vertex that followed
                            ' the corner.
                            i += offs
                        Else
                            i += 1
                        End If
                    Else
                        i += 1
                    End If
                End While
            End If
        End If

    End Sub

#End Region
End Class
