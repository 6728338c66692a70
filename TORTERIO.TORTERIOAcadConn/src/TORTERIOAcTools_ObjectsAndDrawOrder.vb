' Provides shared helpers for a BricsCAD drawing database: measuring block reference extents,
' resolving handles and object IDs to opened objects, changing draw order and highlighting, and
' looking up model space, block definitions and block references. Almost every helper works inside
' a transaction that the caller supplies and owns, so any opened object it returns is only usable
' while that transaction stays open. The draw-order part keeps shared state: two queues of IDs and
' a remembered document. One setObjectDrawOrder overload fills these queues and applies them when
' the editor goes idle or when DoNow is passed. Failures are mostly caught and reported as
' Nothing, a Null ID, False or a logged message rather than thrown.
#Region "Imports"
Imports TORTERIO.TORTERIOTools
#End Region

Partial Public Class TORTERIOAcTools
#Region "DocumentReferences for DrawOrder"

#End Region

#Region "Geometry functions"
  ''' <summary>
  ''' Gets the real Extends of a Block
  ''' </summary>
  ''' <param name="TrAct">Current Transaction</param>
  ''' <param name="BlRef">BlockReference Object to calculate the extents</param>
  ''' <param name="doAttRefAlignmentWorkaround">Workaround by Zero Matrix and then calc the extents afterwards and transform the real extents</param>
  ''' <param name="RetPntMin">Minmum Extent</param>
  ''' <param name="RetPntMax">Maximum Extent</param>
  ''' <param name="isErrorCritical">Optional: False = Error gering | True = Error kritisch, default is True</param>
  ''' <returns>true if function is successfull, else with error</returns>
  Public Shared Function getBlockRefExtents(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                            ByRef BlRef As Teigha.DatabaseServices.BlockReference, _
                                            ByVal doAttRefAlignmentWorkaround As Boolean, _
                                            ByRef RetPntMin As Teigha.Geometry.Point3d, ByRef RetPntMax As Teigha.Geometry.Point3d, _
                                            Optional ByVal isErrorCritical As Boolean = True) As Boolean
    Dim retBool As Boolean = False

    Try
      ' The workaround is used only when the reference has attributes, is new or modified, and is
      ' open for write. That is the only case where attribute geometry is measured by hand. In
      ' every other case the extents come straight from getObjectExtents.
      If doAttRefAlignmentWorkaround AndAlso Not IsNothing(BlRef.AttributeCollection) AndAlso BlRef.AttributeCollection.Count > 0 Then
        ' TransformBy changes the entity, so the reference must be open for write. The reference
        ' is moved temporarily and then moved back.
        If (BlRef.IsNewObject OrElse BlRef.IsModified) AndAlso BlRef.IsWriteEnabled Then
          Dim TM As Teigha.Geometry.Matrix3d = BlRef.BlockTransform

          Try
            ' Applying the inverse of BlockTransform brings the reference into block definition
            ' coordinates, so the attribute borders measured below line up with the definition
            ' extents from BlockDefExtents2.
            BlRef.TransformBy(TM.Inverse)

            Dim DefakteRefExt As Teigha.DatabaseServices.Extents3d = BlockDefExtents2(TrAct, BlRef.BlockTableRecord, False, isErrorCritical)

            For Each AttRef_ID As Teigha.DatabaseServices.ObjectId In BlRef.AttributeCollection
              ' Attributes are opened through the database's top transaction rather than TrAct.
              ' The flags skip erased attributes and force open ones on locked layers.
              Dim AttRef As Teigha.DatabaseServices.AttributeReference = BlRef.Database.TransactionManager.TopTransaction.GetObject(AttRef_ID, Teigha.DatabaseServices.OpenMode.ForRead, False, True)
              Dim TextO As Teigha.DatabaseServices.Curve = getStringBorder(AttRef)
              If Not IsNothing(TextO) Then
                ' Each border curve from getStringBorder is disposed once its extents have been
                ' added, so only the box accumulated in DefakteRefExt is kept.
                DefakteRefExt.AddExtents(TextO.GeometricExtents)
                TextO.Dispose()
              End If
              TextO = Nothing
            Next

            ' The local box is mapped back into drawing coordinates. For example, with TM a pure
            ' translation by (10,5,0), a local box (0,0,0)-(2,1,0) becomes (10,5,0)-(12,6,0).
            DefakteRefExt.TransformBy(TM)

            RetPntMin = DefakteRefExt.MinPoint
            RetPntMax = DefakteRefExt.MaxPoint
            retBool = True
          Catch ex As Exception
            Call TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, TORTERIOMessaging.MsgTypes.MT_Error, False, Nothing)
          End Try

          ' The restore runs even after an error in the inner block. The equality check skips it
          ' when the inverse transform was never applied, so the reference is not moved twice.
          If Not BlRef.BlockTransform.IsEqualTo(TM) Then
            BlRef.TransformBy(TM)
          End If

        Else
          retBool = getObjectExtents(BlRef, RetPntMin, RetPntMax)
        End If
      Else
        retBool = getObjectExtents(BlRef, RetPntMin, RetPntMax)
      End If
    Catch ex As Exception
      Call TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, TORTERIOMessaging.MsgTypes.MT_Error, False, Nothing)
    End Try

    ' On any logged error the result is False, and RetPntMin and RetPntMax keep whatever values
    ' they held on entry.
    Return retBool
  End Function

  ''' <summary>
  ''' Builds a temporary reference on the same definition with the same transform but with no
  ''' attributes appended, so GeometricExtents covers only the definition geometry. The temporary
  ''' object is never added to the database and is always disposed in Finally.
  ''' </summary>
  Public Shared Function getBlockRefExtentsWithoutAttReferences(ByRef BlRef As Teigha.DatabaseServices.BlockReference, _
                                                                ByRef RetPntMin As Teigha.Geometry.Point3d, ByRef RetPntMax As Teigha.Geometry.Point3d) As Boolean
    Dim retBool As Boolean = False

    Dim TempBlRef As Teigha.DatabaseServices.BlockReference = Nothing
    Try
      TempBlRef = New Teigha.DatabaseServices.BlockReference(Teigha.Geometry.Point3d.Origin, BlRef.BlockTableRecord)
      TempBlRef.BlockTransform = BlRef.BlockTransform


      Dim Ext As Teigha.DatabaseServices.Extents3d = TempBlRef.GeometricExtents
      RetPntMin = Ext.MinPoint
      RetPntMax = Ext.MaxPoint

      retBool = True
    Catch ex As Exception
      Call TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, TORTERIOMessaging.MsgTypes.MT_Error, False, Nothing)
    Finally
      If Not IsNothing(TempBlRef) Then
        TempBlRef.Dispose()
        TempBlRef = Nothing
      End If
    End Try

    Return retBool
  End Function
#End Region

#Region "Object Requests"
  ''' <summary>
  ''' Parses the handle text as hexadecimal, so "1A3" becomes 419, and then uses the Long overload.
  ''' If the parse fails, On Error Resume Next skips the assignment and the default ObjectId is
  ''' returned.
  ''' </summary>
  Public Shared Function getObjectIDByHandle(ByRef AcadDocDB As Teigha.DatabaseServices.Database, HandleStr As String) As Teigha.DatabaseServices.ObjectId
    On Error Resume Next
    Dim retObjID As Teigha.DatabaseServices.ObjectId = getObjectIDByHandle(AcadDocDB, CLng("&h" & HandleStr))
    On Error GoTo 0

    Return retObjID
  End Function

  ''' <summary>
  ''' TryGetObjectId returns False for a handle that is not in the database, and then the result
  ''' stays ObjectId.Null. Exceptions, for example from an invalid handle value, are swallowed with
  ''' the same result.
  ''' </summary>
  Public Shared Function getObjectIDByHandle(ByRef AcadDocDB As Teigha.DatabaseServices.Database, HandleLng As Long) As Teigha.DatabaseServices.ObjectId
    Dim retObjID As Teigha.DatabaseServices.ObjectId = Teigha.DatabaseServices.ObjectId.Null

    Try
      Dim tmpHandle As New Teigha.DatabaseServices.Handle(HandleLng)

      Dim tmpObjID As Teigha.DatabaseServices.ObjectId = Teigha.DatabaseServices.ObjectId.Null
      If AcadDocDB.TryGetObjectId(tmpHandle, tmpObjID) Then
        retObjID = tmpObjID
      End If
    Catch ex As Exception

    End Try

    Return retObjID
  End Function

  ''' <summary>
  ''' Uses the caller's transaction. When none is passed, a warning is raised: a message box while a
  ''' debugger is attached, otherwise a logged warning. The returned object must not be used after
  ''' that transaction commits.
  ''' </summary>
  <Obsolete("Invalid usage of TransAction for BricsCAD")> _
  Public Shared Function getObjectByHandle(ByRef ActiveTransAction As Teigha.DatabaseServices.Transaction, _
                                           ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                           HandleStr As String, OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DBObject
    Dim retObj As Teigha.DatabaseServices.DBObject = Nothing

    Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing

    Try
      If IsNothing(ActiveTransAction) Then
        If System.Diagnostics.Debugger.IsAttached Then
          MsgBox("BricsCAD invalid TransAction usage, object return after TrAct.commit results in crashes")
        Else
          Call TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing, TORTERIOMessaging.MsgTypes.MT_Warning, False, Nothing)
        End If
      Else
        TrAct = ActiveTransAction
      End If

      Dim ObjID As Teigha.DatabaseServices.ObjectId = getObjectIDByHandle(AcadDocDB, HandleStr)
      ' Invalid or erased IDs are never opened, and Nothing is returned for them.
      If ObjID.IsValid AndAlso Not ObjID.IsErased Then
        retObj = TrAct.GetObject(ObjID, OpenMode)
      End If
    Catch ex As Exception

    Finally
      If IsNothing(ActiveTransAction) AndAlso Not IsNothing(TrAct) Then
        TrAct.Dispose()
        TrAct = Nothing
      End If


    End Try

    Return retObj
  End Function

  ''' <summary>
  ''' The caller owns ActiveTransAction. Any failure, such as an unknown handle or a wrong open
  ''' mode, yields Nothing instead of an exception.
  ''' </summary>
  Public Shared Function getObjectByHandle(ByRef ActiveTransAction As Teigha.DatabaseServices.Transaction, _
                                           ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                           HandleLng As Long, OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DBObject
    Dim retObj As Teigha.DatabaseServices.DBObject = Nothing

    Try
      Dim ObjID As Teigha.DatabaseServices.ObjectId = getObjectIDByHandle(AcadDocDB, HandleLng)
      If ObjID.IsValid AndAlso Not ObjID.IsErased Then
        retObj = ActiveTransAction.GetObject(ObjID, OpenMode)
      End If
    Catch ex As Exception
      retObj = Nothing
    Finally

    End Try


    Return retObj
  End Function

  ''' <summary>
  ''' Opens with openErased and forceOpenOnLockedLayer both True. Unlike the handle lookups, this
  ''' can therefore return erased objects and objects on locked layers.
  ''' </summary>
  <Obsolete("Invalid usage of TransAction for BricsCAD")> _
  Public Shared Function getObjectByObjectID(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                             ObjectID As Teigha.DatabaseServices.ObjectId, _
                                             OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.DBObject
    Dim retObj As Teigha.DatabaseServices.DBObject = Nothing
    If ObjectID.IsValid Then
      Dim Transaction As Teigha.DatabaseServices.Transaction = Nothing

      Try
        If IsNothing(TrAct) Then
          If System.Diagnostics.Debugger.IsAttached Then
            MsgBox("BricsCAD invalid TransAction usage, object return after TrAct.commit results in crashes, (TORTERIOAcTools.getObjectByObjectID)")
          Else
            Call TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing, TORTERIOMessaging.MsgTypes.MT_Warning, False, Nothing)
          End If
        Else
          Transaction = TrAct
        End If

        retObj = Transaction.GetObject(ObjectID, OpenMode, True, True)
      Catch ex As Exception

      Finally
        If IsNothing(TrAct) AndAlso Not IsNothing(Transaction) Then
          Transaction.Dispose()
          Transaction = Nothing
        End If
      End Try
    End If


    Return retObj
  End Function

  ''' <summary>
  ''' The opened DBObject is assigned to an Entity variable. If the ID refers to a non-entity
  ''' object, the conversion fails, On Error Resume Next skips it, and Nothing is returned.
  ''' </summary>
  Public Shared Function getEntityByObjectID(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                             ObjectID As Teigha.DatabaseServices.ObjectId, _
                                             OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.Entity
    Dim retEnt As Teigha.DatabaseServices.Entity = Nothing
    On Error Resume Next
    If ObjectID.IsValid Then
      retEnt = getObjectByObjectID(TrAct, ObjectID, OpenMode)
    End If
    On Error GoTo 0

    Return retEnt
  End Function

  ''' <summary>
  ''' Returns the default ObjectId when the dictionary is Nothing, empty or lacks the key. The
  ''' Contains check keeps GetAt from being called for a missing key.
  ''' </summary>
  Public Shared Function getDBDictSubelement(DBDict As Teigha.DatabaseServices.DBDictionary, Key As String) As Teigha.DatabaseServices.ObjectId
    getDBDictSubelement = Nothing

    If Not IsNothing(DBDict) Then
      If DBDict.Count > 0 Then
        If DBDict.Contains(Key) Then
          getDBDictSubelement = DBDict.GetAt(Key)
        End If
      End If
    End If

    Exit Function
  End Function
#End Region

#Region "Object manipulation"
  ''' <summary>
  ''' Queues ObjID for moving to the bottom or the top. The first time work is pending, it remembers
  ''' AcadDoc and subscribes to EnteringQuiescentState, so the queues are flushed when the editor
  ''' goes idle. With DoNow, both queues are applied at once to the model space draw order table in
  ''' a single transaction.
  ''' </summary>
  Public Shared Function setObjectDrawOrder(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef ObjID As Teigha.DatabaseServices.ObjectId, Optional ByVal ToBottom As Boolean = True, Optional ByVal DoNow As Boolean = False, Optional ByVal LockDocument As Boolean = True) As Boolean
    ' Every failing statement is skipped, so the function always returns True and the queue
    ' cleanup below still runs after an error.
    On Error Resume Next

    Dim retBool As Boolean = True

    ' The queues are created lazily because a flush sets them to Nothing.
    If IsNothing(pDrawOrderMoveUp_EntColl) Then
      pDrawOrderMoveUp_EntColl = New Teigha.DatabaseServices.ObjectIdCollection
    End If
    If IsNothing(pDrawOrderMoveDown_EntColl) Then
      pDrawOrderMoveDown_EntColl = New Teigha.DatabaseServices.ObjectIdCollection
    End If

    If ObjID.IsValid AndAlso Not ObjID.IsErased Then
      If ToBottom Then
        pDrawOrderMoveDown_EntColl.Add(ObjID)
      Else
        pDrawOrderMoveUp_EntColl.Add(ObjID)
      End If
    End If

    ' Only the first document is remembered. Later calls while a batch is pending add their IDs to
    ' the same shared queues, and those are applied to the remembered document.
    If IsNothing(pAcadDoc) AndAlso (pDrawOrderMoveUp_EntColl.Count > 0 OrElse pDrawOrderMoveDown_EntColl.Count > 0) Then
      pAcadDoc = AcadDoc
      AddHandler pAcadDoc.Editor.EnteringQuiescentState, AddressOf DrawOrder_DoNow
    End If

    If DoNow AndAlso Not IsNothing(pAcadDoc) AndAlso (pDrawOrderMoveUp_EntColl.Count > 0 OrElse pDrawOrderMoveDown_EntColl.Count > 0) Then
      Dim DocLock As Bricscad.ApplicationServices.DocumentLock = Nothing

      If LockDocument Then
        DocLock = pAcadDoc.LockDocument
      End If

      Dim CurrentTransAction As Teigha.DatabaseServices.Transaction = pAcadDoc.Database.TransactionManager.StartTransaction
      ' The queue always targets the model-space draw order table, whatever space is active.
      Dim ModelSpaceBlockRecord As Teigha.DatabaseServices.BlockTableRecord = getModelSpace(CurrentTransAction, pAcadDoc.Database, Teigha.DatabaseServices.OpenMode.ForRead)

      If Not IsNothing(ModelSpaceBlockRecord) Then
        If ModelSpaceBlockRecord.DrawOrderTableId.IsValid Then
          ' MoveToBottom and MoveToTop require the table open for write.
          Dim DrawTableTmp As Teigha.DatabaseServices.DrawOrderTable = CurrentTransAction.GetObject(ModelSpaceBlockRecord.DrawOrderTableId, Teigha.DatabaseServices.OpenMode.ForWrite)
          If Not IsNothing(DrawTableTmp) Then
            ' The bottom queue is applied before the top queue. An ID queued both ways therefore
            ' ends on top, because MoveToTop runs last.
            If pDrawOrderMoveDown_EntColl.Count > 0 Then
              DrawTableTmp.MoveToBottom(pDrawOrderMoveDown_EntColl)
            End If


            If pDrawOrderMoveUp_EntColl.Count > 0 Then
              DrawTableTmp.MoveToTop(pDrawOrderMoveUp_EntColl)
            End If

            DrawTableTmp = Nothing
          End If
        End If
      End If

      ' The transaction is committed even when model space or its draw order table was not found.
      ' In that case nothing has changed.
      If Not IsNothing(CurrentTransAction) Then
        CurrentTransAction.Commit()
        CurrentTransAction.Dispose()
        CurrentTransAction = Nothing
      End If

      If Not IsNothing(DocLock) Then
        DocLock.Dispose()
        DocLock = Nothing
      End If

    End If

    ' With DoNow set, the queues are cleared even if nothing could be applied, and the handler
    ' of the batch is detached. The next call starts a fresh batch.
    If DoNow Then
      pDrawOrderMoveDown_EntColl.Dispose()
      pDrawOrderMoveDown_EntColl = Nothing

      pDrawOrderMoveUp_EntColl.Dispose()
      pDrawOrderMoveUp_EntColl = Nothing

      ' Detaching the handler here keeps a later idle event from flushing queues that no longer
      ' exist.
      If Not IsNothing(pAcadDoc) Then
        RemoveHandler pAcadDoc.Editor.EnteringQuiescentState, AddressOf DrawOrder_DoNow
      End If
      pAcadDoc = Nothing
    End If

    On Error GoTo 0
    Return retBool
  End Function

  ''' <summary>
  ''' Runs when the editor goes idle. It unsubscribes first so the flush cannot be triggered again
  ''' while it runs. Passing ObjectId.Null adds nothing, because a Null ID is not valid, and DoNow
  ''' True flushes with a document lock, since idle events fire outside any command.
  ''' </summary>
  Public Shared Sub DrawOrder_DoNow(sender As Object, e As EventArgs)
    If Not IsNothing(pAcadDoc) Then
      RemoveHandler pAcadDoc.Editor.EnteringQuiescentState, AddressOf DrawOrder_DoNow
      Call setObjectDrawOrder(pAcadDoc, Teigha.DatabaseServices.ObjectId.Null, False, True, True)
      pAcadDoc = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Applies draw order immediately to the draw order table of the given space block, not model
  ''' space, with no queueing. It always returns True; errors are only logged.
  ''' </summary>
  Public Shared Function setObjectDrawOrder(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                             ByRef ActiveSpaceID As Teigha.DatabaseServices.ObjectId, _
                                             ByRef ObjIDs As Teigha.DatabaseServices.ObjectIdCollection, _
                                             ToBottom As Boolean, LockDocument As Boolean) As Boolean
    Dim retBool As Boolean = True

    Dim DocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
    Dim CurTransAction As Teigha.DatabaseServices.Transaction = Nothing
    Try
      If Not IsNothing(AcadDoc) AndAlso Not IsNothing(ObjIDs) AndAlso ObjIDs.Count > 0 Then
        If LockDocument Then
          DocLock = AcadDoc.LockDocument()
        End If

        CurTransAction = AcadDoc.Database.TransactionManager.StartTransaction

        ' ActiveSpaceID must identify a BlockTableRecord. Otherwise the conversion fails and the
        ' outer Catch logs it.
        Dim ActiveSpace As Teigha.DatabaseServices.BlockTableRecord = CurTransAction.GetObject(ActiveSpaceID, Teigha.DatabaseServices.OpenMode.ForRead)
        If Not IsNothing(ActiveSpace) Then
          Dim DrawOrderTable As Teigha.DatabaseServices.DrawOrderTable = Nothing

          ' When the space has no valid draw order table ID, no change is made, but the
          ' transaction is still committed below.
          If ActiveSpace.DrawOrderTableId.IsValid Then
            DrawOrderTable = CurTransAction.GetObject(ActiveSpace.DrawOrderTableId, Teigha.DatabaseServices.OpenMode.ForWrite)
          Else
          End If

          If Not IsNothing(DrawOrderTable) Then
            ' This inner Catch lets a failing move be logged while the transaction still gets
            ' committed.
            Try
              If ToBottom Then
                DrawOrderTable.MoveToBottom(ObjIDs)
              Else
                DrawOrderTable.MoveToTop(ObjIDs)
              End If
            Catch ex As Exception
              Call TORTERIOMessaging.MessageAdd2("Error running DrawOrder", ex, TORTERIOMessaging.MsgTypes.MT_Error, False, Nothing)
            End Try

            DrawOrderTable = Nothing
          End If
        End If

        ' Setting the transaction and the lock to Nothing after a normal finish keeps Finally from
        ' disposing them a second time.
        If Not IsNothing(CurTransAction) Then
          CurTransAction.Commit()
          CurTransAction.Dispose()
          CurTransAction = Nothing
        End If
        If Not IsNothing(DocLock) Then
          DocLock.Dispose()
          DocLock = Nothing
        End If
      End If
    Catch ex As Exception
      Call TORTERIOMessaging.MessageAdd2("Unknown error running DrawOrder", ex, TORTERIOMessaging.MsgTypes.MT_Error, False, Nothing)
    Finally
      ' After an error the transaction is ended without commit and the lock is released.
      If Not IsNothing(CurTransAction) Then
        CurTransAction.Dispose()
      End If
      If Not IsNothing(DocLock) Then
        DocLock.Dispose()
      End If
    End Try

    Return retBool
  End Function

  ''' <summary>
  ''' Resolves the ID through getEntityByObjectID and delegates to the entity overload. An ID that
  ''' yields no entity leaves the result True.
  ''' </summary>
  Public Shared Function setObjectHighlight(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                             ByRef ObjID As Teigha.DatabaseServices.ObjectId, _
                                             HighLight As Boolean) As Boolean
    Dim retBool As Boolean = True

    Try
      Dim Ent As Teigha.DatabaseServices.Entity = getEntityByObjectID(TrAct, ObjID, Teigha.DatabaseServices.OpenMode.ForRead)
      If Not IsNothing(Ent) Then
        retBool = setObjectHighlight(Ent, HighLight)
      End If
    Catch ex As Exception
      retBool = False
    End Try

    Return retBool
  End Function

  Public Shared Function setObjectHighlight(ByRef Ent As Teigha.DatabaseServices.Entity, HighLight As Boolean) As Boolean
    ' The actual highlighting is delegated to AcadVersionSpecific.
    Return AcadVersionSpecific.setObjectHighlight(Ent, HighLight)
  End Function

  ''' <summary>
  ''' The result reflects only the last entity that was found, because each call overwrites retBool.
  ''' A Nothing array makes Length throw, and the function then returns False.
  ''' </summary>
  Public Shared Function setObjectHighlight(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                             ByRef ObjIDs() As Teigha.DatabaseServices.ObjectId, _
                                             HighLight As Boolean) As Boolean
    Dim retBool As Boolean = True

    Try
      If ObjIDs.Length > 0 Then
        For Each ObjID As Teigha.DatabaseServices.ObjectId In ObjIDs
          Dim Ent As Teigha.DatabaseServices.Entity = getEntityByObjectID(TrAct, ObjID, Teigha.DatabaseServices.OpenMode.ForRead)
          If Not IsNothing(Ent) Then
            retBool = setObjectHighlight(Ent, HighLight)
          End If
        Next
      End If
    Catch ex As Exception
      retBool = False
    End Try

    Return retBool
  End Function
#End Region

#Region "Database get"
  ''' <summary>
  ''' Opens its own short transaction only to read the block table. That transaction is disposed
  ''' without commit, since nothing is modified. Returns ObjectId.Null on any failure.
  ''' </summary>
  Public Shared Function getModelSpaceID(ByRef AcadDocDB As Teigha.DatabaseServices.Database) As Teigha.DatabaseServices.ObjectId
    getModelSpaceID = Teigha.DatabaseServices.ObjectId.Null

    If Not IsNothing(AcadDocDB) Then
      Dim CurTransAction As Teigha.DatabaseServices.Transaction = Nothing
      Try
        CurTransAction = AcadDocDB.TransactionManager.StartTransaction

        Dim Blocks As Teigha.DatabaseServices.BlockTable = CurTransAction.GetObject(AcadDocDB.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead, False)

        getModelSpaceID = Blocks.Item("*MODEL_SPACE")
      Catch ex As Exception
      Finally
        If Not IsNothing(CurTransAction) Then
          CurTransAction.Dispose()
          CurTransAction = Nothing
        End If
      End Try
    End If
  End Function

  ''' <summary>
  ''' Uses the caller's transaction, so the returned record is valid only while it is open. Returns
  ''' Nothing if model space cannot be opened in the requested mode.
  ''' </summary>
  Public Shared Function getModelSpace(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.BlockTableRecord
    Dim retSpace As Teigha.DatabaseServices.BlockTableRecord = Nothing

    Try
      Dim Blocks As Teigha.DatabaseServices.BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead, False)
      retSpace = TrAct.GetObject(Blocks.Item("*MODEL_SPACE"), OpenMode, False)
    Catch ex As Exception
    End Try

    Return retSpace
  End Function

  ''' <summary>
  ''' CurrentSpaceId is the model space or the paper space block that is current in the database. It
  ''' is opened in the caller's transaction, and Nothing is returned on failure.
  ''' </summary>
  Public Shared Function getActiveSpace(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                        ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                        OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.BlockTableRecord
    Dim retSpace As Teigha.DatabaseServices.BlockTableRecord = Nothing

    Try
      Dim tmpID As Teigha.DatabaseServices.ObjectId = AcadDocDB.CurrentSpaceId
      retSpace = TrAct.GetObject(tmpID, OpenMode, False)
    Catch ex As Exception
    End Try


    Return retSpace
  End Function

  ''' <summary>
  ''' With EvalDynamicMaster, a reference to an anonymous copy of a dynamic block reports the
  ''' dynamic definition's name instead of the anonymous block's name. Returns "" when the
  ''' transaction or the reference is Nothing, or on error.
  ''' </summary>
  Public Shared Function getBlockName(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                      ByRef BlRef As Teigha.DatabaseServices.BlockReference, _
                                      Optional ByVal EvalDynamicMaster As Boolean = True) As String
    Dim retName As String = ""

    If Not IsNothing(TrAct) AndAlso Not IsNothing(BlRef) Then
      Try
        Dim BlockDef As Teigha.DatabaseServices.BlockTableRecord = getBlockDef(TrAct, BlRef, Teigha.DatabaseServices.OpenMode.ForRead, EvalDynamicMaster)
        If Not IsNothing(BlockDef) Then
          retName = BlockDef.Name
        End If
      Catch ex As Exception
        retName = ""
      End Try
    End If

    Return retName
  End Function

  ''' <summary>
  ''' Chooses DynamicBlockTableRecord for dynamic references when EvalDynamicMaster is True,
  ''' otherwise BlockTableRecord, and opens it with openErased True. Returns Nothing on error.
  ''' </summary>
  Public Shared Function getBlockDef(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                     ByRef BlRef As Teigha.DatabaseServices.BlockReference, _
                                     ByRef OpenMode As Teigha.DatabaseServices.OpenMode, _
                                     Optional ByVal EvalDynamicMaster As Boolean = True) As Teigha.DatabaseServices.BlockTableRecord
    Dim retBlDef As Teigha.DatabaseServices.BlockTableRecord = Nothing

    If Not IsNothing(TrAct) AndAlso Not IsNothing(BlRef) Then
      Try
        Dim BlockTableRec As Teigha.DatabaseServices.BlockTableRecord = Nothing
        If EvalDynamicMaster AndAlso BlRef.IsDynamicBlock Then
          BlockTableRec = TrAct.GetObject(BlRef.DynamicBlockTableRecord, OpenMode, True)
        Else
          BlockTableRec = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode, True)
        End If

        If Not IsNothing(BlockTableRec) Then
          retBlDef = BlockTableRec
        End If
      Catch ex As Exception
        retBlDef = Nothing
      End Try
    End If

    Return retBlDef
  End Function

  Public Shared Function getBlockRefsByName(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                            ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                            ByVal BlName As String) As Teigha.DatabaseServices.ObjectIdCollection
    Dim retObjIDColl As New Teigha.DatabaseServices.ObjectIdCollection


    ' The name is trimmed and a trailing ".DWG" is removed in any letter case, so " Door.dwg "
    ' looks up "Door".
    Dim _BlName As String = BlName.Trim
    Try
      If _BlName.ToUpper.EndsWith(".DWG") Then
        _BlName = Left(_BlName, _BlName.Length - 4)
      End If

      Dim Blocks As Teigha.DatabaseServices.BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead, False, True)

      If Blocks.Has(_BlName) Then
        Dim CurrentBlockDef As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(Blocks.Item(_BlName), Teigha.DatabaseServices.OpenMode.ForWrite)

        ' This collects the references that point directly at the named definition. For dynamic
        ' definitions, the loop below adds references to its anonymous copies.
        retObjIDColl = CurrentBlockDef.GetBlockReferenceIds(True, True)

        If CurrentBlockDef.IsDynamicBlock Then
          ' Every anonymous definition in the block table is scanned for xdata whose
          ' "AcDbBlockRepBTag" entry points back to the dynamic definition.
          For Each BlockDefID As Teigha.DatabaseServices.ObjectId In Blocks
            Dim BlockDefWalker As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(BlockDefID, Teigha.DatabaseServices.OpenMode.ForWrite)
            If BlockDefWalker.IsAnonymous Then
              If Not IsNothing(BlockDefWalker.XData) Then
                Dim DefXDataVals() As Teigha.DatabaseServices.TypedValue = BlockDefWalker.XData.AsArray()
                ' The entry two positions after the "AcDbBlockRepBTag" tag is compared with the
                ' definition's handle written in hex. A handle of 419, for example, is compared as
                ' "1A3". The loop exits after the first tag whether or not it matched.
                For I = 0 To DefXDataVals.GetUpperBound(0)
                  If DefXDataVals(I).TypeCode = 1001 AndAlso _
                           DefXDataVals(I).Value.ToString = "AcDbBlockRepBTag" Then
                    If DefXDataVals(I + 2).TypeCode = 1005 AndAlso _
                             Hex(CurrentBlockDef.Handle.Value) = DefXDataVals(I + 2).Value.ToString Then
                      Dim BlockRefList As Teigha.DatabaseServices.ObjectIdCollection = BlockDefWalker.GetBlockReferenceIds(True, True)
                      If Not IsNothing(BlockRefList) AndAlso BlockRefList.Count > 0 Then
                        For Each BlockRefID As Teigha.DatabaseServices.ObjectId In BlockRefList
                          retObjIDColl.Add(BlockRefID)
                        Next
                      End If
                      ' The temporary ID list is disposed once its IDs have been copied into the
                      ' result.
                      BlockRefList.Dispose()
                      BlockRefList = Nothing
                    End If
                    Exit For
                  End If
                Next
              End If
            End If
          Next
        End If
      End If
    Catch ex As Exception
      ' On error, the collection built so far is returned, which may be partial or empty.
      Debug.Print("fehler bei der listenerstellung von verwendeten blockreferences aus dem blocknamen")
    End Try


    Return retObjIDColl
  End Function
#End Region

#Region "Curve to Point3dCollection"
  ''' <summary>
  ''' Opens the ID as a Curve in the caller's transaction and delegates to the Curve overload. If
  ''' the ID is invalid or not a curve, the empty collection created above is returned.
  ''' </summary>
  Public Shared Function CurveToPoints(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                       ByRef ObjID As Teigha.DatabaseServices.ObjectId, Dist As Double, _
                                       Optional OptimizeStartEnd As Boolean = False, _
                                       Optional StartAt0 As Boolean = False) As Teigha.Geometry.Point3dCollection
    Dim retPnts As New Teigha.Geometry.Point3dCollection
    Try
      Dim Curve As Teigha.DatabaseServices.Curve = TrAct.GetObject(ObjID, Teigha.DatabaseServices.OpenMode.ForRead, False, True)
      retPnts = CurveToPoints(Curve, Dist, OptimizeStartEnd, StartAt0)
    Catch ex As Exception

    End Try
    Return retPnts
  End Function
#End Region

End Class
