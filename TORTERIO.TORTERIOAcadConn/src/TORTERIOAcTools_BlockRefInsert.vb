' Inserts block references from drawing files into a BricsCAD database and explodes block
' references, turning visible attributes into plain text. All four BlockRefInsert overloads follow
' the same path: look up the block record by a name taken from the file, load the definition from
' the file only when it is missing, build a BlockReference with scale, rotation and layer, append
' it to a space, copy each AttributeDefinition into an AttributeReference, and register everything
' with the transaction. The first overload works from a Document and can open its own lock and
' transaction; the uniform-scale overload forwards to it. The other two work only from the space's
' own database inside a caller's transaction. Failures are reported through TORTERIOMessaging and
' give a null ObjectId.
Imports TORTERIO.TORTERIOTools
Imports BrxApp = Bricscad.ApplicationServices.Application
Imports BcsDb = BricscadDb
Imports BrxDb = Teigha.DatabaseServices
Imports BrxGe = Teigha.Geometry
Imports BrxColors = Teigha.Colors
Imports BcsApp = BricscadApp
Imports BrxEd = Bricscad.EditorInput

Partial Public Class TORTERIOAcTools
#Region "AcadCore IBlockReference"
    ''' <summary>
    ''' Document-based insert. When TrAct is Nothing it starts, commits and disposes its own
    ''' transaction, locking the document first if no transaction was active. Otherwise all work
    ''' joins the caller's transaction, which the caller must commit. Space is ByRef, so a Nothing
    ''' argument comes back as the model space record opened here.
    ''' </summary>
    Public Overloads Shared Function BlockRefInsert(ByRef TrAct As BrxDb.Transaction, ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef Space As BrxDb.BlockTableRecord, ByVal FullFileName As String, ByVal InsPnt As BrxGe.Point3d, ByVal LayerObjID As BrxDb.ObjectId, ByVal ScaleXYZ As BrxGe.Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.All) As BrxDb.ObjectId
        Dim ReturnValue As BrxDb.ObjectId = Nothing

        ' The block name is the file name without its folder and extension. For example
        ' "C:\Blocks\Door.dwg" becomes "Door.dwg" and then "Door". A path without a backslash
        ' gives LastIndexOf = -1, so the whole string is kept. The two suffix checks run in turn,
        ' so "X.DWT.DWG" ends as "X".
        Dim BlRecName As String = FullFileName.Substring(FullFileName.LastIndexOf("\"c) + 1)
        If BlRecName.ToUpper.EndsWith(".DWG") Then
            BlRecName = BlRecName.Substring(0, BlRecName.Length - 4)
        End If
        If BlRecName.ToUpper.EndsWith(".DWT") Then
            BlRecName = BlRecName.Substring(0, BlRecName.Length - 4)
        End If

        Dim AcadDocTransLocked As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim LocalTransact As BrxDb.Transaction = Nothing
        If TrAct Is Nothing Then
            ' The counter is read twice in a row. If the two reads differ, no local transaction is
            ' started, LocalTransact stays Nothing and the outer Else reports that no transaction
            ' could be initiated.
            Dim intNumActTransBefore As Integer = AcadDoc.Database.TransactionManager.NumberOfActiveTransactions
            Dim intNumActTransAfter As Integer = AcadDoc.Database.TransactionManager.NumberOfActiveTransactions
            If intNumActTransBefore <> intNumActTransAfter Then
                'Bricscad cannot work with local TransAct for 2 calls becasue API call numberOfActiveTransactions raises the counter
                If System.Diagnostics.Debugger.IsAttached Then
                    MsgBox("BricsCAD invalid TransAction usage, checking .NumberOfActiveTransactions always raises the counter (BlockRefInsertNewName)")
                Else
                    TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage, checking .NumberOfActiveTransactions always raises the counter", , TORTERIOMessaging.MsgTypes.All)
                End If
            Else
                ' The document is locked only when no transaction was open before, and the lock is
                ' kept until after the local transaction is disposed.
                If intNumActTransBefore = 0 Then
                    AcadDocTransLocked = AcadDoc.LockDocument()
                End If
                LocalTransact = AcadDoc.Database.TransactionManager.StartTransaction()
            End If
        Else
            LocalTransact = TrAct
        End If

        If Not LocalTransact Is Nothing Then
            ' The block table is kept open for the name lookup in the COM path further down.
            Dim ActDBBlockTable As BrxDb.BlockTable = LocalTransact.GetObject(AcadDoc.Database.BlockTableId, BrxDb.OpenMode.ForRead, False)
            ' An invalid id from the lookup is treated as "not defined yet", and only then is the
            ' file read.
            Dim ActDBBlockTableRecordID As BrxDb.ObjectId = BlockRecTableID(LocalTransact, AcadDoc.Database, BlRecName, False)

            If ActDBBlockTableRecordID.IsValid = False Then
                If My.Computer.FileSystem.FileExists(FullFileName) = True Then
                    ' The in-process API load runs only below this application version. Otherwise
                    ' it is skipped and the COM fallback below does the loading.
                    If TORTERIOAcConn.AcadApp_VersionDouble < 19.0 Then
                        'Inserting DB using API'
                        Dim tempdwg As New BrxDb.Database(False, True)
                        Try
                            tempdwg.ReadDwgFile(FullFileName, System.IO.FileShare.None, True, "")
                            ' Database.Insert turns the whole source drawing into a new block
                            ' definition named BlRecName and returns that record's id. If it
                            ' throws, the id stays invalid and the COM path below gets a try.
                            ActDBBlockTableRecordID = AcadDoc.Database.Insert(BlRecName, tempdwg, False)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "')", ex, 160)
                        End Try
                        ' Runs whether or not the read succeeded, so the source file is released
                        ' and the temporary database freed before going on.
                        If tempdwg IsNot Nothing Then
                            tempdwg.CloseInput(True)
                            tempdwg.Dispose()
                            tempdwg = Nothing
                        End If
                    End If

                    ' Reached when the API load was skipped or failed.
                    If ActDBBlockTableRecordID.IsValid = False Then
                        'Inserting DB using COM'
                        Dim AcadDocCom As BcsApp.IAcadDocument = Nothing
                        Dim acBlRefCom As BcsDb.AcadBlockReference = Nothing
                        Try
                            AcadDocCom = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                            ' The COM InsertBlock places a temporary reference at the origin with
                            ' unit scale and no rotation in model space. As a side effect it
                            ' defines the block in the drawing. Only that definition is kept.
                            acBlRefCom = AcadDocCom.Database.ModelSpace.InsertBlock(New Double() {0, 0, 0}, FullFileName, 1, 1, 1, 0)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "') into AcadDocCOM", ex, CriticalErrMsgType)
                        End Try
                        If acBlRefCom IsNot Nothing Then
                            ActDBBlockTableRecordID = ActDBBlockTable(BlRecName)
                            ' If the table entry under that name is erased, the record is taken
                            ' from the temporary reference instead, found again in the database
                            ' through its COM handle.
                            If ActDBBlockTableRecordID.IsErased = True Then
                                Dim tempBlRef As BrxDb.BlockReference = getObjectByHandle(LocalTransact, AcadDoc.Database, acBlRefCom.Handle, BrxDb.OpenMode.ForRead)
                                ActDBBlockTableRecordID = tempBlRef.BlockTableRecord
                            End If
                            ' The temporary COM reference is removed, so only the reference built
                            ' below stays in the drawing.
                            acBlRefCom.Delete()
                        End If
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("File does not exist ('" & FullFileName & "')", , CriticalErrMsgType)
                End If
            End If

            'Insert the Block in the drawing
            If ActDBBlockTableRecordID.IsValid = True AndAlso ActDBBlockTableRecordID.IsErased = False Then
                ' This branch is reached whether the record already existed or was just loaded. If
                ' none of the loads gave a valid, non-erased record, nothing is created and the
                ' result stays null.
                Dim bRef As New BrxDb.BlockReference(InsPnt, ActDBBlockTableRecordID)
                ' Scale and rotation are set before BlockTransform is read for the attributes, so
                ' attributes are placed with the final transform.
                bRef.ScaleFactors = ScaleXYZ
                bRef.Rotation = Rotation
                If LayerObjID.IsValid = True AndAlso LayerObjID.IsErased = False Then
                    bRef.LayerId = LayerObjID
                Else
                    ' Unlike the two database-based overloads, this one falls back to the
                    ' drawing's current layer when no usable layer is given.
                    bRef.LayerId = AcadDoc.Database.Clayer
                End If
                If Space Is Nothing Then Space = getModelSpace(LocalTransact, AcadDoc.Database, BrxDb.OpenMode.ForWrite)
                ' The reference is appended to the space before its attributes are attached, so it
                ' is already in the database when AppendAttribute runs.
                ReturnValue = Space.AppendEntity(bRef)

                If IncludeAttRefs = True Then
                    Dim BlockTableRec As BrxDb.BlockTableRecord = LocalTransact.GetObject(ActDBBlockTableRecordID, BrxDb.OpenMode.ForRead, True)
                    For Each BlkID As BrxDb.ObjectId In BlockTableRec
                        Dim ObjInBlRec As BrxDb.Entity = LocalTransact.GetObject(BlkID, BrxDb.OpenMode.ForRead, True)
                        ' Comparing type names matches AttributeDefinition exactly, so derived
                        ' types and all other entities in the definition are skipped.
                        If ObjInBlRec.GetType.ToString = GetType(BrxDb.AttributeDefinition).ToString Then
                            Dim AttDef As BrxDb.AttributeDefinition = DirectCast(ObjInBlRec, BrxDb.AttributeDefinition)
                            Dim AcAttRef As BrxDb.AttributeReference = New BrxDb.AttributeReference
                            ' Copies tag, text and style from the definition and transforms its
                            ' position by the reference's insertion point, scale and rotation. For
                            ' example, a definition at (1,0) in a reference at (10,5) rotated 90°
                            ' lands at about (10,6).
                            AcAttRef.SetAttributeFromBlock(AttDef, bRef.BlockTransform)
                            bRef.AttributeCollection.AppendAttribute(AcAttRef)
                            LocalTransact.AddNewlyCreatedDBObject(AcAttRef, True)
                        End If
                    Next
                End If

                LocalTransact.AddNewlyCreatedDBObject(bRef, True)

                ' Only a transaction started here is committed. A caller's transaction is left
                ' open for the caller.
                If TrAct Is Nothing Then LocalTransact.Commit()
            End If

            ' A local transaction is disposed even when nothing was inserted. An uncommitted
            ' transaction is rolled back on dispose.
            If TrAct Is Nothing AndAlso Not LocalTransact Is Nothing Then
                LocalTransact.Dispose()
                LocalTransact = Nothing
            End If

            'if a DocumentLock was needed then release that lock
            If (Not AcadDocTransLocked Is Nothing) Then
                AcadDocTransLocked.Dispose()
                AcadDocTransLocked = Nothing
            End If
        Else
            TORTERIOMessaging.MessageAdd2("Could not initiate TransAction", , CriticalErrMsgType)
        End If

        'Return Result
        BlockRefInsert = ReturnValue
    End Function
    ''' <summary>
    ''' Uniform-scale convenience overload. A factor of 2.5 becomes Scale3d(2.5, 2.5, 2.5) and
    ''' everything else is passed on unchanged, including the ByRef transaction and space.
    ''' </summary>
    Public Overloads Shared Function BlockRefInsert(ByRef TrAct As BrxDb.Transaction, ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef Space As BrxDb.BlockTableRecord, ByVal FullFileName As String, ByVal InsPnt As BrxGe.Point3d, ByVal LayerObjID As BrxDb.ObjectId, ByVal ScaleXYZ As Double, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.All) As BrxDb.ObjectId
        Dim ScaleXYZ3d As New BrxGe.Scale3d(ScaleXYZ, ScaleXYZ, ScaleXYZ)
        BlockRefInsert = BlockRefInsert(TrAct, AcadDoc, Space, FullFileName, InsPnt, LayerObjID, ScaleXYZ3d, Rotation, IncludeAttRefs, CriticalErrMsgType)
    End Function
    ''' <summary>
    ''' Database-based insert that never touches the application's document list: the target
    ''' database is Space.Database. It needs an open caller transaction and an existing space, and
    ''' never commits. It has no COM fallback and no version check, and it strips only ".DWG", not
    ''' ".DWT".
    ''' </summary>
    Public Overloads Shared Function BlockRefInsert(ByRef TrAct As BrxDb.Transaction, ByRef Space As BrxDb.BlockTableRecord, ByVal FullFileName As String, ByVal InsPnt As BrxGe.Point3d, ByVal LayerObjID As BrxDb.ObjectId, ByVal ScaleXYZ As BrxGe.Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.All) As BrxDb.ObjectId
        'instead of the Application.documents use the database of the DrawingSpace
        'Return Result
        Dim ReturnValue As BrxDb.ObjectId = BrxDb.ObjectId.Null
        ' Missing transaction, space or an empty file name stops here with a message and a null
        ' result.
        If Not TrAct Is Nothing AndAlso Not Space Is Nothing AndAlso Not FullFileName Is Nothing AndAlso FullFileName.Length > 0 Then
            Dim ActDB As BrxDb.Database = Space.Database 'We use the database of the Space to avoid the use of Applications.documents (this keeps it compatible to ObjectARX)
            Try
                ' Forward slashes are normalised, so "C:/Lib/Pump.dwg" becomes "C:\Lib\Pump.dwg"
                ' and the block name "Pump".
                Dim BlockPath As String = FullFileName.Replace("/", "\")

                Dim BlRecName As String = BlockPath.Substring(BlockPath.LastIndexOf("\"c) + 1)
                If BlRecName.ToUpper.EndsWith(".DWG") Then
                    BlRecName = BlRecName.Substring(0, BlRecName.Length - 4)
                End If

                Dim ActDBBlockTable As BrxDb.BlockTable = TrAct.GetObject(ActDB.BlockTableId, BrxDb.OpenMode.ForRead, False)
                Dim ActDBBlockTableRecordID As BrxDb.ObjectId = BlockRecTableID(TrAct, ActDB, BlRecName, False)

                If ActDBBlockTableRecordID.IsValid = False Then
                    If My.Computer.FileSystem.FileExists(BlockPath) = True Then
                        Dim tempdwg As New BrxDb.Database(False, True)
                        Try
                            tempdwg.ReadDwgFile(BlockPath, System.IO.FileShare.None, True, "")
                            ' As in the first overload, the whole file becomes one block
                            ' definition named after the file.
                            ActDBBlockTableRecordID = ActDB.Insert(BlRecName, tempdwg, False)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & BlockPath & "')", ex, 160)
                        End Try
                        If tempdwg IsNot Nothing Then
                            tempdwg.CloseInput(True)
                            tempdwg.Dispose()
                            tempdwg = Nothing
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("File does not exist ('" & BlockPath & "')", , CriticalErrMsgType)
                    End If
                End If

                'Insert the Block in the drawing
                If ActDBBlockTableRecordID.IsValid = True AndAlso ActDBBlockTableRecordID.IsErased = False Then
                    Dim bRef As New BrxDb.BlockReference(InsPnt, ActDBBlockTableRecordID)
                    bRef.ScaleFactors = ScaleXYZ
                    bRef.Rotation = Rotation
                    ' With no usable layer id, the reference keeps the default layer given to a
                    ' new entity.
                    If LayerObjID.IsValid = True AndAlso LayerObjID.IsErased = False Then bRef.LayerId = LayerObjID

                    Dim NewBlRefSpace As BrxDb.BlockTableRecord = Space
                    ' A space passed in opened for read is reopened for write through the caller's
                    ' transaction before appending.
                    If Not NewBlRefSpace.IsWriteEnabled Then NewBlRefSpace = TrAct.GetObject(Space.ObjectId, BrxDb.OpenMode.ForWrite)

                    ReturnValue = NewBlRefSpace.AppendEntity(bRef)
                    If IncludeAttRefs = True Then
                        Dim BlockTableRec As BrxDb.BlockTableRecord = TrAct.GetObject(ActDBBlockTableRecordID, BrxDb.OpenMode.ForRead, True)
                        For Each BlkID As BrxDb.ObjectId In BlockTableRec
                            Dim ObjInBlRec As BrxDb.Entity = TrAct.GetObject(BlkID, BrxDb.OpenMode.ForRead, True)
                            If ObjInBlRec.GetType.ToString = GetType(BrxDb.AttributeDefinition).ToString Then
                                Dim AttDef As BrxDb.AttributeDefinition = DirectCast(ObjInBlRec, BrxDb.AttributeDefinition)
                                Dim AcAttRef As BrxDb.AttributeReference = New BrxDb.AttributeReference
                                AcAttRef.SetAttributeFromBlock(AttDef, bRef.BlockTransform)
                                bRef.AttributeCollection.AppendAttribute(AcAttRef)
                                TrAct.AddNewlyCreatedDBObject(AcAttRef, True)
                            End If
                        Next
                    End If
                    TrAct.AddNewlyCreatedDBObject(bRef, True)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Unknown error inserting BlockReference", ex, 160)
                ReturnValue = BrxDb.ObjectId.Null
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Error inserting BlockReference (parameters invalid)", , 160)
        End If

        'Retunr the result
        BlockRefInsert = ReturnValue
    End Function
    ''' <summary>
    ''' Database-based insert that copies one named block definition out of a library file, instead
    ''' of turning the whole file into a block. Blockname is both the record looked for in the
    ''' target and the record copied from FileName. It has the same transaction and space rules as
    ''' the overload above.
    ''' </summary>
    Public Overloads Shared Function BlockRefInsert(ByRef TrAct As BrxDb.Transaction, ByRef Space As BrxDb.BlockTableRecord, ByVal Blockname As String, ByVal FileName As String, ByVal InsPnt As BrxGe.Point3d, ByVal LayerObjID As BrxDb.ObjectId, ByVal ScaleXYZ As BrxGe.Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True, Optional ByVal CriticalErrMsgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.All) As BrxDb.ObjectId
        'instead of the Application.documents use the database of the DrawingSpace
        'Return Result
        Dim ReturnValue As BrxDb.ObjectId = BrxDb.ObjectId.Null

        ' Here the block name, not the file name, is validated. FileName is only checked for
        ' existence when the block is missing.
        If Not TrAct Is Nothing AndAlso Not Space Is Nothing AndAlso Not Blockname Is Nothing AndAlso Blockname.Length > 0 Then
            Dim ActDB As BrxDb.Database = Space.Database 'We use the database of the Space
            Try
                'Get the Blocktable of the actual database
                Dim ActDBBlockTable As BrxDb.BlockTable = TrAct.GetObject(ActDB.BlockTableId, BrxDb.OpenMode.ForRead, False)
                Dim ActDBBlockTableRecordID As BrxDb.ObjectId = BlockRecTableID(TrAct, ActDB, Blockname, False)

                'If blockReference does not yet exist # insert the block first
                If ActDBBlockTableRecordID.IsValid = False Then
                    If My.Computer.FileSystem.FileExists(FileName) = True Then
                        'Insert the block
                        Dim tempdwg As New BrxDb.Database(False, True)
                        Try
                            tempdwg.ReadDwgFile(FileName, System.IO.FileShare.None, True, "")

                            'clone the blockreference to the Blocktable
                            Dim btIdArray As New BrxDb.ObjectIdCollection
                            ' This read-only transaction on the source database is disposed
                            ' without commit, which is enough for looking records up.
                            Using AcTransTemp As BrxDb.Transaction = tempdwg.TransactionManager.StartTransaction
                            Dim tempBlockTable As BrxDb.BlockTable = AcTransTemp.GetObject(tempdwg.BlockTableId, BrxDb.OpenMode.ForRead)

                            ' If the file has no block of that name, nothing is cloned, the id
                            ' stays invalid and no reference is created.
                            If tempBlockTable.Has(Blockname) = True Then
                                btIdArray.Add(tempBlockTable(Blockname))

                                Dim IDMap As New BrxDb.IdMapping()
                                ' Copies the block record and its dependencies into the target
                                ' block table. With DuplicateRecordCloning.Ignore, records whose
                                ' names already exist in the target are kept as they are.
                                tempdwg.WblockCloneObjects(btIdArray, ActDB.BlockTableId, IDMap, BrxDb.DuplicateRecordCloning.Ignore, False)

                                If IDMap IsNot Nothing Then
                                    IDMap.Dispose()
                                    IDMap = Nothing
                                End If
                                ' The new record is found again by name instead of reading it from
                                ' the id mapping.
                                ActDBBlockTableRecordID = BlockRecTableID(TrAct, ActDB, Blockname, False)
                            End If
                            End Using
                            tempdwg.CloseInput(True)

                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FileName & "')", ex, 160)
                        End Try
                        If tempdwg IsNot Nothing Then
                            tempdwg.CloseInput(True)
                            tempdwg.Dispose()
                            tempdwg = Nothing
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("File does not exist ('" & FileName & "')", , CriticalErrMsgType)
                    End If
                End If

                'Insert the Block in the drawing
                If ActDBBlockTableRecordID.IsValid = True AndAlso ActDBBlockTableRecordID.IsErased = False Then
                    Dim bRef As New BrxDb.BlockReference(InsPnt, ActDBBlockTableRecordID)
                    bRef.ScaleFactors = ScaleXYZ
                    bRef.Rotation = Rotation
                    ' Same layer rule as the overload above: no current-layer fallback.
                    If LayerObjID.IsValid = True AndAlso LayerObjID.IsErased = False Then bRef.LayerId = LayerObjID

                    Dim NewBlRefSpace As BrxDb.BlockTableRecord = Space
                    If Not NewBlRefSpace.IsWriteEnabled Then NewBlRefSpace = TrAct.GetObject(Space.ObjectId, BrxDb.OpenMode.ForWrite)
                    ReturnValue = NewBlRefSpace.AppendEntity(bRef)

                    If IncludeAttRefs = True Then
                        Dim BlockTableRec As BrxDb.BlockTableRecord = TrAct.GetObject(ActDBBlockTableRecordID, BrxDb.OpenMode.ForRead, True)
                        For Each BlkID As BrxDb.ObjectId In BlockTableRec
                            Dim ObjInBlRec As BrxDb.Entity = TrAct.GetObject(BlkID, BrxDb.OpenMode.ForRead, True)
                            If ObjInBlRec.GetType.ToString = GetType(BrxDb.AttributeDefinition).ToString Then
                                Dim AttDef As BrxDb.AttributeDefinition = DirectCast(ObjInBlRec, BrxDb.AttributeDefinition)
                                Dim AcAttRef As BrxDb.AttributeReference = New BrxDb.AttributeReference
                                AcAttRef.SetAttributeFromBlock(AttDef, bRef.BlockTransform)
                                bRef.AttributeCollection.AppendAttribute(AcAttRef)
                                TrAct.AddNewlyCreatedDBObject(AcAttRef, True)
                            End If
                        Next
                    End If
                    TrAct.AddNewlyCreatedDBObject(bRef, True)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Unknown error inserting BlockReference", ex, 160)
                ReturnValue = BrxDb.ObjectId.Null
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Error inserting BlockReference (parameters invalid)", , 160)
        End If

        'Return Result
        BlockRefInsert = ReturnValue
    End Function
    ''' <summary>
    ''' Explodes a block reference into its owner space and returns the new objects. Each visible
    ''' attribute becomes a DBText with the attribute's look and value, and the other exploded
    ''' entities are appended as they are. The reference itself is not erased. The work runs only
    ''' inside a caller-supplied transaction; without one, only the message is issued.
    ''' </summary>
    <Obsolete("Invalid usage of TransAction for BricsCAD")>
    Public Shared Function BlockRefExplode(ByRef TrAct As BrxDb.Transaction, ByRef AcadDocDB As BrxDb.Database, ByRef BlRef As BrxDb.BlockReference) As BrxDb.DBObjectCollection
        Dim ExpObjColl As New BrxDb.DBObjectCollection

        If Not BlRef Is Nothing Then
            Dim ActiveTrAct As BrxDb.Transaction = Nothing
            If TrAct Is Nothing Then
                'Without a transaction the returned objects cannot be used safely in BricsCAD
                If System.Diagnostics.Debugger.IsAttached Then
                    MsgBox("BricsCAD invalid TransAction usage, object return after TrAct.commit results in crashes")
                Else
                    TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", , TORTERIOMessaging.MsgTypes.All)
                End If
            Else
                ActiveTrAct = TrAct
            End If
            Try
                Dim ExplodedObjCollection As New BrxDb.DBObjectCollection
                Dim BlRefAttColl As BrxDb.AttributeCollection = Nothing

                ' The owner record, the space that holds the reference, is opened for write so the
                ' exploded pieces land in the same space.
                Dim AcBlockTblRec As BrxDb.BlockTableRecord = ActiveTrAct.GetObject(BlRef.OwnerId, BrxDb.OpenMode.ForWrite, True)
                ' Explode fills the collection with new objects that are not yet in the database.
                ' Each one is either appended below or disposed.
                BlRef.Explode(ExplodedObjCollection)

                'For each object except AttributeDefinitions
                If Not ExplodedObjCollection Is Nothing AndAlso ExplodedObjCollection.Count > 0 Then
                    ' Attribute replacement happens only when the reference carries attributes.
                    ' Otherwise AttributeDefinitions fall to the Else branch and are appended like
                    ' any other entity.
                    If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then BlRefAttColl = BlRef.AttributeCollection

                    For Each ent As BrxDb.DBObject In ExplodedObjCollection
                        'check for Attributes
                        If Not (BlRefAttColl Is Nothing) AndAlso ent.GetType.Equals(GetType(BrxDb.AttributeDefinition)) Then
                            'AttributeDefinition detected #
                            Dim AttDef As BrxDb.AttributeDefinition = ent
                            'Get the corresponding AttributeReference from BlockRefence
                            Dim AttRefSrc As BrxDb.AttributeReference = BlockRefGetAttRef(ActiveTrAct, BlRefAttColl, AttDef.Tag, BrxDb.OpenMode.ForRead)
                            'if AttributeReferene found
                            If Not AttRefSrc Is Nothing AndAlso AttRefSrc.Invisible = False Then
                                'Put an DBText to the position where the AttReference had been (it looks like the attribute reference, it works like a plain text insert
                                Dim AcText As New BrxDb.DBText
                                'Set Layer
                                If AttRefSrc.Layer.ToString <> "0" Then
                                    ' Properties come from the attribute unless it sits on layer
                                    ' "0". Such attributes take layer and related properties from
                                    ' the block reference instead.
                                    AcText.SetPropertiesFrom(AttRefSrc)
                                Else
                                    AcText.SetPropertiesFrom(BlRef)
                                End If
                                ' Position the text and draw it.
                                AcText.HorizontalMode = AttRefSrc.HorizontalMode
                                AcText.VerticalMode = AttRefSrc.VerticalMode
                                ' For Left on the baseline only Position is used. Other
                                ' justifications, Align and Fit too, need AlignmentPoint, which is
                                ' set before Position.
                                If AcText.VerticalMode = BrxDb.TextVerticalMode.TextBase AndAlso AcText.HorizontalMode = BrxDb.TextHorizontalMode.TextLeft Then
                                    AcText.Position = AttRefSrc.Position
                                Else
                                    AcText.AlignmentPoint = AttRefSrc.AlignmentPoint
                                    AcText.Position = AttRefSrc.Position
                                End If
                                ' Height, rotation, obliquing and mirroring are copied from the
                                ' attribute reference, which already carries the reference's
                                ' transform, so the text lands where the attribute was shown.
                                AcText.Height = AttRefSrc.Height
                                AcText.LineWeight = AttRefSrc.LineWeight
                                AcText.Normal = AttRefSrc.Normal
                                AcText.Oblique = AttRefSrc.Oblique
                                AcText.Rotation = AttRefSrc.Rotation
                                AcText.TextString = AttRefSrc.TextString
                                AcadVersionSpecific.setTextStyle(AttRefSrc, AcText)
                                AcText.WidthFactor = AttRefSrc.WidthFactor
                                AcText.IsMirroredInX = AttRefSrc.IsMirroredInX
                                AcText.IsMirroredInY = AttRefSrc.IsMirroredInY
                                AcBlockTblRec.AppendEntity(AcText)
                                ActiveTrAct.AddNewlyCreatedDBObject(AcText, True)
                                ' Only the created texts, not the attribute definitions, go into
                                ' the returned collection.
                                ExpObjColl.Add(AcText)
                            End If
                            ' The exploded definition was never added to the database, so it is
                            ' disposed here instead of being left unowned.
                            AttDef.Dispose()
                        Else
                            ' Entities on layer "0" take their properties from the block
                            ' reference. Color index 0 is ByBlock, so those take the reference's
                            ' color too; others keep their own color after taking the layer and
                            ' other properties.
                            If DirectCast(ent, BrxDb.Entity).Layer = "0" Then
                                If DirectCast(ent, BrxDb.Entity).ColorIndex = 0 Then
                                    DirectCast(ent, BrxDb.Entity).SetPropertiesFrom(BlRef)
                                Else
                                    Dim BlRefEntColor As BrxColors.Color = DirectCast(ent, BrxDb.Entity).Color
                                    'Set Layer 
                                    DirectCast(ent, BrxDb.Entity).SetPropertiesFrom(BlRef)
                                    DirectCast(ent, BrxDb.Entity).Color = BlRefEntColor
                                End If
                            End If
                            ' Every non-attribute piece is appended to the owner space, registered
                            ' with the transaction and returned to the caller.
                            AcBlockTblRec.AppendEntity(ent)
                            ActiveTrAct.AddNewlyCreatedDBObject(ent, True)
                            ExpObjColl.Add(ent)
                        End If
                    Next
                End If
            Catch ex As Exception
            End Try
            If TrAct Is Nothing AndAlso Not ActiveTrAct Is Nothing Then
                ActiveTrAct.Commit()
                ActiveTrAct.Dispose()
                ActiveTrAct = Nothing
            End If
        End If

        'Return Result
        BlockRefExplode = ExpObjColl
    End Function
#End Region 'AcadCore IBlockReference
End Class
