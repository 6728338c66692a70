' Gathers static drawing-database helpers: finding a block reference's attribute definition,
' exploding hatches, reading and setting line lengths, planar angles, symbol-table lookups by
' name, polar and UCS/WCS points, curve intersections and plane interpolation. The database
' helpers take the caller's Transaction and open objects through it, so returned objects belong to
' that transaction. The name-list helpers start and dispose their own read-only transaction when
' passed Nothing. The typed lookups for layers, linetypes, text styles, dim styles and blocks all
' go through getSymbolTabRec. Most failures are swallowed and give Nothing, an empty collection, 0
' or the origin instead of an exception.
Imports Bricscad.Internal.Colors
Imports TORTERIO.TORTERIOAcadConn.AcadVersionSpecific
Imports TORTERIO.TORTERIOTools.TORTERIOStrings
Imports Teigha.Colors

Partial Public Class TORTERIOAcTools

#Region "Block Def, BlockRef"

    ''' <summary>
    ''' Searches the block definition that the reference points to for an attribute definition whose
    ''' tag matches TagString, ignoring case, and returns it opened in OpenMode through TrAct. Only
    ''' the first match in enumeration order is returned. The result is Nothing when the checks
    ''' fail, no tag matches or any call throws.
    ''' </summary>
    Public Shared Function BlockRefGetAttDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal BlRefObjID As Teigha.DatabaseServices.ObjectId, ByVal TagString As String, Optional ByVal OpenMode As Teigha.DatabaseServices.OpenMode = Teigha.DatabaseServices.OpenMode.ForRead) As Teigha.DatabaseServices.AttributeDefinition
        BlockRefGetAttDef = Nothing

        ' The ObjectId checks keep GetObject from being called on an erased or invalid reference,
        ' and TagString must contain non-blank text.
        If (TrAct IsNot Nothing) AndAlso (BlRefObjID.IsValid = True) AndAlso (BlRefObjID.IsErased = False) AndAlso (TagString.Trim.Length > 0) Then
            Try
                Dim BlRef As Teigha.DatabaseServices.BlockReference = TrAct.GetObject(BlRefObjID, Teigha.DatabaseServices.OpenMode.ForRead)
                Dim BlTabRec As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead)

                Using BlTabRecEn As Teigha.DatabaseServices.BlockTableRecordEnumerator = BlTabRec.GetEnumerator
                    Do While BlTabRecEn.MoveNext
                        Dim curObjID As Teigha.DatabaseServices.ObjectId = BlTabRecEn.Current
                        ' Filtering on the DXF class name before opening means only attribute
                        ' definitions are opened, not every entity of the definition.
                        If (curObjID.IsValid = True) AndAlso (curObjID.IsErased = False) AndAlso curObjID.ObjectClass.DxfName = "ATTDEF" Then
                            Dim AttDef As Teigha.DatabaseServices.AttributeDefinition = TrAct.GetObject(curObjID, Teigha.DatabaseServices.OpenMode.ForRead)
                            If AttDef.Tag.ToUpper = TagString.ToUpper Then
                                ' The record was opened for read only to compare the tag; it is
                                ' opened again here so the caller gets it in the mode they asked
                                ' for.
                                BlockRefGetAttDef = TrAct.GetObject(curObjID, OpenMode)
                                Exit Do
                            End If
                        End If
                    Loop
                End Using
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Explodes the hatch into its component entities, appends each one to the block table record
    ''' that owns the hatch, registers them with the transaction and returns them. The hatch itself
    ''' is left in the drawing. The result is an empty collection when Hatch is Nothing or the
    ''' explode throws.
    ''' </summary>
    <Obsolete("Invalid usage of TransAction for BricsCAD")>
    Public Shared Function HatchExplode(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByRef Hatch As Teigha.DatabaseServices.Hatch) As Teigha.DatabaseServices.DBObjectCollection
        HatchExplode = New Teigha.DatabaseServices.DBObjectCollection

        If Hatch IsNot Nothing Then
            Dim LocTransAct As Teigha.DatabaseServices.Transaction = Nothing
            ' Without a caller transaction the method only reports the condition: a message box
            ' while a debugger is attached, otherwise a message through the messaging helper.
            If TrAct Is Nothing Then
                If Debugger.IsAttached Then
                    MsgBox("BricsCAD invalid TransAction usage, object return after TrAct.commit results in crashes (HatchExplode)")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing)
                End If
            Else
                LocTransAct = TrAct
            End If

            Try
                Dim HatchExplObjs As New Teigha.DatabaseServices.DBObjectCollection

                ' The owner is opened for write, even when it is erased or on a locked layer,
                ' because the exploded pieces are appended to it.
                Dim OwnerBlkDef As Teigha.DatabaseServices.BlockTableRecord = LocTransAct.GetObject(Hatch.OwnerId, Teigha.DatabaseServices.OpenMode.ForWrite, True, True)

                Hatch.Explode(HatchExplObjs)
                If (HatchExplObjs IsNot Nothing) AndAlso (HatchExplObjs.Count > 0) Then
                    For Each curHatchExplEntity As Teigha.DatabaseServices.DBObject In HatchExplObjs
                        OwnerBlkDef.AppendEntity(curHatchExplEntity)
                        ' Each new entity is appended to the owner before AddNewlyCreatedDBObject,
                        ' so it is committed or aborted together with the rest of the transaction.
                        LocTransAct.AddNewlyCreatedDBObject(curHatchExplEntity, True)
                        HatchExplode.Add(curHatchExplEntity)
                    Next curHatchExplEntity
                End If
            Catch ex As Exception
            End Try

            ' A caller-supplied transaction is never committed here; committing it stays with the
            ' caller.
            If (TrAct Is Nothing) AndAlso (LocTransAct IsNot Nothing) Then
                LocTransAct.Commit()
                LocTransAct.Dispose()
                LocTransAct = Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the 3D distance from the start point to the end point, or 0 for Nothing.
    ''' LineSetLength uses it both as a guard and as the scale divisor.
    ''' </summary>
    Public Shared Function LineGetLength(ByRef Line As Teigha.DatabaseServices.Line) As Double
        LineGetLength = 0

        If Line IsNot Nothing Then
            LineGetLength = Line.StartPoint.DistanceTo(Line.EndPoint)
        End If
    End Function
    ''' <summary>
    ''' Keeps the start point and scales the end point about it by NewLength / current length,
    ''' so the direction is kept. Example: start (0,0,0), end (3,4,0) and NewLength 10 give
    ''' factor 2 and end (6,8,0). A length that is not positive, or a line of length 0, leaves
    ''' the line unchanged and returns False.
    ''' </summary>
    Public Shared Function LineSetLength(ByRef Line As Teigha.DatabaseServices.Line, ByVal NewLength As Double) As Boolean
        LineSetLength = False

        If (Line IsNot Nothing) AndAlso (NewLength > 0) AndAlso (LineGetLength(Line) > 0) Then
            Try
                Line.EndPoint = Line.EndPoint.ScaleBy(NewLength / LineGetLength(Line), Line.StartPoint)
                LineSetLength = True
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns a new end point at distance NewLength from Pnt1 in the direction of Pnt2, found by
    ''' scaling Pnt2 about Pnt1; neither argument is changed. Example: Pnt1 (1,1,0) and Pnt2 (4,5,0)
    ''' are 5 apart, so NewLength 10 gives factor 2 and the point (7,9,0). When the points coincide
    ''' or NewLength is not positive, nothing is assigned and the default Point3d, the origin, is
    ''' returned.
    ''' </summary>
    Public Shared Function LineSetLength(ByRef Pnt1 As Teigha.Geometry.Point3d, ByRef Pnt2 As Teigha.Geometry.Point3d, ByVal NewLength As Double) As Teigha.Geometry.Point3d
        If (Pnt1.DistanceTo(Pnt2) > 0) AndAlso (NewLength > 0) Then
            Try
                LineSetLength = Pnt2.ScaleBy(NewLength / Pnt1.DistanceTo(Pnt2), Pnt1)
            Catch ex As Exception
            End Try
        End If
    End Function

#End Region

#Region "Angles"
    ''' <summary>
    ''' Returns the direction from Pnt1 to Pnt2 in the XY plane, in radians counterclockwise from
    ''' the positive X axis, within 0 to 2π. Z is ignored, and coincident points give 0.
    ''' </summary>
    Public Overloads Shared Function getAngle(ByVal Pnt1 As Teigha.Geometry.Point3d, ByVal Pnt2 As Teigha.Geometry.Point3d) As Double
        getAngle = 0
        Dim dx As Double = Pnt2.X - Pnt1.X
        Dim dy As Double = Pnt2.Y - Pnt1.Y
        If dy <> 0 Then
            If dx = 0 Then
                getAngle = Math.Sign(dy) * Math.PI / 2
            Else
                ' Atan of the absolute slope gives the reference angle in 0..π/2, and the two sign
                ' tests move it into the right quadrant. Example: dx -1 and dy -1 give π/4, then
                ' 3π/4, then -3π/4, which the loop below turns into 5π/4.
                getAngle = Math.Atan(Math.Abs(dy / dx))
                If dx < 0 Then getAngle = Math.PI - getAngle
                If dy < 0 Then getAngle = -getAngle
            End If
        Else
            ' With dy equal to 0 only the direction along X counts: leftward gives π, while
            ' rightward and zero length stay 0.
            If dx < 0 Then getAngle = Math.PI
        End If
        ' Brings the negative results of the quadrant step into the positive range.
        While getAngle < 0
            getAngle += 2 * Math.PI
        End While
        While getAngle > 2 * Math.PI
            getAngle -= 2 * Math.PI
        End While
    End Function

    ''' <summary>
    ''' Uses the same quadrant logic as the Point3d overload for 2D points, with results also within
    ''' 0 to 2π.
    ''' </summary>
    Public Overloads Shared Function getAngle(ByVal Pnt1 As Teigha.Geometry.Point2d, ByVal Pnt2 As Teigha.Geometry.Point2d) As Double
        getAngle = 0
        Dim dx As Double = Pnt2.X - Pnt1.X
        Dim dy As Double = Pnt2.Y - Pnt1.Y
        If dy <> 0 Then
            If dx = 0 Then
                getAngle = Math.Sign(dy) * Math.PI / 2
            Else
                getAngle = Math.Atan(Math.Abs(dy / dx))
                If dx < 0 Then getAngle = Math.PI - getAngle
                If dy < 0 Then getAngle = -getAngle
            End If
        Else
            If dx < 0 Then getAngle = Math.PI
        End If
        While getAngle < 0
            getAngle += 2 * Math.PI
        End While
        While getAngle > 2 * Math.PI
            getAngle -= 2 * Math.PI
        End While
    End Function

    ''' <summary>
    ''' Builds points from coordinate arrays and passes them to the typed overloads. If either array
    ''' has exactly two elements, both are read as 2D from indices 0 and 1 only. Otherwise both
    ''' arrays need at least three elements.
    ''' </summary>
    Public Overloads Shared Function getAngle(ByVal Pnt1 As Double(), ByVal Pnt2 As Double()) As Double
        getAngle = 0
        If (Pnt1.GetUpperBound(0) = 1) OrElse (Pnt2.GetUpperBound(0) = 1) Then
            Return getAngle(New Teigha.Geometry.Point2d(Pnt1(0), Pnt1(1)), New Teigha.Geometry.Point2d(Pnt2(0), Pnt2(1)))
        Else
            Return getAngle(New Teigha.Geometry.Point3d(Pnt1(0), Pnt1(1), Pnt1(2)), New Teigha.Geometry.Point3d(Pnt2(0), Pnt2(1), Pnt2(2)))
        End If
    End Function

    ''' <summary>
    ''' Returns the signed turn from Ang1 to Ang2 in radians, kept within -π to π so the shorter way
    ''' round is taken; a positive value means counterclockwise.
    ''' </summary>
    Public Shared Function getAngleDiff(ByVal Ang1 As Double, ByVal Ang2 As Double) As Double
        getAngleDiff = 0
        Dim DblPi As Double = 2 * Math.PI
        ' Both angles are first brought into 0 to 2π by repeatedly adding or subtracting 2π, so
        ' inputs of any size are accepted.
        While Ang1 < 0
            Ang1 += DblPi
        End While
        While Ang1 > DblPi
            Ang1 -= DblPi
        End While
        While Ang2 < 0
            Ang2 += DblPi
        End While
        While Ang2 > DblPi
            Ang2 -= DblPi
        End While
        getAngleDiff = Ang2 - Ang1
        ' Example: Ang1 350° (about 6.109) and Ang2 10° (about 0.175) differ by -5.934, which is
        ' below -π, so 2π is added to give about 0.349, which is +20°.
        If getAngleDiff < -Math.PI Then getAngleDiff += DblPi
        If getAngleDiff > Math.PI Then getAngleDiff -= DblPi
    End Function

