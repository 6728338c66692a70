' Stand-in for the CAD host's drawing file: a plain text file that a person can write by hand.
'
' Format: one object per line: its type, optionally its handle (hex), then properties as
' name=value; a value with blanks is written in double quotes; points are x,y or x,y,z; angles
' are in degrees; lines starting with # are comments. Entities follow the line of the block,
' model space or layout that owns them.
'   LAYER [handle] name= color= frozen=0|1 off=0|1 locked=0|1 plottable=0|1
'   BLOCK [handle] name= origin= [xref=path]          a block definition
'   MODEL [handle]                                    model space (layout "Model")
'   LAYOUT [handle] name= taborder= limits=minx,miny,maxx,maxy
' Entities, each with optional layer=, color= and xdata=code:value;code:value;... (extended
' data: 1001:application first, then its values):
'   LINE start= end=             CIRCLE center= radius=       ARC center= radius= start= end=
'   PLINE vertices=x,y[,bulge];x,y[,bulge];... closed=0|1 elevation=
'   TEXT position= height= rotation= value=                   POINT position=
'   VIEWPORT center= width= height= [frozen=layer;layer...]   INSERT block= position= scale=s|x,y,z rotation=
'   ATTDEF position= height= rotation= tag= value= invisible=0|1   (in a block)
'   ATTRIB position= height= rotation= tag= value= invisible=0|1   (an attribute of the INSERT before it)
'   3DFACE corners=x,y,z;x,y,z;x,y,z;x,y,z edges=1111      (the visibility of edges 1 to 4)
'   XRECORD name= data=code:value;code:value;...   (in a block: an Xrecord of its extension dictionary)
' A dynamic block lists its property values on its BLOCK line as dynamic="Name=value;Name=value";
' an anonymous copy "*Un" that holds a reference's values names its dynamic block as source=.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace HostShell

    ''' <summary>
    ''' Reads and writes a line-based text form of a drawing. Read fills a database's layer table,
    ''' block table and layouts line by line, and Write produces the same format from a database.
    ''' Read tracks the current owner block, set by a BLOCK, MODEL or LAYOUT line, and the last
    ''' INSERT. Each entity line goes into the owner above it, and each ATTRIB joins the preceding
    ''' INSERT. EnsureDefaults runs before the first line that is neither a layer nor a block, and
    ''' again at the end. Write emits layers first, then non-layout blocks with their entities and
    ''' Xrecords, then layouts, so blocks come before the inserts that look them up by name.
    ''' </summary>
    Public NotInheritable Class DrawingFile
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        Private Sub New()
        End Sub

        ''' <summary>Splits a line into words; double quotes keep blanks inside a value.</summary>
        Private Shared Function Words(line As String) As List(Of String)
            Dim result As New List(Of String)
            Dim cur As New Text.StringBuilder()
            Dim quoted As Boolean = False
            Dim any As Boolean = False
            For Each ch As Char In line
                If ch = """"c Then
                    quoted = Not quoted
                    any = True
                ElseIf Char.IsWhiteSpace(ch) AndAlso Not quoted Then
                    If any Then result.Add(cur.ToString())
                    cur.Clear()
                    any = False
                Else
                    cur.Append(ch)
                    any = True
                End If
            Next
            If any Then result.Add(cur.ToString())
            Return result
        End Function

        Private Shared Function Num(s As String) As Double
            Return Double.Parse(s, Inv)
        End Function

        Friend Shared Function ParsePoint(s As String) As Point3d
            Dim p As String() = s.Split(","c)
            Return New Point3d(Num(p(0)), Num(p(1)), If(p.Length > 2, Num(p(2)), 0))
        End Function

        Private Shared Function Deg(s As String) As Double
            Return Num(s) * Math.PI / 180
        End Function

        Private Shared Function Flag(props As Dictionary(Of String, String), name As String, dflt As Boolean) As Boolean
            If Not props.ContainsKey(name) Then Return dflt
            Return props(name) = "1" OrElse props(name).ToLowerInvariant() = "true"
        End Function

        Private Shared Function Prop(props As Dictionary(Of String, String), name As String, dflt As String) As String
            Return If(props.ContainsKey(name), props(name), dflt)
        End Function

        ''' <summary>Reads the file into a new database that holds only its root tables.</summary>
        Public Shared Sub Read(db As Database, fileName As String)
            Dim owner As BlockTableRecord = Nothing
            Dim lastInsert As BlockReference = Nothing
            Dim defaultsDone As Boolean = False
            Dim lineNo As Integer = 0
            For Each raw As String In IO.File.ReadAllLines(fileName)
                lineNo += 1
                Dim line As String = raw.Trim()
                If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
                Dim w As List(Of String) = Words(line)
                Dim kind As String = w(0).ToUpperInvariant()
                Dim handle As Long = 0
                Dim first As Integer = 1
                If w.Count > 1 AndAlso Not w(1).Contains("=") Then
                    handle = Convert.ToInt64(w(1), 16)
                    first = 2
                End If
                Dim props As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = first To w.Count - 1
                    Dim eq As Integer = w(i).IndexOf("="c)
                    If eq < 0 Then Throw New FormatException(fileName & "(" & lineNo & "): property without '=': " & w(i))
                    props(w(i).Substring(0, eq)) = w(i).Substring(eq + 1)
                Next
                ' Layer 0 and model space come before the first layout or entity.
                If kind <> "LAYER" AndAlso kind <> "BLOCK" AndAlso Not defaultsDone Then
                    EnsureDefaults(db)
                    defaultsDone = True
                End If
                If handle > 0 AndAlso db.ObjectByHandle(handle) IsNot Nothing Then handle = 0
                Try
                    Select Case kind
                        Case "LAYER"
                            Dim l As New LayerTableRecord With {.Name = Prop(props, "name", "0")}
                            l.IsFrozen = Flag(props, "frozen", False)
                            l.IsOff = Flag(props, "off", False)
                            l.IsLocked = Flag(props, "locked", False)
                            l.IsPlottable = Flag(props, "plottable", True)
                            l.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, CShort(Prop(props, "color", "7")))
                            db.LayerTable.AddRecord(l, handle)
                        Case "BLOCK"
                            owner = New BlockTableRecord With {.Name = Prop(props, "name", ""), .PathName = Prop(props, "xref", "")}
                            If props.ContainsKey("origin") Then owner.Origin = ParsePoint(props("origin"))
                            db.BlockTable.AddRecord(owner, handle)
                            For Each pair As String In Prop(props, "dynamic", "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim v As String = pair.Substring(pair.IndexOf("="c) + 1)
                                Dim d As Double
                                owner.DynamicValues(pair.Substring(0, pair.IndexOf("="c))) = If(Double.TryParse(v, Globalization.NumberStyles.Float, Inv, d), CObj(d), v)
                            Next
                            If props.ContainsKey("source") Then
                                Dim source As ObjectId = db.BlockTable(props("source"))
                                owner.DynamicSourceId = source
                                owner.XData = New ResultBuffer({New TypedValue(1001, "AcDbBlockRepBTag"), New TypedValue(1070, 1), New TypedValue(1005, source.Handle.ToString())})
                            End If
                        Case "MODEL"
                            owner = CType(db.FindLayout("Model").BlockTableRecordId.Target, BlockTableRecord)
                        Case "LAYOUT"
                            Dim lay As Layout = db.AddLayout(Prop(props, "name", "Layout"), CInt(Prop(props, "taborder", db.Layouts.Count().ToString())), handle)
                            If props.ContainsKey("limits") Then
                                Dim v As Double() = props("limits").Split(","c).Select(Function(x) Num(x)).ToArray()
                                lay.LimitsValue = New Extents2d(v(0), v(1), v(2), v(3))
                            End If
                            owner = CType(lay.BlockTableRecordId.Target, BlockTableRecord)
                        Case "XRECORD"
                            owner.CreateExtensionDictionary()
                            Dim data As TypedValue() = Prop(props, "data", "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries).Select(AddressOf ParseTypedValue).ToArray()
                            CType(owner.ExtensionDictionary.Target, DBDictionary).SetAt(Prop(props, "name", ""), New Xrecord With {.Data = New ResultBuffer(data)})
                        Case Else
                            If owner Is Nothing Then owner = CType(db.FindLayout("Model").BlockTableRecordId.Target, BlockTableRecord)
                            Dim ent As Entity = ReadEntity(db, kind, props)
                            If kind = "ATTRIB" Then
                                lastInsert.AttributeCollection.AppendRead(CType(ent, AttributeReference), handle)
                            Else
                                owner.AppendRead(ent, handle)
                            End If
                            If kind = "INSERT" Then lastInsert = CType(ent, BlockReference)
                            ent.LayerId = db.LayerTable(Prop(props, "layer", "0"))
                            If props.ContainsKey("color") Then ent.ColorIndex = CInt(props("color"))
                            If props.ContainsKey("xdata") Then ent.XData = New ResultBuffer(props("xdata").Split(";"c).Select(AddressOf ParseTypedValue).ToArray())
                    End Select
                Catch ex As Exception When Not TypeOf ex Is FormatException
                    Throw New FormatException(fileName & "(" & lineNo & "): " & ex.Message, ex)
                End Try
            Next
            EnsureDefaults(db)
            db.SetCurrentLayout(db.Layouts.First())
        End Sub

        ''' <summary>Layer 0, the standard linetypes and styles and model space, where the file has none.</summary>
        Private Shared Sub EnsureDefaults(db As Database)
            If Not db.LayerTable.Has("0") Then db.LayerTable.Add(New LayerTableRecord With {.Name = "0"})
            If db.Clayer.IsNull Then db.Clayer = db.LayerTable("0")
            Dim lt As LinetypeTable = CType(db.LinetypeTableId.Target, LinetypeTable)
            For Each name As String In {"ByBlock", "ByLayer", "Continuous"}
                If Not lt.Has(name) Then lt.Add(New LinetypeTableRecord With {.Name = name})
            Next
            Dim ts As TextStyleTable = CType(db.TextStyleTableId.Target, TextStyleTable)
            If Not ts.Has("Standard") Then ts.Add(New TextStyleTableRecord With {.Name = "Standard"})
            Dim ds As DimStyleTable = CType(db.DimStyleTableId.Target, DimStyleTable)
            If Not ds.Has("Standard") Then ds.Add(New DimStyleTableRecord With {.Name = "Standard"})
            If Not db.Layouts.Any(Function(l) l.ModelType) Then db.AddLayout("Model", 0)
        End Sub

        Private Shared Function ReadEntity(db As Database, kind As String, props As Dictionary(Of String, String)) As Entity
            Select Case kind
                Case "LINE"
                    Return New Line(ParsePoint(props("start")), ParsePoint(props("end")))
                Case "CIRCLE"
                    ' Circles and arcs are always built in the XY plane with a Z-axis normal, and
                    ' Write stores no normal. A circle or arc with another normal therefore loses
                    ' it through this format, where a real drawing file keeps it.
                    Return New Circle(ParsePoint(props("center")), Vector3d.ZAxis, Num(props("radius")))
                Case "ARC"
                    Return New Arc(ParsePoint(props("center")), Vector3d.ZAxis, Num(props("radius")), Deg(props("start")), Deg(props("end")))
                Case "PLINE"
                    Dim pl As New Polyline()
                    For Each v As String In props("vertices").Split(";"c)
                        Dim c As String() = v.Split(","c)
                        pl.AddVertexAt(pl.NumberOfVertices, New Point2d(Num(c(0)), Num(c(1))), If(c.Length > 2, Num(c(2)), 0), 0, 0)
                    Next
                    pl.Closed = Flag(props, "closed", False)
                    pl.Elevation = Num(Prop(props, "elevation", "0"))
                    Return pl
                Case "TEXT"
                    Return New DBText With {.Position = ParsePoint(props("position")), .Height = Num(Prop(props, "height", "2.5")),
                                            .Rotation = Deg(Prop(props, "rotation", "0")), .TextString = Prop(props, "value", "")}
                Case "ATTDEF"
                    Return New AttributeDefinition With {.Position = ParsePoint(props("position")), .Height = Num(Prop(props, "height", "2.5")), .Rotation = Deg(Prop(props, "rotation", "0")),
                                                         .Tag = props("tag"), .TextString = Prop(props, "value", ""), .Invisible = Flag(props, "invisible", False)}
                Case "ATTRIB"
                    Return New AttributeReference With {.Position = ParsePoint(props("position")), .Height = Num(Prop(props, "height", "2.5")), .Rotation = Deg(Prop(props, "rotation", "0")),
                                                        .Tag = props("tag"), .TextString = Prop(props, "value", ""), .Invisible = Flag(props, "invisible", False)}
                Case "POINT"
                    Return New DBPoint(ParsePoint(props("position")))
                Case "VIEWPORT"
                    Dim vp As New Viewport With {.CenterPoint = ParsePoint(props("center")), .Width = Num(props("width")), .Height = Num(props("height"))}
                    If props.ContainsKey("frozen") Then vp.FreezeLayersInViewport(props("frozen").Split(";"c).Select(Function(n) db.LayerTable(n)).GetEnumerator())
                    Return vp
                Case "INSERT"
                    Dim br As New BlockReference(ParsePoint(props("position")), db.BlockTable(props("block")))
                    Dim s As Double() = Prop(props, "scale", "1").Split(","c).Select(AddressOf Num).ToArray()
                    br.ScaleFactors = If(s.Length = 3, New Scale3d(s(0), s(1), s(2)), New Scale3d(s(0), s(0), s(0)))
                    br.Rotation = Deg(Prop(props, "rotation", "0"))
                    Return br
                Case "3DFACE"
                    Dim c As Point3d() = props("corners").Split(";"c).Select(AddressOf ParsePoint).ToArray()
                    Dim edges As String = Prop(props, "edges", "1111")
                    Return New Face(c(0), c(1), c(2), c(3), edges(0) = "1"c, edges(1) = "1"c, edges(2) = "1"c, edges(3) = "1"c)
                Case Else
                    Throw New FormatException("unknown object type " & kind)
            End Select
        End Function

        ''' <summary>One item of extended data, code:value; 1040-1042 are reals, 1070 and 1071 integers.</summary>
        Private Shared Function ParseTypedValue(s As String) As TypedValue
            Dim colon As Integer = s.IndexOf(":"c)
            Dim code As Integer = CInt(s.Substring(0, colon))
            Dim v As String = s.Substring(colon + 1)
            Select Case code
                Case 10 To 18 : Return New TypedValue(code, ParsePoint(v))
                Case 40 To 59, 1040 To 1042 : Return New TypedValue(code, Num(v))
                Case 60 To 79, 400 To 409, 1070 : Return New TypedValue(code, CShort(v))
                Case 90 To 99, 420 To 429, 1071 : Return New TypedValue(code, CInt(v))
                Case 290 To 299 : Return New TypedValue(code, v = "1")
                Case Else : Return New TypedValue(code, v)
            End Select
        End Function

        Private Shared Function FmtTypedValue(tv As TypedValue) As String
            Dim v As Object = tv.Value
            Return tv.TypeCode & ":" & If(TypeOf v Is Double, Fmt(CDbl(v)), If(TypeOf v Is Point3d, Fmt(CType(v, Point3d)), If(TypeOf v Is Boolean, If(CBool(v), "1", "0"), Convert.ToString(v, Inv))))
        End Function

        Private Shared Function Fmt(d As Double) As String
            Return d.ToString("0.########", Inv)
        End Function

        Private Shared Function Fmt(p As Point3d) As String
            Return Fmt(p.X) & "," & Fmt(p.Y) & "," & Fmt(p.Z)
        End Function

        Private Shared Function FmtDeg(a As Double) As String
            Return Fmt(a * 180 / Math.PI)
        End Function

        Private Shared Function Quote(s As String) As String
            Return If(s.Contains(" ") OrElse s.Length = 0, """" & s & """", s)
        End Function

        ''' <summary>Writes the database in the format read above, the entities of a block in their draw order.</summary>
        Public Shared Sub Write(db As Database, fileName As String)
            Dim sb As New Text.StringBuilder()
            sb.AppendLine("# drawing text file of the CAD host stand-in")
            For Each id As ObjectId In db.LayerTable
                Dim l As LayerTableRecord = CType(id.Target, LayerTableRecord)
                sb.AppendLine("LAYER " & l.Handle.ToString() & " name=" & Quote(l.Name) & " color=" & l.Color.ColorIndex &
                              " frozen=" & If(l.IsFrozen, 1, 0) & " off=" & If(l.IsOff, 1, 0) & " locked=" & If(l.IsLocked, 1, 0) & " plottable=" & If(l.IsPlottable, 1, 0))
            Next
            For Each id As ObjectId In db.BlockTable
                Dim b As BlockTableRecord = CType(id.Target, BlockTableRecord)
                If b.IsLayout Then Continue For
                sb.AppendLine("BLOCK " & b.Handle.ToString() & " name=" & Quote(b.Name) & " origin=" & Fmt(b.Origin) & If(b.IsFromExternalReference, " xref=" & Quote(b.PathName), "") &
                              If(b.DynamicValues.Count > 0, " dynamic=" & Quote(String.Join(";", b.DynamicValues.Select(Function(kv) kv.Key & "=" & If(TypeOf kv.Value Is Double, Fmt(CDbl(kv.Value)), kv.Value.ToString())))), "") &
                              If(b.DynamicSourceId.IsNull, "", " source=" & Quote(CType(b.DynamicSourceId.Target, BlockTableRecord).Name)))
                WriteEntities(sb, b)
                If b.ExtensionDictionary.IsNull Then Continue For
                For Each entry As DBDictionaryEntry In CType(b.ExtensionDictionary.Target, DBDictionary)
                    Dim x As Xrecord = TryCast(entry.Value.Target, Xrecord)
                    If x IsNot Nothing AndAlso x.Data IsNot Nothing Then sb.AppendLine("  XRECORD name=" & Quote(entry.Key) & " data=" & Quote(String.Join(";", x.Data.AsArray().Select(AddressOf FmtTypedValue))))
                Next
            Next
            For Each l As Layout In db.Layouts
                If l.ModelType Then
                    sb.AppendLine("MODEL")
                Else
                    sb.AppendLine("LAYOUT " & l.Handle.ToString() & " name=" & Quote(l.LayoutName) & " taborder=" & l.TabOrder &
                                  " limits=" & Fmt(l.Limits.MinPoint.X) & "," & Fmt(l.Limits.MinPoint.Y) & "," & Fmt(l.Limits.MaxPoint.X) & "," & Fmt(l.Limits.MaxPoint.Y))
                End If
                WriteEntities(sb, CType(l.BlockTableRecordId.Target, BlockTableRecord))
            Next
            IO.File.WriteAllText(fileName, sb.ToString())
        End Sub

        Private Shared Sub WriteEntities(sb As Text.StringBuilder, owner As BlockTableRecord)
            For Each e As Entity In owner.DrawOrder.SelectMany(AddressOf WithAttributes)
                Dim s As String
                Select Case True
                    Case TypeOf e Is Line
                        Dim x As Line = CType(e, Line)
                        s = "LINE start=" & Fmt(x.StartPoint) & " end=" & Fmt(x.EndPoint)
                    Case TypeOf e Is Circle
                        Dim x As Circle = CType(e, Circle)
                        s = "CIRCLE center=" & Fmt(x.Center) & " radius=" & Fmt(x.Radius)
                    Case TypeOf e Is Arc
                        Dim x As Arc = CType(e, Arc)
                        s = "ARC center=" & Fmt(x.Center) & " radius=" & Fmt(x.Radius) & " start=" & FmtDeg(x.StartAngle) & " end=" & FmtDeg(x.EndAngle)
                    Case TypeOf e Is Polyline
                        Dim x As Polyline = CType(e, Polyline)
                        Dim v As New List(Of String)
                        For i As Integer = 0 To x.NumberOfVertices - 1
                            v.Add(Fmt(x.GetPoint2dAt(i).X) & "," & Fmt(x.GetPoint2dAt(i).Y) & If(x.GetBulgeAt(i) <> 0, "," & Fmt(x.GetBulgeAt(i)), ""))
                        Next
                        s = "PLINE vertices=" & String.Join(";", v) & " closed=" & If(x.Closed, 1, 0) & " elevation=" & Fmt(x.Elevation)
                    Case TypeOf e Is AttributeDefinition OrElse TypeOf e Is AttributeReference
                        Dim x As DBText = CType(e, DBText)
                        Dim def As AttributeDefinition = TryCast(e, AttributeDefinition)
                        Dim att As AttributeReference = TryCast(e, AttributeReference)
                        ' Attributes keep only position, height, rotation, tag, value and
                        ' invisibility here, so any other text properties are not carried through
                        ' this format.
                        s = If(def IsNot Nothing, "ATTDEF", "ATTRIB") & " position=" & Fmt(x.Position) & " height=" & Fmt(x.Height) & " rotation=" & FmtDeg(x.Rotation) &
                            " tag=" & Quote(If(def IsNot Nothing, def.Tag, att.Tag)) &
                            " value=" & Quote(x.TextString) & " invisible=" & If(If(def IsNot Nothing, def.Invisible, att.Invisible), 1, 0)
                    Case TypeOf e Is DBText
                        Dim x As DBText = CType(e, DBText)
                        s = "TEXT position=" & Fmt(x.Position) & " height=" & Fmt(x.Height) & " rotation=" & FmtDeg(x.Rotation) & " value=" & Quote(x.TextString)
                    Case TypeOf e Is DBPoint
                        s = "POINT position=" & Fmt(CType(e, DBPoint).Position)
                    Case TypeOf e Is Viewport
                        Dim x As Viewport = CType(e, Viewport)
                        s = "VIEWPORT center=" & Fmt(x.CenterPoint) & " width=" & Fmt(x.Width) & " height=" & Fmt(x.Height) &
                            If(x.pFrozenLayers.Count > 0, " frozen=" & Quote(String.Join(";", x.pFrozenLayers.Select(Function(id) CType(id.Target, LayerTableRecord).Name))), "")
                    Case TypeOf e Is BlockReference
                        Dim x As BlockReference = CType(e, BlockReference)
                        Dim sc As String() = {Fmt(x.ScaleFactors.X), Fmt(x.ScaleFactors.Y), Fmt(x.ScaleFactors.Z)}
                        s = "INSERT block=" & Quote(x.Name) & " position=" & Fmt(x.Position) & " scale=" & If(sc.Distinct().Count() = 1, sc(0), String.Join(",", sc)) & " rotation=" & FmtDeg(x.Rotation)
                    Case TypeOf e Is Face
                        Dim x As Face = CType(e, Face)
                        s = "3DFACE corners=" & String.Join(";", x.Vertices().Cast(Of Point3d)().Select(Function(p) Fmt(p))) & " edges=" & String.Concat(x.EdgeVisible.Select(Function(v) If(v, "1", "0")))
                    ' Entity types not matched above are left out of the written file, whereas a
                    ' real drawing file keeps every entity it holds.
                    Case Else
                        Continue For
                End Select
                Dim kind As String = s.Substring(0, s.IndexOf(" "c))
                ' Only colors set by ACI are written, so a true color on an entity is dropped. A
                ' real drawing file keeps true colors.
                sb.AppendLine("  " & kind & " " & e.Handle.ToString() & s.Substring(kind.Length) & " layer=" & Quote(e.Layer) &
                              If(e.Color.ColorMethod = Teigha.Colors.ColorMethod.ByAci AndAlso e.ColorIndex <> 256, " color=" & e.ColorIndex, "") &
                              If(e.XData Is Nothing, "", " xdata=" & Quote(String.Join(";", e.XData.AsArray().Select(AddressOf FmtTypedValue)))))
            Next
        End Sub

        ''' <summary>The entity, and of a block reference its attributes after it.</summary>
        Private Shared Function WithAttributes(e As Entity) As IEnumerable(Of Entity)
            If Not TypeOf e Is BlockReference Then Return {e}
            Return {e}.Concat(CType(e, BlockReference).AttributeCollection.Attributes)
        End Function
    End Class

End Namespace
