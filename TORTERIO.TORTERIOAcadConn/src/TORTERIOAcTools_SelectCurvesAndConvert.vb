' Lets the user pick curves or other entities in a BricsCAD drawing and returns their ObjectIds.
' It also turns selection sets or id collections into opened objects, clears one application's
' extended data, finds block definitions by name and inserts block references from a drawing file.
' The selection functions build a DXF-name and layer filter, pass it to
' getSelectionSet_ByObjectType, then screen the ids in a transaction, either the caller's or one
' they start and dispose of without committing. Empty results come back as Nothing or
' ObjectId.Null, not as empty collections. BlockRefInsertNewName uses BlockRecTableID to find an
' existing definition before importing one, and commits only a transaction it started itself.
Imports System.Runtime.InteropServices
Imports BrxApp = Bricscad.ApplicationServices
Imports BricscadGeoms = Bricscad.Geometry

Imports Tg = Teigha
Imports TgCm = Teigha.Colors   'Farben Parameter

Imports TgDb = Teigha.DatabaseServices
Imports TgGeom = Teigha.Geometry
Imports TgRtm = Teigha.Runtime
Imports TgEd = Bricscad.EditorInput

Partial Public Class TORTERIOAcTools

    ''' <summary>
    ''' Prompts again and again until the user picks a curve (a closed one when CheckClosed is set)
    ''' or ends the prompt; picking another entity type or an open curve shows a message and prompts
    ''' again. Returns the curve's id, or ObjectId.Null when the prompt ends with Enter, cancel, any
    ''' status other than OK, or an invalid id. The curve is only read, and nothing is changed or
    ''' committed.
    ''' </summary>
    Public Shared Function selectSingleCurve_asID(ByRef TrAct As TgDb.Transaction, ByRef AcadDoc As BrxApp.Document, ByVal MsgText As String, ByVal CheckClosed As Boolean) As TgDb.ObjectId
        selectSingleCurve_asID = TgDb.ObjectId.Null
        Dim myTrans As TgDb.Transaction = Nothing
        Dim bSelected As Boolean = False
        Dim AcadStatus As TgEd.PromptStatus

        'AutoCAD Doc loopen, bis Objekt mit notwendigen Eigenschaften selektiert worden ist 
        If TrAct Is Nothing Then
            ' Without a caller's transaction, one is started here only to open the pick for
            ' reading; it is disposed at the end without commit.
            myTrans = AcadDoc.Database.TransactionManager.StartTransaction()
        Else
            myTrans = TrAct
        End If

        With AcadDoc

            ' The loop ends only through bSelected; a wrong pick leaves it False, so the prompt
            ' repeats.
            While Not bSelected
                TORTERIOAcConn.AcSetFocus()
                Dim SelOpts As New TgEd.PromptEntityOptions(vbCrLf & MsgText)
                SelOpts.AllowObjectOnLockedLayer = True
                ' With AllowNone, pressing Enter returns PromptStatus.None, which takes the final
                ' Else below and ends the loop with ObjectId.Null.
                SelOpts.AllowNone = True

                Dim result As TgEd.PromptEntityResult = .Editor.GetEntity(SelOpts)
                AcadStatus = result.Status

                If AcadStatus = TgEd.PromptStatus.OK Then
                    If result.ObjectId.IsValid Then

                        ' TryCast gives Nothing for entities that are not curves, so they reach
                        ' the wrong-type branch instead of throwing.
                        Dim SelCurve As TgDb.Curve = TryCast(myTrans.GetObject(result.ObjectId, TgDb.OpenMode.ForRead), TgDb.Curve)

                        If SelCurve IsNot Nothing Then
                            If CheckClosed Then
                                If SelCurve.Closed Then
                                    selectSingleCurve_asID = SelCurve.ObjectId
                                    bSelected = True
                                Else
                                    selectSingleCurve_asID = TgDb.ObjectId.Null
                                    TORTERIOAcConn.AcSendMessage(vbCr & "gewähltes Element ist nicht geschlossen", True, False, True)
                                End If
                            Else
                                selectSingleCurve_asID = SelCurve.ObjectId
                                bSelected = True
                            End If
                        Else
                            TORTERIOAcConn.AcSendMessage(vbCr & "Falscher Elementtyp ausgewählt", True, False, True)
                            selectSingleCurve_asID = TgDb.ObjectId.Null
                        End If

                    Else
                        ' An OK status with an invalid id still ends the loop, returning Null
                        ' instead of prompting again.
                        selectSingleCurve_asID = TgDb.ObjectId.Null
                        bSelected = True
                    End If

                Else
                    selectSingleCurve_asID = TgDb.ObjectId.Null
                    bSelected = True
                End If

            End While

            ' Only a transaction started here is disposed; a caller's transaction stays open with
            ' its state untouched.
            If TrAct Is Nothing AndAlso Not myTrans Is Nothing Then
                myTrans.Dispose()
                myTrans = Nothing
            End If
        End With

    End Function

    ''' <summary>
    ''' Selects several curves through a DXF-name filter and keeps those that open as Curve (closed
    ''' ones only when CheckClosed) plus regions. Returns their ids, or Nothing when none remain.
    ''' Objects are opened with the given OpenMode in the caller's transaction when one is passed,
    ''' so with ForWrite they stay open for write there; a transaction started here is disposed at
    ''' the end.
    ''' </summary>
    Public Shared Function selectMultipleCurves(ByRef TrAct As TgDb.Transaction, ByRef AcadDoc As BrxApp.Document, ByVal MsgText As String, _
                                                ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean, ByVal OpenMode As TgDb.OpenMode, ByVal CheckClosed As Boolean,
                                                Optional ByVal includeSplines As Boolean = False, Optional ByVal SelectManual As Boolean = True, Optional ByVal includeRegions As Boolean = False) As TgDb.ObjectIdCollection
        selectMultipleCurves = New TgDb.ObjectIdCollection
        Dim myTrans As TgDb.Transaction = Nothing

        If TrAct Is Nothing Then
            myTrans = AcadDoc.Database.TransactionManager.StartTransaction()
        Else
            myTrans = TrAct
        End If

        'AutoCAD Doc loopen, bis Objekt mit notwendigen Eigenschaften selektiert worden ist 
        Dim TheLayers As String = LayerNames.Trim
        ' An empty or blank layer list becomes the wildcard, so for example "  " selects on every
        ' layer.
        If TheLayers.Length = 0 Then TheLayers = "*"

        ' The base filter holds polylines, lines, arcs and circles; splines and regions are added
        ' only on request, e.g. includeSplines gives "...,CIRCLE,SPLINE".
        Dim TheElements As String = "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE"
        If includeSplines Then TheElements &= ",SPLINE"
        If includeRegions Then TheElements &= ",REGION"
        Dim SelSet As TgEd.SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, TheElements, TheLayers, ModelSpaceOnly, SelectManual, vbCr & MsgText)

        If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            For Each SelCurveObjID In SelSet.GetObjectIds
                ' Erased and invalid ids are skipped before opening, so GetObject is never asked
                ' for them.
                If SelCurveObjID.IsValid AndAlso SelCurveObjID.IsErased = False Then
                    Dim SelCurve As TgDb.Curve = TryCast(myTrans.GetObject(SelCurveObjID, OpenMode), TgDb.Curve)
                    If SelCurve IsNot Nothing Then
                        If CheckClosed Then
                            If SelCurve.Closed Then
                                selectMultipleCurves.Add(SelCurveObjID)
                            End If
                        Else
                            selectMultipleCurves.Add(SelCurveObjID)
                        End If
                    ElseIf SelCurveObjID.ObjectClass.DxfName = "REGION" Then
                        ' A region, which only includeRegions lets through, is no curve; it
                        ' is always closed.
                        selectMultipleCurves.Add(SelCurveObjID)
                    End If
                End If
            Next
        Else
        End If

        ' Disposing without commit is enough here, because the selection only reads; objects
        ' opened for write in a caller's transaction stay that caller's concern.
        If TrAct Is Nothing AndAlso Not myTrans Is Nothing Then
            myTrans.Dispose()
            myTrans = Nothing
        End If

        'if no object added, return null
        If selectMultipleCurves IsNot Nothing AndAlso selectMultipleCurves.Count = 0 Then selectMultipleCurves = Nothing

    End Function
    ''' <summary>
    ''' This overload always works in its own transaction and can add AECC_ALIGNMENT objects to the
    ''' filter. Objects are opened, for reading only, when CheckClosed is set; otherwise every
    ''' valid, unerased id in the selection is returned unopened. An empty result comes back as
    ''' Nothing.
    ''' </summary>
    Public Shared Function selectMultipleCurves(ByRef AcadDoc As BrxApp.Document, ByVal MsgText As String, _
                                                ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean, ByVal CheckClosed As Boolean,
                                                Optional ByVal includeSplines As Boolean = False, Optional ByVal SelectManual As Boolean = True, Optional ByVal includeRegions As Boolean = False, Optional ByVal IncludeC3DAlignment As Boolean = False) As TgDb.ObjectIdCollection
        selectMultipleCurves = New TgDb.ObjectIdCollection
        ' Started unconditionally and never committed; it only serves the reads for the closed
        ' check.
        Dim myTrans As TgDb.Transaction = AcadDoc.Database.TransactionManager.StartTransaction()


        'AutoCAD Doc loopen, bis Objekt mit notwendigen Eigenschaften selektiert worden ist 
        Dim TheLayers As String = LayerNames.Trim
        If TheLayers.Length = 0 Then TheLayers = "*"

        Dim TheElements As String = "POLYLINE,LWPOLYLINE,3DPOLYLINE,LINE,ARC,CIRCLE"
        If includeSplines Then TheElements &= ",SPLINE"
        If includeRegions Then TheElements &= ",REGION"
        If IncludeC3DAlignment Then TheElements &= ",AECC_ALIGNMENT"
        ' SelectManual and the prompt text are passed on unchanged; getSelectionSet_ByObjectType
        ' decides how the set is gathered.
        Dim SelSet As TgEd.SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, TheElements, TheLayers, ModelSpaceOnly, SelectManual, vbCr & MsgText)

        If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            For Each SelCurveObjID In SelSet.GetObjectIds
                If SelCurveObjID.IsValid AndAlso SelCurveObjID.IsErased = False Then
                    If CheckClosed Then
                        Dim SelCurve As TgDb.Curve = TryCast(myTrans.GetObject(SelCurveObjID, TgDb.OpenMode.ForRead), TgDb.Curve)
                        ' For example, a closed circle and a region are kept, while an open line
                        ' is dropped.
                        If (SelCurve IsNot Nothing AndAlso SelCurve.Closed) OrElse SelCurveObjID.ObjectClass.DxfName = "REGION" Then
                            selectMultipleCurves.Add(SelCurveObjID)
                        End If
                    Else
                        ' Without CheckClosed, ids are added unopened, so every type in the
                        ' filter list passes. With it, only ids that cast to Curve and are
                        ' closed remain, and regions, which are always closed.
                        selectMultipleCurves.Add(SelCurveObjID)
                    End If
                End If
            Next
        End If

        ' Disposed without commit, since nothing was modified.
        If myTrans IsNot Nothing Then
            myTrans.Dispose()
            myTrans = Nothing
        End If

        'if no object added, return null
        If selectMultipleCurves IsNot Nothing AndAlso selectMultipleCurves.Count = 0 Then selectMultipleCurves = Nothing

    End Function
    ''' <summary>
    ''' Selects any entities whose DXF names appear in ObjectDxfNames (passed as given, e.g.
    ''' "TEXT,MTEXT") on the given layers, always with SelectManual True. Returns the valid,
    ''' unerased ids, or Nothing when none are found. No object is opened; the transaction started
    ''' here is only disposed.
    ''' </summary>
    Public Shared Function selectMultipleObjectsByDXFName(ByRef AcadDoc As BrxApp.Document, ByVal MsgText As String, _
                                                          ByVal ObjectDxfNames As String,
                                                          ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean) As TgDb.ObjectIdCollection
        selectMultipleObjectsByDXFName = New TgDb.ObjectIdCollection
        Dim myTrans As TgDb.Transaction = AcadDoc.Database.TransactionManager.StartTransaction()


        'AutoCAD Doc loopen, bis Objekt mit notwendigen Eigenschaften selektiert worden ist 
        Dim TheLayers As String = LayerNames.Trim
        ' Same blank-to-wildcard rule as the curve selections.
        If TheLayers.Length = 0 Then TheLayers = "*"


        Dim SelSet As TgEd.SelectionSet = Nothing
        SelSet = getSelectionSet_ByObjectType(AcadDoc.Editor, ObjectDxfNames, TheLayers, ModelSpaceOnly, True, vbCr & MsgText)

        If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            For Each SelCurveObjID In SelSet.GetObjectIds
                If SelCurveObjID.IsValid AndAlso SelCurveObjID.IsErased = False Then
                    selectMultipleObjectsByDXFName.Add(SelCurveObjID)
                End If
            Next
        End If

        If myTrans IsNot Nothing Then
            myTrans.Dispose()
            myTrans = Nothing
        End If

        'if no object added, return null
        If selectMultipleObjectsByDXFName IsNot Nothing AndAlso selectMultipleObjectsByDXFName.Count = 0 Then selectMultipleObjectsByDXFName = Nothing

    End Function
#Region "ead Daten löschen, damit Referenz aufbrechen"

#End Region


#Region "BricsCAD Teigha Tools"

    ''' <summary>
    ''' Clears the extended data registered under EEDAppName from each entity in DbObjs through the
    ''' COM SetXData call. It writes a list holding only the 1001 application-name group, which
    ''' leaves that application with no data. Returns True only when the whole loop finishes. A
    ''' failing item stops the loop, logs the error and returns False, and items before it stay
    ''' changed. An empty or Nothing collection returns False without doing anything.
    ''' </summary>
    Public Shared Function removeEEDs(ByRef DbObjs As TgDb.DBObjectCollection, ByRef EEDAppName As String) As Boolean
        removeEEDs = False
        If DbObjs IsNot Nothing AndAlso DbObjs.Count > 0 Then
            Try
                ' One-element arrays: the group code and its value make up the whole xdata list
                ' handed to SetXData.
                Dim typing(0) As Short
                Dim datas(0) As Object
                typing(0) = 1001   '0=EEDAppName, 1= Start of list, 2 = END of list, 1070 = short vlaue
                datas(0) = EEDAppName
                ' The For Each casts each item to Entity, and its COM object must be an
                ' AcadEntity, or DirectCast throws into the Catch.
                For Each dbObj As TgDb.Entity In DbObjs
                    DirectCast(dbObj.AcadObject, BricscadDb.AcadEntity).SetXData(typing, datas)
                Next
                removeEEDs = True
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Entfernen der Applikationsdaten von Element ('" & EEDAppName & "')", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                removeEEDs = False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Single-object form of the same clearing. Returns True once SetXData succeeds, and False for
    ''' Nothing or when the cast or the call fails, which is logged.
    ''' </summary>
    Public Shared Function removeEEDs(ByRef DbObj As TgDb.DBObject, ByRef EEDAppName As String) As Boolean
        removeEEDs = False
        If DbObj IsNot Nothing Then
            Try
                Dim typing(0) As Short
                Dim datas(0) As Object
                typing(0) = 1001   '0=EEDAppName, 1= Start of list, 2 = END of list, 1070 = short vlaue
                datas(0) = EEDAppName
                DirectCast(DbObj.AcadObject, BricscadDb.AcadEntity).SetXData(typing, datas)
                removeEEDs = True
            Catch ex As System.Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Entfernen der Applikationsdaten von Element ('" & EEDAppName & "')", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                removeEEDs = False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the selection's ids as a new ObjectIdCollection, or Nothing when the set is Nothing
    ''' or empty. On Error Resume Next turns any error while reading the ids into a Nothing result
    ''' instead of an exception.
    ''' </summary>
    Public Shared Function SelectionSet_to_ObjectIDCollection(ByRef SelSet As TgEd.SelectionSet) As TgDb.ObjectIdCollection
        On Error Resume Next
        Dim myID As TgDb.ObjectIdCollection = Nothing

        If SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            myID = New TgDb.ObjectIdCollection(SelSet.GetObjectIds)
        End If

        SelectionSet_to_ObjectIDCollection = myID

        ' Turns the error handler off again; the function result is already set.
        On Error GoTo 0

    End Function
    ''' <summary>
    ''' Opens each selected object in the caller's transaction with the given mode and returns them
    ''' as a DBObjectCollection. Nothing is returned when the transaction or the set is missing, or
    ''' the set is empty. Objects that throw on opening are skipped silently, so the result can be
    ''' an empty collection rather than Nothing. The objects belong to TrAct and can be used only
    ''' while it is open.
    ''' </summary>
    Public Shared Function SelectionSet_to_DBObjectCollection(ByRef SelSet As TgEd.SelectionSet, ByRef TrAct As TgDb.Transaction, ByVal OpenMode As TgDb.OpenMode) As TgDb.DBObjectCollection
        SelectionSet_to_DBObjectCollection = Nothing
        If TrAct IsNot Nothing AndAlso SelSet IsNot Nothing AndAlso SelSet.GetObjectIds.Length > 0 Then
            SelectionSet_to_DBObjectCollection = New TgDb.DBObjectCollection
            For Each SelItem As TgEd.SelectedObject In SelSet
                Try
                    Dim DbObj As TgDb.DBObject = TrAct.GetObject(SelItem.ObjectId, OpenMode)
                    SelectionSet_to_DBObjectCollection.Add(DbObj)
                Catch ex As System.Exception
                End Try
            Next
        End If

    End Function


    ''' <summary>
    ''' Same as SelectionSet_to_DBObjectCollection but for an ObjectIdCollection: each id is opened
    ''' in TrAct with OpenMode, and ids that throw on opening are left out.
    ''' </summary>
    Public Shared Function DBObjectIDCollection_to_DBObjectCollection(ByRef ObjIDCollection As TgDb.ObjectIdCollection, ByRef TrAct As TgDb.Transaction, ByVal OpenMode As TgDb.OpenMode) As TgDb.DBObjectCollection
        DBObjectIDCollection_to_DBObjectCollection = Nothing
        If TrAct IsNot Nothing AndAlso ObjIDCollection IsNot Nothing AndAlso ObjIDCollection.Count > 0 Then
            DBObjectIDCollection_to_DBObjectCollection = New TgDb.DBObjectCollection
            For Each DBID As TgDb.ObjectId In ObjIDCollection
                Try
                    Dim DbObj As TgDb.DBObject = TrAct.GetObject(DBID, OpenMode)
                    DBObjectIDCollection_to_DBObjectCollection.Add(DbObj)
                Catch ex As System.Exception

                End Try
            Next
        End If
    End Function

    ''' <summary>
    ''' Finds the block definition id for BlockName, returning ObjectId.Null when none matches or
    ''' when reading the block table fails, which is logged. An exact table lookup comes first. When
    ''' it yields an erased or invalid id, all records are scanned for a case-insensitive name
    ''' match. With extendedSearch, a name missing from the table is also compared with the part
    ''' after a "|" in record names.
    ''' </summary>
    Public Shared Function BlockRecTableID(ByRef TrAct As TgDb.Transaction, ByRef AcadDocDB As TgDb.Database, ByRef BlockName As String, Optional ByVal extendedSearch As Boolean = False) As TgDb.ObjectId
        BlockRecTableID = TgDb.ObjectId.Null

        Try
            ' Opened for read with forceOpenOnLockedLayer; the table is only queried.
            Dim acBlkTbl As TgDb.BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, TgDb.OpenMode.ForRead, False, True)

            Dim ObjID As TgDb.ObjectId = TgDb.ObjectId.Null
            ' Check if the Block name exists.
            If acBlkTbl.Has(BlockName) Then
                ObjID = acBlkTbl(BlockName)
                ' The id from the table is checked before use. An erased one sends the search into
                ' the scan below, which compares names case-insensitively and skips erased
                ' records.
                If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                    BlockRecTableID = ObjID
                Else

                    'Block with name 'BlockName' not found, check all Blocks to find a Block witout name but with correct name (defined by LibNav)
                    For Each ObjID In acBlkTbl
                        If ObjID.IsValid AndAlso ObjID.IsErased = False Then
                            Dim Btrd As TgDb.BlockTableRecord = TrAct.GetObject(ObjID, TgDb.OpenMode.ForRead)
                            If Btrd IsNot Nothing AndAlso String.Compare(Btrd.Name, BlockName, True) = 0 Then
                                BlockRecTableID = Btrd.ObjectId
                                Exit For
                            End If
                        End If
                    Next
                End If

            ElseIf extendedSearch Then
                For Each ObjID2 As TgDb.ObjectId In acBlkTbl
                    If ObjID2.IsValid AndAlso ObjID2.IsErased = False Then
                        Dim Btrd As TgDb.BlockTableRecord = TrAct.GetObject(ObjID2, TgDb.OpenMode.ForRead)
                        ' Anonymous, proxy, external-reference and overlay records are skipped, so
                        ' only ordinary definitions can match.
                        If Not Btrd.IsAnonymous AndAlso Not Btrd.IsAProxy AndAlso Not Btrd.IsFromExternalReference AndAlso Not Btrd.IsFromOverlayReference Then
                            Dim bName As String = Btrd.Name.ToUpper
                            ' For a record named "SITE|TREE" the compared name is "TREE", so a
                            ' BlockName of "tree" matches after upper-casing. With more than one
                            ' "|", only the second segment is used.
                            If bName.Contains("|") Then
                                bName = bName.Split("|"c)(1)
                            End If
                            If bName = BlockName.ToUpper Then
                                BlockRecTableID = ObjID2
                                Exit For
                            End If
                        End If
                    End If
                Next
            End If

        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Auswertung der Blockliste, Abfrage nach gültiger Blockdefinition", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a reference to block DestBlkName at InsPnt into Space (model space when Space is
    ''' Nothing), with the given scale, rotation and layer, and returns its id. Returns
    ''' ObjectId.Null when no definition can be found or loaded. A missing definition is imported
    ''' from FullFileName, first through a side database and, if that yields nothing, through a
    ''' temporary COM insertion. Attribute references are built from the definition's attribute
    ''' definitions when IncludeAttRefs is set. The work is committed only when the function started
    ''' its own transaction.
    ''' </summary>
    Public Shared Function BlockRefInsertNewName(ByRef TrAct As TgDb.Transaction, ByRef AcadDoc As BrxApp.Document,
                                               ByRef Space As TgDb.BlockTableRecord, ByVal FullFileName As String, ByVal DestBlkName As String, ByVal InsPnt As TgGeom.Point3d,
                                               ByVal LayerObjID As TgDb.ObjectId, ByVal ScaleXYZ As TgGeom.Scale3d, ByVal Rotation As Double, Optional ByVal IncludeAttRefs As Boolean = True) As TgDb.ObjectId
        ' Nothing on an ObjectId gives its default, ObjectId.Null, which is what every failure
        ' path returns.
        BlockRefInsertNewName = Nothing
        Dim NewBlkName As String = DestBlkName
        Dim AcDocLock As BrxApp.DocumentLock = Nothing
        Dim myTrans As TgDb.Transaction = Nothing

        If TrAct Is Nothing Then
            'Check UnsavedDB
            Dim intNumActTRansBefore As Integer = AcadDoc.Database.TransactionManager.NumberOfActiveTransactions
            Dim intNumActTransAfter As Integer = AcadDoc.Database.TransactionManager.NumberOfActiveTransactions
            If Not intNumActTRansBefore = intNumActTransAfter Then
                If System.Diagnostics.Debugger.IsAttached Then
                    MsgBox("BricsCAD invalid TransAction usage, checking .NumberOfActiveTransactions always raises the counter (BlockRefInsertNewName)")
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage, checking .NumberOfActiveTransactions always raises the counter", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Else
                'Lock Document?
                If intNumActTRansBefore = 0 Then AcDocLock = AcadDoc.LockDocument
                ' The document was locked just before only if the count was zero; in either case a
                ' transaction of its own is started here.
                myTrans = AcadDoc.Database.TransactionManager.StartTransaction()
            End If
        Else
            myTrans = TrAct
        End If
        If myTrans IsNot Nothing Then
            ' Finally releases an own transaction and the document lock also when an error escapes.
            Try

            ' Opened for read with forceOpenOnLockedLayer; it is used later to look up the name
            ' after the COM fallback.
            Dim bt As TgDb.BlockTable = myTrans.GetObject(AcadDoc.Database.BlockTableId, TgDb.OpenMode.ForRead, False, True)

            ' Exact-name lookup without extended search, so a record whose name only matches after
            ' a "|" does not count as an existing definition.
            Dim myid As TgDb.ObjectId = BlockRecTableID(myTrans, AcadDoc.Database, NewBlkName, False)

            If Not myid.IsValid Then
                'if NOT in symboltable, insert first
                If My.Computer.FileSystem.FileExists(FullFileName) Then
                    ' The file is read into a separate database created without a default drawing
                    ' and without a document. Insert then copies its model space into the current
                    ' drawing as a block definition named NewBlkName.
                    Dim myDb As New TgDb.Database(False, True)
                    Try
                        myDb.ReadDwgFile(FullFileName, IO.FileShare.None, True, "")
                        myid = AcadDoc.Database.Insert(NewBlkName, myDb, False)
                    Catch ex As Exception
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "')", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                    End Try
                    ' The side database is closed and disposed whether or not the insert
                    ' succeeded; any new definition already lives in the current drawing.
                    If myDb IsNot Nothing Then
                        myDb.CloseInput(True)
                        myDb.Dispose()
                        myDb = Nothing
                    End If

                    ' Fallback when the side-database import gave no id. A reference is inserted
                    ' through COM into model space at the origin (the zeroed three-element array)
                    ' with scale 1 and rotation 0. This loads the file's definition, and the
                    ' reference is deleted again once the definition id is known.
                    If Not myid.IsValid Then
                        Dim acDocCOM As BricscadApp.IAcadDocument = Nothing
                        Dim acNewBlkRef As BricscadDb.AcadBlockReference = Nothing
                        Try
                            acDocCOM = AcadVersionSpecific.getAcadDocCOM(AcadDoc, True)
                            acNewBlkRef = acDocCOM.Database.ModelSpace.InsertBlock(New Double(2) {}, FullFileName, 1, 1, 1, 0)
                        Catch ex As Exception
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error opening BlockFile ('" & FullFileName & "') into AcadDocCOM", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End Try

                        If acNewBlkRef IsNot Nothing Then
                            If bt.Has(NewBlkName) Then myid = bt(NewBlkName)
                            ' If the name lookup gives no or an erased record (the file's
                            ' own name differs from NewBlkName), the definition is taken from
                            ' the temporary reference, found by its handle, instead.
                            If Not myid.IsValid OrElse myid.IsErased Then myid = DirectCast(getObjectByHandle(myTrans, AcadDoc.Database, acNewBlkRef.Handle, TgDb.OpenMode.ForRead), TgDb.BlockReference).BlockTableRecord
                            ' The temporary reference is removed; only its block definition stays
                            ' in the drawing.
                            acNewBlkRef.Delete()
                        End If
                    End If
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("File does not exist ('" & FullFileName & "')", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            End If

            ' An invalid or erased id here means neither the lookup nor the import produced a
            ' definition. Nothing is created, and a transaction started here is disposed without
            ' commit.
            If myid.IsValid AndAlso Not myid.IsErased Then

                Dim acBlkRef As TgDb.BlockReference = New TgDb.BlockReference(InsPnt, myid)

                ' Scale and rotation are set before attributes are built, because
                ' SetAttributeFromBlock places each attribute with the reference's BlockTransform.
                acBlkRef.ScaleFactors = ScaleXYZ
                acBlkRef.Rotation = Rotation
                ' An invalid or erased LayerObjID falls back to the drawing's current layer.
                If LayerObjID.IsValid AndAlso Not LayerObjID.IsErased Then   'layer, final value
                    acBlkRef.LayerId = LayerObjID
                Else
                    acBlkRef.LayerId = AcadDoc.Database.Clayer
                End If

                ' Space is ByRef, so the model space opened here for write is handed back to the
                ' caller.
                If Space Is Nothing Then Space = getModelSpace(myTrans, AcadDoc.Database, TgDb.OpenMode.ForWrite)


                ' The reference is appended before its attributes, so it is already in the
                ' database when attribute references are added to it.
                BlockRefInsertNewName = Space.AppendEntity(acBlkRef)

                'BrxMgd: DO NOT ADD ANY APPDICTIONARIES to AcadObjectLink of Entity, change to ObjectID of entity

                'Add Attributes to BlockReference
                If IncludeAttRefs Then
                    Dim btr As TgDb.BlockTableRecord = DirectCast(myTrans.GetObject(myid, TgDb.OpenMode.ForRead, True, True), TgDb.BlockTableRecord)
                    For Each objID As TgDb.ObjectId In btr
                        ' Comparing type names accepts only objects whose type is exactly
                        ' AttributeDefinition; all other entities of the block are passed over.
                        Dim acEnt As TgDb.Entity = DirectCast(myTrans.GetObject(objID, TgDb.OpenMode.ForRead, True, True), TgDb.Entity)
                        'Find all AttributsDefinitions
                        If acEnt.GetType.ToString = GetType(TgDb.AttributeDefinition).ToString Then
                            Dim acAtt As TgDb.AttributeDefinition = DirectCast(acEnt, TgDb.AttributeDefinition)
                            Dim acSvAtt As New TgDb.AttributeReference()
                            'Settings from Definition
                            acSvAtt.SetAttributeFromBlock(acAtt, acBlkRef.BlockTransform) 'From BLOCKREF

                            ' Each attribute is appended to the reference first and then
                            ' registered with the transaction, in that order.
                            acBlkRef.AttributeCollection.AppendAttribute(acSvAtt)
                            myTrans.AddNewlyCreatedDBObject(acSvAtt, True)

                        End If
                    Next

                End If
                ' The reference is registered after its attributes; a caller's transaction is left
                ' for the caller to commit.
                myTrans.AddNewlyCreatedDBObject(acBlkRef, True)
                If TrAct Is Nothing Then myTrans.Commit()

            End If
            Finally
            ' Only a transaction started here is disposed; if it was not committed its changes are
            ' rolled back, and a caller's transaction stays open.
            If TrAct Is Nothing AndAlso Not myTrans Is Nothing Then
                myTrans.Dispose()
                myTrans = Nothing
            End If

            If AcDocLock IsNot Nothing Then
                AcDocLock.Dispose()
                AcDocLock = Nothing
            End If
            End Try

        Else
            ' Reached when the two transaction-count reads above differed.
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not initiate TransAction", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)

        End If
    End Function

#End Region

End Class
