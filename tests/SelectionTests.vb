Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn

''' <summary>The library's prompts and selections, answered through the shell's input.</summary>
Public Class SelectionTests

    Private Const Plan As String =
        "LAYER name=0" & vbLf & "LAYER name=A1" & vbLf & "LAYER name=A2" & vbLf & "LAYER name=B" & vbLf &
        "BLOCK name=Door" & vbLf & "  LINE 300 start=0,0 end=1,0" & vbLf & "  ATTDEF position=0,1 height=0.5 tag=TYPE value=?" & vbLf &
        "BLOCK name=Window" & vbLf & "  LINE start=0,0 end=1,0" & vbLf &
        "MODEL" & vbLf &
        "  LINE 100 start=0,0 end=10,0 layer=A1" & vbLf &
        "  CIRCLE 101 center=20,0 radius=2 layer=A2" & vbLf &
        "  LINE 102 start=0,5 end=10,5 layer=B" & vbLf &
        "  PLINE 103 vertices=0,10;10,10;10,20;0,20 closed=1 layer=A1" & vbLf &
        "  INSERT 104 block=Door position=2,12 layer=A1" & vbLf & "    ATTRIB position=2,13 height=0.5 tag=TYPE value=T30" & vbLf &
        "  INSERT 105 block=Window position=5,15 layer=A1" & vbLf &
        "  INSERT 106 block=Door position=30,30 layer=B" & vbLf & "    ATTRIB position=30,31 height=0.5 tag=TYPE value=T30" & vbLf &
        "  INSERT 107 block=Door position=8,18 layer=A1" & vbLf & "    ATTRIB position=8,19 height=0.5 tag=TYPE value=T90" & vbLf &
        "  PLINE 108 vertices=6,16;9,16,0.5;9,19;6,19 closed=1 layer=A2" & vbLf &
        "LAYOUT name=Plan taborder=1" & vbLf &
        "  LINE 200 start=0,0 end=10,0 layer=A1" & vbLf

    ''' <summary>Runs the job on the plan as the active document, the answers being the shell's input.</summary>
    Private Shared Function Run(Of T)(answers As String, job As Func(Of Document, T)) As T
        ' Each answer line feeds the next prompt in turn. Once the answers run out, further
        ' prompts see a cancel, and the printed output is discarded.
        Return TestDrawing.RunJob(Plan, answers, New StringWriter(), job)
    End Function

    Private Shared Function HandlesOf(ids As IEnumerable) As String
        If ids Is Nothing Then Return "-"
        ' Handles are sorted as text, so the result is the same whatever order the selection
        ' returns. An empty selection gives an empty string, while Nothing gives "-", which keeps
        ' the two apart in the expected strings.
        Return String.Join(" ", ids.Cast(Of ObjectId).Select(Function(id) id.Handle.ToString()).OrderBy(Function(h) h))
    End Function

    Private Shared Function HandlesOf(ss As Bricscad.EditorInput.SelectionSet) As String
        Return If(ss Is Nothing, "-", HandlesOf(ss.GetObjectIds()))
    End Function

    <Fact>
    Public Sub Prompts_ReturnTheTypedAnswerAndFalseWhenCancelled()
        ' getDistance takes both "-1" and "7", ending with 7, so the "-1" answer was not kept. The
        ' empty second answer makes getDouble return its 2.5 default, and the answer "90" comes
        ' back as about 1.570796 radians.
        Dim got As String = Run("3,4" & vbLf & "" & vbLf & "-1" & vbLf & "7" & vbLf & "0,0" & vbLf & "5,5,1" & vbLf & "90" & vbLf & "1,1" & vbLf & "4,5" & vbLf & "2,2" & vbLf,
            Function(doc)
                Dim p As Point3d, d1 As Double, d2 As Double, win As Point3dCollection = Nothing, v1 As Point3d, v2 As Point3d, ok6 As Boolean
                Dim ok1 As Boolean = TORTERIOAcTools.getPoint(doc.Editor, "Point", p)
                Dim ok2 As Boolean = TORTERIOAcTools.getDouble(doc.Editor, "Width", 2.5, False, False, d1)
                Dim ok3 As Boolean = TORTERIOAcTools.getDistance(doc.Editor, "Depth", -1, False, False, d2)
                Dim ok4 As Boolean = TORTERIOAcTools.getWindow(doc.Editor, "First corner", "Other corner", win)
                Dim angle As Double = TORTERIOAcTools.getRotAngle(doc.Editor, "Rotation", p, False, -1)
                Dim ok5 As Boolean = TORTERIOAcTools.getVector(doc.Editor, "From", "To", v1, v2)
                ' ok6 is filled by reference, and the answer "2,2" lands in p.
                TORTERIOAcTools.getPoint(doc.Editor, "Snap", p, ok6, 0, True)
                ' All answers are used up by now, so this prompt and the angle prompt after it are
                ' cancelled. The cancelled angle comes back as NaN.
                Dim cancelled As Boolean = TORTERIOAcTools.getPoint(doc.Editor, "More", p, v1)
                Dim noAngle As Double = TORTERIOAcTools.getRotAngle(doc.Editor, "Rotation", p, False, -1)
                ' String.Join evaluates its arguments only after every prompt has run, so p shows
                ' its last value (2,2,0), from the Snap prompt.
                Return String.Join(";", ok1, ok2, d1, ok3, d2, ok4, win(1), Math.Round(angle, 6), ok5, v1.GetVectorTo(v2), ok6, p, cancelled, noAngle)
            End Function)
        Assert.Equal("True;True;2.5;True;7;True;(5,5,1);1.570796;True;(3,4,0);True;(2,2,0);False;NaN", got)
    End Sub

    <Fact>
    Public Sub SelectAll_AppliesTypeLayerAndLayout()
        Dim got As String = Run("",
            Function(doc)
                Return String.Join(";",
                    HandlesOf(TORTERIOAcTools.getSelectionSet_ByObjectType(doc.Editor, "LINE,CIRCLE", "A*", True, False, "")),
                    HandlesOf(TORTERIOAcTools.getSelectionSet_ByObjectType(doc.Editor, "LINE,CIRCLE", "A*", False, False, "")),
                    HandlesOf(TORTERIOAcTools.getSelectionSet_ByObjectTypeLayout(doc.Editor, "LINE", "A1", "Plan", False, "")))
            End Function)
        Assert.Equal("100 101;100 101 200;200", got)
    End Sub

    <Fact>
    Public Sub UserSelections_KeepOnlyWhatPassesTheFilter()
        Dim got As String = Run("104 105 106 100 104" & vbLf & "100 200 101" & vbLf & "102" & vbLf & "103" & vbLf & "104 106 100 105" & vbLf & "100 101 103 104" & vbLf,
            Function(doc)
                Using tr As Transaction = doc.TransactionManager.StartTransaction()
                    Return String.Join(";",
                        HandlesOf(TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, "do*.dwg", "A1", True, True, "Blocks")),
                        HandlesOf(TORTERIOAcTools.getSelectionSet_byUser_asIDs(doc.Editor, "Objects")),
                        HandlesOf(TORTERIOAcTools.getSelectionSet_byUser_asIDs(doc.Editor, "Sample", True)),
                        HandlesOf(TORTERIOAcTools.selectMultiple_byLayerShow(tr, doc, "Sample", True, False, "")),
                        HandlesOf(TORTERIOAcTools.selectMultipleObjectsByDXFName(doc, "Inserts", "INSERT", "A1", True)),
                        HandlesOf(TORTERIOAcTools.selectMultipleCurves(doc, "Outlines", "", True, True)))
                End Using
            End Function)
        Assert.Equal("104;100 101;102 106;100 103 104 105 107;104 105;101 103", got)
    End Sub

    <Fact>
    Public Sub BlockNameSelections_MatchNamesWithWildcardsAndLayers()
        ' Names are matched without regard to case and may list several comma-separated patterns.
        ' Layer A1 drops 106, while the empty layer argument of the dynamic-block call accepts 106
        ' on B.
        Dim got As String = Run("",
            Function(doc)
                Using tr As Transaction = doc.TransactionManager.StartTransaction()
                    Return String.Join(";",
                        HandlesOf(TORTERIOAcTools.getDBObjIDCol_ByBlockNamesLayoutsOnly(doc, "door,win*", "A1")),
                        HandlesOf(TORTERIOAcTools.getSelectionSet_ByDynamicBlockNames(doc.Editor, tr, "DOOR", "", True, False, "")))
                End Using
            End Function)
        Assert.Equal("104 105 107;104 106 107", got)
    End Sub

    ''' <summary>
    ''' The shift is undone in Finally, so later steps in the same document are not left working in
    ''' the displaced UCS when the job throws.
    ''' </summary>
    Private Shared Function ShiftedUcs(Of T)(doc As Document, job As Func(Of T)) As T
        doc.Editor.CurrentUserCoordinateSystem = Matrix3d.Displacement(New Vector3d(100, 50, 0))
        Try
            Return job()
        Finally
            doc.Editor.CurrentUserCoordinateSystem = Matrix3d.Identity
        End Try
    End Function

    <Fact>
    Public Sub FenceWindowAndPoint_SelectByGeometry()
        Dim got As String = Run("",
            Function(doc)
                Dim fence As New Point3dCollection({New Point3d(1, -1, 0), New Point3d(1, 25, 0)})
                Return String.Join(";",
                    HandlesOf(TORTERIOAcTools.getSelectionSet_Fence(doc.Editor, "A1", True, fence)),
                    HandlesOf(TORTERIOAcTools.getSelectionSet_WindowCrossing(doc.Editor, "", True, New Point3d(9, -1, 0), New Point3d(11, 11, 0))),
                    HandlesOf(TORTERIOAcTools.getSelectionSet_atPoint(doc.Editor, New Point3d(20, 2, 0), 0.5)),
                    HandlesOf(ShiftedUcs(doc, Function() TORTERIOAcTools.getSelectionSet_atPoint(doc.Editor, New Point3d(10, 10, 0), 0.5))))
            End Function)
        Assert.Equal("100 103;100 102 103;101;103", got)
    End Sub

    <Fact>
    Public Sub SelectAll_ByXdataApplication()
        Dim got As String = Run("",
            Function(doc)
                For Each h As Long In {&H100, &H102, &H200}
                    ' Group code 1001 names the xdata's registered application, and 1000 carries a
                    ' string. 102 gets a different application, and 200 lies on the Plan layout,
                    ' so only 100 is expected.
                    doc.Database.ObjectByHandle(h).XData = New ResultBuffer({New TypedValue(1001, If(h = &H102, "OTHER", "APP1")), New TypedValue(1000, "x")})
                Next
                Return HandlesOf(TORTERIOAcTools.getSelectionObjIDs_ByEEDAppName(doc.Editor, "APP1"))
            End Function)
        Assert.Equal("100", got)
    End Sub

    <Fact>
    Public Sub SingleSelections_PromptAgainUntilTheRightKindIsPicked()
        Dim got As String = Run("104" & vbLf & "100" & vbLf & "103" & vbLf & "104" & vbLf & "105" & vbLf & "FF" & vbLf & vbLf &
                                "101" & vbLf & "100" & vbLf & "100" & vbLf & "105" & vbLf & "104" & vbLf & "300 0.5,0" & vbLf & "104" & vbLf & "101" & vbLf & "100" & vbLf & "103 5,20" & vbLf,
            Function(doc)
                Using tr As Transaction = doc.TransactionManager.StartTransaction()
                    Dim picked As Double() = {0, 0}, at As Point3d
                    ' Arguments run left to right, so the calls use the answers in order, and
                    ' picked(0) is read only after the nested pick has set it to 0.5. The last
                    ' call matches the polyline by the wildcard and returns its pick point
                    ' (5,20,0) in at.
                    Return String.Join(";",
                        TORTERIOAcTools.selectSingleCurve_asID(tr, doc, "Closed curve", True).Handle,
                        TORTERIOAcTools.selectSingle_byBlockName(tr, doc, "WIN*", "Window").Handle,
                        TORTERIOAcTools.selectSingle_byGeomName_asID(tr, doc, "Line", "Line").IsNull,
                        TORTERIOAcTools.selectSingle_byGeomName(tr, doc, "Line", "Teigha.DatabaseServices.Line", OpenMode.ForRead).Handle,
                        TORTERIOAcTools.selectSingle_byBlockNames(tr, doc, "DOOR,WIN*", "", OpenMode.ForRead).Handle,
                        TORTERIOAcTools.selectSingleNested_byGeomName(tr, doc, "Nested", "Teigha.DatabaseServices.Line", OpenMode.ForRead, "", picked).Handle,
                        picked(0),
                        TORTERIOAcTools.selectSingleCurve(tr, doc, "Curve", OpenMode.ForRead, False).Handle,
                        TORTERIOAcTools.selectSingle_byGeomName(tr, doc, "Polyline", "ACDB*POLYLINE", OpenMode.ForRead, 0, at).Handle, at)
                End Using
            End Function)
        Assert.Equal("103;105;True;100;105;300;0.5;101;103;(5,20,0)", got)
    End Sub

    <Fact>
    Public Sub BlockRefsByArea_TakesTheInsertsInsideWhoseAttributesMatch()
        ' All of 104, 105 and 107 lie inside square 103. The "tag;value" filter compares the tag
        ' without regard to case and allows wildcards in the value, so "type;t*" takes both doors
        ' but not Window 105, which has no attributes. With an empty filter, only 105 comes back.
        ' Door 106 on B lies outside, and Nothing is returned rather than an empty set.
        Dim got As String = Run("",
            Function(doc)
                Using tr As Transaction = doc.TransactionManager.StartTransaction()
                    Dim boundary As Curve = CType(doc.Database.ObjectByHandle(&H103), Curve)
                    Return String.Join(";",
                        HandlesOf(TORTERIOAcSelect.selectBlockRefsByArea(doc, tr, boundary, "DOOR,WIN*", "A1", {"type;t*"})),
                        HandlesOf(TORTERIOAcSelect.selectBlockRefsByArea(doc, tr, boundary, "DOOR,WIN*", "A1", {"TYPE;T30"})),
                        HandlesOf(TORTERIOAcSelect.selectBlockRefsByArea(doc, tr, boundary, "DOOR,WIN*", "A1", {})),
                        HandlesOf(TORTERIOAcSelect.selectBlockRefsByArea(doc, tr, boundary, "DOOR", "B", {"TYPE;T30"})))
                End Using
            End Function)
        Assert.Equal("104 107;104;105;-", got)
    End Sub

    <Fact>
    Public Sub MPolygon_InsideTheOutlineAndOutsideEveryIsland()
        Dim got As String = Run("",
            Function(doc)
                Dim outline As Curve = CType(doc.Database.ObjectByHandle(&H103), Curve)
                Dim poly As New MPolygon_TORTERIO(outline)
                poly.addIsland(CType(doc.Database.ObjectByHandle(&H108), Curve))
                ' The bulge of 0.5 on the edge from (9,16) to (9,19) makes it an arc reaching out
                ' to x=9.75 at y=17.5. So (9.5,17.5) falls in the island, like (7,17), while (5,5)
                ' lies outside the outline.
                Dim inside As IEnumerable(Of Boolean) = {New Point3d(5, 15, 0), New Point3d(9.5, 17.5, 0), New Point3d(7, 17, 0), New Point3d(5, 5, 0)}.Select(Function(p) poly.isInside2D(p))
                ' The four-corner outline gives 5 points, and its area is 10 × 10 = 100.
                Return String.Join(";", String.Join(" ", inside), poly.getOutlinePnts(0).Count, MPolygon_TORTERIO.getArea(outline))
            End Function)
        Assert.Equal("True False False False;5;100", got)
    End Sub

End Class