#End Region

#Region "AcDb protected CLASSES EntGet or TabRecGet via SymbTable"


    ''' <summary>
    ''' Opens the entity for read through getEntityByObjectID and passes it to the entity overload.
    ''' An invalid id, a non-entity or any exception gives an empty string.
    ''' </summary>
    Public Shared Function getLayerNameFromObject(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal ObjID As Teigha.DatabaseServices.ObjectId) As String
        getLayerNameFromObject = ""
        If ObjID.IsValid Then
            Try
                Dim Ent As Teigha.DatabaseServices.Entity = getEntityByObjectID(TrAct, ObjID, Teigha.DatabaseServices.OpenMode.ForRead)
                If (Ent IsNot Nothing) Then
                    getLayerNameFromObject = getLayerNameFromObject(TrAct, Ent)
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the entity's layer name, or an empty string when the entity is Nothing or its layer
    ''' id is invalid.
    ''' </summary>
    Public Shared Function getLayerNameFromObject(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal Ent As Teigha.DatabaseServices.Entity) As String
        getLayerNameFromObject = ""
        If (Ent IsNot Nothing) AndAlso (Ent.LayerId.IsValid) Then
            Return Ent.Layer
        End If
    End Function

    ''' <summary>
    ''' Returns the names of all non-erased layers, in table enumeration order, as a VB Collection.
    ''' When TrAct is Nothing, a transaction is started on AcadDocDB and later disposed without
    ''' commit, since the method only reads.
    ''' </summary>
    Public Shared Function getLayerNameList(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database) As Collection
        getLayerNameList = New Collection
        Dim LocTransAct As Teigha.DatabaseServices.Transaction = Nothing
        If TrAct Is Nothing Then
            LocTransAct = AcadDocDB.TransactionManager.StartTransaction
        Else
            LocTransAct = TrAct
        End If
        Try
            ' The table is opened even when erased or on a locked layer. Each record is opened
            ' without the erased flag, and its IsErased is checked again.
            Dim LayerTab As Teigha.DatabaseServices.LayerTable = LocTransAct.GetObject(AcadDocDB.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead, True, True)
            Using LayerTabEn As Teigha.DatabaseServices.SymbolTableEnumerator = LayerTab.GetEnumerator
                Do While LayerTabEn.MoveNext
                    Dim ObjId As Teigha.DatabaseServices.ObjectId = LayerTabEn.Current
                    If ObjId.IsValid AndAlso (Not ObjId.IsErased) Then
                        Dim Layer As Teigha.DatabaseServices.LayerTableRecord = LocTransAct.GetObject(ObjId, Teigha.DatabaseServices.OpenMode.ForRead, False, True)
                        If (Layer IsNot Nothing) AndAlso (Not Layer.IsErased) Then
                            getLayerNameList.Add(Layer.Name)
                        End If
                    End If
                Loop
            End Using
        Catch ex As Exception
        End Try
        ' Only a transaction started here is disposed; the caller's transaction stays open.
        If TrAct Is Nothing Then
            LocTransAct.Dispose()
            LocTransAct = Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks the layer up by its trimmed name through getSymbolTabRec and returns it in OpenMode.
    ''' Unlike the name lists, this method needs a caller transaction and returns Nothing without
    ''' one.
    ''' </summary>
    Public Shared Function getLayerDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal LayerName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.LayerTableRecord
        getLayerDef = Nothing

        If (TrAct IsNot Nothing) AndAlso (AcadDocDB IsNot Nothing) AndAlso (LayerName IsNot Nothing) AndAlso (LayerName.Trim.Length > 0) Then
            Try
                Dim TabRec As Teigha.DatabaseServices.SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.LayerTableId, LayerName, OpenMode)
                If TabRec IsNot Nothing Then
                    ' The SymbolTableRecord is converted to LayerTableRecord on assignment; a
                    ' record of another type would throw, and the catch leaves the result Nothing.
                    getLayerDef = TabRec
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Lists linetype names the same way getLayerNameList lists layers. ExcludeXRefs True drops
    ''' records that depend on an external reference. False keeps every non-erased linetype.
    ''' </summary>
    Public Shared Function getLinetypesNameList(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal ExcludeXRefs As Boolean) As Collection
        getLinetypesNameList = New Collection
        Dim LocTransAct As Teigha.DatabaseServices.Transaction = Nothing
        If TrAct Is Nothing Then
            LocTransAct = AcadDocDB.TransactionManager.StartTransaction
        Else
            LocTransAct = TrAct
        End If
        Try
            Dim lTypTab As Teigha.DatabaseServices.LinetypeTable = LocTransAct.GetObject(AcadDocDB.LinetypeTableId, Teigha.DatabaseServices.OpenMode.ForRead, True, True)
            Using lTypTabEn As Teigha.DatabaseServices.SymbolTableEnumerator = lTypTab.GetEnumerator
                Do While lTypTabEn.MoveNext
                    Dim ObjId As Teigha.DatabaseServices.ObjectId = lTypTabEn.Current
                    If ObjId.IsValid AndAlso (Not ObjId.IsErased) Then
                        Dim lTyp As Teigha.DatabaseServices.LinetypeTableRecord = LocTransAct.GetObject(ObjId, Teigha.DatabaseServices.OpenMode.ForRead, False, True)
                        If (lTyp IsNot Nothing) AndAlso (Not lTyp.IsErased) Then
                            ' IsDependent marks records that come from an attached external
                            ' reference.
                            If lTyp.IsDependent Then
                                If Not ExcludeXRefs Then
                                    getLinetypesNameList.Add(lTyp.Name)
                                End If
                            Else
                                getLinetypesNameList.Add(lTyp.Name)
                            End If
                        End If
                    End If
                Loop
            End Using
        Catch ex As Exception
        End Try
        If TrAct Is Nothing Then
            LocTransAct.Dispose()
            LocTransAct = Nothing
        End If
    End Function

    ''' <summary>
    ''' Works like getLayerDef, with the same checks and the same getSymbolTabRec lookup, but on the
    ''' linetype table.
    ''' </summary>
    Public Shared Function getLinetypeDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal LinetypeName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.LinetypeTableRecord
        getLinetypeDef = Nothing
        If (TrAct IsNot Nothing) AndAlso (AcadDocDB IsNot Nothing) AndAlso (LinetypeName IsNot Nothing) AndAlso (LinetypeName.Trim.Length > 0) Then
            Try
                Dim TabRec As Teigha.DatabaseServices.SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.LinetypeTableId, LinetypeName, OpenMode)
                If TabRec IsNot Nothing Then
                    getLinetypeDef = TabRec
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Works like getLayerDef, but reads the text style table.
    ''' </summary>
    Public Shared Function getTextStyleDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal TextStyleName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.TextStyleTableRecord
        getTextStyleDef = Nothing
        If (TrAct IsNot Nothing) AndAlso (AcadDocDB IsNot Nothing) AndAlso (TextStyleName IsNot Nothing) AndAlso (TextStyleName.Trim.Length > 0) Then
            Try
                Dim TabRec As Teigha.DatabaseServices.SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.TextStyleTableId, TextStyleName, OpenMode)
                If TabRec IsNot Nothing Then
                    getTextStyleDef = TabRec
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Works like getLayerDef, but reads the dimension style table.
    ''' </summary>
    Public Shared Function getDimStyleDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal DimStyleName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DimStyleTableRecord
        getDimStyleDef = Nothing
        If (TrAct IsNot Nothing) AndAlso (AcadDocDB IsNot Nothing) AndAlso (DimStyleName IsNot Nothing) AndAlso (DimStyleName.Trim.Length > 0) Then
            Try
                Dim TabRec As Teigha.DatabaseServices.SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.DimStyleTableId, DimStyleName, OpenMode)
                If TabRec IsNot Nothing Then
                    getDimStyleDef = TabRec
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Works like getLayerDef on the block table. The record returned is the block definition, and
    ''' OpenMode decides whether entities can be appended to it.
    ''' </summary>
    Public Shared Function getBlockDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal BlockName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.BlockTableRecord
        getBlockDef = Nothing
        If (TrAct IsNot Nothing) AndAlso (AcadDocDB IsNot Nothing) AndAlso (BlockName IsNot Nothing) AndAlso (BlockName.Trim.Length > 0) Then
            Try
                Dim TabRec As Teigha.DatabaseServices.SymbolTableRecord = getSymbolTabRec(TrAct, AcadDocDB, AcadDocDB.BlockTableId, BlockName, OpenMode)
                If TabRec IsNot Nothing Then
                    getBlockDef = TabRec
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

    ''' <summary>
    ''' Finds a record by name in the symbol table SymbTableID and returns it opened in OpenMode, or
    ''' Nothing. The direct lookup uses the trimmed name. If the id found that way is erased, the
    ''' table is scanned for a non-erased record whose name matches, ignoring case.
    ''' </summary>
    Public Shared Function getSymbolTabRec(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByRef SymbTableID As Teigha.DatabaseServices.ObjectId, ByVal SymbolRecName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.SymbolTableRecord
        getSymbolTabRec = Nothing
        If (TrAct IsNot Nothing) AndAlso (AcadDocDB IsNot Nothing) AndAlso (SymbolRecName IsNot Nothing) AndAlso (SymbolRecName.Trim.Length > 0) Then
            Try
                Dim STab As Teigha.DatabaseServices.SymbolTable = TrAct.GetObject(SymbTableID, Teigha.DatabaseServices.OpenMode.ForRead)
                If STab.Has(SymbolRecName.Trim) Then
                    Dim STRObjID As Teigha.DatabaseServices.ObjectId = STab(SymbolRecName.Trim)
                    If (STRObjID.IsValid = True) AndAlso (STRObjID.IsErased = False) Then
                        ' The id already came from a name match, so it is opened directly in the
                        ' requested mode.
                        Dim STRec As Teigha.DatabaseServices.SymbolTableRecord = TrAct.GetObject(STRObjID, OpenMode)
                        If STRec IsNot Nothing Then
                            getSymbolTabRec = STRec
                        End If
                    ElseIf (STRObjID.IsErased = True) Then
                        Using STabEn As Teigha.DatabaseServices.SymbolTableEnumerator = STab.GetEnumerator
                            Do While STabEn.MoveNext
                                STRObjID = STabEn.Current
                                If (STRObjID.IsValid = True) AndAlso (STRObjID.IsErased = False) Then
                                    ' Each candidate is opened for read only to compare its name;
                                    ' only the match is opened again in OpenMode.
                                    Dim STR As Teigha.DatabaseServices.SymbolTableRecord = TrAct.GetObject(STRObjID, Teigha.DatabaseServices.OpenMode.ForRead)
                                    If STR.Name.ToUpper = SymbolRecName.ToUpper Then
                                        getSymbolTabRec = TrAct.GetObject(STRObjID, OpenMode)
                                        Exit Do
                                    End If
                                End If
                            Loop
                        End Using
                    End If
                End If
            Catch ex As Exception
            End Try
        End If
    End Function

#End Region

#Region "Geometry Helper Functions"
    ''' <summary>
    ''' Returns the point Dist away from Pnt at Angle radians in the XY plane, keeping Pnt.Z.
    ''' Example: (1,2,5) with Dist 2 and Angle π/2 gives (1,4,5), up to rounding of cos(π/2). A
    ''' negative Dist goes the opposite way.
    ''' </summary>
    Public Shared Function getPolarPoint(ByRef Pnt As Teigha.Geometry.Point3d, ByVal Dist As Double, ByVal Angle As Double) As Teigha.Geometry.Point3d
        Return New Teigha.Geometry.Point3d(Pnt.X + (Math.Cos(Angle) * Dist), Pnt.Y + (Math.Sin(Angle) * Dist), Pnt.Z)
    End Function

    ''' <summary>
    ''' Does the same polar step for 2D points.
    ''' </summary>
    Public Shared Function getPolarPoint(ByRef Pnt As Teigha.Geometry.Point2d, ByVal Dist As Double, ByVal Angle As Double) As Teigha.Geometry.Point2d
        Return New Teigha.Geometry.Point2d(Pnt.X + (Math.Cos(Angle) * Dist), Pnt.Y + (Math.Sin(Angle) * Dist))
    End Function

    ''' <summary>
    ''' Always returns three elements. Z is copied when Pnt has a third element and stays 0
    ''' otherwise; Pnt needs at least two elements.
    ''' </summary>
    Public Shared Function getPolarPoint(ByRef Pnt As Double(), ByVal Dist As Double, ByVal Angle As Double) As Double()
        Dim retDbl As Double() = New Double(2) {}
        retDbl(0) = Pnt(0) + (Math.Cos(Angle) * Dist)
        retDbl(1) = Pnt(1) + (Math.Sin(Angle) * Dist)
        If Pnt.GetUpperBound(0) > 1 Then retDbl(2) = Pnt(2)
        Return retDbl
    End Function

    ''' <summary>
    ''' Converts a point given in the document's current UCS to WCS by applying the editor's UCS
    ''' matrix. On failure the error is reported and the input point is returned unchanged, so
    ''' callers always get a point.
    ''' </summary>
    Public Shared Function getWcsPoint(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal UcsPoint As Teigha.Geometry.Point3d) As Teigha.Geometry.Point3d
        getWcsPoint = Nothing
        Try
            Dim ucsMat As Teigha.Geometry.Matrix3d = AcadDoc.Editor.CurrentUserCoordinateSystem
            getWcsPoint = UcsPoint.TransformBy(ucsMat)
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Umrechnung BKS ==> WKS", ex)
            getWcsPoint = UcsPoint
        End Try
    End Function

    ''' <summary>
    ''' Inverts the UCS matrix to map a WCS point into the current UCS. Failures are reported, and
    ''' the input is returned unchanged.
    ''' </summary>
    Public Shared Function getUcsPoint(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal WcsPoint As Teigha.Geometry.Point3d) As Teigha.Geometry.Point3d
        getUcsPoint = Nothing
        Try
            Dim ucsMat As Teigha.Geometry.Matrix3d = AcadDoc.Editor.CurrentUserCoordinateSystem.Inverse()
            getUcsPoint = WcsPoint.TransformBy(ucsMat)
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Umrechnung WKS ==> BKS", ex)
            getUcsPoint = WcsPoint
        End Try
    End Function

    ''' <summary>
    ''' Returns the point of PntColl with the smallest 3D distance to Pnt. The first point seeds the
    ''' search, and later points replace it only when strictly closer, so the earliest point wins a
    ''' tie. An empty or Nothing collection gives the default Point3d, the origin.
    ''' </summary>
    Public Shared Function getNearestPointInCollection(ByRef Pnt As Teigha.Geometry.Point3d, ByRef PntColl As Teigha.Geometry.Point3dCollection) As Teigha.Geometry.Point3d
        Dim First As Boolean = True
        Dim PntDist As Double = -1
        getNearestPointInCollection = Nothing
        If (PntColl IsNot Nothing) AndAlso (PntColl.Count > 0) Then
            Try

                ' Items are enumerated as Object and converted to Point3d one by one.
                Dim PntCurr As Object
                For Each PntCurr In PntColl
                    Dim PntCollPnt As Teigha.Geometry.Point3d = PntCurr
                    If First Then
                        getNearestPointInCollection = PntCollPnt
                        PntDist = Pnt.DistanceTo(PntCollPnt)
                        First = False
                    Else
                        Dim NewDist As Double = Pnt.DistanceTo(PntCollPnt)
                        If NewDist < PntDist Then
                            getNearestPointInCollection = PntCollPnt
                            PntDist = NewDist
                        End If
                    End If
                Next
            Catch ex As Exception
            End Try
        End If
    End Function


#End Region

#Region "Geometry: Pnt or Intersect, Coord Calcs"

    ''' <summary>
    ''' Casts both curves to Entity and forwards to AcadVersionSpecific.getIntersectPoints, so
    ''' curves and general entities share one implementation. ExtendType is passed on unchanged.
    ''' </summary>
    Public Overloads Shared Function getIntersectPoints(ByRef Curve As Teigha.DatabaseServices.Curve, ByRef IntersectWithCurve As Teigha.DatabaseServices.Curve, ByRef ExtendType As Teigha.DatabaseServices.Intersect) As Teigha.Geometry.Point3dCollection
        Return AcadVersionSpecific.getIntersectPoints(DirectCast(Curve, Teigha.DatabaseServices.Entity), DirectCast(IntersectWithCurve, Teigha.DatabaseServices.Entity), ExtendType)
    End Function

    ''' <summary>
    ''' Forwards in the same way, with the projection plane passed on as given.
    ''' </summary>
    Public Overloads Shared Function getIntersectPoints(ByRef Curve As Teigha.DatabaseServices.Curve, ByRef IntersectWithCurve As Teigha.DatabaseServices.Curve, ByRef ExtendType As Teigha.DatabaseServices.Intersect, ByRef ProjectionPlane As Teigha.Geometry.Plane) As Teigha.Geometry.Point3dCollection
        Return AcadVersionSpecific.getIntersectPoints(DirectCast(Curve, Teigha.DatabaseServices.Entity), DirectCast(IntersectWithCurve, Teigha.DatabaseServices.Entity), ExtendType, ProjectionPlane)
    End Function

    ''' <summary>
    ''' Forwards entities without any conversion.
    ''' </summary>
    Public Overloads Shared Function getIntersectPoints(ByRef Ent As Teigha.DatabaseServices.Entity, ByRef IntersectWithEnt As Teigha.DatabaseServices.Entity, ByRef ExtendType As Teigha.DatabaseServices.Intersect) As Teigha.Geometry.Point3dCollection
        Return AcadVersionSpecific.getIntersectPoints(Ent, IntersectWithEnt, ExtendType)
    End Function

    ''' <summary>
    ''' Finds the point on the curve nearest to the XY location when the curve is viewed along the Z
    ''' axis, so the result carries the curve's own Z there. With extend set to False the result
    ''' lies on the curve itself, not on its extension. Any failure, such as Ent being Nothing,
    ''' returns the origin.
    ''' </summary>
    Public Shared Function getPntatXY(ByRef Ent As Teigha.DatabaseServices.Curve, ByVal Pnt As Teigha.Geometry.Point2d) As Teigha.Geometry.Point3d
        getPntatXY = Teigha.Geometry.Point3d.Origin
        Try
            getPntatXY = Ent.GetClosestPointTo(New Teigha.Geometry.Point3d(Pnt.X, Pnt.Y, 0), New Teigha.Geometry.Vector3d(0, 0, 1), False)
        Catch ex As Exception
            getPntatXY = Teigha.Geometry.Point3d.Origin
        End Try
    End Function

    ''' <summary>
    ''' Interpolates the Z at (xG, yG) on the plane through three 3D points. The XY offset of G from
    ''' point 1 is written as alpha times (P2-P1) plus beta times (P3-P1). The same weights applied
    ''' to the Z differences give the height.
    ''' </summary>
    Public Shared Function TORTERIOMath_ZfromPlane(ByVal X1 As Double, ByVal Y1 As Double, ByVal z1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal z2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal z3 As Double, ByVal xG As Double, ByVal yG As Double) As Double
        TORTERIOMath_ZfromPlane = 0
        ' This 2D cross product is zero when the three points are collinear or coincide in XY. No
        ' unique plane exists then, so a message is added and 0 is returned.
        If (x3 - X1) * (Y2 - Y1) - (y3 - Y1) * (X2 - X1) = 0 Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Ebenenberechnung nicht möglich, Punkte liegen auf einer Linie oder sind ident", Nothing)
            Return TORTERIOMath_ZfromPlane
        End If
        ' Taking the cross product with (P2-P1) removes alpha and leaves beta alone. Example: P1
        ' (0,0,0), P2 (1,0,1), P3 (0,1,2) and G (0.5,0.5) give denominator -1 and numerator -0.5,
        ' so beta is 0.5.
        Dim beta As Double = ((xG - X1) * (Y2 - Y1) - (yG - Y1) * (X2 - X1)) / (((x3 - X1) * (Y2 - Y1)) - ((y3 - Y1) * (X2 - X1)))
        Dim alpha As Double
        ' Alpha is solved from the X equation, or from the Y equation when P1 and P2 share X. In
        ' the example, alpha = (0.5 - 0) / 1 = 0.5.
        If (X2 - X1) <> 0 Then
            alpha = (xG - X1 - ((x3 - X1) * beta)) / (X2 - X1)
        Else
            If (Y2 - Y1) <> 0 Then
                alpha = (yG - Y1 - ((y3 - Y1) * beta)) / (Y2 - Y1)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Ebenenberechnung nicht möglich, Punkte liegen auf einer Linie oder sind ident", Nothing)
            End If
        End If
        ' In the example, the result is 0 + 1·0.5 + 2·0.5 = 1.5.
        TORTERIOMath_ZfromPlane = z1 + (z2 - z1) * alpha + (z3 - z1) * beta
    End Function

#End Region

End Class
