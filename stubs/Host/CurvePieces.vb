' Stand-in for the CAD host's curve geometry (Teigha.Geometry): every curve of the stand-in, database
' curve or geometric curve, is a chain of straight and circular pieces worked out from its own data.
' This file holds one such piece and the plain vector math on it: points and derivatives at a
' parameter, closest points, trimming, offsets, sampling by chord height and intersections.

Namespace Teigha.Geometry

    ''' <summary>One straight or circular piece of a curve, with the curve's parameters at its two ends.
    ''' An arc turns about the normal of its frame from angle A0 (in the frame's axes) through Sweep,
    ''' counter-clockwise when Sweep is positive.</summary>
    Friend NotInheritable Class CurvePiece
        Friend Const Tol As Double = 0.000001

        Friend P0, P1 As Point3d
        Friend IsArc As Boolean
        Friend Center As Point3d
        Friend Radius As Double
        Friend Frame As Plane
        Friend A0, Sweep As Double
        Friend T0, T1 As Double
        ''' <summary>A chord of a smooth curve: sampling may pass over its ends.</summary>
        Friend Smooth As Boolean

        Friend Shared Function Straight(p0 As Point3d, p1 As Point3d, t0 As Double, t1 As Double) As CurvePiece
            Return New CurvePiece With {.P0 = p0, .P1 = p1, .T0 = t0, .T1 = t1}
        End Function

        Friend Shared Function Circular(center As Point3d, normal As Vector3d, radius As Double, a0 As Double, sweep As Double, t0 As Double, t1 As Double) As CurvePiece
            Dim c As New CurvePiece With {.IsArc = True, .Center = center, .Radius = radius, .Frame = New Plane(center, normal), .A0 = a0, .Sweep = sweep, .T0 = t0, .T1 = t1}
            c.P0 = c.PointAt(0)
            c.P1 = c.PointAt(1)
            Return c
        End Function

        ''' <summary>The segment of a polyline from p0 to p1 whose bulge is tan(sweep/4), in the plane of normal.</summary>
        Friend Shared Function FromBulge(p0 As Point3d, p1 As Point3d, bulge As Double, normal As Vector3d, t0 As Double, t1 As Double) As CurvePiece
            If bulge = 0 OrElse p0.IsEqualTo(p1) Then Return Straight(p0, p1, t0, t1)
            Dim sweep As Double = 4 * Math.Atan(bulge)
            Dim chord As Vector3d = p0.GetVectorTo(p1)
            Dim r As Double = chord.Length / (2 * Math.Abs(Math.Sin(sweep / 2)))
            ' The centre lies on the chord's normal, left of the chord for a counter-clockwise sweep.
            Dim toLeft As Vector3d = normal.CrossProduct(chord).GetNormal()
            Dim center As Point3d = p0 + chord * 0.5 + toLeft * (r * Math.Cos(sweep / 2) * Math.Sign(sweep))
            Dim frame As New Plane(center, normal)
            Dim c As CurvePiece = Circular(center, normal, r, AngleIn(frame, p0), sweep, t0, t1)
            c.P0 = p0
            c.P1 = p1
            Return c
        End Function

        ''' <summary>The angle of the point about the plane's origin, from its u axis.</summary>
        Friend Shared Function AngleIn(frame As Plane, p As Point3d) As Double
            Dim v As Vector3d = frame.Origin.GetVectorTo(p)
            Return Math.Atan2(v.DotProduct(frame.VAxis), v.DotProduct(frame.UAxis))
        End Function

        ''' <summary>The bulge of the piece seen from normal: tan(sweep/4), negative when it turns clockwise.</summary>
        Friend Function Bulge(normal As Vector3d) As Double
            If Not IsArc Then Return 0
            Return Math.Tan(Sweep / 4) * Math.Sign(Frame.Normal.DotProduct(normal))
        End Function

        Friend ReadOnly Property Length As Double
            Get
                If IsArc Then Return Radius * Math.Abs(Sweep)
                Return P0.DistanceTo(P1)
            End Get
        End Property

        Friend Function Param(f As Double) As Double
            Return T0 + f * (T1 - T0)
        End Function

        Friend Function Fraction(t As Double) As Double
            If T1 = T0 Then Return 0
            Return (t - T0) / (T1 - T0)
        End Function

        ''' <summary>The point at fraction f: 0 at P0, 1 at P1, beyond them on the line or circle.</summary>
        Friend Function PointAt(f As Double) As Point3d
            If IsArc Then
                Dim a As Double = A0 + f * Sweep
                Return Center + (Frame.UAxis * Math.Cos(a) - Frame.VAxis * -Math.Sin(a)) * Radius
            End If
            Return P0 + P0.GetVectorTo(P1) * f
        End Function

        ''' <summary>The derivative of the point by the fraction f.</summary>
        Friend Function DerivativeAt(f As Double) As Vector3d
            If IsArc Then
                Dim a As Double = A0 + f * Sweep
                Return (Frame.VAxis * Math.Cos(a) - Frame.UAxis * Math.Sin(a)) * (Radius * Sweep)
            End If
            Return P0.GetVectorTo(P1)
        End Function

        ''' <summary>The second derivative of the point by the fraction f.</summary>
        Friend Function SecondDerivativeAt(f As Double) As Vector3d
            If Not IsArc Then Return New Vector3d(0, 0, 0)
            Dim a As Double = A0 + f * Sweep
            Return (Frame.UAxis * Math.Cos(a) - Frame.VAxis * -Math.Sin(a)) * (-Radius * Sweep * Sweep)
        End Function

        ''' <summary>The fraction of the point of the piece nearest to p; extendBack and extendForward let
        ''' it run on before P0 and after P1 (an arc then runs on round its circle).</summary>
        Friend Function ClosestFraction(p As Point3d, extendBack As Boolean, extendForward As Boolean) As Double
            If Not IsArc Then
                Dim v As Vector3d = P0.GetVectorTo(P1)
                Dim l2 As Double = v.DotProduct(v)
                If l2 = 0 Then Return 0
                Dim f As Double = P0.GetVectorTo(p).DotProduct(v) / l2
                If f < 0 AndAlso Not extendBack Then f = 0
                If f > 1 AndAlso Not extendForward Then f = 1
                Return f
            End If
            Dim s As Double = Math.Abs(Sweep)
            Dim d As Double = Vector2d.NormAngle(Math.Sign(Sweep) * (AngleIn(Frame, p) - A0))
            If d <= s + Tol / Math.Max(Radius, Tol) Then Return Math.Min(d / s, 1)
            Dim after As Double = d / s, before As Double = (d - 2 * Math.PI) / s
            If extendBack AndAlso extendForward Then Return If(after - 1 < -before, after, before)
            If extendForward Then Return after
            If extendBack Then Return before
            Return If(p.DistanceTo(P0) <= p.DistanceTo(P1), 0, 1)
        End Function

        ''' <summary>The part of the piece from fraction f0 to f1.</summary>
        Friend Function Trim(f0 As Double, f1 As Double) As CurvePiece
            If IsArc Then Return Circular(Center, Frame.Normal, Radius, A0 + f0 * Sweep, (f1 - f0) * Sweep, Param(f0), Param(f1))
            Return Straight(PointAt(f0), PointAt(f1), Param(f0), Param(f1))
        End Function

        ''' <summary>The piece shifted by dist to the right of its direction, seen from normal; an arc whose
        ''' radius would vanish gives Nothing.</summary>
        Friend Function Offset(dist As Double, normal As Vector3d) As CurvePiece
            If IsArc Then
                Dim outward As Double = Math.Sign(Sweep) * Math.Sign(Frame.Normal.DotProduct(normal))
                Dim r As Double = Radius + outward * dist
                If r <= Tol Then Return Nothing
                Return Circular(Center, Frame.Normal, r, A0, Sweep, T0, T1)
            End If
            Dim right As Vector3d = P0.GetVectorTo(P1).CrossProduct(normal).GetNormal() * dist
            Return Straight(P0 + right, P1 + right, T0, T1)
        End Function

        ''' <summary>Points along the piece from fraction f0 to f1 whose chords leave the piece by no more
        ''' than chordHeight: a straight piece gives its ends, an arc as many points as that needs.</summary>
        Friend Function Sample(f0 As Double, f1 As Double, chordHeight As Double) As List(Of Double)
            Dim n As Integer = 1
            If IsArc AndAlso chordHeight > 0 Then
                Dim stepAngle As Double = If(chordHeight >= Radius, Math.PI, 2 * Math.Acos(1 - chordHeight / Radius))
                n = Math.Max(1, CInt(Math.Ceiling(Math.Abs((f1 - f0) * Sweep) / stepAngle - 0.000000001)))
            End If
            Dim result As New List(Of Double)
            For i As Integer = 0 To n
                result.Add(f0 + (f1 - f0) * i / n)
            Next
            Return result
        End Function

        ''' <summary>The piece projected along dir onto the plane (an arc only when its plane is parallel).</summary>
        Friend Function Project(plane As Plane, dir As Vector3d) As CurvePiece
            If IsArc Then
                If Frame.Normal.CrossProduct(plane.Normal).Length > Tol Then Throw New Teigha.Runtime.Exception(Teigha.Runtime.ErrorStatus.NotApplicable, "arc not parallel to the plane")
                Dim c As CurvePiece = Circular(Center.Project(plane, dir), Frame.Normal, Radius, A0, Sweep, T0, T1)
                Return c
            End If
            Return Straight(P0.Project(plane, dir), P1.Project(plane, dir), T0, T1)
        End Function

        ''' <summary>The points where two pieces meet, seen along the normal of plane. The flags let each
        ''' piece run on past its ends; with inSpace the points must also meet in space.</summary>
        Friend Shared Function Intersect(a As CurvePiece, aBack As Boolean, aForward As Boolean, b As CurvePiece, bBack As Boolean, bForward As Boolean, plane As Plane, inSpace As Boolean) As List(Of Point3d)
            Dim found As New List(Of Point3d)
            Dim candidates As New List(Of Point2d)
            If Not a.IsArc AndAlso Not b.IsArc Then
                Dim p As Point2d = a.P0.Convert2d(plane), r As Vector2d = p.GetVectorTo(a.P1.Convert2d(plane))
                Dim q As Point2d = b.P0.Convert2d(plane), s As Vector2d = q.GetVectorTo(b.P1.Convert2d(plane))
                Dim den As Double = r.X * s.Y - r.Y * s.X
                If Math.Abs(den) > 0.000000000001 * (r.Length * s.Length) AndAlso den <> 0 Then
                    Dim t As Double = ((q.X - p.X) * s.Y - (q.Y - p.Y) * s.X) / den
                    candidates.Add(New Point2d(p.X + t * r.X, p.Y + t * r.Y))
                End If
            ElseIf a.IsArc AndAlso b.IsArc Then
                Dim c1 As Point2d = a.Center.Convert2d(plane), c2 As Point2d = b.Center.Convert2d(plane)
                Dim d As Double = c1.GetDistanceTo(c2)
                ' Two arcs of one circle meet where one of them ends on the other.
                If d <= Tol AndAlso Math.Abs(a.Radius - b.Radius) <= Tol Then candidates.AddRange({a.P0, a.P1, b.P0, b.P1}.Select(Function(e) e.Convert2d(plane)))
                If d > Tol AndAlso d <= a.Radius + b.Radius + Tol AndAlso d >= Math.Abs(a.Radius - b.Radius) - Tol Then
                    Dim x As Double = (d * d + a.Radius * a.Radius - b.Radius * b.Radius) / (2 * d)
                    Dim h As Double = Math.Sqrt(Math.Max(0, a.Radius * a.Radius - x * x))
                    Dim ux As Double = (c2.X - c1.X) / d, uy As Double = (c2.Y - c1.Y) / d
                    candidates.Add(New Point2d(c1.X + ux * x - uy * h, c1.Y + uy * x + ux * h))
                    If h > Tol Then candidates.Add(New Point2d(c1.X + ux * x + uy * h, c1.Y + uy * x - ux * h))
                End If
            Else
                Dim ln As CurvePiece = If(a.IsArc, b, a), arc As CurvePiece = If(a.IsArc, a, b)
                Dim p As Point2d = ln.P0.Convert2d(plane), r As Vector2d = p.GetVectorTo(ln.P1.Convert2d(plane))
                Dim c As Point2d = arc.Center.Convert2d(plane)
                Dim fx As Double = p.X - c.X, fy As Double = p.Y - c.Y
                Dim qa As Double = r.X * r.X + r.Y * r.Y, qb As Double = 2 * (fx * r.X + fy * r.Y)
                Dim qc As Double = fx * fx + fy * fy - arc.Radius * arc.Radius
                Dim disc As Double = qb * qb - 4 * qa * qc
                If qa > 0 AndAlso disc >= -Tol * qa Then
                    Dim root As Double = Math.Sqrt(Math.Max(0, disc))
                    For Each t As Double In {(-qb - root) / (2 * qa), (-qb + root) / (2 * qa)}
                        candidates.Add(New Point2d(p.X + t * r.X, p.Y + t * r.Y))
                        If root = 0 Then Exit For
                    Next
                End If
            End If
            For Each x As Point2d In candidates
                Dim onPlane As Point3d = plane.Origin + plane.UAxis * x.X + plane.VAxis * x.Y
                Dim pa As Point3d = a.PointAt(a.ClosestFraction(onPlane, aBack, aForward))
                Dim pb As Point3d = b.PointAt(b.ClosestFraction(onPlane, bBack, bForward))
                If pa.Convert2d(plane).GetDistanceTo(x) > Tol OrElse pb.Convert2d(plane).GetDistanceTo(x) > Tol Then Continue For
                If inSpace AndAlso pa.DistanceTo(pb) > Tol Then Continue For
                If Not found.Exists(Function(f) f.DistanceTo(pa) <= Tol) Then found.Add(pa)
            Next
            Return found
        End Function
    End Class

End Namespace

Namespace Teigha.Geometry

    ''' <summary>A chain of pieces in order: points, parameters, lengths and samples along it.</summary>
    Friend NotInheritable Class PieceChain
        Friend ReadOnly Pieces As List(Of CurvePiece)

        Friend Sub New(pieces As List(Of CurvePiece))
            Me.Pieces = pieces
        End Sub

        Friend ReadOnly Property StartParam As Double
            Get
                Return Pieces(0).T0
            End Get
        End Property

        Friend ReadOnly Property EndParam As Double
            Get
                Return Pieces(Pieces.Count - 1).T1
            End Get
        End Property

        Friend Function PointAt(t As Double) As Point3d
            For Each c As CurvePiece In Pieces
                If t <= c.T1 + CurvePiece.Tol OrElse c Is Pieces(Pieces.Count - 1) Then Return c.PointAt(c.Fraction(t))
            Next
            Return Pieces(0).P0
        End Function

        ''' <summary>The parameter of the chain's point nearest to p.</summary>
        Friend Function ParameterOf(p As Point3d) As Double
            Dim best As Double = Double.MaxValue, result As Double = StartParam
            For Each c As CurvePiece In Pieces
                Dim f As Double = c.ClosestFraction(p, False, False)
                If c.PointAt(f).DistanceTo(p) < best - CurvePiece.Tol Then
                    best = c.PointAt(f).DistanceTo(p)
                    result = c.Param(f)
                End If
            Next
            Return result
        End Function

        Friend Function LengthBetween(fromParam As Double, toParam As Double) As Double
            Dim sum As Double = 0
            For Each c As CurvePiece In Pieces
                Dim f0 As Double = Math.Max(0, c.Fraction(Math.Min(fromParam, toParam))), f1 As Double = Math.Min(1, c.Fraction(Math.Max(fromParam, toParam)))
                If f1 > f0 Then sum += (f1 - f0) * c.Length
            Next
            Return sum
        End Function

        ''' <summary>Parameters from fromParam to toParam (kept within the chain) whose chords stay within
        ''' chordHeight of it: every piece end between them and as many arc points as that needs.</summary>
        Friend Function SampleByChord(fromParam As Double, toParam As Double, chordHeight As Double) As List(Of Double)
            fromParam = Math.Max(StartParam, Math.Min(EndParam, fromParam))
            toParam = Math.Max(StartParam, Math.Min(EndParam, toParam))
            Dim result As New List(Of Double) From {fromParam}
            ' Whether the point before a parameter joins two chords of a smooth curve.
            Dim joint As New List(Of Boolean) From {False}
            Dim prev As CurvePiece = Nothing
            For Each c As CurvePiece In Pieces
                If c.T1 <= fromParam OrElse c.T0 >= toParam Then Continue For
                Dim f0 As Double = Math.Max(0, c.Fraction(fromParam)), f1 As Double = Math.Min(1, c.Fraction(toParam))
                For Each f As Double In c.Sample(f0, f1, chordHeight)
                    Dim t As Double = c.Param(f)
                    If t > result(result.Count - 1) + CurvePiece.Tol Then
                        joint(joint.Count - 1) = joint(joint.Count - 1) OrElse (c.Smooth AndAlso prev IsNot Nothing AndAlso prev.Smooth AndAlso f = 0)
                        result.Add(t)
                        joint.Add(False)
                    ElseIf f = 0 AndAlso c.Smooth AndAlso prev IsNot Nothing AndAlso prev.Smooth Then
                        joint(joint.Count - 1) = True
                    End If
                Next
                prev = c
            Next
            ' A joint of a smooth curve stays only where the chord past it would leave the curve.
            Dim kept As New List(Of Double) From {result(0)}
            Dim last As Integer = 0
            For i As Integer = 1 To result.Count - 2
                If joint(i) Then
                    Dim a As Point3d = PointAt(result(last)), b As Point3d = PointAt(result(i + 1))
                    Dim fits As Boolean = True
                    For k As Integer = last + 1 To i
                        Dim q As Point3d = PointAt(result(k))
                        If CurvePiece.Straight(a, b, 0, 1).PointAt(CurvePiece.Straight(a, b, 0, 1).ClosestFraction(q, False, False)).DistanceTo(q) > chordHeight Then fits = False
                    Next
                    If fits Then Continue For
                End If
                kept.Add(result(i))
                last = i
            Next
            If result.Count > 1 Then kept.Add(result(result.Count - 1))
            Return kept
        End Function

        ''' <summary>count parameters evenly spaced from the start to the end.</summary>
        Friend Function SampleByCount(count As Integer) As List(Of Double)
            Dim result As New List(Of Double)
            For i As Integer = 0 To count - 1
                result.Add(If(count = 1, StartParam, StartParam + (EndParam - StartParam) * i / (count - 1)))
            Next
            Return result
        End Function
    End Class

End Namespace
