' Finds, for a closed area, how far to shift a split line along a direction so that the part
' holding a given point has a wanted area, and measures distances in the XY plane.
' getSplittedAreaByMove scans increasing shift amounts and then refines the one where the area
' difference changes sign. Each trial goes through getSplitAreaDiff, which shifts a copy of the
' line with getMovedCurve and cuts the area with getSplitCurve. Every trial creates and disposes
' its own temporary curves, so only the returned curve is left for the caller to dispose.
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports Teigha.Geometry

''' <summary>
''' Geometry helpers for splitting an area along a line and for flat distances. Errors are reported
''' through TORTERIOMessaging, not thrown.
''' </summary>
Public Class TORTERIOMathTools
    '
    ''' <summary>
    ''' Splitted area by move
    ''' </summary>
    ''' <param name="BaseCurve">base area as curve</param>
    ''' <param name="BaseSplitLine">base split curve</param>
    ''' <param name="DestArea">destination area</param>
    ''' <param name="PntInResultArea">point in resultarea</param>
    ''' <param name="MoveVector">move vector</param>
    ''' <returns>splitted area as curve</returns>
    ''' <remarks></remarks>
    Public Shared Function getSplittedAreaByMove(ByRef BaseCurve As Curve,
                                                 ByRef BaseSplitLine As Curve,
                                                 ByVal DestArea As Double,
                                                 ByVal PntInResultArea As Point2d,
                                                 ByVal MoveVector As Vector2d) As Curve
        '
        Dim SplitCurve As Curve = Nothing
        '
        If BaseCurve IsNot Nothing AndAlso BaseCurve.Closed AndAlso
            BaseCurve.Area > DestArea AndAlso DestArea > 0.0 AndAlso MoveVector.Length > 0.0 Then
            '
            ' The split line is moved along the vector in steps until the area cut off changes
            ' sides of the destination area; the step where it does is then halved down.
            Dim Ext As Extents3d = BaseCurve.GeometricExtents
            Dim StepMove As Double = Ext.MinPoint.DistanceTo(Ext.MaxPoint) / MoveVector.Length / 100
            Ext.AddExtents(BaseSplitLine.GeometricExtents)
            ' The scan range covers the extents of both curves together, so the line can be pushed
            ' fully across the area. With a combined diagonal of 100 and the same vector, MaxMove
            ' is 50 and the loop runs steps 0 to 200.
            Dim MaxMove As Double = Ext.MinPoint.DistanceTo(Ext.MaxPoint) / MoveVector.Length
            ' PrevDiff starts as NaN, so step 0 can only seed it and never reports a change of
            ' sides.
            Dim PrevMove As Double = 0.0, PrevDiff As Double = Double.NaN
            For StepNo As Integer = 0 To CInt(Math.Ceiling(MaxMove / StepMove))
                ' MoveBy is never negative, so the line is only pushed forward along MoveVector,
                ' never back.
                Dim MoveBy As Double = StepMove * StepNo
                Dim Diff As Double = getSplitAreaDiff(BaseCurve, BaseSplitLine, DestArea, PntInResultArea, MoveVector, MoveBy)
                ' Math.Sign of exactly 0 is 0, so a step that hits the target area exactly also
                ' counts as a change of sides.
                If Not Double.IsNaN(Diff) AndAlso Not Double.IsNaN(PrevDiff) AndAlso Math.Sign(Diff) <> Math.Sign(PrevDiff) Then
                    Dim Lower As Double = PrevMove, Upper As Double = MoveBy
                    ' 61 halvings shrink the bracket by a factor of 2^61, below the precision of a
                    ' Double for any step size. Upper always holds a shift whose side differs from
                    ' PrevDiff.
                    For Halving As Integer = 0 To 60
                        Dim Middle As Double = (Lower + Upper) / 2
                        Dim MiddleDiff As Double = getSplitAreaDiff(BaseCurve, BaseSplitLine, DestArea, PntInResultArea, MoveVector, Middle)
                        ' A middle shift where the line no longer cuts the area is treated like
                        ' the PrevDiff side, so the bracket narrows toward the shift that still
                        ' cuts with the opposite sign.
                        If Double.IsNaN(MiddleDiff) OrElse Math.Sign(MiddleDiff) = Math.Sign(PrevDiff) Then
                            Lower = Middle
                        Else
                            Upper = Middle
                        End If
                    Next
                    ' The candidate is accepted only if its area is within a millionth of DestArea
                    ' of the target, e.g. within 0.0005 for 500. The first accepted bracket ends
                    ' the scan.
                    SplitCurve = getSplitCurve(BaseCurve, getMovedCurve(BaseSplitLine, MoveVector, Upper), PntInResultArea)
                    ' A change of sides where the line passes the point is no solution: go on.
                    If SplitCurve IsNot Nothing AndAlso Math.Abs(SplitCurve.Area - DestArea) <= DestArea * 0.000001 Then Exit For
                    ' A rejected candidate is disposed, and the scan continues from the next step.
                    If SplitCurve IsNot Nothing Then SplitCurve.Dispose()
                    SplitCurve = Nothing
                End If
                PrevMove = MoveBy
                ' NaN steps leave PrevDiff unchanged, so a bracket can span shifts where the line
                ' missed the area. PrevMove, however, still advances on every step.
                If Not Double.IsNaN(Diff) Then PrevDiff = Diff
            Next
            '
            If SplitCurve Is Nothing Then
                ' Reached when no bracket met the tolerance, including when the line never crossed
                ' the target area within MaxMove.
                TORTERIOMessaging.MessageAdd2("Zielfläche durch Verschieben der Schnittlinie nicht erreichbar", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            '
        ElseIf BaseCurve Is Nothing Then
            '
            TORTERIOMessaging.MessageAdd2("Keine Basisfläche angegeben", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            '
        ElseIf Not BaseCurve.Closed Then
            '
            TORTERIOMessaging.MessageAdd2("Basislinienzug ist keine Fläche (nicht geschlossen)", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            '
        ElseIf BaseCurve.Area <= DestArea Then
            '
            TORTERIOMessaging.MessageAdd2("Basisfläche ist kleiner als gewünschte Zielfläche", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            '
        ElseIf DestArea <= 0.0 Then
            '
            TORTERIOMessaging.MessageAdd2("gewünschte Zielfläche muss > 0 sein", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            '
        ElseIf MoveVector.Length <= 0.0 Then
            '
            TORTERIOMessaging.MessageAdd2("kein Richtungsvector definiert", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            '
        End If
        '
        Return SplitCurve
        '
    End Function
    '
    Private Shared Function getSplitCurve(ByRef BaseCurve As Curve, ByRef SplitLine As Curve, ByVal PntInResultArea As Point2d) As Curve
        '
        Dim SplitCurve As Curve = Nothing
        ' Cleared at the first failed check, and every later check is guarded by it. At the end, a
        ' false value discards any curve already found.
        Dim bOK As Boolean = True
        '
        If BaseCurve IsNot Nothing AndAlso SplitLine IsNot Nothing Then
            '
            Dim SplitPnts As New Point3dCollection
            '
            Try
                '
                Dim BaseEnt As Entity = BaseCurve
                Dim SplitEnt As Entity = SplitLine
                ' OnBothOperands counts only points that lie on both curves as they are, without
                ' extending either, so a line that stops short of the boundary yields fewer
                ' points.
                Dim IntersectType As Intersect = Intersect.OnBothOperands
                SplitPnts = TORTERIOAcTools.getIntersectPoints(BaseEnt, SplitEnt, IntersectType)
                '
                If bOK Then bOK = SplitPnts IsNot Nothing
                ' Fewer than two points means the line does not cut across the area. Nothing is
                ' then returned without a message, and getSplitAreaDiff turns that into NaN.
                If bOK Then bOK = SplitPnts.Count >= 2

                ' With more than two points the area would fall into more than two pieces, so this
                ' case is rejected with a message.
                If bOK AndAlso SplitPnts.Count > 2 Then
                    '
                    ' Aktuell abgelehnt:
                    ' 
                    bOK = False
                    TORTERIOMessaging.MessageAdd2("Schnittlinie ergibt mehr als 2 Schnittpunkte mit Basisfläche, derzeit nicht unterstützt", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    '
                End If

                If bOK Then
                    '
                    ' The base curve is split at the two points; each part is closed along the
                    ' split line, and the part holding the given point is the result.
                    Dim Parts As DBObjectCollection = BaseCurve.GetSplitCurves(SplitPnts)
                    ' Parts other than Polyline, Arc, Line and Polyline2d are skipped. Each
                    ' original part is disposed once converted, because only the clone or new
                    ' polyline is used from here on.
                    For Each Part As Curve In Parts
                        Dim PartArea As Polyline = Nothing
                        If TypeOf Part Is Polyline Then
                            PartArea = CType(Part, Polyline).Clone()
                        ElseIf TypeOf Part Is Arc Then
                            PartArea = TORTERIOAcPLine.createLwPolyWCS(CType(Part, Arc))
                        ElseIf TypeOf Part Is Line Then
                            PartArea = TORTERIOAcPLine.createLwPolyWCS(CType(Part, Line))
                        ElseIf TypeOf Part Is Polyline2d Then
                            PartArea = TORTERIOAcPLine.createLwPolyWCS(CType(Part, Polyline2d))
                        End If
                        Part.Dispose()
                        If PartArea Is Nothing Then Continue For
                        ' Closing adds a straight segment between the part's two ends, which are
                        ' the intersection points, so the part encloses an area.
                        PartArea.Closed = True
                        ' Only the first part containing the point is kept. All other parts are
                        ' disposed, including later ones that also contain it.
                        If SplitCurve Is Nothing AndAlso New MPolygon_TORTERIO(PartArea).isInside2D(New Point3d(PntInResultArea.X, PntInResultArea.Y, 0.0)) Then
                            SplitCurve = PartArea
                        Else
                            PartArea.Dispose()
                        End If
                    Next
                    bOK = SplitCurve IsNot Nothing
                    '
                End If

            Catch em As System.Exception
                '
                TORTERIOMessaging.MessageAdd2("Fehler bei Schnittpunktberechnung", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                ' Any curve already found is disposed below, because bOK is now false.
                bOK = False
                '
            End Try

        End If

        If Not bOK AndAlso SplitCurve IsNot Nothing Then
            '
            SplitCurve.Dispose()
            SplitCurve = Nothing
            '
        End If
        '
        Return SplitCurve
        '
    End Function
    '
    ''' <summary>
    ''' Area cut off by the split line moved by MoveBy times the vector, less the destination area;
    ''' NaN when the moved line does not cut the area or the point lies in no part
    ''' </summary>
    Private Shared Function getSplitAreaDiff(ByRef BaseCurve As Curve, ByRef BaseSplitLine As Curve, ByVal DestArea As Double,
                                             ByVal PntInResultArea As Point2d, ByVal MoveVector As Vector2d, ByVal MoveBy As Double) As Double
        ' The moved copy is a new curve and is disposed as soon as the cut is done. The part is
        ' disposed after its area is read, so nothing is left for the caller.
        Dim MovedLine As Curve = getMovedCurve(BaseSplitLine, MoveVector, MoveBy)
        Dim Part As Curve = getSplitCurve(BaseCurve, MovedLine, PntInResultArea)
        MovedLine.Dispose()
        If Part Is Nothing Then Return Double.NaN
        ' The difference is positive when the part is too large: an area of 520 against a target
        ' of 500 gives +20.
        Dim Diff As Double = Part.Area - DestArea
        Part.Dispose()
        Return Diff
    End Function
    '
    Private Shared Function getMovedCurve(ByRef Curve As Curve, ByVal MoveVector As Vector2d, ByVal MoveBy As Double) As Curve
        ' The shift is the vector scaled by MoveBy, with no Z component: vector (2,1) and MoveBy 3
        ' move the copy by (6,3,0). The source curve itself is not changed.
        Return Curve.GetTransformedCopy(Matrix3d.Displacement(New Vector3d(MoveVector.X * MoveBy, MoveVector.Y * MoveBy, 0.0)))
    End Function
    '
    '
    ''' <summary>
    ''' 2D Distance
    ''' </summary>
    ''' <param name="Pnt1">Point1</param>
    ''' <param name="Pnt2">Point2</param>
    ''' <returns>Distance 2D</returns>
    ''' <remarks></remarks>
    Public Shared Function getDistance2D(ByRef Pnt1 As Point3d, ByRef Pnt2 As Point3d) As Double
        '
        Return Math.Sqrt(Math.Pow((Pnt1.X - Pnt2.X), 2.0) + Math.Pow((Pnt1.Y - Pnt2.Y), 2.0))
        '
    End Function

End Class
