Imports Bricscad.ApplicationServices
Imports BrxApp = Bricscad.ApplicationServices.Application
Imports TORTERIO.TORTERIOTools

Partial Public Class TORTERIOAcTools
    ''' <summary>
    ''' Explode Blockinsertion into entities. Copies attribute references to texts
    ''' </summary>
    ''' <param name="TrAct">Database-transaction</param>
    ''' <param name="AcadDocDB">acad database</param>
    ''' <param name="BlRef">blockreference = block insertion</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockRefExplode2(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                           ByRef AcadDocDB As Teigha.DatabaseServices.Database,
                                           ByRef BlRef As Teigha.DatabaseServices.BlockReference) As Teigha.DatabaseServices.DBObjectCollection
        Dim retVal As New Teigha.DatabaseServices.DBObjectCollection
        If (AcadDocDB IsNot Nothing AndAlso
            BlRef IsNot Nothing AndAlso
            TrAct IsNot Nothing) Then
            Try
                'explode block 
                Dim ExplodedEnts As New Teigha.DatabaseServices.DBObjectCollection
                ' Explode does not change the insert. The new entities are outside the
                ' database until they are appended to the owner further below, and the insert
                ' itself is never erased here.
                BlRef.Explode(ExplodedEnts)
                'collect attribute references of insertion
                Dim Attributes As New SortedDictionary(Of String, Teigha.DatabaseServices.AttributeReference)
                If BlRef.AttributeCollection IsNot Nothing Then
                    For Each AttID As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
                        If AttID.IsValid AndAlso Not AttID.IsErased Then
                            Dim attref As Teigha.DatabaseServices.AttributeReference = TrAct.GetObject(AttID, Teigha.DatabaseServices.OpenMode.ForRead)
                            ' With duplicate tags only the first reference goes into the
                            ' dictionary. Later ones are reported and are not converted by the
                            ' leftover loop.
                            If Attributes.ContainsKey(attref.Tag) Then
                                TORTERIOAcConn.AcSendMessage("Block-insertion contains multiple attributes with same name (Block-Handle: &h" & Hex(BlRef.Handle.Value) & ")", True, False, True)
                            Else
                                Attributes.Add(attref.Tag, attref)
                            End If
                        End If
                    Next
                End If
                'convert explode-results: 
                '-AttributeDefinitons -> Attributereferences -> Texts
                For Each e As Teigha.DatabaseServices.Entity In ExplodedEnts
                    ' Exploding yields the definition's attribute definitions, not the
                    ' insert's values. Each one is replaced by a text built from the matching
                    ' attribute reference; a definition with no matching reference produces
                    ' nothing.
                    Dim attdef As Teigha.DatabaseServices.AttributeDefinition = TryCast(e, Teigha.DatabaseServices.AttributeDefinition)
                    If attdef IsNot Nothing Then
                        'explode result = attribute definitions -> convert to Text
                        If Attributes.ContainsKey(attdef.Tag) Then
                            ' Removing the tag marks this reference as handled, so the loop
                            ' over the leftover references does not turn it into a second
                            ' text.
                            Attributes.Remove(attdef.Tag)
                        End If
                        Dim attref As Teigha.DatabaseServices.AttributeReference = BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, attdef.Tag, Teigha.DatabaseServices.OpenMode.ForRead)
                        If attref IsNot Nothing Then
                            Dim gt As Teigha.DatabaseServices.Entity = convertAttRefToText(TrAct, BlRef, attref)
                            If gt IsNot Nothing Then
                                retVal.Add(gt)
                            End If
                        End If
                    Else              'Entity was no AttributeDefinition -> 
                        retVal.Add(e)
                    End If
                Next
                'remaining AttributReferences
                If Attributes IsNot Nothing AndAlso Attributes.Count > 0 Then
                    ' References whose tag had no attribute definition among the exploded
                    ' entities are still turned into text here, so no attribute value is lost.
                    For Each a As Teigha.DatabaseServices.AttributeReference In Attributes.Values
                        Dim gt As Teigha.DatabaseServices.Entity = convertAttRefToText(TrAct, BlRef, a)
                        If gt IsNot Nothing Then
                            retVal.Add(gt)
                        End If
                    Next
                End If
                'add explode-results
                If retVal IsNot Nothing AndAlso
                    retVal.Count > 0 Then
                    ' The results go into whatever space owns the insert, which is not
                    ' necessarily model space. The two True arguments also open an owner that
                    ' is erased or on a locked layer.
                    Dim OwnerBlkDef As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlRef.OwnerId, Teigha.DatabaseServices.OpenMode.ForWrite, True, True)
                    For Each ent As Teigha.DatabaseServices.Entity In retVal
                        OwnerBlkDef.AppendEntity(ent)
                        ' Each appended entity must be registered with the transaction, or
                        ' commit and abort do not manage it.
                        TrAct.AddNewlyCreatedDBObject(ent, True)
                    Next
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Unknown Error while Block-Explode", ex, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Error while Block-Explode: not all parameters defined", Nothing, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
        End If
        ' On error the collection may be only partly filled, and entities appended before the
        ' failure stay in the transaction.
        Return retVal
    End Function

    ''' <summary>
    ''' converts an attribute reference into a dbText object. Legacy of pre version 17 when there where no MText attributes
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="SourceBlkRef"></param>
    ''' <param name="AttRef"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function convertAttRefToText(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                                ByRef SourceBlkRef As Teigha.DatabaseServices.BlockReference,
                                                ByRef AttRef As Teigha.DatabaseServices.AttributeReference) As Teigha.DatabaseServices.Entity
        Dim retVal As Teigha.DatabaseServices.Entity = Nothing
        ' DBText cannot hold multiline content, so a multiline attribute becomes a clone of
        ' its MText, which keeps its formatting.
        If AttRef.IsMTextAttribute Then
            retVal = AttRef.MTextAttribute.Clone
        Else
            Dim newText As New Teigha.DatabaseServices.DBText
            newText.TextString = AttRef.TextString
            ' SetDatabaseDefaults resets layer, color, linetype, lineweight and style to the
            ' database defaults, so it must run before the attribute's properties are copied;
            ' calling it later would overwrite them.
            newText.SetDatabaseDefaults(AttRef.Database)
            newText.Thickness = AttRef.Thickness
            newText.LayerId = AttRef.LayerId
            newText.Color = AttRef.Color
            newText.LinetypeId = AttRef.LinetypeId
            newText.LineWeight = AttRef.LineWeight
            newText.Transparency = AttRef.Transparency
            newText.Height = AttRef.Height
            newText.Rotation = AttRef.Rotation
            newText.Oblique = AttRef.Oblique
            newText.TextStyleId = AttRef.TextStyleId
            newText.IsMirroredInX = AttRef.IsMirroredInX
            newText.IsMirroredInY = AttRef.IsMirroredInY
            ' For DBText, which point counts depends on the justification, so the modes are
            ' copied before the point is set.
            newText.HorizontalMode = AttRef.HorizontalMode
            newText.VerticalMode = AttRef.VerticalMode
            Dim pnt As Teigha.Geometry.Point3d = getTextPositionPoint(AttRef)
            setPositionPoint(newText, pnt)
            newText.Normal = AttRef.Normal
            newText.WidthFactor = AttRef.WidthFactor
            retVal = newText
        End If
        ' ColorIndex 0 means ByBlock. Outside the block there is nothing to inherit from, so
        ' the insert's own color is copied instead. This also applies to the MText clone.
        If AttRef.ColorIndex = 0 Then
            retVal.ColorIndex = SourceBlkRef.ColorIndex
        End If
        ' The linetype is compared by name without regard to case.
        If AttRef.Linetype.ToUpper = "BYBLOCK" Then
            retVal.LinetypeId = SourceBlkRef.LinetypeId
        End If
        If AttRef.LineWeight = Teigha.DatabaseServices.LineWeight.ByBlock Then
            retVal.LineWeight = SourceBlkRef.LineWeight
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Change ScaleFactor of Blockinsertion (proportional):
    ''' attributereferences are also scaled.
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="BlRef"></param>
    ''' <param name="NewScaleFactor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockRefScale(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                         ByRef BlRef As Teigha.DatabaseServices.BlockReference,
                                         NewScaleFactor As Double) As Boolean
        Dim retVal As Boolean = False
        ' Zero or negative factors are rejected. Zero would make the attribute ratio zero, and
        ' a negative factor would mirror the insert.
        If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing AndAlso NewScaleFactor > 0 Then
            ' Only X is read as the current scale, so uniform scaling is assumed. Each axis keeps
            ' its sign, so a mirrored insert stays mirrored.
            Dim oldscalefactor As Double = BlRef.ScaleFactors.X
            Dim newscale As New Teigha.Geometry.Scale3d(Math.Sign(BlRef.ScaleFactors.X) * NewScaleFactor, Math.Sign(BlRef.ScaleFactors.Y) * NewScaleFactor, Math.Sign(BlRef.ScaleFactors.Z) * NewScaleFactor)
            ' Nothing is written when X already equals the new factor, so a non-uniform insert
            ' whose X already matches stays unchanged.
            If oldscalefactor <> newscale.X Then
                If Not BlRef.IsWriteEnabled Then
                    ' BlRef is passed ByRef, so the caller's variable now refers to the
                    ' write-opened object.
                    BlRef = TrAct.GetObject(BlRef.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
                End If
                BlRef.ScaleFactors = newscale
                If BlRef.AttributeCollection IsNot Nothing AndAlso
                    BlRef.AttributeCollection.Count > 0 Then
                    Dim attribMatrix As Teigha.Geometry.Matrix3d
                    ' Attribute references are separate entities and do not follow
                    ' ScaleFactors, so they are scaled about the insertion point by the ratio.
                    ' Example: old 2, new 3 gives 1.5; an attribute 4 units from the insertion
                    ' point moves to 6 units and its height grows by 1.5.
                    attribMatrix = Teigha.Geometry.Matrix3d.Scaling(NewScaleFactor / Math.Abs(oldscalefactor), BlRef.Position)
                    For Each AttID As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
                        Dim attref As Teigha.DatabaseServices.Entity = TrAct.GetObject(AttID, Teigha.DatabaseServices.OpenMode.ForWrite)
                        attref.TransformBy(attribMatrix)
                    Next
                End If
            End If
            retVal = True
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Change ScaleFactor of Blockinsertion using COM, undocumented function, (proportional):  
    ''' attributereferences are also scaled.
    ''' </summary>
    ''' <param name="BlRef"></param>
    ''' <param name="NewScaleFactor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockRefScaleCOM(ByRef BlRef As Teigha.DatabaseServices.BlockReference,
                                            NewScaleFactor As Teigha.Geometry.Scale3d) As Boolean
        Dim retVal As Boolean = False
        Try
            ' Each axis is set separately, so non-uniform scales are possible here. If a
            ' setter throws, the exception is swallowed and False is returned, possibly after
            ' some axes were already changed.
            Dim comObject As BricscadDb.AcadBlockReference = BlRef.AcadObject
            comObject.XScaleFactor = NewScaleFactor.X
            comObject.YScaleFactor = NewScaleFactor.Y
            comObject.ZScaleFactor = NewScaleFactor.Z
            retVal = True
        Catch ex As Exception

        End Try
        Return retVal
    End Function


    ''' <summary>
    ''' Move the Blockinsertion to a new location,
    ''' attributereferences are also moved.
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="BlRef"></param>
    ''' <param name="NewInsPnt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockRefMove(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                        ByRef BlRef As Teigha.DatabaseServices.BlockReference,
                                        NewInsPnt As Teigha.Geometry.Point3d) As Boolean
        Dim retVal As Boolean = False
        If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing Then
            ' The old position must be read before Position is assigned, or the displacement
            ' would be zero.
            Dim oldInsPnt As Teigha.Geometry.Point3d = BlRef.Position
            ' The displacement is new minus old. Example: (10,5,0) to (12,8,0) gives (2,3,0).
            Dim newVec As New Teigha.Geometry.Vector3d(NewInsPnt.X - oldInsPnt.X, NewInsPnt.Y - oldInsPnt.Y, NewInsPnt.Z - oldInsPnt.Z)
            ' Position only moves the insert's own geometry. Attribute references keep their
            ' own positions, hence the displacement applied below.
            BlRef.Position = NewInsPnt
            If BlRef.AttributeCollection IsNot Nothing AndAlso
                BlRef.AttributeCollection.Count > 0 Then
                Dim attribMatrix As Teigha.Geometry.Matrix3d
                attribMatrix = Teigha.Geometry.Matrix3d.Displacement(newVec)
                For Each AttID As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
                    Dim attref As Teigha.DatabaseServices.Entity = TrAct.GetObject(AttID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    attref.TransformBy(attribMatrix)
                Next
            End If
            retVal = True
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Variante just for testing
    ''' Move the Blockinsertion to a new location,
    ''' attributereferences are also moved.
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="BlRef"></param>
    ''' <param name="NewInsPnt"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockRefMove_noMatrix(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                                 ByRef BlRef As Teigha.DatabaseServices.BlockReference,
                                                 NewInsPnt As Teigha.Geometry.Point3d) As Boolean
        Dim retVal As Boolean = False
        If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing Then
            Dim oldInsPnt As Teigha.Geometry.Point3d = BlRef.Position
            Dim newVec As New Teigha.Geometry.Vector3d(NewInsPnt.X - oldInsPnt.X, NewInsPnt.Y - oldInsPnt.Y, NewInsPnt.Z - oldInsPnt.Z)
            BlRef.Position = NewInsPnt
            If BlRef.AttributeCollection IsNot Nothing AndAlso
                BlRef.AttributeCollection.Count > 0 Then
                Dim attribMatrix As Teigha.Geometry.Matrix3d
                attribMatrix = Teigha.Geometry.Matrix3d.Displacement(newVec)
                For Each AttID As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
                    Dim attref As Teigha.DatabaseServices.AttributeReference = TrAct.GetObject(AttID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    attref.TransformBy(attribMatrix)
                Next
            End If
            retVal = True
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Change rotation-angle of Blockinsertion,
    ''' attributereferences are also rotated.
    ''' </summary>
    ''' <param name="TrAct"></param>
    ''' <param name="BlRef"></param>
    ''' <param name="NewRotation"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockRefRotation(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                            ByRef BlRef As Teigha.DatabaseServices.BlockReference,
                                            NewRotation As Double) As Boolean
        Dim retVal As Boolean = False
        If TrAct IsNot Nothing AndAlso BlRef IsNot Nothing Then
            ' The old rotation must be read before the new one is assigned, or the difference
            ' would be zero.
            Dim oldrot As Double = BlRef.Rotation
            BlRef.Rotation = NewRotation
            If BlRef.AttributeCollection IsNot Nothing AndAlso
                BlRef.AttributeCollection.Count > 0 Then
                Dim attribMatrix As Teigha.Geometry.Matrix3d
                ' Attributes are rotated about the world Z axis through the insertion point by
                ' the difference in angle, in radians. Example: from 0.5236 (30°) to 1.5708
                ' (90°) rotates them by about 1.0472 (60°).
                attribMatrix = Teigha.Geometry.Matrix3d.Rotation(NewRotation - oldrot, New Teigha.Geometry.Vector3d(0, 0, 1), BlRef.Position)
                For Each AttID As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
                    Dim attref As Teigha.DatabaseServices.Entity = TrAct.GetObject(AttID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    attref.TransformBy(attribMatrix)
                Next
            End If
            retVal = True
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' replace the Blockdefinition of the target by the Blockdefinition of the source.
    ''' Usage in case of older version of TORTERIOFirstAccess / Insert-Olefunctordata - files
    ''' </summary>
    ''' <param name="TrAct">database-transaction</param>
    ''' <param name="AcadDocDB">acadDatabase</param>
    ''' <param name="SourceBlockName">name of source blockdefinition</param>
    ''' <param name="DestBlockName">name of destination blockdefinition</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BlockDefReplace(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                           ByRef AcadDocDB As Teigha.DatabaseServices.Database,
                                           SourceBlockName As String,
                                           DestBlockName As String) As Boolean
        Dim retVal As Boolean = False
        Try
            If Not AcadDocDB Is Nothing AndAlso Not TrAct Is Nothing Then
                If Not SourceBlockName Is Nothing AndAlso SourceBlockName.Length > 0 Then
                    If Not DestBlockName Is Nothing AndAlso DestBlockName.Length > 0 Then
                        'open blocktable
                        Dim myBlkTable As Teigha.DatabaseServices.BlockTable
                        ' The block table is opened for write because a new record may be
                        ' added to it.
                        myBlkTable = TrAct.GetObject(AcadDocDB.BlockTableId,
                                                         Teigha.DatabaseServices.OpenMode.ForWrite)
                        'get target Blockdefinition
                        Dim DestBlkDef As Teigha.DatabaseServices.BlockTableRecord = Nothing
                        Try
                            ' Item throws when the name is missing. The swallowed exception
                            ' leaves DestBlkDef as Nothing, which leads to creating the
                            ' record.
                            DestBlkDef = TrAct.GetObject(myBlkTable.Item(DestBlockName),
                                                             Teigha.DatabaseServices.OpenMode.ForWrite)
                        Catch ex As Exception
                        End Try
                        If Not DestBlkDef Is Nothing Then
                            'delete all elements of target Blockdefinition
                            For Each ObjId As Teigha.DatabaseServices.ObjectId In DestBlkDef
                                TrAct.GetObject(ObjId, Teigha.DatabaseServices.OpenMode.ForWrite).Erase()
                            Next
                        Else   'target BlockDefinition is not defined yet - create new one
                            DestBlkDef = New Teigha.DatabaseServices.BlockTableRecord
                            DestBlkDef.Name = DestBlockName
                            myBlkTable.Add(DestBlkDef)
                            TrAct.AddNewlyCreatedDBObject(DestBlkDef, True)
                        End If
                        'Look for source blockdefinition and copy to target blockdefinition
                        Dim SourceBlkDef As Teigha.DatabaseServices.BlockTableRecord = Nothing
                        ' At this point the target has already been emptied or created empty.
                        ' If the source name does not exist, the target stays empty and the
                        ' function returns False.
                        Try
                            'locate / open source blockdefinition
                            SourceBlkDef = TrAct.GetObject(myBlkTable.Item(SourceBlockName),
                                                           Teigha.DatabaseServices.OpenMode.ForWrite)
                            'copy all elements from source to target blockdefinition
                            For Each ObjId As Teigha.DatabaseServices.ObjectId In SourceBlkDef
                                Dim ent As Teigha.DatabaseServices.Entity = getEntityByObjectID(TrAct, ObjId, Teigha.DatabaseServices.OpenMode.ForRead)
                                ' The clone keeps coordinates relative to the block origin and
                                ' is appended to the target without changes. Attribute
                                ' definitions are copied as well.
                                Dim newent As Teigha.DatabaseServices.Entity = ent.Clone
                                DestBlkDef.AppendEntity(newent)
                                TrAct.AddNewlyCreatedDBObject(newent, True)
                            Next
                            ' True is set only after every entity has been copied.
                            retVal = True
                        Catch ex As Exception 'source BlockDefinition does not exist   
                            TORTERIOMessaging.MessageAdd2("Quellblockdefinition existiert nicht", ex, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
                        End Try
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Ziel-Blockname an Funktion übergeben", Nothing, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Quell-Blockname an Funktion übergeben", Nothing, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Document an Funktion übergeben", Nothing, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Blockdefinition/-update aufgetreten", ex, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' Calculates extents of blockdefinition based on blockreference
    ''' </summary>
    ''' <param name="TrAct">transaction</param>
    ''' <param name="BlDefID">objectid of blockdefinition</param>
    ''' <param name="IncludeAttDefs">attdefs are taken into account or not</param>
    ''' <returns>Nullpointer or 2 points: lower left and upper right</returns>
    ''' <remarks></remarks>
    Public Shared Function BlockDefExtents(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                           ByRef BlDefID As Teigha.DatabaseServices.ObjectId,
                                           IncludeAttDefs As Boolean) As Teigha.Geometry.Point3d()
        Dim retVal As Teigha.Geometry.Point3d() = Nothing
        Try
            ' Any error is reported, and Nothing is returned.
            Dim BlDef As Teigha.DatabaseServices.BlockTableRecord = getObjectByObjectID(TrAct, BlDefID, Teigha.DatabaseServices.OpenMode.ForRead)
            retVal = BlockDefExtents(TrAct, BlDef, IncludeAttDefs)
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
        End Try
        Return retVal
    End Function
    ''' <summary>
    ''' D17: wrapper function: no migration needed at this time
    ''' Calculates extents of blockdefinition based on blockreference
    ''' </summary>
    ''' <param name="TrAct">transaction</param>
    ''' <param name="BlDef">blockdefinition</param>
    ''' <param name="IncludeAttDefs">attdefs are taken into account or not</param>
    ''' <returns>Nullpointer or 2 points: lower left and upper right</returns>
    ''' <remarks></remarks>
    Public Shared Function BlockDefExtents(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                           ByRef BlDef As Teigha.DatabaseServices.BlockTableRecord,
                                           IncludeAttDefs As Boolean) As Teigha.Geometry.Point3d()
        ' The calculation is delegated to the version-specific implementation.
        Return AcadVersionSpecific.BlockDefExtents(TrAct, BlDef, IncludeAttDefs)
    End Function
    ''' <summary>
    ''' Calculates initial dimensions of given block, only based on actdatabase and actblockid
    ''' </summary>
    ''' <param name="AcadDocDB">Database with block Definition = active Drawing</param>
    ''' <param name="BlDefID"> ID of Blockdefinition</param>
    ''' <returns>extents of Blockdefinition
    ''' - 2 points: lower left and upper right; none when they cannot be read
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function BlockDefExtents(ByRef AcadDocDB As Teigha.DatabaseServices.Database,
                                           BlDefID As Teigha.DatabaseServices.ObjectId) As Teigha.Geometry.Point3d()
        'initialize return value
        Dim retVal(-1) As Teigha.Geometry.Point3d
        ' This transaction is never committed. Disposing it in the Finally aborts it, which
        ' also rolls back the temporary insert and its static-block conversion, so the drawing
        ' is left unchanged.
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
        Dim MsSpaceBlDef As Teigha.DatabaseServices.BlockTableRecord = Nothing
        Dim blref As Teigha.DatabaseServices.BlockReference = Nothing
        Try     'try needed only for final TrAct.Dispose() 
            Try
                'insert Blockreference into Modelspace and generate temporary static Block
                TrAct = AcadDocDB.TransactionManager.StartTransaction()
                MsSpaceBlDef = getModelSpace(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)
                ' The insert is placed at the origin with scale 1 and rotation 0, so the
                ' extents come out in block-definition coordinates.
                blref = New Teigha.DatabaseServices.BlockReference(New Teigha.Geometry.Point3d, BlDefID)
                MsSpaceBlDef.AppendEntity(blref)
                TrAct.AddNewlyCreatedDBObject(blref, True)
                blref.ConvertToStaticBlock()
                'Get Extents
                ReDim retVal(1)
                retVal(0) = blref.GeometricExtents.MinPoint
                retVal(1) = blref.GeometricExtents.MaxPoint
                'erase useless static Block
                blref.Erase()
                blref.Dispose()
            Catch ex As Exception
                ReDim retVal(-1)
                TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
            End Try
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
        End Try
        Return retVal
    End Function


    ''' <summary>
    ''' Calculates extents of blockdefinition based on blockreference
    ''' </summary>
    ''' <param name="TrAct">transaction</param>
    ''' <param name="BlDefID">objectid of blockdefinition</param>
    ''' <param name="IncludeAttDefs">attdefs are taken into account or not</param>
    ''' <returns>Nullpointer or 2 points: lower left and upper right</returns>
    ''' <remarks></remarks>
    Public Shared Function BlockDefExtents2(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                            ByRef BlDefID As Teigha.DatabaseServices.ObjectId,
                                            IncludeAttDefs As Boolean,
                                            Optional isErrorCritical As Boolean = True) As Teigha.DatabaseServices.Extents3d
        ' On failure the default extents are returned, and only the message shows that
        ' something went wrong.
        Dim retVal As New Teigha.DatabaseServices.Extents3d()
        Try
            Dim BlDef As Teigha.DatabaseServices.BlockTableRecord = getObjectByObjectID(TrAct, BlDefID, Teigha.DatabaseServices.OpenMode.ForRead)
            Dim pnts As Teigha.Geometry.Point3d() = BlockDefExtents(TrAct, BlDef, IncludeAttDefs)
            ' Exactly two points are required: lower left and upper right.
            If Not pnts Is Nothing AndAlso pnts.GetLength(0) = 2 Then
                retVal = New Teigha.DatabaseServices.Extents3d(pnts(0), pnts(1))
            Else
                ' isErrorCritical only changes the message type, not the return value.
                If isErrorCritical Then
                    TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", Nothing, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", Nothing, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
                End If
            End If
        Catch ex As Exception
            If isErrorCritical Then
                TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex, TORTERIOMessaging.MsgTypes.Unknown, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Error getting BlockDefinitionExtents", ex, TORTERIOMessaging.MsgTypes.Information, False, Nothing)
            End If
        End Try
        Return retVal
    End Function


    Public Shared Function BlockNameToFullName(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                               ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                               BlockName As String,
                                               Paths() As String,
                                               SearchSubDirs As Boolean) As String
        ' Forwards to the database overload using the document's database.
        Return BlockNameToFullName(TrAct, AcadDoc.Database, BlockName, Paths, SearchSubDirs)
    End Function

    ''' <summary>
    ''' resolves the fullpath of a block with a given name or short relative path.
    ''' </summary>
    ''' <param name="TrAct">open database transaction</param>
    ''' <param name="AcadDocDB">acad database</param>
    ''' <param name="BlockName">name of this block without extension (dwg)</param>
    ''' <param name="Paths">valid paths</param>
    ''' <param name="SearchSubDirs">if true search recursively - warning: directories may not contain other windows access requierments</param>
    ''' <returns>fullpath of resolved block definition, "" if none or multiple routes were found</returns>
    ''' <remarks></remarks>
    Public Shared Function BlockNameToFullName(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                               ByRef AcadDocDB As Teigha.DatabaseServices.Database,
                                               BlockName As String,
                                               Paths() As String,
                                               SearchSubDirs As Boolean) As String
        Dim retVal As String = ""
        ' An empty name returns "".
        If BlockName.Length > 0 Then
            ' All matching is done in upper case, so it ignores case. A name found in the
            ' database is returned in upper case.
            Dim localBlockName As String = BlockName.ToUpper
            If localBlockName.ToUpper.EndsWith(".DWG") Then
                ' Example: "Valve.dwg" becomes "VALVE".
                localBlockName = Left(localBlockName, localBlockName.Length - 4)
            End If
            Dim locBlockName2 As String = localBlockName
            If locBlockName2.IndexOf("\"c) >= 0 Then
                'this is indeed a short path, extract only last part = Block name, path information otherwise invalid at this point
                locBlockName2 = TORTERIOString.TORTERIO_StringPart(localBlockName, -1, "\")
            End If
            'first try to find and use block in Database
            If BlockExistsInDatabase(TrAct, AcadDocDB, locBlockName2) Then
                ' When the block is already defined, a block name is returned, not a path, so
                ' callers receive either a name or a full file path.
                retVal = locBlockName2
            Else
                'search blockfile in filesystem
                localBlockName = (localBlockName & ".dwg").ToUpper
                'if BlockName includes a shortpath then search along this path
                'if not so the short path information is worthless
                Dim locFilePath As String = ""
                If (localBlockName.IndexOf("\"c) >= 0) Then
                    ' Example: "SUB\VALVE.DWG" gives the subfolder "SUB" and the file name
                    ' "VALVE.DWG". The subfolder is searched below each entry of Paths.
                    locFilePath = Left(localBlockName, localBlockName.LastIndexOf("\"c))
                    localBlockName = localBlockName.Substring(localBlockName.LastIndexOf("\"c) + 1)
                End If
                If Paths IsNot Nothing AndAlso Paths.GetLength(0) > 0 Then
                    ' GetUpperBound gives the last index, so the loop includes every entry.
                    Dim pathcnt As Integer = Paths.GetUpperBound(0)
                    For pathi As Integer = 0 To pathcnt
                        Dim locpath As String = Paths(pathi)
                        If My.Computer.FileSystem.DirectoryExists(locpath) Then
                            Try
                                Dim TargetFiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                                If SearchSubDirs Then
                                    ' A recursive search lists every file below the folder.
                                    ' Any exception, such as denied access, only skips this
                                    ' path.
                                    TargetFiles = My.Computer.FileSystem.GetFiles(My.Computer.FileSystem.CombinePath(locpath, locFilePath), FileIO.SearchOption.SearchAllSubDirectories)
                                Else
                                    TargetFiles = My.Computer.FileSystem.GetFiles(My.Computer.FileSystem.CombinePath(locpath, locFilePath), FileIO.SearchOption.SearchTopLevelOnly)
                                End If
                                If TargetFiles IsNot Nothing AndAlso TargetFiles.Count > 0 Then
                                    For Each targetfilepath As String In TargetFiles
                                        ' The leading backslash and slash normalisation make
                                        ' the match cover the whole file name. "\X\XVALVE.DWG"
                                        ' does not end with "\VALVE.DWG".
                                        Dim tFilePath As String = ("\" & targetfilepath.Replace("/", "\")).ToUpper
                                        If tFilePath.EndsWith("\" & localBlockName) Then
                                            retVal = targetfilepath
                                            Exit For
                                        End If
                                    Next
                                Else
                                    'directory is none or inaccessible
                                End If
                            Catch ex As Exception
                                'no access to path
                            End Try
                            If retVal.Length > 0 Then Exit For
                        End If
                    Next
                End If
            End If
        End If
        Return retVal
    End Function
    Public Shared Function BlockExistsInDocument(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                                 ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                 BlockName As String) As Boolean
        ' Forwards to the database check using the document's database.
        Return BlockExistsInDatabase(TrAct, AcadDoc.Database, BlockName)
    End Function
End Class
