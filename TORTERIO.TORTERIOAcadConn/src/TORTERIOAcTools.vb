' Wraps common BricsCAD database and editor tasks in shared helpers: reading the application
' version, file name and drawing extents; finding or creating layers and text styles; copying
' layers within or between drawings; clearing or activating a layer; and prompting the user for
' numbers, points, angles and windows. Most database helpers take the caller's Transaction and
' return an ObjectId that is Null on failure. createLayer is the central lookup routine that
' setEntLayer, cleanLayer, setActiveLayer and one createLayerCopy overload reuse, and its
' createIfNotExists flag decides whether a missing layer is added. Failures are mostly absorbed by
' On Error Resume Next and reported through TORTERIOMessaging instead of being thrown. The prompt
' helpers report OK status as a Boolean and write results into ByRef arguments; those taking a
' SnapMode replace the OSMODE system variable for the duration of the prompt.
Imports Bricscad
Imports Teigha
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOTools

Partial Public Class TORTERIOAcTools


#Region "Private Module variables"

    Private Shared pDrawOrderMoveUp_EntColl As Teigha.DatabaseServices.ObjectIdCollection
    Private Shared pDrawOrderMoveDown_EntColl As Teigha.DatabaseServices.ObjectIdCollection
    Private Shared pAcadDoc As Bricscad.ApplicationServices.Document
    ''' <summary>
    ''' Characters that createLayer rejects in a layer name: backslash, slash, pipe, colon,
    ''' semicolon, double quote, apostrophe, equals sign, asterisk, question mark, less-than and
    ''' greater-than. The string is passed straight to IndexOfAny, so each character counts on its
    ''' own. Friend lets other code in the assembly apply the same set.
    ''' </summary>
    Friend Shared pDisallowedCharForNAMES As String = "\" & "/" & "|" & ":" & ";" & """" & "'" & "=" & "*" & "?" & "<" & ">"

#End Region

#Region "basic AutoCAD-Version-independent functions"

    Public Shared Function getAcadVersion() As String
        ' Reads the version property of the COM application object held by TORTERIOAcConn, so that
        ' connection must already be set up. The string is passed through unchanged.
        getAcadVersion = TORTERIOAcConn.AcadAppCOM.version
    End Function

    ''' <summary>
    ''' return full filename of CAD file from DB
    ''' </summary>
    ''' <param name="AcadDoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getAcadDocFileName(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As String
        ' Returns the document's Name as-is. For a saved drawing this is its full path; for an
        ' unsaved one it is whatever name the application assigned.
        getAcadDocFileName = AcadDoc.Name
    End Function

    ''' <summary>
    ''' get 2d/3d extents of content
    ''' </summary>
    ''' <param name="DocDB"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function getExtents(ByRef DocDB As Teigha.DatabaseServices.Database,
                                      Optional ByVal Return3D As Boolean = False) As Double()

        ' With Resume Next, a failure while reading the extents leaves the affected slots at 0.0
        ' instead of raising. Callers therefore cannot tell a failed read from a drawing whose
        ' corner lies at the origin.
        On Error Resume Next
        ' IIf supplies the upper bound, so the array has 6 elements in 3D mode (min X, Y, Z, then
        ' max X, Y, Z) and 4 in 2D mode (min X, Y, then max X, Y). For example, a drawing spanning
        ' (0,0) to (100,50) returns {0, 0, 100, 50}.
        Dim Retval(IIf(Return3D, 5, 3)) As Double
        ' Extmin and Extmax are the EXTMIN/EXTMAX header values stored in the database, not a
        ' fresh scan of the entities.
        Dim LowCorner As Geometry.Point3d = DocDB.Extmin
        Dim HiCorner As Geometry.Point3d = DocDB.Extmax

        With LowCorner
            If Return3D Then
                Retval(0) = .X
                Retval(1) = .Y
                Retval(2) = .Z
            Else
                Retval(0) = .X
                Retval(1) = .Y
            End If
        End With
        With HiCorner
            If Return3D Then
                Retval(3) = .X
                Retval(4) = .Y
                Retval(5) = .Z
            Else
                Retval(2) = .X
                Retval(3) = .Y
            End If
        End With

        getExtents = Retval
        On Error GoTo 0
    End Function

#End Region

#Region "Layer function    "

    ''' <summary>
    ''' set specific layer for given object.
    ''' Creates layer if this  doesn´t exists.
    ''' All layer props can be set 
    ''' Supported TrueColor model is RGB
    ''' </summary>
    ''' <param name="AcadDocDB"></param>
    ''' <param name="Ent"></param>
    ''' <param name="LayerName"></param>
    ''' <param name="ColorIndex"></param>
    ''' <param name="TrueColor"></param>
    ''' <param name="LineWidth"></param>
    ''' <param name="LineType"></param>
    ''' <param name="Plotable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function setEntLayer(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                       ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByRef Ent As Teigha.DatabaseServices.Entity,
                                       ByVal LayerName As String, Optional ByVal ColorIndex As Short = 7,
                                       Optional ByVal TrueColor As Integer = -1,
                                       Optional ByVal LineWidth As Double = 0, Optional ByVal LineType As String = "",
                                       Optional ByVal Plotable As Boolean = True, Optional ByVal Transparency As Short = 0) As Boolean
        ' Records the last message ID before any work starts. At the end, success is judged by
        ' whether new error messages were logged during this call, including any logged inside
        ' createLayer.
        Dim InitErrCount As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim LayerID As Teigha.DatabaseServices.ObjectId

        On Error Resume Next

        ' createIfNotExists is True here, so a missing layer is added with the given properties.
        ' An existing layer is reused untouched, and the colour, line weight and other arguments
        ' are ignored for it.
        LayerID = createLayer(TrAct, AcadDocDB, LayerName, ColorIndex, TrueColor, _
                              LineWidth, LineType, Plotable, True, Transparency)

        ' Only a live, non-erased ID is assigned; otherwise the entity keeps its current layer.
        If LayerID.IsValid AndAlso Not LayerID.IsErased Then
            Ent.LayerId = LayerID
        End If

        ' This uses Or, not OrElse, so both sides are evaluated. Either an invalid ID or a pending
        ' runtime error leads to a log entry, with Err attached.
        If Not LayerID.IsValid Or Err.Number <> 0 Then
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Set Object to Layer '" & LayerName & "' failed", Err, _
                                              TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
        End If

        ' The result is True only when MessagesErrOccured reports nothing new since InitErrCount
        ' and Err is clear.
        setEntLayer = (Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(InitErrCount)) AndAlso Err.Number = 0
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Creates e Layer if not already exists.
    ''' Returns LayerID  
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function createLayer(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                       ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal LayerName As String,
                                       Optional ByVal ColorIndex As Short = 7, Optional ByVal TrueColor As Integer = -1,
                                       Optional ByVal LineWidth As Double = 0, Optional ByVal LineType As String = "",
                                       Optional ByVal Plotable As Boolean = True, Optional ByVal [createIfNotExists] As Boolean = True,
                                       Optional ByVal Transparency As Short = 0) As Teigha.DatabaseServices.ObjectId
        ' Returns the ObjectId of the layer named LayerName, creating the layer when allowed. Null
        ' comes back for an empty or blank name, a name with a disallowed character, a failed
        ' table open, or a missing layer when createIfNotExists is False. Runtime errors are
        ' swallowed by Resume Next and only surface as a Null result.
        On Error Resume Next
        Dim LayerID As Teigha.DatabaseServices.ObjectId
        ' When the caller passes no transaction, a private one is started below and committed or
        ' discarded at the end. A transaction supplied by the caller is never committed here.
        Dim TrActLocal As Teigha.DatabaseServices.Transaction = TrAct

        If Not LayerName Is Nothing AndAlso LayerName.Trim().Length > 0 Then
            ' The character check uses the trimmed name, while the lookup and the new record use
            ' LayerName exactly as passed.
            If LayerName.Trim.IndexOfAny(pDisallowedCharForNAMES) < 0 Then
                If TrActLocal Is Nothing Then
                    TrActLocal = AcadDocDB.TransactionManager.StartTransaction
                End If
                ' Die Layertabelle öffnen
                Dim acLyrTbl As Teigha.DatabaseServices.LayerTable
                ' The table is opened for write up front because a new record may have to be added
                ' to it later in the same pass.
                acLyrTbl = TrActLocal.GetObject(AcadDocDB.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite, False)
                If Not acLyrTbl Is Nothing Then
                    ' Wenn der Layer nicht vorhanden ist, dann anlegen
                    If Not acLyrTbl.Has(LayerName) Then
                        LayerID = Teigha.DatabaseServices.ObjectId.Null
                    Else
                        ' Has can be true while the indexed ID points at an erased record. In that
                        ' case the loop below walks every record and takes the first live one
                        ' whose name matches, ignoring case.
                        Dim FoundID As Teigha.DatabaseServices.ObjectId = acLyrTbl.Item(LayerName)
                        If FoundID.IsValid AndAlso Not FoundID.IsErased Then
                            'ok, was wir wollen
                            LayerID = FoundID
                        Else
                            ' Alle Layer-Records der Tabelle durchlaufen
                            Using acLyrTblEnum As Teigha.DatabaseServices.SymbolTableEnumerator = acLyrTbl.GetEnumerator()
                                While acLyrTblEnum.MoveNext
                                    FoundID = acLyrTblEnum.Current
                                    If FoundID.IsValid AndAlso Not FoundID.IsErased Then
                                        ' Den Layer suchen
                                        Dim acLyrTblRec As Teigha.DatabaseServices.LayerTableRecord
                                        acLyrTblRec = CType(TrActLocal.GetObject(FoundID, Teigha.DatabaseServices.OpenMode.ForRead), _
                                                      Teigha.DatabaseServices.LayerTableRecord)
                                        If Not acLyrTblRec Is Nothing Then
                                            ' The ToUpper comparison makes the match
                                            ' case-insensitive, so 'Walls' finds a record named
                                            ' 'WALLS'.
                                            If acLyrTblRec.Name.ToUpper = LayerName.ToUpper Then
                                                LayerID = acLyrTblRec.ObjectId
                                                Exit While
                                            End If
                                        End If
                                    End If
                                End While
                            End Using
                        End If
                    End If
                    ' LayerID is still Null here when the name was not found or every match was
                    ' erased; only this case can lead to creating a record.
                    If Not LayerID.IsValid Then
                        If [createIfNotExists] Then
                            ' Neuen Layer erzeugen
                            Dim acLyrTblRec As New Teigha.DatabaseServices.LayerTableRecord

                            'if LayerTable record has valid name - add LayerTable record to LayerTables
                            acLyrTblRec.Name = LayerName
                            ' TrueColor is packed as 0xRRGGBB. For &H1E90FF the masks and
                            ' divisions give R = &H1E (30), G = &H90 (144) and B = &HFF (255). Any
                            ' negative value means no true colour, so ColorIndex is used instead,
                            ' and a ColorIndex of 0 or less leaves the record's default colour.
                            If Not (TrueColor < 0) Then
                                Dim R As Byte = CInt((TrueColor And &HFF0000) / &H100 / &H100)
                                Dim G As Byte = CInt((TrueColor And &HFF00&) / &H100)
                                Dim B As Byte = CInt((TrueColor And &HFF&))
                                acLyrTblRec.Color = Teigha.Colors.Color.FromRgb(R, G, B)
                            Else
                                If ColorIndex > 0 Then
                                    acLyrTblRec.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, ColorIndex)
                                End If
                            End If
                            ' CInt rounds LineWidth into a LineWeight enumeration value, which
                            ' counts in hundredths of a millimetre, so 25 means 0.25 mm. The
                            ' default 0 maps to weight 0.
                            acLyrTblRec.LineWeight = CInt(LineWidth)
                            acLyrTblRec.IsPlottable = Plotable

                            ' Den Layer in der Layer-Tabelle hinzufügen
                            LayerID = acLyrTbl.Add(acLyrTblRec)
                            ' AddNewlyCreatedDBObject must follow Add so the transaction owns the
                            ' new record: it is persisted on commit and discarded on abort.
                            TrActLocal.AddNewlyCreatedDBObject(acLyrTblRec, True)
                            acLyrTblRec.IsFrozen = False
                            ' Transparency is applied through AcadVersionSpecific, after the
                            ' record is already in the database.
                            Call AcadVersionSpecific.setLayerTransparency(acLyrTblRec, Transparency)
                        Else
                            ' kein Anlegen erwünscht, wenn nicht vorhanden
                            LayerID = Teigha.DatabaseServices.ObjectId.Null
                        End If
                    End If
                    acLyrTbl = Nothing
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of Layertable failed", Err, _
                                                      TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Invalid character(s) in layername '" & LayerName & "'", Nothing, _
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
            End If
        Else
            LayerID = Teigha.DatabaseServices.ObjectId.Null
        End If

        ' This cleanup applies only to a transaction started here. It is committed only when a
        ' valid ID was obtained, so a creation that produced no ID is rolled back when Dispose
        ' runs without a commit.
        If TrAct Is Nothing AndAlso Not TrActLocal Is Nothing Then
            If LayerID.IsValid Then
                TrActLocal.Commit()
            End If
            TrActLocal.Dispose()
            TrActLocal = Nothing
        End If

        createLayer = LayerID
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Finds LayerName in the layer table, or creates it as a property copy of the layer that
    ''' SourceLayerID points at, within the caller's transaction. A caller transaction is required;
    ''' without one, nothing is done and Null is returned after a log entry. An existing layer is
    ''' returned as found, with no properties copied and EnsureVisible not applied.
    ''' </summary>
    Public Shared Function createLayerCopy(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal LayerName As String,
                                           ByVal SourceLayerID As Teigha.DatabaseServices.ObjectId, ByVal EnsureVisible As Boolean) As Teigha.DatabaseServices.ObjectId
        Dim LayerID As Teigha.DatabaseServices.ObjectId

        On Error Resume Next

        If Not TrAct Is Nothing Then
            Dim LayerTable As Teigha.DatabaseServices.LayerTable = CType(TrAct.GetObject(AcadDocDB.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite, False), Teigha.DatabaseServices.LayerTable)
            If Not LayerTable Is Nothing Then
                If Not LayerTable.Has(LayerName) Then
                    ' Der Layer ist nicht vorhanden
                    LayerID = Teigha.DatabaseServices.ObjectId.Null
                Else
                    Dim FoundID As Teigha.DatabaseServices.ObjectId = LayerTable.Item(LayerName)
                    ' This is the same erased-record fallback as in createLayer: a
                    ' case-insensitive walk over all records picks the first live match.
                    If FoundID.IsValid AndAlso Not FoundID.IsErased Then
                        'ok, was wir wollen
                        LayerID = FoundID
                    Else
                        ' Alle Layer-Records der Tabelle durchlaufen
                        Using LayerTableEnum As Teigha.DatabaseServices.SymbolTableEnumerator = LayerTable.GetEnumerator()
                            While LayerTableEnum.MoveNext
                                FoundID = LayerTableEnum.Current
                                If FoundID.IsValid AndAlso Not FoundID.IsErased Then
                                    ' Den Layer suchen
                                    Dim LayerTableRecord As Teigha.DatabaseServices.LayerTableRecord
                                    LayerTableRecord = CType(TrAct.GetObject(FoundID, Teigha.DatabaseServices.OpenMode.ForRead), _
                                                  Teigha.DatabaseServices.LayerTableRecord)
                                    If Not LayerTableRecord Is Nothing Then
                                        If LayerTableRecord.Name.ToUpper = LayerName.ToUpper Then
                                            ' Den Index des Layers bereitstellen, wenn der Index des 
                                            ' ausgewählten Layers übereinstimmt.
                                            LayerID = LayerTableRecord.ObjectId
                                            Exit While
                                        End If
                                    End If
                                End If
                            End While
                        End Using
                    End If
                End If
                If Not LayerID.IsValid Then
                    ' Neuen Layer erzeugen
                    Dim SrcLayerTableRecord As Teigha.DatabaseServices.LayerTableRecord = CType(TrAct.GetObject(SourceLayerID, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.LayerTableRecord)
                    Dim TargetLayerTableRecord As New Teigha.DatabaseServices.LayerTableRecord
                    ' CopyFrom takes over every property of the source record, including its
                    ' frozen and off states, which is why EnsureVisible has to reset them
                    ' afterwards. The name is overwritten next so the copy does not clash with the
                    ' source.
                    TargetLayerTableRecord.CopyFrom(SrcLayerTableRecord)
                    TargetLayerTableRecord.Name = LayerName
                    If EnsureVisible Then
                        If TargetLayerTableRecord.IsFrozen Then TargetLayerTableRecord.IsFrozen = False
                        If TargetLayerTableRecord.IsOff Then TargetLayerTableRecord.IsOff = False
                    End If

                    'if LayerTable record has valid name - add LayerTable record to LayerTables
                    LayerID = LayerTable.Add(TargetLayerTableRecord)
                    ' Registers the new record with the caller's transaction; it is persisted only
                    ' when the caller commits.
                    TrAct.AddNewlyCreatedDBObject(TargetLayerTableRecord, True)
                End If
                LayerTable = Nothing
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of Layertable failed", Err, _
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
            End If
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of TransAction for creating LayerTableRecord failed", Err, _
                                              TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
        End If

        createLayerCopy = LayerID
        On Error GoTo 0
    End Function


    ''' <summary>
    ''' Overload for a source record that may live in another database; the new layer keeps the
    ''' source's name. If the target drawing lacks that name, the record is cloned across databases
    ''' with WblockCloneObjects instead of being copied with CopyFrom. Both TrAct and SourceLayerDef
    ''' must be non-null, otherwise Null is returned after a log entry.
    ''' </summary>
    Public Shared Function createLayerCopy(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByRef SourceLayerDef As Teigha.DatabaseServices.LayerTableRecord,
                                           ByVal EnsureVisible As Boolean) As Teigha.DatabaseServices.ObjectId
        Dim LayerID As Teigha.DatabaseServices.ObjectId

        On Error Resume Next

        If Not TrAct Is Nothing AndAlso Not SourceLayerDef Is Nothing Then
            Dim LayerTable As Teigha.DatabaseServices.LayerTable = CType(TrAct.GetObject(AcadDocDB.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite, False), Teigha.DatabaseServices.LayerTable)
            If Not LayerTable Is Nothing Then
                If Not LayerTable.Has(SourceLayerDef.Name) Then
                    ' Der Layer ist nicht vorhanden
                    LayerID = Teigha.DatabaseServices.ObjectId.Null
                Else
                    Dim FoundID As Teigha.DatabaseServices.ObjectId = LayerTable.Item(SourceLayerDef.Name)
                    If FoundID.IsValid AndAlso Not FoundID.IsErased Then
                        'ok, was wir wollen
                        LayerID = FoundID
                    Else
                        ' Alle Layer-Records der Tabelle durchlaufen
                        Using LayerTableEnum As Teigha.DatabaseServices.SymbolTableEnumerator = LayerTable.GetEnumerator()
                            While LayerTableEnum.MoveNext
                                FoundID = LayerTableEnum.Current
                                If FoundID.IsValid AndAlso Not FoundID.IsErased Then
                                    ' Den Layer suchen
                                    Dim LayerTableRecord As Teigha.DatabaseServices.LayerTableRecord
                                    LayerTableRecord = CType(TrAct.GetObject(FoundID, Teigha.DatabaseServices.OpenMode.ForRead), _
                                                  Teigha.DatabaseServices.LayerTableRecord)
                                    If Not LayerTableRecord Is Nothing Then
                                        If LayerTableRecord.Name.ToUpper = SourceLayerDef.Name.ToUpper Then
                                            ' Den Index des Layers bereitstellen, wenn der Index des 
                                            ' ausgewählten Layers übereinstimmt.
                                            LayerID = LayerTableRecord.ObjectId
                                            Exit While
                                        End If
                                    End If
                                End If
                            End While
                        End Using
                    End If
                End If
                If Not LayerID.IsValid Then
                    ' Neuen Layer erzeugen
                    Dim LayerCopyIDs As New Teigha.DatabaseServices.ObjectIdCollection
                    LayerCopyIDs.Add(SourceLayerDef.ObjectId)
                    Dim idMap As New Teigha.DatabaseServices.IdMapping
                    ' DuplicateRecordCloning.Ignore leaves any existing record of the same name
                    ' untouched instead of overwriting it. The IdMapping is discarded, so the
                    ' cloned layer is located afterwards by name.
                    SourceLayerDef.Database.WblockCloneObjects(LayerCopyIDs, LayerTable.ObjectId, idMap, Teigha.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                    If Not idMap Is Nothing Then
                        idMap.Dispose()
                        idMap = Nothing
                    End If
                    ' Looks the cloned layer up by name with createIfNotExists False, so a failed
                    ' clone yields Null instead of a blank new layer. The empty optional slots
                    ' keep createLayer's defaults.
                    Dim TargetLayerID As Teigha.DatabaseServices.ObjectId = createLayer(TrAct, LayerTable.Database, SourceLayerDef.Name, , , , , , False)
                    If TargetLayerID.IsValid Then
                        ' The command-line message is sent only when the cloned layer was actually
                        ' found.
                        TORTERIOAcConn.AcSendMessage("Layer '" & SourceLayerDef.Name & "' created", True, True, True)
                        ' The record is opened for write through the caller's transaction so
                        ' EnsureVisible can clear any frozen or off flags the clone carried over
                        ' from the source.
                        Dim TargetLayerTableRecord As Teigha.DatabaseServices.LayerTableRecord = CType(TrAct.GetObject(TargetLayerID, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTableRecord)
                        If EnsureVisible Then
                            If TargetLayerTableRecord.IsFrozen Then TargetLayerTableRecord.IsFrozen = False
                            If TargetLayerTableRecord.IsOff Then TargetLayerTableRecord.IsOff = False
                        End If
                        LayerID = TargetLayerID
                    End If
                End If
                LayerTable = Nothing
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of Layertable failed", Err, _
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
            End If
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Open of TransAction for creating LayerTableRecord failed", Err, _
                                              TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
        End If

        createLayerCopy = LayerID
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Erases every object that getSelectionSet returns for LayerName, after an optional Yes/No box
    ''' built from MsgText1 and MsgText2. Returns True when objects were erased or none were found.
    ''' Returns False when the user answers No, the layer ID is invalid, or an exception is caught
    ''' and logged. createLayer runs with creation enabled, so a missing layer is added with default
    ''' properties before the search.
    ''' </summary>
    Public Shared Function cleanLayer(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                      ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                      ByVal LayerName As String, ByVal MsgText1 As String,
                                      ByVal MsgText2 As String, ByVal ShowQuestion As Boolean,
                                      ByVal ModelSpaceOnly As Boolean) As Boolean

        cleanLayer = False

        Try
            Dim LayerID As Teigha.DatabaseServices.ObjectId = TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, LayerName)
            If LayerID.IsValid Then
                Dim selSet As Bricscad.EditorInput.SelectionSet = getSelectionSet(AcadDoc.Editor, LayerName, ModelSpaceOnly, False, Nothing)

                If Not selSet Is Nothing AndAlso selSet.GetObjectIds.Length > 0 Then
                    If Not ShowQuestion OrElse _
                       MsgBox(MsgText1 & vbNewLine & MsgText2, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        For Each ent As Bricscad.EditorInput.SelectedObject In selSet
                            ' Each object is opened for write through TrAct, so a transaction must
                            ' be passed whenever there is something to erase. The erasures take
                            ' effect only when the caller commits.
                            Dim ObjEnt As Teigha.DatabaseServices.DBObject = TrAct.GetObject(ent.ObjectId, Teigha.DatabaseServices.OpenMode.ForWrite)
                            ObjEnt.Erase(True)
                        Next
                        cleanLayer = True
                    End If
                Else
                    cleanLayer = True
                End If
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layerzugriff für Layerbereinigung", Nothing, _
                                                  TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Layerbereinigung", ex, _
                                              TORTERIOTools.TORTERIOMessaging.MsgTypes.Internal_Logging)
        End Try

    End Function

    ''' <summary>
    ''' Makes an existing layer current without creating it; createIfNotExists is False, so a
    ''' missing name returns False. The layer is always thawed, since a frozen layer cannot be made
    ''' current, while turning it on and unlocking it are optional. All changes are made in the
    ''' caller's transaction.
    ''' </summary>
    Public Shared Function setActiveLayer(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                          ByRef AcadDocDB As Teigha.DatabaseServices.Database,
                                          ByVal LayerName As String, ByVal SwitchToON As Boolean,
                                          ByVal SwitchToUNLOCKED As Boolean) As Boolean
        Dim Retval As Boolean = False
        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso _
           Not LayerName Is Nothing AndAlso LayerName.Length > 0 Then
            Dim LayerID As Teigha.DatabaseServices.ObjectId = createLayer(TrAct, AcadDocDB, LayerName, , , , , , False)
            If LayerID.IsValid AndAlso Not LayerID.IsErased Then
                Dim LayerRec As Teigha.DatabaseServices.LayerTableRecord = CType(TrAct.GetObject(LayerID, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.LayerTableRecord)
                ' Toggling only when frozen always yields False, which amounts to an unconditional
                ' thaw.
                If LayerRec.IsFrozen Then LayerRec.IsFrozen = Not LayerRec.IsFrozen
                If SwitchToON Then
                    If LayerRec.IsOff Then LayerRec.IsOff = False
                End If
                If SwitchToUNLOCKED Then
                    If LayerRec.IsLocked Then LayerRec.IsLocked = False
                End If
                ' Clayer is set after the record's flags are changed, so the layer is already
                ' thawed when it becomes current.
                AcadDocDB.Clayer = LayerID
                Retval = True
            End If
        End If
        setActiveLayer = Retval
    End Function
#End Region

#Region "TextStyle functions"
    ''' <summary>
    ''' Returns the ID of the text style named TextStyleName, creating it as a copy of the
    ''' 'Standard' style when absent. Null is returned when an argument is missing or blank, the
    ''' table cannot be opened, 'Standard' cannot be read, or the new name is rejected. Creation
    ''' happens in the caller's transaction and needs its commit.
    ''' </summary>
    Public Shared Function createTextStyle(ByRef TrAct As Teigha.DatabaseServices.Transaction,
        ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal TextStyleName As String) As Teigha.DatabaseServices.ObjectId
        Dim StyleID As Teigha.DatabaseServices.ObjectId

        On Error Resume Next

        If Not TrAct Is Nothing AndAlso Not AcadDocDB Is Nothing AndAlso Not TextStyleName Is Nothing AndAlso TextStyleName.Trim().Length > 0 Then
            ' Die TextStyletabelle öffnen
            Dim acTextStyleTbl As Teigha.DatabaseServices.TextStyleTable
            acTextStyleTbl = CType(TrAct.GetObject(AcadDocDB.TextStyleTableId, Teigha.DatabaseServices.OpenMode.ForWrite, False), Teigha.DatabaseServices.TextStyleTable)
            If Not acTextStyleTbl Is Nothing Then
                ' Wenn der TextStyle nicht vorhanden ist, dann anlegen
                If Not acTextStyleTbl.Has(TextStyleName) Then
                    ' Ein neuer TextStyle
                    ' Standard TextStyle als Kopiervorlage verwenden, bzw. anpassen
                    Dim SourceTextStyleTableRecord As Teigha.DatabaseServices.TextStyleTableRecord = CType(TrAct.GetObject(acTextStyleTbl.Item("Standard"), Teigha.DatabaseServices.OpenMode.ForRead, True, True), Teigha.DatabaseServices.TextStyleTableRecord)
                    ' The template above is opened with openErased and forceOpenOnLockedLayer both
                    ' True. This check therefore fails only when 'Standard' cannot be read at all,
                    ' for example when Item throws and Resume Next skips the assignment.
                    If Not SourceTextStyleTableRecord Is Nothing Then
                        Dim TextStyleTableRecord As New Teigha.DatabaseServices.TextStyleTableRecord
                        TextStyleTableRecord.CopyFrom(SourceTextStyleTableRecord)
                        TextStyleTableRecord.Name = TextStyleName
                        ' Setting Name raises for an invalid symbol name; with Resume Next that
                        ' shows up only in Err. The record is then disposed instead of added and
                        ' StyleID stays Null. Err also reflects any earlier error in this call.
                        If Err.Number = 0 Then
                            'if TextStyleTable record has valid name - add TextStyleTable record to TextStyleTables
                            StyleID = acTextStyleTbl.Add(TextStyleTableRecord)
                            TrAct.AddNewlyCreatedDBObject(TextStyleTableRecord, True)
                        Else
                            TextStyleTableRecord.Dispose()
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Failure to add TextStyle '" & TextStyleName & "'")
                        End If
                    End If
                Else
                    ' An existing style is returned as found, without comparing its settings to
                    ' Standard.
                    StyleID = acTextStyleTbl.Item(TextStyleName)
                End If
            End If
        End If

        createTextStyle = StyleID
        On Error GoTo 0
    End Function


    Public Shared Function setTextStyle(ByRef AttRefObj As Teigha.DatabaseServices.AttributeReference,
                                        ByRef TextStyleID As Teigha.DatabaseServices.ObjectId) As Boolean
        ' Forwards unchanged to the AcadVersionSpecific overload for attribute references and
        ' returns its result. The DBText and MText overloads below follow the same pattern.
        Return AcadVersionSpecific.setTextStyle(AttRefObj, TextStyleID)
    End Function

    Public Shared Function setTextStyle(ByRef TextObj As Teigha.DatabaseServices.DBText,
                                        ByRef TextStyleID As Teigha.DatabaseServices.ObjectId) As Boolean
        Return AcadVersionSpecific.setTextStyle(TextObj, TextStyleID)
    End Function

    Public Shared Function setTextStyle(ByRef MTextObj As Teigha.DatabaseServices.MText,
                                        ByRef TextStyleID As Teigha.DatabaseServices.ObjectId) As Boolean
        Return AcadVersionSpecific.setTextStyle(MTextObj, TextStyleID)
    End Function

    ''' <summary>
    ''' The getTextStyleID overloads likewise delegate per entity type to AcadVersionSpecific and
    ''' return its ID unchanged.
    ''' </summary>
    Public Shared Function getTextStyleID(ByRef AttDefObj As Teigha.DatabaseServices.AttributeDefinition) As Teigha.DatabaseServices.ObjectId
        Return AcadVersionSpecific.getTextStyleID(AttDefObj)
    End Function

    Public Shared Function getTextStyleID(ByRef AttRefObj As Teigha.DatabaseServices.AttributeReference) As Teigha.DatabaseServices.ObjectId
        Return AcadVersionSpecific.getTextStyleID(AttRefObj)
    End Function

    Public Shared Function getTextStyleID(ByRef MTextObj As Teigha.DatabaseServices.MText) As Teigha.DatabaseServices.ObjectId
        Return AcadVersionSpecific.getTextStyleID(MTextObj)
    End Function

    Public Shared Function getTextStyleID(ByRef TextObj As Teigha.DatabaseServices.DBText) As Teigha.DatabaseServices.ObjectId
        Return AcadVersionSpecific.getTextStyleID(TextObj)
    End Function
#End Region

#Region "User-Input-Functions    "

    ''' <summary>
    ''' Prompts for a number through GetDistance, so the user can type a value or pick two points
    ''' whose distance becomes the value. A PreDefinedValue of 0 or more is offered as the Enter
    ''' default, while a negative one disables the default, so a negative default can never be
    ''' offered. RetVal is written only on OK status and left unchanged otherwise, with the function
    ''' returning False.
    ''' </summary>
    Public Shared Function getDouble(ByRef AcadDocED As Bricscad.EditorInput.Editor,
                                     ByVal MsgStr As String, ByVal PreDefinedValue As Double,
                                     ByVal allowZero As Boolean,
                                     ByVal allowNegative As Boolean,
                                     ByRef RetVal As Double) As Boolean
        Dim PromptOptions As Bricscad.EditorInput.PromptDistanceOptions

        getDouble = False
        ' Chr(10) starts the prompt on a new command-line line.
        PromptOptions = New Bricscad.EditorInput.PromptDistanceOptions(Chr(10) & MsgStr)

        If PreDefinedValue >= 0 Then
            PromptOptions.DefaultValue = PreDefinedValue
            PromptOptions.UseDefaultValue = True
        Else
            PromptOptions.UseDefaultValue = False
        End If
        PromptOptions.AllowNegative = allowNegative
        PromptOptions.AllowZero = allowZero

        Dim PromptDoubleResult As Bricscad.EditorInput.PromptDoubleResult
        PromptDoubleResult = AcadDocED.GetDistance(PromptOptions)

        If Not PromptDoubleResult Is Nothing AndAlso PromptDoubleResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
            RetVal = PromptDoubleResult.Value
            getDouble = True
        End If
    End Function

    ''' <summary>
    ''' Alias for getDouble with the same arguments and result.
    ''' </summary>
    Public Shared Function getDistance(ByRef AcadDocED As Bricscad.EditorInput.Editor,
                                       ByVal MsgStr As String, ByVal PreDefinedValue As Double,
                                       ByVal allowZero As Boolean, ByVal allowNegative As Boolean,
                                       ByRef RetVal As Double) As Boolean
        getDistance = getDouble(AcadDocED, MsgStr, PreDefinedValue, allowZero, allowNegative, RetVal)
    End Function


    ''' <summary>
    ''' Single point prompt without a base point. AllowNone lets Enter end the prompt with status
    ''' None, which returns False just like Escape. Exceptions are swallowed and also return False,
    ''' and RetPoint keeps its previous value in every failure case.
    ''' </summary>
    Public Shared Function getPoint(ByRef AcadDocED As Bricscad.EditorInput.Editor,
                                    ByVal MsgStr As String, ByRef RetPoint As Geometry.Point3d) As Boolean
        Dim FktPara As Bricscad.EditorInput.PromptPointOptions

        getPoint = False
        Try
            ' A Chr(13) carriage return precedes the message text.
            FktPara = New Bricscad.EditorInput.PromptPointOptions(Chr(13) & MsgStr)
            FktPara.AllowNone = True

            Dim PromptPointResult As Bricscad.EditorInput.PromptPointResult
            PromptPointResult = AcadDocED.GetPoint(FktPara)

            If PromptPointResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
                RetPoint = PromptPointResult.Value
                getPoint = True
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Works like the plain getPoint but shows a dashed rubber-band line from DragLineToPoint to
    ''' the cursor while picking. The base point only affects the display; the returned point is
    ''' absolute, not relative to it.
    ''' </summary>
    Public Shared Function getPoint(ByRef AcadDocED As Bricscad.EditorInput.Editor,
                                    ByVal MsgStr As String, ByRef RetPoint As Geometry.Point3d,
                                    ByVal DragLineToPoint As Geometry.Point3d) As Boolean
        Dim FktPara As Bricscad.EditorInput.PromptPointOptions

        getPoint = False
        Try
            FktPara = New Bricscad.EditorInput.PromptPointOptions(Chr(13) & MsgStr)
            FktPara.AllowNone = True

            FktPara.BasePoint = DragLineToPoint
            FktPara.UseBasePoint = True
            FktPara.UseDashedLine = True
            Dim PromptPointResult As Bricscad.EditorInput.PromptPointResult
            PromptPointResult = AcadDocED.GetPoint(FktPara)

            If PromptPointResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
                RetPoint = PromptPointResult.Value
                getPoint = True
            End If
        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Sub variant that reports success in SelectOK instead of a return value. Point is both input
    ''' and output: with DragLine it serves as the base of the dashed rubber band, and on success it
    ''' is overwritten by the picked point. On failure it is left as passed.
    ''' </summary>
    Public Shared Sub getPoint(ByRef AcadDocED As Bricscad.EditorInput.Editor,
                               ByVal MsgStr As String, ByRef Point As Geometry.Point3d,
                               ByRef SelectOK As Boolean,
                               ByVal SnapMode As Integer, ByVal DragLine As Boolean)
        Dim tmpSnapMode As Integer

        On Error Resume Next

        ' The current OSMODE is saved first so the override can be undone. SnapMode -1 keeps the
        ' user's object snap setting; any other value is written to OSMODE for the duration of the
        ' prompt.
        tmpSnapMode = Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE")

        If Not SnapMode = -1 Then
            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", SnapMode)
        End If

        Dim PromptOptions As New Bricscad.EditorInput.PromptPointOptions(Chr(13) & MsgStr)
        If DragLine Then
            PromptOptions.BasePoint = Point
            PromptOptions.UseBasePoint = True
            PromptOptions.UseDashedLine = True
        End If
        PromptOptions.AllowNone = True

        Dim PromptPointResult As Bricscad.EditorInput.PromptPointResult
        PromptPointResult = AcadDocED.GetPoint(PromptOptions)

        If PromptPointResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
            Point = PromptPointResult.Value
            SelectOK = True
        Else
            SelectOK = False
        End If

        ' This restore is reached even after a failed prompt, because Resume Next carries
        ' execution past any error to this point.
        If Not SnapMode = -1 Then
            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", tmpSnapMode)
        End If

        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Prompts for an angle with a dashed line from BasePnt and returns radians, or Double.NaN when
    ''' the input is empty or cancelled. With ReturnWCSAbsolutAngle, the value getAngle reports for
    ''' the UCS X-axis direction is added, and NaN stays NaN through that addition. SnapMode -1
    ''' leaves OSMODE alone; any other value replaces it until the prompt ends.
    ''' </summary>
    Public Shared Function getRotAngle(ByRef Editor As Bricscad.EditorInput.Editor,
                                       ByVal MsgText As String, ByRef BasePnt As Geometry.Point3d,
                                       ByVal ReturnWCSAbsolutAngle As Boolean,
                                       ByVal SnapMode As Integer) As Double
        Dim Retval As Double = 0.0
        Dim PromptDAngleRes As Bricscad.EditorInput.PromptDoubleResult
        Dim OSMODE As Integer

        OSMODE = Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE")
        If Not SnapMode = -1 Then
            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", SnapMode)
        End If

        'get relative Angle
        Dim FktPara As New Bricscad.EditorInput.PromptAngleOptions(Chr(13) & Chr(10) & MsgText)
        FktPara.AllowNone = True
        FktPara.AllowZero = True
        FktPara.BasePoint = BasePnt
        ' DefaultValue is filled, but UseDefaultValue is False, so pressing Enter yields status
        ' None rather than this value.
        FktPara.DefaultValue = -1 * Editor.Document.Database.Angbase
        FktPara.UseDefaultValue = False
        FktPara.UseBasePoint = True
        FktPara.UseDashedLine = True
        PromptDAngleRes = Editor.GetAngle(FktPara)

        ' ANGBASE is added to the prompted value. For example, an input of 0.5 rad with ANGBASE
        ' 0.25 gives 0.75. An empty or cancelled input gives Double.NaN.
        Retval = If(PromptDAngleRes.Status = Bricscad.EditorInput.PromptStatus.OK, PromptDAngleRes.Value + Editor.Document.Database.Angbase, Double.NaN)

        'get absolute WCS Angle
        If ReturnWCSAbsolutAngle Then
            ' Ucsxdir is a vector; it is turned into a point so that getAngle, which takes two
            ' points, can measure the UCS X-axis direction from the WCS origin.
            Dim BASE_X_Dir_Angle As Double = getAngle(New Geometry.Point3d(0, 0, 0), _
                                            New Geometry.Point3d(Editor.Document.Database.Ucsxdir.ToArray))
            Retval = Retval + BASE_X_Dir_Angle
        End If

        ' Restores the OSMODE value saved at the start.
        If Not SnapMode = -1 Then
            Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", OSMODE)
        End If

        Return Retval
    End Function

    ''' <summary>
    ''' Asks for two window corners: the first through getPoint, the second through GetCorner, which
    ''' draws a dashed rectangle from the first corner. RetWin is replaced by a new collection on
    ''' every call. After a failure it is empty; on success it holds exactly the two corners in pick
    ''' order.
    ''' </summary>
    Public Shared Function getWindow(ByRef AcadDocED As Bricscad.EditorInput.Editor,
                                     ByVal MsgStrPnt1 As String, ByVal MsgStrPnt2 As String,
                                     ByRef RetWin As Geometry.Point3dCollection) As Boolean
        Dim PromptPointResultS As Bricscad.EditorInput.PromptPointResult
        Dim PromptCornerOptionsP1 As Bricscad.EditorInput.PromptCornerOptions
        Dim BasePointP1 As Geometry.Point3d

        getWindow = False

        Try
            RetWin = New Geometry.Point3dCollection
            ' An empty or cancelled first pick ends the function here with False and an empty
            ' RetWin.
            If getPoint(AcadDocED, MsgStrPnt1, BasePointP1) Then
                PromptCornerOptionsP1 = New Bricscad.EditorInput.PromptCornerOptions(MsgStrPnt2, BasePointP1)
                ' With AllowNone False, Enter cannot end the second prompt; only Escape can, which
                ' gives a non-OK status and returns False.
                PromptCornerOptionsP1.AllowNone = False
                PromptCornerOptionsP1.UseDashedLine = True
                PromptPointResultS = AcadDocED.GetCorner(PromptCornerOptionsP1)
                If PromptPointResultS.Status = Bricscad.EditorInput.PromptStatus.OK Then
                    ' Only coincident corners are rejected; (0,0,0) and (10,0,0) pass even though
                    ' that window has no height.
                    If BasePointP1.DistanceTo(PromptPointResultS.Value) > 0 Then
                        RetWin.Add(BasePointP1)
                        RetWin.Add(PromptPointResultS.Value)
                        getWindow = True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Function
#End Region



End Class
