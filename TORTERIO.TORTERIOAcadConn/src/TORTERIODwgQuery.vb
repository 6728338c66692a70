' Copies model-space entities from one source DWG or DXF file into a destination drawing's model
' space, keeping only those that pass a set of filters. Callers set the source file, an optional
' query border and an optional layer filter through the set methods, then call getObjects.
' getObjects reads the source into a private database, collects the matching object IDs, clones
' them in one batch and can rescale the copies to the destination units. The border polyline, its
' extents and the layer list are shared state read by the private match helpers during that scan.
' myFinalize releases the border polyline once the item is finished.
Imports TORTERIO.TORTERIOTools
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Partial Public Class TORTERIODwgQuery

    ''' <summary>
    ''' One source drawing with its query settings; each set method stores its part independently,
    ''' and whatever was set last is what getObjects uses.
    ''' </summary>
    Public Class SourceDrawingItem

        Private pFullFileName As String = ""        'Filename of Source Dwg
        
        ''' <summary>
        ''' Owned here: built by setCoords, disposed in myFinalize, and the source of
        ''' pQueryBorderExtents.
        ''' </summary>
        Private pQueryBorderPolyTemp As Polyline = Nothing    'BorderPolyline in Source Drawing
        ''' <summary>
        ''' Nothing means no spatial filter, so isObjectWithinCoords accepts every entity.
        ''' </summary>
        Private pQueryBorder As MPolygon_TORTERIO = Nothing          'Description of Query Border-Polyline
        ''' <summary>
        ''' Axis-aligned box used by isWithinExtents as a quick reject before the exact polygon
        ''' test.
        ''' </summary>
        Private pQueryBorderExtents As Extents3d = Nothing      'Extents of Query Border - Polyline

        ''' <summary>
        ''' Plain names are stored with their own text as key for fast lookup; wildcard masks are
        ''' stored without a key. Nothing means every layer matches.
        ''' </summary>
        Private pLayerNames As Collection = Nothing     'Collection with Layer Names to Query
        ''' <summary>
        ''' Once True, isLayerMatching also tries each mask with the Like operator.
        ''' </summary>
        Private pLayerNamesContainsWildChar As Boolean = False      'Query Names contain WildChars "*" or "?"

        Private pUnits As Teigha.DatabaseServices.UnitsValue    'Zeichnungseinheiten

        ''' <summary>
        ''' Holds the source drawing's INSUNITS as read by the last getObjects call; before any call
        ''' it is the enum's default value.
        ''' </summary>
        Friend ReadOnly Property Units() As Teigha.DatabaseServices.UnitsValue
            Get
                Units = pUnits
            End Get
        End Property

        ''' <summary>
        ''' Drops the border and disposes the polyline it was built from; afterwards the border test
        ''' accepts everything, so call this only when the item is no longer queried.
        ''' </summary>
        Public Overloads Sub myFinalize()
            If Not pQueryBorder Is Nothing Then pQueryBorder = Nothing
            If Not pQueryBorderPolyTemp Is Nothing Then
                pQueryBorderPolyTemp.Dispose()
                pQueryBorderPolyTemp = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Stores the path only if the file exists; otherwise returns False and keeps the previous
        ''' name. The default name is empty, which makes getObjects return -1.
        ''' </summary>
        Public Function setFileName(ByVal FullFileName As String) As Boolean
            setFileName = False
            If My.Computer.FileSystem.FileExists(FullFileName) Then
                pFullFileName = FullFileName
                setFileName = True
            End If
        End Function

        ''' <summary>
        ''' Parses semicolon-separated X;Y values into a closed border polyline: two points give an
        ''' axis-aligned rectangle, three or more a polygon in the given order. An empty string or a
        ''' single point builds nothing and still returns True. An odd count of values, including a
        ''' trailing semicolon as in "0;0;10;", raises an index error that makes it return False.
        ''' Values are read with Val, so text not starting with a number counts as 0.
        ''' </summary>
        Public Function setCoords(ByVal CoordsStr As String) As Boolean
            setCoords = True
            If CoordsStr.Trim.Length > 0 Then
                Try
                    Dim PointStrAr As String() = CoordsStr.Trim.Split(";")
                    Dim PointColl As New Point3dCollection
                    For Cnt As Integer = 0 To PointStrAr.GetUpperBound(0) Step 2
                        ' Each step of two takes one X and one Y; Z is 0 because the border is
                        ' only tested in plan.
                        Dim NewPoint As Teigha.Geometry.Point3d = New Teigha.Geometry.Point3d(Val(PointStrAr(Cnt)), Val(PointStrAr(Cnt + 1)), 0)
                        PointColl.Add(NewPoint)
                    Next
                    If PointColl.Count = 2 Then
                        'Point1 = LowerLeft, Point2 = UpperRight
                        pQueryBorderPolyTemp = New Polyline(4)
                        ' Later corners are inserted at index 1, pushing earlier ones back, so the
                        ' final order is LL, UL, UR, LR: "0;0;100;50" gives (0,0), (0,50),
                        ' (100,50), (100,0).
                        pQueryBorderPolyTemp.AddVertexAt(0, New Teigha.Geometry.Point2d(PointColl(0).X, PointColl(0).Y), 0, 0, 0)
                        pQueryBorderPolyTemp.AddVertexAt(1, New Teigha.Geometry.Point2d(PointColl(1).X, PointColl(0).Y), 0, 0, 0)
                        pQueryBorderPolyTemp.AddVertexAt(1, New Teigha.Geometry.Point2d(PointColl(1).X, PointColl(1).Y), 0, 0, 0)
                        pQueryBorderPolyTemp.AddVertexAt(1, New Teigha.Geometry.Point2d(PointColl(0).X, PointColl(1).Y), 0, 0, 0)
                        pQueryBorderPolyTemp.Closed = True
                        pQueryBorder = New MPolygon_TORTERIO(pQueryBorderPolyTemp)
                    ElseIf PointColl.Count > 2 Then
                        ' Vertices keep the input order; the edge from the last point back to the
                        ' first comes from Closed.
                        pQueryBorderPolyTemp = New Polyline(PointColl.Count)
                        For Cnt As Integer = 0 To PointColl.Count - 1
                            pQueryBorderPolyTemp.AddVertexAt(Cnt, New Teigha.Geometry.Point2d(PointColl(Cnt).X, PointColl(Cnt).Y), 0, 0, 0)
                        Next
                        pQueryBorderPolyTemp.Closed = True
                        pQueryBorder = New MPolygon_TORTERIO(pQueryBorderPolyTemp)
                    End If
                    ' Recomputed from whichever polyline is held, so a call that builds nothing
                    ' leaves border and extents as they were.
                    If Not pQueryBorderPolyTemp Is Nothing Then pQueryBorderExtents = pQueryBorderPolyTemp.GeometricExtents

                Catch ex As Exception
                    setCoords = False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Replaces the layer filter with the names in LayStr, separated by commas or semicolons,
        ''' uppercased and trimmed; blank entries are skipped. An empty or all-blank string leaves
        ''' pLayerNames Nothing, which lets every layer pass. Returns True whenever it completes.
        ''' </summary>
        Public Function setLayerNames(ByVal LayStr As String) As Boolean
            setLayerNames = True
            pLayerNames = Nothing
            Dim LayStrCleared As String = LayStr.Trim.ToUpper.Replace(",", ";")
            If LayStrCleared.Length > 0 Then
                Dim CollAr As String() = LayStrCleared.Split(";")
                For Each newName As String In CollAr
                    If newName.Trim.Length > 0 Then
                        If pLayerNames Is Nothing Then
                            pLayerNames = New Collection
                        End If
                        ' Masks get no key, so repeats are kept and Contains never finds them;
                        ' plain names are keyed, so each is stored once, e.g. "WALL;wall" keeps a
                        ' single WALL.
                        If newName.Contains("*") OrElse newName.Contains("?") Then
                            pLayerNamesContainsWildChar = True
                            pLayerNames.Add(newName.ToUpper.Trim)
                        ElseIf Not pLayerNames.Contains(newName.ToUpper.Trim) Then
                            pLayerNames.Add(newName.ToUpper.Trim, Key:=newName.ToUpper.Trim)
                        End If
                    End If
                Next

            End If
        End Function

        ''' <summary>
        ''' Runs the whole query and returns the number of source objects selected and cloned, 0
        ''' when none matched (nothing is cloned then) or -1 when any step throws. With
        ''' queryCompleteDrawing the border test is skipped. Filters are applied in this order, each
        ''' only while the object is still accepted: DXF name, block references only, external
        ''' references, open flat curves, layer, border.
        ''' </summary>
        Public Function getObjects(ByRef DestDB As Teigha.DatabaseServices.Database, _
                                   ByVal queryCompleteDrawing As Boolean, _
                                   ByVal queryBlockRefsOnly As Boolean, _
                                   ByVal excludeXRefs As Boolean, _
                                   ByVal excludeObjElev0 As Boolean, _
                                   ByVal excludeByDxfNames As String, _
                                   ByVal rescaleUnits As Boolean) As Integer
            getObjects = 0          'Returns the Number of Objects cloned or -1 if an error occured

            Dim DestTansaction As Teigha.DatabaseServices.Transaction = Nothing     'Ziel-Transaktions-Manager
            Dim SourceDB As Teigha.DatabaseServices.Database = Nothing  'Source Database BlockTable
            Dim SourceTransaction As Teigha.DatabaseServices.Transaction = Nothing  'The Source Database Transaction
            Dim SourceBTR As Teigha.DatabaseServices.BlockTableRecord = Nothing     'Quell-ModellSpace
            Try

                Dim DestmsID As ObjectId = TORTERIOAcTools.getModelSpaceID(DestDB)

                'Source-File einlesen:
                If pFullFileName.ToUpper.EndsWith(".DWG") Then
                    ' Created empty, with no default drawing and no document, so it holds only
                    ' what is read from the file.
                    SourceDB = New Teigha.DatabaseServices.Database(False, True)
                    ' The file is opened without sharing; CloseInput(True) then loads all of it
                    ' and releases the file.
                    SourceDB.ReadDwgFile(pFullFileName, System.IO.FileShare.None, True, Nothing)
                    SourceDB.CloseInput(True)
                ElseIf pFullFileName.ToUpper.EndsWith(".DXF") Then
                    Try
                        SourceDB = New Teigha.DatabaseServices.Database(False, True)
                        ' A DXF read error is only logged; the scan then runs on whatever was
                        ' read.
                        SourceDB.DxfIn(pFullFileName, Nothing)
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Error reading DXF File (incomplete header, imported failed or not complete)!" & vbNewLine & pFullFileName, ex, TORTERIOMessaging.MsgTypes.NoMsg, False, Nothing)
                    Finally
                        SourceDB.CloseInput(True)
                    End Try
                End If
                ' Padding with semicolons makes the Contains test below match whole names only:
                ' "line,arc" becomes ";LINE;ARC;", which finds ";LINE;" but not ";LWPOLYLINE;".
                Dim ExcludeDxfNames As String = ";" & excludeByDxfNames.ToUpper.Trim.Replace(",", ";") & ";"
                ' First use of SourceDB; if the path ended in neither .DWG nor .DXF it is Nothing
                ' here and the outer Catch returns -1. The units are kept for the Units property
                ' and the rescale step.
                pUnits = SourceDB.Insunits

                ' Read access only; this transaction is disposed without commit before cloning.
                SourceTransaction = SourceDB.TransactionManager.StartTransaction

                SourceBTR = TORTERIOAcTools.getModelSpace(SourceTransaction, SourceDB, Teigha.DatabaseServices.OpenMode.ForRead)
                Dim objectsCloned As New ObjectIdCollection

                Using msEnum As BlockTableRecordEnumerator = SourceBTR.GetEnumerator
                    While msEnum.MoveNext
 
                        Dim eEnt As ObjectId = msEnum.Current
                        ' Taken from the object class, so the name filters need not open the
                        ' object.
                        Dim dxfName As String = eEnt.ObjectClass.DxfName
                        'Eliminating these Object from cloning & Layer-Verification.
                        If dxfName <> "AECC_ROADWAYSTATE" Then
                            If Not ExcludeDxfNames.Contains(";" & dxfName.ToUpper & ";") Then
                                Dim useObj As Boolean = True
                                If queryBlockRefsOnly Then
                                    If eEnt.ObjectClass.DxfName <> "INSERT" Then useObj = False
                                End If
                                If useObj Then
                                    Dim newEntity As Teigha.DatabaseServices.Entity = SourceTransaction.GetObject(eEnt, OpenMode.ForRead)
                                    If excludeXRefs Then
                                        ' Exact type match, so only plain BlockReference objects
                                        ' are checked for external or overlay definitions; derived
                                        ' reference types pass this filter.
                                        If newEntity.GetType.Equals(GetType(Teigha.DatabaseServices.BlockReference)) Then
                                            Dim refBTR As Teigha.DatabaseServices.BlockTableRecord = SourceTransaction.GetObject(DirectCast(newEntity, Teigha.DatabaseServices.BlockReference).BlockTableRecord, OpenMode.ForRead)
                                            useObj = Not (refBTR.IsFromExternalReference Or refBTR.IsFromOverlayReference)
                                        End If
                                    End If
                                    ' Drops open curves of the listed exact types whose thickness
                                    ' is below 0.0001, that is flat ones; closed curves and other
                                    ' curve types are kept.
                                    If excludeObjElev0 AndAlso TypeOf newEntity Is Teigha.DatabaseServices.Curve AndAlso Not DirectCast(newEntity, Teigha.DatabaseServices.Curve).Closed Then
                                        Select Case newEntity.GetType.FullName
                                            Case GetType(Teigha.DatabaseServices.Line).FullName : If DirectCast(newEntity, Teigha.DatabaseServices.Line).Thickness < 0.0001 Then useObj = False
                                            Case GetType(Teigha.DatabaseServices.Arc).FullName : If DirectCast(newEntity, Teigha.DatabaseServices.Arc).Thickness < 0.0001 Then useObj = False
                                            Case GetType(Teigha.DatabaseServices.Circle).FullName : If DirectCast(newEntity, Teigha.DatabaseServices.Circle).Thickness < 0.0001 Then useObj = False
                                            Case GetType(Teigha.DatabaseServices.Polyline2d).FullName : If DirectCast(newEntity, Teigha.DatabaseServices.Polyline2d).Thickness < 0.0001 Then useObj = False
                                            Case GetType(Teigha.DatabaseServices.Polyline).FullName
                                                If DirectCast(newEntity, Teigha.DatabaseServices.Polyline).Thickness < 0.0001 Then useObj = False
                                        End Select
                                    End If
                                    ' The layer test runs before the more costly border test.
                                    If useObj Then useObj = isLayerMatching(newEntity.Layer)
                                    If useObj Then useObj = queryCompleteDrawing OrElse isObjectWithinCoords(newEntity)
                                    If useObj Then objectsCloned.Add(eEnt)
                                End If 'If useObj Then
                            End If 'If Not ExcludeDxfNames.Contains(";" & dxfName.ToUpper & ";") Then
                        End If 'If dxfName <> "AECC_ROADWAYSTATE" Then
                    End While
                End Using
                ' Disposed before cloning; the clone call below only needs the collected IDs.
                If Not SourceBTR Is Nothing Then
                    SourceBTR.Dispose()
                    SourceBTR = Nothing
                End If
                SourceTransaction.Dispose()
                SourceTransaction = Nothing

                If objectsCloned.Count > 0 Then
                    Dim IDmapping As Teigha.DatabaseServices.IdMapping = New Teigha.DatabaseServices.IdMapping()
                    ' All selected IDs are cloned in one call into the destination model space,
                    ' with dependent records such as layers and block definitions brought along.
                    ' DuplicateRecordCloning.Ignore keeps a same-named record already in the
                    ' destination, so its existing settings win.
                    SourceDB.WblockCloneObjects(objectsCloned, DestmsID, IDmapping, DuplicateRecordCloning.Ignore, False)

                    'Skalierung falls DestDB Bezugsmaßstab != SourceDB ist
                    If rescaleUnits Then
                        ' Each value is the unit's length per meter, and the factor is DestLen /
                        ' SourceLen. E.g. source Meters (1) into Millimeters (1000) scales by
                        ' 1000, and Feet into Meters by 1 / 3.280839895 ≈ 0.3048. Units not listed
                        ' count as meters.
                        If Not DestDB.Insunits = pUnits Then
                            Dim DestLen As Double
                            Select Case DestDB.Insunits
                                Case UnitsValue.Millimeters : DestLen = 1000
                                Case UnitsValue.Centimeters : DestLen = 100
                                Case UnitsValue.Decimeters : DestLen = 10
                                Case UnitsValue.Meters : DestLen = 1
                                Case UnitsValue.Kilometers : DestLen = 0.001
                                Case UnitsValue.Feet : DestLen = 3.280839895
                                Case UnitsValue.Inches : DestLen = 39.370079
                                Case Else : DestLen = 1 ' Legen Sie eine Standardgröße fest, wenn keine Maßeinheit festgelegt wurde.
                            End Select

                            Dim SourceLen As Double
                            ' Same table for the source; with both sides unlisted, e.g. Yards into
                            ' Miles, the factor is 1 and nothing changes in size.
                            Select Case SourceDB.Insunits
                                Case UnitsValue.Millimeters : SourceLen = 1000
                                Case UnitsValue.Centimeters : SourceLen = 100
                                Case UnitsValue.Decimeters : SourceLen = 10
                                Case UnitsValue.Meters : SourceLen = 1
                                Case UnitsValue.Kilometers : SourceLen = 0.001
                                Case UnitsValue.Feet : SourceLen = 3.280839895
                                Case UnitsValue.Inches : SourceLen = 39.370079
                                Case Else : SourceLen = 1 ' Legen Sie eine Standardgröße fest, wenn keine Maßeinheit festgelegt wurde.
                            End Select

                            ' Scales about the world origin, so positions move as well as sizes;
                            ' source Inches (39.370079) into Centimeters (100) gives 100 /
                            ' 39.370079 ≈ 2.54.
                            Dim matScale As Teigha.Geometry.Matrix3d = Teigha.Geometry.Matrix3d.Scaling(DestLen / SourceLen, Teigha.Geometry.Point3d.Origin)
                            ' The mapping holds a clone for every copied object, nested ones
                            ' included; the destination transaction is opened only at the first
                            ' valid clone.
                            For Each pair As Teigha.DatabaseServices.IdPair In IDmapping
                                If pair.Value.IsValid Then
                                    If DestTansaction Is Nothing Then
                                        DestTansaction = pair.Value.Database.TransactionManager.StartTransaction
                                    End If
                                    Dim tmpObj As Teigha.DatabaseServices.DBObject = DestTansaction.GetObject(pair.Value, OpenMode.ForRead)
                                    ' Block begin and end markers, sequence ends and face records
                                    ' are skipped. Of the rest only entities owned directly by the
                                    ' destination model space are scaled, so objects inside cloned
                                    ' block definitions stay as they are and appear scaled through
                                    ' their scaled references.
                                    Select Case tmpObj.GetType.FullName
                                        Case GetType(BlockBegin).FullName
                                        Case GetType(BlockEnd).FullName
                                        Case GetType(SequenceEnd).FullName
                                        Case GetType(FaceRecord).FullName
                                        Case Else
                                            If TypeOf tmpObj Is Entity Then
                                                If DirectCast(tmpObj, Entity).BlockId = DestmsID Then
                                                    Try
                                                        Dim tmpEnt As Entity = DestTansaction.GetObject(pair.Value, OpenMode.ForWrite)
                                                        ' A failed transform is ignored and that entity
                                                        ' keeps its size.
                                                        tmpEnt.TransformBy(matScale)
                                                    Catch ex As Exception
                                                    End Try
                                                End If
                                            End If
                                    End Select
                                End If
                                Debug.Print("")
                            Next
                            If Not IDmapping Is Nothing Then
                                IDmapping.Dispose()
                                IDmapping = Nothing
                            End If
                        End If
                    End If
                    ' Commits the scaling; without rescaling no transaction was started and the
                    ' clones are already in the destination.
                    If Not DestTansaction Is Nothing Then DestTansaction.Commit()
                    ' Counts the selected source objects, not the mapping entries, so dependent
                    ' records copied along are not included.
                    getObjects = objectsCloned.Count
                End If

            Catch ex As Exception
                getObjects = -1
            Finally
                ' Runs on every path: the source transaction and database are disposed, and a
                ' destination transaction still open here is disposed without commit, which
                ' discards any scaling after an error.
                If Not SourceTransaction Is Nothing Then 'bleibt offen!!!
                    SourceTransaction.Dispose()
                    SourceTransaction = Nothing
                End If
                If Not SourceDB Is Nothing Then
                    Try
                    Catch ex As Exception

                    Finally
                        SourceDB.Dispose()
                        SourceDB = Nothing
                    End Try
                End If
                If Not DestTansaction Is Nothing Then
                    DestTansaction.Dispose()
                    DestTansaction = Nothing
                End If
            End Try
            Try
                ' Runs a full collection and then waits for pending finalizers, so unreferenced
                ' wrappers left from the source database are finalized before returning; errors in
                ' either step are ignored.
                GC.Collect()
            Catch ex As Exception

            End Try
            Try
                GC.WaitForPendingFinalizers()
            Catch ex As Exception

            End Try


        End Function

        ''' <summary>
        ''' No filter accepts every layer. Otherwise an exact name found by key wins; only if a mask
        ''' was ever added are masks tried with Like, where * is any run of characters and ? one
        ''' character: "WALL*" accepts "WALL_EXT", "A?" accepts "A1" but not "A12". Both sides are
        ''' uppercase, so case never matters.
        ''' </summary>
        Private Function isLayerMatching(ByVal LayName As String) As Boolean
            isLayerMatching = False
            If Not pLayerNames Is Nothing Then
                Dim LayNameCleared As String = LayName.ToUpper.Trim
                If pLayerNames.Contains(LayNameCleared) Then
                    isLayerMatching = True
                ElseIf pLayerNamesContainsWildChar Then
                    'Nun Name Auf File-Mask prüfen:
                    For Each nCol As Object In pLayerNames
                        Dim Format As String = CStr(nCol)
                        If Format.Contains("*") OrElse Format.Contains("?") Then
                            If LayNameCleared Like Format Then
                                isLayerMatching = True
                                Exit For
                            End If
                        End If
                    Next
                End If
            Else
                isLayerMatching = True
            End If
        End Function

        ''' <summary>
        ''' Quick box test against the border extents. A block reference is reduced to its insertion
        ''' point, other entities use their geometric extents. The comparison is strict, so touching
        ''' is not enough: with border X from 0 to 100, an entity spanning 100 to 120 fails, and so
        ''' does an insertion point at X = 0.
        ''' </summary>
        Private Function isWithinExtents(ByRef Ent As Teigha.DatabaseServices.Entity) As Boolean
            isWithinExtents = False
            Dim entExts As New Teigha.DatabaseServices.Extents3d
            Dim entPos As New Teigha.Geometry.Point3d
            If Ent.GetType.Equals(GetType(BlockReference)) Then

                entPos = DirectCast(Ent, Teigha.DatabaseServices.BlockReference).Position
                entExts = New Extents3d(entPos, entPos)
            Else
                ' An entity without extents, such as a construction line, is left out.
                If Not Ent.Bounds.HasValue Then Exit Function
                entExts = Ent.GeometricExtents
            End If
            If entExts.MinPoint.X < pQueryBorderExtents.MaxPoint.X AndAlso entExts.MaxPoint.X > pQueryBorderExtents.MinPoint.X Then
                If entExts.MinPoint.Y < pQueryBorderExtents.MaxPoint.Y AndAlso entExts.MaxPoint.Y > pQueryBorderExtents.MinPoint.Y Then isWithinExtents = True
            End If
        End Function

        ''' <summary>
        ''' With no border every entity passes. Otherwise an entity must pass the box test and then
        ''' have at least one test point inside the border polygon, so a line crossing the area with
        ''' both endpoints outside is left out. Entities whose DXF name starts with AECC_ are tested
        ''' at their extents' four corners and centre, all others at their stretch points.
        ''' </summary>
        Private Function isObjectWithinCoords(ByRef Ent As Teigha.DatabaseServices.Entity) As Boolean
            isObjectWithinCoords = False
            If Not pQueryBorder Is Nothing Then
                If isWithinExtents(Ent) Then
                    Dim testPoints As New Point3dCollection

                    If Ent.ObjectId.ObjectClass.DxfName Like "AECC_*" Then
                        Dim tmpext As Extents3d
                        tmpext = Ent.GeometricExtents
                        testPoints.Add(New Teigha.Geometry.Point3d(tmpext.MinPoint.X, tmpext.MinPoint.Y, 0))
                        testPoints.Add(New Teigha.Geometry.Point3d(tmpext.MaxPoint.X, tmpext.MinPoint.Y, 0))
                        testPoints.Add(New Teigha.Geometry.Point3d(tmpext.MaxPoint.X, tmpext.MaxPoint.Y, 0))
                        testPoints.Add(New Teigha.Geometry.Point3d(tmpext.MinPoint.X, tmpext.MaxPoint.Y, 0))
                        testPoints.Add(New Teigha.Geometry.Point3d((tmpext.MinPoint.X + tmpext.MaxPoint.X) / 2, (tmpext.MinPoint.Y + tmpext.MaxPoint.Y) / 2, 0))
                    Else
                        Try
                            ' If this fails the error is logged with file, handle and type, the
                            ' point list stays empty and the entity is left out.
                            Ent.GetStretchPoints(testPoints)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Fehler bei Ermittlung der Extents eines Objekts." & vbNewLine _
                                                     & "aus Zeichnung: " & Ent.Database.Filename & vbNewLine _
                                                     & "Handle: &h" & Hex(Ent.ObjectId.Handle.Value) & vbNewLine _
                                                     & "ObjectName: " & Ent.GetType.Name, ex, TORTERIOMessaging.MsgTypes.NoMsg, False, Nothing)
                        End Try

                    End If

                    If testPoints.Count > 0 Then
                        For Each tPoint As Teigha.Geometry.Point3d In testPoints
                            ' The first test point accepted by the border ends the loop.
                            If pQueryBorder.isInside2D(tPoint, 0) Then
                                isObjectWithinCoords = True
                                Exit For
                            End If
                        Next
                    Else
                        Debug.Print("Element ohne StretchPoints?")
                    End If
                End If
            Else
                isObjectWithinCoords = True
            End If
        End Function

    End Class

End Class
