' Lets the user draw a hanging chain line (a catenary) as one polyline, segment by segment, and
' provides the catenary maths for other callers. createKPoly keeps asking for points. For each
' pick, getPolyToPoint asks for a target length, MathChain.getChain samples the curve between the
' two points, and samples on nearly straight stretches are thinned out. The remaining vertices are
' appended to a single model-space polyline inside one transaction. The getKettenLinie overloads
' solve a chain for a given length, and getKettenLinie2 solves one for a given sag; the 3D
' overload works in the vertical plane through both points. MathChain fits the curve parameters
' numerically into Shared fields that all its methods use, so each getChain call sets them up
' before anything is solved or sampled.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Internal

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Public Class TORTERIOAcKPoly
    ''' <summary>
    ''' Shared, so the last value entered stays as the default of the next prompt. getPolyToPoint
    ''' divides the target length by it to get the X step between samples.
    ''' </summary>
    Private Shared pSegCount As Integer = 20
    ''' <summary>
    ''' Multiplier for the spread between the smallest and largest turning angle when thinning
    ''' samples. At 10 the threshold is min + 10 × (max − min), which lies above the largest single
    ''' turn. A middle sample is therefore kept only after the direction has drifted that far since
    ''' the last kept sample.
    ''' </summary>
    Private Shared pSegCleanFactor As Double = 10
    ''' <summary>
    ''' Ratio of target length to straight distance from the last accepted segment; it stays 0 until
    ''' one succeeds. It proposes a default length, so that repeated spans get the same relative
    ''' slack: ratio 1.1 on a 10 unit span proposes 11.
    ''' </summary>
    Private Shared pLastLengthFactor As Double = 0

    ''' <summary>
    ''' Each pick after the first point adds one segment that starts where the previous one ended.
    ''' Nothing is committed until the loop ends, so an exception rolls back every segment drawn in
    ''' this run.
    ''' </summary>
    Public Shared Sub createKPoly(ByRef AcadDoc As Document)
        Dim lastMsgNum As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error)
        If AcadDoc IsNot Nothing Then
            Dim TrAct As Transaction = Nothing
            Dim CurSpace As BlockTableRecord = Nothing
            Dim newKPoly As Polyline = Nothing
            Try
                Dim pointEnt1 As New PromptIntegerOptions("Anzahl Berechnungspunkte je Segment")
                pointEnt1.AllowArbitraryInput = False
                pointEnt1.AllowNegative = False
                pointEnt1.AllowNone = False
                pointEnt1.AllowZero = False
                pointEnt1.DefaultValue = pSegCount
                Dim pointRes1 As PromptIntegerResult = AcadDoc.Editor.GetInteger(pointEnt1)

                If pointRes1.Status = PromptStatus.OK Then
                    pSegCount = pointRes1.Value
                    Dim Pnt1 As Point3d = New Point3d
                    If TORTERIOAcTools.getPoint(AcadDoc.Editor, "Punkt 1 der Kettenlinie: ", Pnt1) Then
                        TrAct = AcadDoc.TransactionManager.StartTransaction()
                        CurSpace = TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite)
                        ' The loop ends only when getPolyToPoint returns Nothing, which covers a
                        ' cancelled pick and a rejected input alike. If even the first segment
                        ' fails, the commit still runs with nothing added.
                        Do While True
                            Dim newPoly As Polyline = getPolyToPoint(AcadDoc, Pnt1, "Punkt 2 der Kettenlinie: ")
                            If newPoly IsNot Nothing Then
                                If newKPoly Is Nothing Then newKPoly = New Polyline
                                If Not newKPoly.IsWriteEnabled Then newKPoly.UpgradeOpen()
                                For i As Integer = 0 To newPoly.NumberOfVertices - 1
                                    newKPoly.AddVertexAt(newKPoly.NumberOfVertices, newPoly.GetPoint2dAt(i), 0, 0, 0)
                                Next
                                ' Only the first successful segment adds the polyline to model
                                ' space and to the transaction. Later rounds find it
                                ' transaction-resident and just append vertices to the same
                                ' object.
                                If Not newKPoly.IsTransactionResident Then
                                    CurSpace.AppendEntity(newKPoly)
                                    TrAct.AddNewlyCreatedDBObject(newKPoly, True)
                                End If
                                newKPoly.Draw()
                                ' The next segment starts at the polyline's current last vertex,
                                ' which keeps the chain continuous.
                                Pnt1 = newKPoly.GetPoint3dAt(newKPoly.NumberOfVertices - 1)
                            Else
                                Exit Do
                            End If
                        Loop
                        TrAct.Commit()
                    End If
                End If
            Catch ex As System.Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            Finally
                ' Disposing a transaction that was not committed discards everything added to it
                ' in this run.
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
            End Try
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Document specified", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The turning angle at each interior point is the difference between its incoming and outgoing
    ''' segment directions, and the smallest and largest of these are returned. With fewer than
    ''' three points the loop does not run, and the results stay 0 and Double.MaxValue.
    ''' </summary>
    Private Shared Sub getAngleMinMax(ByRef PntColl As Point2dCollection, ByRef RetAngleMin As Double, ByRef RetAngleMax As Double)
        RetAngleMax = 0
        RetAngleMin = Double.MaxValue
        For i As Integer = 1 To PntColl.Count - 2
            Dim a1 As Double = PntColl(i - 1).GetVectorTo(PntColl(i)).Angle
            Dim a2 As Double = PntColl(i).GetVectorTo(PntColl(i + 1)).Angle
            Dim aDif As Double = Math.Abs(a1 - a2)
            ' Folds the difference into 0..π, so directions of 350° and 10° count as a 20° turn
            ' rather than 340°.
            If aDif > Math.PI Then
                aDif = Math.Abs((2 * Math.PI) - aDif)
            End If
            If aDif > RetAngleMax Then RetAngleMax = aDif
            If aDif < RetAngleMin Then RetAngleMin = aDif
        Next
    End Sub


    ''' <summary>
    ''' Asks for the second point and the target length, samples the catenary, and returns a
    ''' polyline of the thinned samples that is not yet in the database; the caller copies its
    ''' vertices. It returns Nothing after a cancelled prompt or a rejected input. The curve is
    ''' solved in the XY plane with Y as the vertical, so in plan it sags toward negative Y.
    ''' </summary>
    Private Shared Function getPolyToPoint(ByRef AcadDoc As Document, Pnt1 As Point3d, Msg As String) As Polyline
        Dim retPoly As Polyline = Nothing
        Dim Pnt2 As Point3d = Pnt1
        Dim Abort As Boolean = False
        ' Pnt2 starts as Pnt1, and the rest of the work runs only when getPoint leaves Abort set
        ' to True.
        TORTERIOAcTools.getPoint(AcadDoc.Editor, Msg, Pnt2, Abort, -1, True)
        If Abort Then
            Dim DistOri As Double = Pnt1.DistanceTo(Pnt2)
            If DistOri > 0 Then
                Dim DestLength As New PromptDoubleOptions("Ziellänge (gestreckt: " & Format(DistOri, "0.00") & "): ")
                ' Proposes the stretch ratio of the last accepted segment: a straight distance of
                ' 8 with ratio 1.25 gives 10.
                If pLastLengthFactor > 0 Then
                    DestLength.DefaultValue = DistOri * pLastLengthFactor
                End If
                DestLength.AllowArbitraryInput = False
                DestLength.AllowNegative = False
                DestLength.AllowNone = False
                DestLength.AllowZero = False
                Dim res1 As PromptDoubleResult = AcadDoc.Editor.GetDouble(DestLength)
                If res1 IsNot Nothing AndAlso res1.Status = PromptStatus.OK Then
                    ' A chain cannot span more than its own length. A target equal to or shorter
                    ' than the straight distance therefore ends with an error message and Nothing.
                    If res1.Value > DistOri Then
                        pLastLengthFactor = res1.Value / DistOri
                        Dim lastPnt As Point2d = New Point2d
                        ' The X step is the target length divided by pSegCount: length 12 with 20
                        ' points gives a sample about every 0.6 units of X.
                        Dim chain As Point2dCollection = MathChain.getChain(New Point2d(Pnt1.X, Pnt1.Y), New Point2d(Pnt2.X, Pnt2.Y), res1.Value / pSegCount, res1.Value, 0)
                        If chain IsNot Nothing AndAlso chain.Count > 2 Then
                            'Optimierung: Punkte entfernen
                            Dim angleMax As Double = 0
                            Dim angleMin As Double = 0
                            getAngleMinMax(chain, angleMin, angleMax)
                            ' Example: a smallest turn of 0.01 rad and a largest of 0.03 rad, with
                            ' factor 10, give a threshold of 0.01 + 0.02 × 10 = 0.21 rad.
                            Dim aDif1 As Double = angleMin + ((angleMax - angleMin) * pSegCleanFactor)
                            Dim KPoly As New Polyline()
                            Dim i2 As Integer = 0
                            ' The first and last samples are always kept, so the segment still
                            ' ends exactly at both picked points. A middle sample is kept only if
                            ' the direction from the last kept sample to it differs from its
                            ' outgoing direction by more than the threshold.
                            For Each PntC As Point2d In chain
                                If i2 = 0 Then
                                    KPoly.AddVertexAt(KPoly.NumberOfVertices, PntC, 0, 0, 0)
                                    lastPnt = PntC
                                ElseIf i2 = chain.Count - 1 Then
                                    KPoly.AddVertexAt(KPoly.NumberOfVertices, PntC, 0, 0, 0)
                                    lastPnt = PntC
                                Else
                                    Dim a1 As Double = lastPnt.GetVectorTo(chain(i2)).Angle
                                    Dim a2 As Double = chain(i2).GetVectorTo(chain(i2 + 1)).Angle
                                    Dim aDif2 As Double = Math.Abs(a1 - a2)
                                    If aDif2 > Math.PI Then
                                        aDif2 = Math.Abs((2 * Math.PI) - aDif2)
                                    End If
                                    If aDif2 > aDif1 Then
                                        KPoly.AddVertexAt(KPoly.NumberOfVertices, PntC, 0, 0, 0)
                                        lastPnt = PntC
                                    End If
                                End If
                                Pnt1 = Pnt2
                                i2 += 1
                            Next
                            retPoly = KPoly
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler: Berechnung lieferte ungültiges Ergebnis (zu wenige Punkte), Abbruch", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                        End If
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler: gestreckte Länge > Ziellänge, Abbruch", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End If
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Punkt 1 und 2 liegen an der gleichen Position, Abbruch", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End If
        End If
        Return retPoly
    End Function

    'Berechnet die Punktkollektion für einen Kurvenlauf (Kettenlinie)
    Public Shared Function getKettenLinie(Pnt1 As Point3d, Pnt2 As Point3d, DestLength As Double, ByVal SegSize As Double) As Point3dCollection
        Dim retVal As New Point3dCollection
        ' Solves in the vertical plane through both points. Local x is the horizontal distance
        ' from Pnt1 and local y is the height above Pnt1, so Pnt2 becomes (chainDistH, dZ) and the
        ' sag points toward negative Z.
        Dim chainDistH As Double = Math.Sqrt((Pnt2.X - Pnt1.X) ^ 2 + (Pnt2.Y - Pnt1.Y) ^ 2)
        Dim PntStart2D As Point2d = New Point2d(0, 0)
        Dim PntEnd2D As Point2d = New Point2d(chainDistH, Pnt2.Z - Pnt1.Z)
        'Diese Funktion wird auf 2D Ebene durchgeführt
        Dim chain As Point2dCollection = TORTERIOAcKPoly.getKettenLinie(PntStart2D, PntEnd2D, DestLength, SegSize)
        ' If the 2D solve yields fewer than two points, an empty collection is returned.
        If chain IsNot Nothing AndAlso chain.Count > 1 Then
            ' Local points are turned back along the horizontal direction from Pnt1 to Pnt2. For
            ' Pnt1 (0,0,0) and Pnt2 (3,4,2), local (2.5, h) becomes (1.5, 2, h).
            Dim winANZ As Double = Pnt1.GetVectorTo(Pnt2).AngleOnPlane(New Plane(New Point3d(0, 0, 0), New Vector3d(0, 0, 1)))
            For Each PntC As Point2d In chain
                retVal.Add(New Point3d(Pnt1.X + (PntC.X * Math.Cos(winANZ)), Pnt1.Y + (PntC.X * Math.Sin(winANZ)), Pnt1.Z + PntC.Y))
            Next
        End If
        Return retVal
    End Function

    'Kettenlinie zur Zielpunktdifferenz mit einem vorgegeben Abstand der Segmentpunkte berechnen
    Public Shared Function getKettenLinie(Pnt1 As Point2d, Pnt2 As Point2d, DestLength As Double, SegSize As Double) As Point2dCollection
        Dim retPntColl As New Point2dCollection
        Dim DistH As Double = Pnt1.GetDistanceTo(Pnt2)
        If DistH > 0 Then
            If SegSize > 0 Then
                ' The horizontal span is cut into one more piece than the number of whole SegSize
                ' steps in DistH. From (0,0) to (10,0) with SegSize 3, Int(3.33) + 1 = 4 pieces of
                ' 2.5, sampled at X 0, 2.5, 5, 7.5 and 10. A vertical span has no X range and
                ' fails the next check.
                Dim ChainSegL As Double = (Math.Abs(Pnt2.X - Pnt1.X) / (Int(DistH / SegSize) + 1))
                If ChainSegL > 0 Then
                    ' Longer than the straight distance is solved; equal gives the taut straight
                    ' line; shorter only produces a message.
                    If DestLength > DistH Then
                        Try
                            retPntColl = MathChain.getChain(Pnt1, Pnt2, ChainSegL, DestLength, 0)
                        Catch ex As System.Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang Berechnungsfehler", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                        End Try
                    ElseIf DestLength = DistH Then
                        retPntColl.Add(Pnt1)
                        retPntColl.Add(Pnt2)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Ziellänge < gestreckte Länge nicht berechenbar (3)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (1)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (2)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Länge <= 0 nicht berechenbar", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If
        Return retPntColl
    End Function

    'Kettenlinie zum Höhenunterschied mit einem vorgegeben Abstand der Segmentpunkte berechnen
    Public Shared Function getKettenLinie2(Pnt1 As Point2d, Pnt2 As Point2d, DestHeightDiff As Double, SegSize As Double) As Point2dCollection
        Dim retPntColl As New Point2dCollection
        Dim DistH As Double = Pnt1.GetDistanceTo(Pnt2)
        If DistH > 0 Then
            If SegSize > 0 Then
                Dim ChainSegL As Double = (Math.Abs(Pnt2.X - Pnt1.X) / (Int(DistH / SegSize) + 1))
                If ChainSegL > 0 Then
                    ' Uses the same sampling rule as getKettenLinie, but fits the curve to a
                    ' wanted sag at mid-span instead of a length. A sag of zero or less returns
                    ' the straight line.
                    If DestHeightDiff > 0 Then
                        Try
                            retPntColl = MathChain.getChain(Pnt1, Pnt2, ChainSegL, 0, DestHeightDiff)
                        Catch ex As System.Exception
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang Berechnungsfehler", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                        End Try
                    ElseIf DestHeightDiff <= 0 Then
                        retPntColl.Add(Pnt1)
                        retPntColl.Add(Pnt2)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Ziellänge < gestreckte Länge nicht berechenbar (3)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                    End If
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (1)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                End If
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Segmentierungsabstand <= 0 nicht berechenbar (2)", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End If
        Else
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang für Länge <= 0 nicht berechenbar", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        End If
        Return retPntColl
    End Function

    ''' <summary>
    ''' Fits y = a + cosh(k(x − b))/k through the two stored end points, where b is the X of the
    ''' lowest point and 1/k is the radius of curvature there, then samples it along X. All state
    ''' lives in Shared fields, so calls must not overlap.
    ''' </summary>
    Private Class MathChain
        '=======================================================================
        Const NMax As Int64 = 200000
        ''' <summary>
        ''' NMax caps every solver loop. Tolerance is the change below which a secant step or a
        ''' preCompute round counts as converged. Reaching the cap returns the last values without
        ''' any error.
        ''' </summary>
        Const Tolerance As Double = 0.00000001
        Const CalcOnMidPoint As Boolean = True

        ''' <summary>
        ''' pk and pb hold k and b. During preCompute they are in normalised coordinates; afterwards
        ''' they are in drawing units. DestLen is the arc length to fit.
        ''' </summary>
        Private Shared pk, pb, X1, X2, Y1, Y2, DestLen As Double
        '=======================================================================
        Friend Shared Function getChain(Pnt1 As Point2d, Pnt2 As Point2d, SegSize As Double, DestLength As Double, DestHeightDiff As Double) As Point2dCollection
            Dim retPntColl As New Point2dCollection
            pk = 1
            pb = 0
            X1 = Pnt1.X
            X2 = Pnt2.X
            Y1 = Pnt1.Y
            Y2 = Pnt2.Y
            ' Gives the step the sign of X2 − X1, so the For loop below walks from X1 toward X2 in
            ' either direction.
            If X2 < X1 Then
                SegSize = (Math.Abs(SegSize) * (-1))
            Else
                SegSize = Math.Abs(SegSize)
            End If
            Dim Y0 As Double
            Dim Loops As Integer = 200
            ' Sag mode starts with 20% extra length. The slack grows by 10% while the mid-span sag
            ' is too small and shrinks by 10% while it is too large, until the sag is within 0.01
            ' or 200 rounds have passed.
            If DestHeightDiff > 0 Then
                Dim towHeigthAccuracy As Double = 0.01
                Dim StrDist As Double = Pnt1.GetDistanceTo(Pnt2)
                Dim DestL As Double = StrDist * 0.2
                ' M is the inverse slope of the chord, so (C1 − X1)/M + Y1 is the chord height at
                ' mid X. For level ends the division gives infinity and C3 becomes Y1.
                Dim M As Double = ((X2 - X1) / (Y2 - Y1))
                While Loops > 0
                    DestLen = StrDist + DestL
                    pk = 1
                    pb = 0
                    preCompute()         ' Precompute B and K.
                    ' chainSub with a = 0 gives the raw curve height at X1. Subtracting it from Y1
                    ' gives the offset that makes the curve pass through Pnt1.
                    Y0 = Y1 - chainSub(X1, 0, pb, pk)
                    Dim DiffH As Double = 0
                    Dim C1 As Double = (X1 + X2) / 2
                    Dim C2 As Double = chainSub(C1, Y0, pb, pk)
                    Dim C3 As Double = ((C1 - X1) / M) + Y1
                    DiffH = Math.Abs(C3 - C2)
                    If Math.Abs(DiffH - DestHeightDiff) < towHeigthAccuracy Then Exit While
                    If (DiffH - DestHeightDiff) < 0 Then
                        DestL = (DestL * 1.1)
                    Else
                        DestL = (DestL * 0.9)
                    End If
                    Loops -= 1
                End While
            Else
                DestLen = DestLength
            End If
            ' In length mode Loops stays 200. It reaches 0 only when the sag search runs out of
            ' rounds, which yields a message and an empty collection.
            If Loops > 0 Then
                pk = 1
                pb = 0
                preCompute()         ' Precompute B and K.
                Y0 = Y1 - chainSub(X1, 0, pb, pk)
                ' The bound lies half a step past X2, so rounding cannot drop the end point. With
                ' X1 0, X2 10 and step 2.5 the loop stops after 10, because 12.5 exceeds 11.25.
                For u As Double = X1 To X2 + (SegSize / 2) Step SegSize
                    retPntColl.Add(New Point2d(u, chainSub(u, Y0, pb, pk)))
                Next
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Durchhang nicht berechenbar", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Error, False, Nothing)
            End If
            Return retPntColl
        End Function
        ''' <summary>
        ''' Curve height at x: a shifts it vertically, b places its lowest point and k sets its
        ''' curvature. With k 1 and b 0, x = b gives a + 1.
        ''' </summary>
        Private Shared Function chainSub(ByVal x As Double, ByVal a As Double, ByVal b As Double, ByVal k As Double) As Double
            Return (a + System.Math.Cosh(k * (x - b)) / k)
        End Function
        ''' <summary>
        ''' Works in normalised coordinates x' = (x - mid) / dx, dx = |X2 - X1| / 2, with the ends at
        ''' -1 and 1 (X1 at 1 when it lies right of X2); m is the height change from -1 to 1 over dx.
        ''' Alternates solving b for the height difference and k for the arc length until both
        ''' change less than Tolerance or NMax rounds pass, then maps back: normalised b 0.5 with
        ''' mid 5 and dx 4 gives pb 7.
        ''' </summary>
        Private Shared Sub preCompute()

            Dim dx As Double = Math.Abs(X2 - X1) / 2
            Dim m As Double = (Y2 - Y1) / ((X2 - X1) / 2)
            Dim n As Double
            Dim knew As Double
            Dim Count As Long

            ' Both solvers start from the previous round's pb and pk, so pk 1 and pb 0 must
            ' already be set as the starting guess; getChain does this before each call.
            While (Count < NMax)
                n = compute_b(pk, pb, m)
                ' The arc length is scaled into normalised units. A level span of 10 (dx 5) with
                ' length 11.75 gives l ≈ 2.35, which k ≈ 1 solves because 2·sinh(1) ≈ 2.35; after
                ' scaling back, pk is 0.2.
                knew = compute_k(pk, pb, DestLen / dx)

                ' If NMax rounds pass first, the last unconverged n and knew are used anyway.
                If (Math.Abs(pb - n) < Tolerance And Math.Abs(pk - knew) < Tolerance) Then
                    Exit While
                End If

                ' Update values.
                pb = n
                pk = knew

                Count += 1
            End While
            ' End of the loop.

            pb = (((X1 + X2) / 2) + (n * dx))
            pk = (knew / dx)

        End Sub
        ''' <summary>
        ''' Secant search for the root of fc in b with k held fixed, starting from b and b + 1. It
        ''' stops once a step is below Tolerance or after NMax steps. For level ends y is 0, and the
        ''' root is b = 0 because cosh is even.
        ''' </summary>
        Private Shared Function compute_b(ByVal k As Double, ByVal b As Double, ByVal y As Double) As Double
            Dim bOld As Double = (b + 1)
            Dim f0 As Double = fc(k, b, y)
            Dim f1 As Double = fc(k, bOld, y)
            Dim bNew As Double
            Dim Count As Long

            While ((Math.Abs(bOld - b) > Tolerance And Count < NMax))
                bNew = (b - (f0 * (bOld - b) / (f1 - f0)))
                f1 = f0
                bOld = b
                b = bNew
                f0 = fc(k, b, y)
                Count += 1
            End While

            Return b
        End Function
        ''' <summary>
        ''' The same secant search, here on fs in k with b held fixed.
        ''' </summary>
        Private Shared Function compute_k(ByVal k As Double, ByVal b As Double, ByVal l As Double) As Double
            Dim kOld As Double = (k + 1)
            Dim f0 As Double = fs(k, b, l)
            Dim f1 As Double = fs(kOld, b, l)
            Dim kNew As Double
            Dim Count As Long

            While ((Math.Abs(kOld - k) > Tolerance And Count < NMax))
                kNew = (k - (f0 * (kOld - k) / (f1 - f0)))
                ' fs gives the same value for k and −k, so a negative step is mirrored. A positive
                ' k keeps cosh/k opening upward, so the curve hangs instead of arching.
                If (kNew < 0) Then kNew = -kNew
                f1 = f0
                kOld = k
                k = kNew
                f0 = fs(k, b, l)
                Count += 1
            End While

            Return k
        End Function
        ''' <summary>
        ''' Height difference of the normalised curve cosh(k(x − b))/k between x = 1 and x = −1,
        ''' minus the wanted difference y.
        ''' </summary>
        Private Shared Function fc(ByVal k As Double, _
                                            ByVal b As Double, _
                                            ByVal y As Double) As Double
            Return (((System.Math.Cosh(k * (1.0 - b)) - Math.Cosh(k * (-1.0 - b))) / k) - y)
        End Function
        ''' <summary>
        ''' Arc length of the normalised curve from −1 to 1, the integral of cosh(k(x − b)), minus
        ''' the wanted length l. A root exists only when l exceeds the normalised chord.
        ''' </summary>
        Private Shared Function fs(ByVal k As Double, _
                                    ByVal b As Double, _
                                    ByVal l As Double) As Double
            Return (((Math.Sinh(k * (1.0 - b)) - Math.Sinh(k * (-1.0 - b))) / k) - l)
        End Function

    End Class

End Class
