Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

''' <summary>Boundary polylines from a picked point, catenary polylines and a hatch's outlines.</summary>
Public Class BoundaryTests

    ''' <summary>Two areas side by side sharing the line x=10: a square of lines and a room closed by an arc;
    ''' a closed polyline with a circle on its edge stands apart.</summary>
    Private Const Plan As String =
        "LAYER name=0" & vbLf & "MODEL" & vbLf &
        "  LINE start=0,0 end=20,0" & vbLf & "  LINE start=0,10 end=20,10" & vbLf &
        "  LINE start=0,0 end=0,10" & vbLf & "  LINE start=10,0 end=10,10" & vbLf &
        "  ARC center=20,5 radius=5 start=-90 end=90" & vbLf &
        "  PLINE vertices=40,0;50,0;50,10;40,10 closed=1" & vbLf &
        "  CIRCLE center=50,5 radius=2" & vbLf

    Private Shared ReadOnly Output As New StringWriter()

    Private Shared Function Run(Of T)(answers As String, job As Func(Of Document, T)) As T
        Using d As New TestDrawing(Plan)
            HostShell.Console.Input = New StringReader(answers)
            HostShell.Console.Output = Output
            Dim doc As Document = Application.DocumentManager.Open(d.Name)
            Try
                Return job(doc)
            Finally
                Application.DocumentManager.Close(doc)
            End Try
        End Using
    End Function

    Private Shared Function ModelPolylines(doc As Document) As List(Of Polyline)
        Using tr As Transaction = doc.TransactionManager.StartTransaction()
            Dim ms As BlockTableRecord = tr.GetObject(TORTERIOAcTools.getModelSpaceID(doc.Database), OpenMode.ForRead)
            Return (From id As ObjectId In ms Select tr.GetObject(id, OpenMode.ForRead)).OfType(Of Polyline).Skip(1).ToList()
        End Using
    End Function

    <Fact>
    Public Sub CreateBPoly_AddsTheOutlineAroundEachPickAndNothingOutside()
        Dim got As String = Run("5,5" & vbLf & "15,5" & vbLf & "45,5" & vbLf & "-5,5" & vbLf,
            Function(doc)
                For i As Integer = 1 To 3
                    TORTERIOAcBPoly.createBPoly(doc)
                Next
                Dim lastId As Long = TORTERIOMessaging.MessagesLastID()
                TORTERIOAcBPoly.createBPoly(doc)
                TORTERIOMessaging.MessagesShow(lastId)
                Return String.Join(";", ModelPolylines(doc).Select(Function(p) p.Closed & " " & p.Area.ToString("0.00"))) & ";" & Output.ToString().Contains("Grenzpolylinie nicht erstellbar")
            End Function)
        Assert.Equal("True 100.00;True 139.27;True 93.72;True", got)
    End Sub

    <Fact>
    Public Sub CreateKPoly_JoinsTwoSaggingSpans_AndTheFunctionsGiveLengthAndSag()
        Dim got As String = Run("20" & vbLf & "0,0" & vbLf & "10,0" & vbLf & "12.5" & vbLf & "20,0" & vbLf & "12.5" & vbLf & vbLf,
            Function(doc)
                TORTERIOAcKPoly.createKPoly(doc)
                Dim run As Polyline = ModelPolylines(doc).Last()
                Dim pts As List(Of Point2d) = Enumerable.Range(0, run.NumberOfVertices).Select(Function(i) run.GetPoint2dAt(i)).ToList()
                Dim lowLeft As Double = pts.Where(Function(p) p.X < 10).Min(Function(p) p.Y)
                Dim lowRight As Double = pts.Where(Function(p) p.X > 10).Min(Function(p) p.Y)
                Dim chain3d As Point3dCollection = TORTERIOAcKPoly.getKettenLinie(New Point3d(0, 0, 5), New Point3d(30, 40, 5), 60, 1)
                Dim sag As Point2dCollection = TORTERIOAcKPoly.getKettenLinie2(New Point2d(0, 0), New Point2d(20, 0), 3, 1)
                Dim sagMid As Double = sag.Cast(Of Point2d).Min(Function(p) p.Y)
                Return String.Join(";", pts.First(), pts.Last(), lowLeft.ToString("0.0"), lowRight.ToString("0.0"),
                                   chain3d(chain3d.Count - 1).DistanceTo(New Point3d(30, 40, 5)) < 0.000001, chain3d.Cast(Of Point3d).Min(Function(p) p.Z).ToString("0.0"),
                                   Math.Abs(sagMid + 3) < 0.05)
            End Function)
        Assert.Equal("(0,0);(20,0);-3.3;-3.3;True;-9.6;True", got)
    End Sub

    <Fact>
    Public Sub GetHatchOutlines_GivesTheLoopsAsCurves_AndAsPolylinesByArea()
        Dim got As String = Run("",
            Function(doc)
                Using tr As Transaction = doc.TransactionManager.StartTransaction()
                    Dim ms As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, doc.Database, OpenMode.ForWrite)
                    Dim add = Function(e As Entity) As ObjectId
                                  ms.AppendEntity(e)
                                  tr.AddNewlyCreatedDBObject(e, True)
                                  Return e.ObjectId
                              End Function
                    Dim square As New Polyline()
                    For Each v As Point2d In {New Point2d(5, 3), New Point2d(10, 3), New Point2d(10, 7), New Point2d(5, 7)}
                        square.AddVertexAt(square.NumberOfVertices, v, 0, 0, 0)
                    Next
                    square.Closed = True
                    Dim knots As New DoubleCollection()
                    For Each k As Double In {0, 0, 0, 1, 1, 1}
                        knots.Add(k)
                    Next
                    Dim outer As New ObjectIdCollection({add(New Line(New Point3d(0, 0, 0), New Point3d(20, 0, 0))),
                        add(New Arc(New Point3d(20, 5, 0), Vector3d.ZAxis, 5, -Math.PI / 2, Math.PI / 2)),
                        add(New Line(New Point3d(20, 10, 0), New Point3d(0, 10, 0))),
                        add(New Spline(2, False, False, False, New Point3dCollection({New Point3d(0, 10, 0), New Point3d(-5, 5, 0), New Point3d(0, 0, 0)}), knots, New DoubleCollection(), 0, 0))})
                    Dim h As New Hatch()
                    h.AppendLoop(HatchLoopTypes.External, outer)
                    h.AppendLoop(HatchLoopTypes.Default, New ObjectIdCollection({add(square)}))
                    h.AppendLoop(HatchLoopTypes.Default, New ObjectIdCollection({add(New Circle(New Point3d(15, 5, 0), Vector3d.ZAxis, 2))}))
                    add(h)
                    Dim curves As DBObjectCollection = TORTERIOAcHatch.getHatchOutlines(tr, h)
                    Dim polys As DBObjectCollection = TORTERIOAcHatch.getHatchOutlines(tr, h, 0.5)
                    Return String.Join(" ", curves.Cast(Of Curve).Select(Function(c) c.GetType().Name)) & ";" &
                           String.Join(";", polys.Cast(Of Polyline).Select(Function(p) p.Closed & " " & p.Area.ToString("0")))
                End Using
            End Function)
        Assert.Equal("Polyline Arc Polyline Spline Polyline Circle;True 256;True 20;True 12", got)
    End Sub

    ''' <summary>Two areas side by side: a rectangle polyline with a circle in it, and lines with an arc on top.</summary>
    Private Const TwoAreas As String =
        "LAYER name=0" & vbLf & "MODEL" & vbLf &
        "  PLINE vertices=0,0;10,0;10,20;0,20 closed=1" & vbLf &
        "  CIRCLE center=5,5 radius=2" & vbLf &
        "  LINE start=10,0 end=20,0" & vbLf &
        "  LINE start=20,0 end=20,20" & vbLf &
        "  ARC center=15,20 radius=5 start=0 end=180" & vbLf

    ''' <summary>Runs the job on the drawing with the typed answers; returns the polylines it added and its messages.</summary>
    Private Shared Function RunJob(job As Action(Of Document), answers As String, ByRef messages As String) As Polyline()
        Using d As New TestDrawing(TwoAreas)
            Dim doc As Document = Application.DocumentManager.Open(d.Name)
            Try
                Dim output As New StringWriter()
                HostShell.Console.Output = output
                HostShell.Console.Input = New StringReader(answers)
                Dim before As Long = TORTERIOMessaging.MessagesLastID()
                job(doc)
                TORTERIOMessaging.MessagesShow(before, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                messages = output.ToString()
                Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                    Dim ms As BlockTableRecord = CType(tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForRead), BlockTableRecord)
                    Return ms.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of Polyline).Skip(1).ToArray()
                End Using
            Finally
                Application.DocumentManager.Close(doc)
            End Try
        End Using
    End Function

    <Fact>
    Public Sub CreateBPoly_AddsTheBoundaryAroundThePickedPointOnly()
        Dim messages As String = Nothing
        Dim added As Polyline() = RunJob(Sub(doc) TORTERIOAcBPoly.createBPoly(doc), "15,10" & vbLf, messages)
        Assert.Equal(1, added.Length)
        Assert.True(added(0).Closed)
        Assert.Equal(200 + 12.5 * Math.PI, added(0).Area, 6)
        added = RunJob(Sub(doc) TORTERIOAcBPoly.createBPoly(doc), "50,50" & vbLf, messages)
        Assert.Empty(added)
        Assert.Contains("Grenzpolylinie nicht erstellbar", messages)
    End Sub

    <Fact>
    Public Sub CreateKPoly_HangsOnePolylineThroughThePickedPoints()
        Dim messages As String = Nothing
        Dim added As Polyline() = RunJob(Sub(doc) TORTERIOAcKPoly.createKPoly(doc), "10" & vbLf & "0,30" & vbLf & "10,30" & vbLf & "12" & vbLf & "20,30" & vbLf & "11" & vbLf & vbLf, messages)
        Assert.Equal(1, added.Length)
        Dim pts As Point2d() = Enumerable.Range(0, added(0).NumberOfVertices).Select(Function(i) added(0).GetPoint2dAt(i)).ToArray()
        ' Both catenaries hang below the line of their picked points; the second starts where the first ends.
        Assert.Equal(New Point2d(0, 30), pts(0))
        Assert.True(pts.Any(Function(p) p.X < 9 AndAlso p.Y < 29) AndAlso pts.Any(Function(p) p.X > 11 AndAlso p.Y < 29))
        Assert.InRange(pts.Last().X, 19, 20)
    End Sub

    <Fact>
    Public Sub KettenLinie_HasTheAskedLengthOrSag()
        Dim chain As Point3dCollection = TORTERIOAcKPoly.getKettenLinie(New Point3d(0, 0, 5), New Point3d(6, 8, 5), 12, 0.5)
        Assert.True(chain(chain.Count - 1).IsEqualTo(New Point3d(6, 8, 5), New Tolerance(0.000001, 0.000001)))
        Dim length As Double = Enumerable.Range(1, chain.Count - 1).Sum(Function(i) chain(i - 1).DistanceTo(chain(i)))
        Assert.InRange(length, 11.9, 12.0)
        Dim sagging As Point2dCollection = TORTERIOAcKPoly.getKettenLinie2(New Point2d(0, 0), New Point2d(10, 0), 2, 1)
        Assert.InRange(sagging.Cast(Of Point2d).Min(Function(p) p.Y), -2.02, -1.98)
        Assert.Equal(0, TORTERIOAcKPoly.getKettenLinie(New Point2d(0, 0), New Point2d(10, 0), 8, 1).Count)
    End Sub

End Class
