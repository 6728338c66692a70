' Reads a terrain model's stored data back from its block definition in the drawing, and exposes
' the model's settings as properties for a property grid. The read functions find the block
' reference through getDgmBlRefID and open its definition in the caller's transaction. They return
' either a point grid decoded from an extension-dictionary Xrecord, or the face and contour
' entities held in the block. The public setters check the input, store it, then call
' PropertyValueChanged; if that call adds entries to the message log, the old value is restored
' and announced again. A chain of private validity flags records which derived stages are stale,
' and each flag clears the stages after it when it changes.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Bricscad.Runtime
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Partial Public Class TORTERIODgmRaster

#Region "Declarations"

    'Dgm-Validitäts Flags

#End Region

#Region "Methods"
    ''' <summary>
    ''' Builds a pArrLenX by pArrLenY grid from the Xrecord named XRecName_GridPoints in the block
    ''' definition's extension dictionary. It returns Nothing when the block reference is invalid or
    ''' erased, when the record or its data is missing, or when any exception is raised. If the
    ''' block definition has no extension dictionary, the array sized below comes back with every
    ''' entry left Nothing.
    ''' </summary>
    Private Function readDgmGrid(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                 ByRef DB As Teigha.DatabaseServices.Database) As myArrayPnt(,)
        Dim aPntsArr As myArrayPnt(,) = Nothing
        ' With a zero dimension no array is allocated, so the result stays Nothing and the loops
        ' below run zero times.
        If pArrLenX > 0 AndAlso pArrLenY > 0 Then
            ReDim aPntsArr(pArrLenX - 1, pArrLenY - 1)
        End If

        Dim aBlID As ObjectId   'BlockID
        ' Finds the model's block reference in DB using the caller's transaction; the read
        ' continues only for a valid, non-erased id.
        aBlID = getDgmBlRefID(DB, TrAct, False, False)
        If aBlID.IsValid AndAlso aBlID.IsErased = False Then
            ' The reference is opened in TrAct, so its lifetime is tied to that transaction and it
            ' is released when the caller commits or aborts.
            Dim aBlRef As BlockReference = TrAct.GetObject(aBlID, OpenMode.ForWrite)
            If Not TrAct Is Nothing AndAlso Not aBlRef Is Nothing Then
                Try 'Blockdefinition auslesen
                    Dim aBlTabRec As BlockTableRecord = TryCast(TrAct.GetObject(aBlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    If Not aBlTabRec Is Nothing Then
                        If aBlTabRec.ExtensionDictionary.IsValid Then
                            Dim aXDicRec As DBDictionary = TrAct.GetObject(aBlTabRec.ExtensionDictionary, OpenMode.ForRead)

                            'Punktliste auslesen
                            If aXDicRec.Contains(XRecName_GridPoints) Then
                                Dim aGridPntsXRecID As ObjectId = aXDicRec.GetAt(XRecName_GridPoints)
                                Dim aGridPntsXRec As Xrecord = TrAct.GetObject(aGridPntsXRecID, OpenMode.ForRead)

                                If Not aGridPntsXRec Is Nothing Then
                                    If Not aGridPntsXRec.Data Is Nothing Then
                                        Dim aResBuff As ResultBuffer = aGridPntsXRec.Data
                                        ' The record holds one TypedValue per grid node, each
                                        ' carrying a Point3d, in row-major order: all pArrLenY
                                        ' values for i = 0 first, then those for i = 1, and so on.
                                        Dim aTvArr() As TypedValue = aResBuff.AsArray()
                                        Dim aCntTv As Integer = 0

                                        Dim i, j As Integer
                                        For i = 0 To pArrLenX - 1
                                            Dim aCntIter As Integer = i * pArrLenY
                                            For j = 0 To pArrLenY - 1
                                                ' Index trace: with pArrLenY = 3, node (1, 2) is
                                                ' read from aTvArr(5), because aCntTv has advanced
                                                ' once for each earlier node (3 for i = 0, then 2
                                                ' more). A value that is not a Point3d, or fewer
                                                ' values than nodes, raises an exception that the
                                                ' Catch turns into Nothing.
                                                Dim aPnt As Point3d = aTvArr(aCntTv).Value
                                                ' A node stored at the origin, within the default
                                                ' tolerance of IsEqualTo, is treated as absent; that
                                                ' flag is passed to myArrayPnt along with the node's
                                                ' indices.
                                                Dim aPntExists As Boolean = aPnt.IsEqualTo(Point3d.Origin) = False
                                                Dim aPntArr As New myArrayPnt(aPnt, aPntExists, i, j)
                                                aPntsArr.SetValue(aPntArr, i, j)
                                                aCntTv += 1
                                            Next
                                        Next
                                    Else 'Punktliste nicht gefunden
                                        ' The record exists but carries no data, so no grid is
                                        ' returned.
                                        aPntsArr = Nothing
                                    End If
                                Else 'Punktliste nicht gefunden
                                    aPntsArr = Nothing
                                End If
                            Else 'Punktliste nicht gefunden
                                aPntsArr = Nothing
                            End If

                        End If
                    End If

                Catch ex As Exception
                    ' Any exception discards the partly filled grid, so the caller receives
                    ' Nothing rather than an incomplete array.
                    aPntsArr = Nothing
                End Try
            End If
        Else
            ' Adding a message raises MessagesLastID, which is the counter the property setters
            ' below compare to detect a rejected change.
            MessageAdd2("Block reference was invalid or erased.", Nothing, MsgTypes.All, False, Nothing)
            aPntsArr = Nothing
        End If

        readDgmGrid = aPntsArr
    End Function

    'Ausgelesene Dgm Faces aus Block mit ID DgmBlockID an Acad zurückgegeben, DBObjectCollection enthält alle Faces (Polygone bzw. Dreiecke) des Dgm
    Private Function readDgmFaces(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                  ByRef DB As Teigha.DatabaseServices.Database) As Teigha.DatabaseServices.DBObjectCollection
        ' The collection is empty, not Nothing, when the block reference is missing. If an
        ' exception stops the scan, the faces collected before it are kept.
        Dim aDgmFaces As New DBObjectCollection 'Collection für DGM-Faces

        Dim aBlID As ObjectId   'BlockID
        aBlID = getDgmBlRefID(DB, TrAct, False, False)
        If aBlID.IsValid AndAlso aBlID.IsErased = False Then
            Dim aBlRef As BlockReference = TrAct.GetObject(aBlID, OpenMode.ForWrite)    'Blockreferenz holen
            If Not TrAct Is Nothing AndAlso Not aBlRef Is Nothing Then
                Try
                    Dim aBlTabRec As BlockTableRecord = TryCast(TrAct.GetObject(aBlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)    'Blockdefinition holen
                    If Not aBlTabRec Is Nothing Then
                        For Each aID As ObjectId In aBlTabRec    'durch Blockdefinition iterieren
                            ' Each entity is opened ForWrite in TrAct, so the caller can change or
                            ' erase the returned faces while that transaction is open.
                            Dim aDBObj As DBObject = TrAct.GetObject(aID, OpenMode.ForWrite)

                            ' The comparison is on the exact type, so classes derived from Face
                            ' are not collected.
                            If aDBObj.GetType.Equals(GetType(Face)) Then    'Faces hinzufügen
                                aDgmFaces.Add(aDBObj)
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If
        Else
            MessageAdd2("Block reference was invalid or erased.", Nothing, MsgTypes.All, False, Nothing)
        End If

        readDgmFaces = aDgmFaces
    End Function

    'Ausgelesene Dgm Contours aus Block mit ID DgmBlockID an Acad zurückgegeben, DBObjectCollection enthält alle Höhenlinien (csv Polylinien) des Dgm
    Private Function readDgmContours(ByRef TrAct As Teigha.DatabaseServices.Transaction,
                                     ByRef DB As Teigha.DatabaseServices.Database) As Teigha.DatabaseServices.DBObjectCollection
        ' Gathers only polylines on one of four layer names: the current or the previous major or
        ' minor contour layer. The previous names are kept by the ContourLay setters, so polylines
        ' drawn before one rename are still found. An exception ends the scan but keeps what was
        ' already collected.
        Dim aDgmContours As New DBObjectCollection  'Collection für DGM-Höhenlinien
        Dim aBlID As ObjectId   'BlockID
        aBlID = getDgmBlRefID(DB, TrAct, False, False)
        If aBlID.IsValid AndAlso aBlID.IsErased = False Then
            Dim aBlRef As BlockReference = TrAct.GetObject(aBlID, OpenMode.ForWrite)    'Blockreferenz holen
            If Not TrAct Is Nothing AndAlso Not aBlRef Is Nothing Then
                Try
                    Dim aBlTabRec As BlockTableRecord = TryCast(TrAct.GetObject(aBlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)    'Blockdefinition holen
                    If Not aBlTabRec Is Nothing Then
                        For Each aID As ObjectId In aBlTabRec

                            Dim aDBObj As DBObject = TrAct.GetObject(aID, OpenMode.ForWrite)

                            ' The check is on the exact type, so subclasses of Polyline are
                            ' skipped even when they sit on a contour layer.
                            If aDBObj.GetType.Equals(GetType(Polyline)) Then
                                Dim aDgmContourPline As Polyline = aDBObj
                                If aDgmContourPline.Layer = pDgmContourMjrLayerName OrElse
                                        aDgmContourPline.Layer = pDgmContourMnrLayerName OrElse
                                        aDgmContourPline.Layer = pDgmContourMjrLayerNamePrevious OrElse
                                        aDgmContourPline.Layer = pDgmContourMnrLayerNamePrevious Then
                                    'add contour polyline only if layer = current or previous layername
                                    aDgmContours.Add(aDgmContourPline)
                                End If
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If
        Else
            MessageAdd2("Block reference was invalid or erased.", Nothing, MsgTypes.All, False, Nothing)
        End If

        readDgmContours = aDgmContours
    End Function

    'prüfen ob Punktraster mehrere unterschiedliche Z-Levels hat
    Private Function hasDifferentZLevels(PntGrid As myArrayPnt(,)) As Boolean
        Dim aRetVal As Boolean = False          'unterschiedliche Z-Levels
        Dim aFirstZ As Double = 0
        Dim aFirstFound As Boolean = False

        ' Entries that are Nothing or mark a missing point are skipped. An empty grid, or one with
        ' a single Z value, returns False. PntGrid itself must not be Nothing, since For Each over
        ' Nothing throws.
        For Each aPntHolder As myArrayPnt In PntGrid
            If aPntHolder Is Nothing OrElse Not aPntHolder.IsInside Then Continue For
            Dim aThisZ As Double = aPntHolder.Pnt.Z
            If Not aFirstFound Then
                aFirstZ = aThisZ
                aFirstFound = True
            Else
                ' Z values are compared exactly, so 10.0 and 10.0000001 count as two levels; the
                ' loop stops at the first mismatch.
                If Not aThisZ = aFirstZ Then
                    aRetVal = True
                    Exit For
                End If
            End If
        Next

        hasDifferentZLevels = aRetVal
    End Function

    'Check if given Face is a Triangle (3 Nodes)
    Private Function faceIsTriangle(Face As DBObject) As Boolean
        ' A Face has four vertex slots, and a triangle repeats one of them. Vertices A, B, C, C
        ' give three distinct points and True. Four distinct points, or a degenerate face with two
        ' distinct points, give False. Input that is not a Face also returns False.
        Dim bRet As Boolean = False
        Dim Fc As Face = TryCast(Face, Face)
        Dim PointCol As New Point3dCollection
        If Not Fc Is Nothing Then
            For i As Integer = 0 To 3 'Face has 4 Vertex, check if they are identical
                ' Repeats are merged only when Point3dCollection.Contains finds the vertex equal
                ' to one already added.
                If Not PointCol.Contains(Fc.GetVertexAt(i)) Then PointCol.Add(Fc.GetVertexAt(i))
            Next

            If PointCol.Count = 3 Then 'exactly 3 different nodes
                bRet = True
            Else
                bRet = False
            End If
        End If
        faceIsTriangle = bRet
    End Function
#End Region

#Region "Properties - User visible"
    ''' <summary>
    ''' Only decides whether the setters below display the new messages; a change that produced
    ''' messages is rolled back whether or not they are shown.
    ''' </summary>
    <System.ComponentModel.Category("Div")>
    Public Property showErrMsg As Boolean
        Get
            Return pShowErrMsg
        End Get
        Set(value As Boolean)
            pShowErrMsg = value
        End Set
    End Property

    Public ReadOnly Property DgmName As String
        Get
            Return pDgmName
        End Get
    End Property

    ''' <summary>
    ''' Null, blank or unchanged names are ignored without notice. A name containing a character
    ''' from pDisallowedCharForNAMES shows a message box and keeps the old name. The character check
    ''' runs on the trimmed text, but the value is stored untrimmed. No message-based rollback
    ''' follows PropertyValueChanged here.
    ''' </summary>
    <System.ComponentModel.DisplayName("DGM Layername"),
             System.ComponentModel.Description("DGM Layername")>
    Public Property DGMLayername As String
        Get
            Return pDgmLayerName
        End Get
        Set(value As String)
            'Check for empty, avoid to set if no-change
            If Not String.IsNullOrWhiteSpace(value) Then
                If value <> pDgmLayerName Then
                    If value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) < 0 Then
                        pDgmLayerName = value
                        PropertyValueChanged("DGMLAYERNAME")
                    Else
                        MsgBox("Invalid 'DGM Layername' value, contains invalid characters")
                    End If
                End If
            End If
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True),
             System.ComponentModel.DisplayName("is valid"),
             System.ComponentModel.Description("Zeigt an, ob dieser Block gültige DGM-Daten enthält.")>
    Public ReadOnly Property isValid As Boolean
        Get
            Return pIsValid
        End Get
    End Property

    ''' <summary>
    ''' The grid dimensions readDgmGrid uses to size its array and to count the Xrecord values. As
    ''' Short, each is limited to 32767 nodes.
    ''' </summary>
    <System.ComponentModel.Category("Div")>
    Public ReadOnly Property ArrLenX As Short
        Get
            Return pArrLenX
        End Get
    End Property

    <System.ComponentModel.Category("Div")>
    Public ReadOnly Property ArrLeny As Short
        Get
            Return pArrLenY
        End Get
    End Property

#End Region

#Region "Properties - Dgm-Validitäts Flags"
    ''' <summary>
    ''' Computed on each read, not stored. It is True only when OutlineObjHandle is set and
    ''' resolves, in the active document's database, to a valid ObjectId that is not erased. With no
    ''' active document it returns False.
    ''' </summary>
    Private ReadOnly Property IsValid_Outline As Boolean
        Get
            Dim aRetVal As Boolean = False

            If Not OutlineObjHandle = Nothing Then
                If Not getAcadDoc() Is Nothing Then
                    Dim aOID As ObjectId = getAcadDoc.Database.GetObjectId(False, OutlineObjHandle, 0)
                    aRetVal = aOID.IsValid AndAlso aOID.IsErased = False
                End If
            End If

            IsValid_Outline = aRetVal
        End Get
    End Property

    ''' <summary>
    ''' The validity flags form a chain: GridXY clears GridZ, GridZ clears Smoothing, Smoothing
    ''' clears Rectang and Colors, Rectang clears Triangle and Colors, and Triangle clears Contours.
    ''' A change in either direction, even to True, clears the next stage. The cascade stops at a
    ''' stage that is already False. Example: with every flag True, GridXY going to False clears all
    ''' six later flags.
    ''' </summary>
    Private Property IsValid_GridXY As Boolean
        Get
            Return pIsValid_GridXY
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_GridXY Then
                pIsValid_GridXY = value

                'File interner Dgm Grid invalid -> auch Dgm Grid Z invalid 
                IsValid_GridZ = False
            End If
        End Set
    End Property

    Private Property IsValid_GridZ As Boolean
        Get
            Return pIsValid_GridZ
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_GridZ Then
                pIsValid_GridZ = value

                'File interner Dgm Grid Z invalid -> auch Dgm Smooth invalid 
                IsValid_Smoothing = False
            End If
        End Set
    End Property

    Private Property IsValid_Smoothing As Boolean
        Get
            Return pIsValid_Smoothing
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_Smoothing Then
                pIsValid_Smoothing = value

                'glättung invalid -> auch dgmrect, dgmcolor invalid 
                IsValid_Rectang = False
                IsValid_Colors = False
            End If
        End Set
    End Property

    Private Property IsValid_Rectang As Boolean
        Get
            Return pIsValid_Rectang
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_Rectang Then
                pIsValid_Rectang = value

                'dgmrect invalid -> auch dgmtriang, dgmcolor invalid 
                IsValid_Triangle = False
                IsValid_Colors = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Writes pIsValid_Contours directly instead of going through IsValid_Contours; the result is
    ''' the same, since that setter only stores the value.
    ''' </summary>
    Private Property IsValid_Triangle As Boolean
        Get
            Return pIsValid_Triangle
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_Triangle Then
                pIsValid_Triangle = value

                'dgmtriang invalid -> auch dgmcontour invalid 
                pIsValid_Contours = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' IsValid_Contours and IsValid_Colors are the last stages of the chain; their setters store
    ''' the flag and clear nothing further.
    ''' </summary>
    Private Property IsValid_Contours As Boolean
        Get
            Return pIsValid_Contours
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_Contours Then
                pIsValid_Contours = value
            End If
        End Set
    End Property

    Private Property IsValid_Colors As Boolean
        Get
            Return pIsValid_Colors
        End Get
        Set(value As Boolean)
            If Not value = pIsValid_Colors Then
                pIsValid_Colors = value
            End If
        End Set
    End Property

#End Region

#Region "Properties - All other"
    ''' <summary>
    ''' The getter builds a new array each time, so changing its elements leaves the object
    ''' unchanged; a whole two-element array must be assigned. The setter reads aValue(0) as the
    ''' major and aValue(1) as the minor interval. Both must be &gt; 0, otherwise a message box
    ''' appears and nothing changes.
    ''' </summary>
    <System.ComponentModel.DisplayName("Höhenlinien - Intervalle"),
            System.ComponentModel.Description("Höhenlinien - Intervalle Haupt- und Nebenhöhenlinien")>
    Public Property ContourDistALL As Double()
        Get
            Return New Double() {pContourDistMajor, pContourDistMinor}
        End Get
        Set(aValue As Double())
            If Not aValue(0) = pContourDistMajor OrElse Not aValue(1) = pContourDistMinor Then
                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)
                If aValue(0) <= 0 OrElse aValue(1) <= 0 Then
                    MsgBox("Invalid 'Höhenlinien - Intervalle' value, has to be > 0.")
                    Exit Property
                End If
                ' The contour flag is cleared before the change and stays cleared even if the
                ' change is rolled back below.
                IsValid_Contours = False
                Dim aContourDistMajorVOR As Double = pContourDistMajor
                Dim aContourDistMinorVOR As Double = pContourDistMinor

                pContourDistMajor = aValue(0)
                pContourDistMinor = aValue(1)
                PropertyValueChanged("CONTOURDISTALL")

                ' This rollback rule is shared by the setters below. If PropertyValueChanged
                ' raised the message log's last ID, the change counts as rejected. The messages
                ' since MsgLastID are shown when showErrMsg is True, the previous values are
                ' restored, and PropertyValueChanged is called again with them.
                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert        
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pContourDistMajor = aContourDistMajorVOR
                    pContourDistMinor = aContourDistMinorVOR
                    aValue = {aContourDistMajorVOR, aContourDistMinorVOR}
                    PropertyValueChanged("CONTOURDISTALL")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same check, apply and rollback steps as ContourDistALL, for the minor interval alone. Zero
    ''' and negative values are refused before any flag changes.
    ''' </summary>
    <System.ComponentModel.DisplayName("Höhenlinien - Intervall Nebenhöhenlinien"),
             System.ComponentModel.Description("Höhenlinien - Intervall Nebenhöhenlinien")>
    Public Property ContourDistMnr As Double
        Get
            Return pContourDistMinor
        End Get
        Set(value As Double)
            If Not value = pContourDistMinor Then
                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)
                If value <= 0 Then
                    MsgBox("Invalid 'Höhenlinien - Intervall Nebenhöhenlinien' value, has to be > 0.")
                    Exit Property
                End If

                IsValid_Contours = False

                Dim aContDistVOR As Double = pContourDistMinor
                pContourDistMinor = value
                PropertyValueChanged("CONTOURDISTMNR")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pContourDistMinor = aContDistVOR
                    value = aContDistVOR
                    PropertyValueChanged("CONTOURDISTMNR")
                End If

            End If
        End Set
    End Property

    <System.ComponentModel.DisplayName("Höhenlinien - Intervall Haupthöhenlinien"),
            System.ComponentModel.Description("Höhenlinien - Intervall Haupthöhenlinien")>
    Public Property ContourDistMjr As Double
        Get
            Return pContourDistMajor
        End Get
        Set(value As Double)
            If Not value = pContourDistMajor Then
                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)
                If value <= 0 Then
                    MsgBox("Invalid 'Höhenlinien - Intervall Haupthöhenlinien' value, has to be > 0.")
                    Exit Property
                End If

                IsValid_Contours = False

                Dim aContDistVOR As Double = pContourDistMajor
                pContourDistMajor = value
                PropertyValueChanged("CONTOURDISTMJR")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pContourDistMajor = aContDistVOR
                    value = aContDistVOR
                    PropertyValueChanged("CONTOURDISTMJR")
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' The outgoing name is saved in pDgmContourMnrLayerNamePrevious before the new one is stored,
    ''' so readDgmContours still matches polylines on the old layer. Only one previous name is kept:
    ''' renaming A to B and then to C leaves polylines on A unmatched.
    ''' </summary>
    <System.ComponentModel.DisplayName("Höhenlinien - Layer Nebenhöhenlinien"),
             System.ComponentModel.Description("Höhenlinien - Layer Nebenhöhenlinien")>
    Public Property ContourLayMnr As String
        Get
            Return pDgmContourMnrLayerName
        End Get
        Set(value As String)
            'Check for empty, avoid to set if no-change
            If Not String.IsNullOrWhiteSpace(value) Then
                If value <> pDgmContourMnrLayerName Then
                    If value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) < 0 Then
                        pDgmContourMnrLayerNamePrevious = pDgmContourMnrLayerName
                        pDgmContourMnrLayerName = value
                        PropertyValueChanged("CONTOURMNRLAYERNAME")
                    Else
                        MsgBox("Invalid 'Höhenlinienlayer - Nebenhöhenlinien' value, contains invalid characters")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same as ContourLayMnr for major contours, with the old name saved in
    ''' pDgmContourMjrLayerNamePrevious.
    ''' </summary>
    <System.ComponentModel.DisplayName("Höhenlinien - Layer Haupthöhenlinien"),
             System.ComponentModel.Description("Höhenlinien - Layer Haupthöhenlinien")>
    Public Property ContourLayMjr As String
        Get
            Return pDgmContourMjrLayerName
        End Get
        Set(value As String)
            'Check for empty, avoid to set if no-change
            If Not String.IsNullOrWhiteSpace(value) Then
                If value <> pDgmContourMjrLayerName Then
                    If value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) < 0 Then
                        pDgmContourMjrLayerNamePrevious = pDgmContourMjrLayerName
                        pDgmContourMjrLayerName = value
                        PropertyValueChanged("CONTOURMJRLAYERNAME")
                    Else
                        MsgBox("Invalid 'Höhenlinienlayer - Haupthöhenlinien' value, contains invalid characters")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Must be at least 1. It notifies under the key GRIDSIZE, the same key GridSize and
    ''' PointInfluenceRadius use, and of the validity flags it clears only IsValid_Contours.
    ''' </summary>
    <System.ComponentModel.DisplayName("Punktanzahl für Raster Z-Eval"),
             System.ComponentModel.Description("Anzahl der Datenpunkte rund um einen Rasterpunkt, die für Raster Z-Wert auszuwerten sind")>
    Public Property PointsForZEval As Integer
        Get
            Return pPointsForZEval
        End Get
        Set(value As Integer)
            If Not value = pPointsForZEval Then
                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)
                If Not value > 0 Then
                    MsgBox("Invalid 'Punktanzahl für Raster Z-Eval' value, must be > 0.")
                    Exit Property
                End If

                IsValid_Contours = False

                Dim aPntsForZEval As Integer = pPointsForZEval
                pPointsForZEval = value
                PropertyValueChanged("GRIDSIZE")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pPointsForZEval = aPntsForZEval
                    value = aPntsForZEval
                    PropertyValueChanged("GRIDSIZE")
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero is accepted here, unlike the other numeric settings; only a negative radius is refused.
    ''' </summary>
    <System.ComponentModel.DisplayName("Maximalabstand für Raster Z-Eval"),
            System.ComponentModel.Description("Maximalabstand der Datenpunkte von Rasterpunkt, um Raster Z-Wert auszuwerten")>
    Public Property PointInfluenceRadius As Double
        Get
            Return pPointsInfluenceRadius
        End Get
        Set(value As Double)
            If Not value = pPointsInfluenceRadius Then
                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'Maximalabstand für Rater Z-Eval' value, must be => 0.")
                    Exit Property
                End If

                IsValid_Contours = False

                Dim aPointsInfluenceRadiusVOR As Double = pPointsInfluenceRadius
                pPointsInfluenceRadius = value
                PropertyValueChanged("GRIDSIZE")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                  'neue Meldungen generiert 
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pPointsInfluenceRadius = aPointsInfluenceRadiusVOR
                    value = aPointsInfluenceRadiusVOR
                    PropertyValueChanged("GRIDSIZE")
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' A change here touches no validity flag and calls no PropertyValueChanged.
    ''' </summary>
    Private Property ShowBorderObj As Boolean
        Get
            Return pShowBorderObj
        End Get
        Set(value As Boolean)
            If Not value = pShowBorderObj Then
                pShowBorderObj = value
                'Daten bleiben auch bei anzeigewechsel gültig
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clearing IsValid_GridZ, when it was True, cascades to Smoothing, Rectang, Triangle, Colors
    ''' and Contours; IsValid_GridXY is left as it is. The flags stay cleared if the toggle is
    ''' rolled back.
    ''' </summary>
    <System.ComponentModel.DisplayName("Glättung"),
             System.ComponentModel.Description("Oberfläche glätten aktivieren (optischer Effekt, kein technischer, höhere Berechnungszeit)")>
    Public Property DGMSmoothing As Boolean
        Get
            Return pDgmSmoothing
        End Get
        Set(value As Boolean)
            If Not value = pDgmSmoothing Then
                IsValid_GridZ = False
                Dim aDgmSmoothingVOR As Boolean = pDgmSmoothing

                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)               'last message ID vor Statusänderung
                pDgmSmoothing = value
                PropertyValueChanged("DGMSMOOTHING")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pDgmSmoothing = aDgmSmoothingVOR
                    value = aDgmSmoothingVOR
                    PropertyValueChanged("DGMSMOOTHING")
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Toggling contour display clears only the contour flag. That flag stays cleared after a
    ''' rollback.
    ''' </summary>
    <System.ComponentModel.DisplayName("Anzeige Höhenlinien"),
             System.ComponentModel.Description("Anzeigen der Höhenlinien (Neben- und Haupthöhenlinien)")>
    Public Property ShowContour As Boolean
        Get
            Return pShowContour
        End Get
        Set(value As Boolean)
            If Not value = pShowContour Then
                IsValid_Contours = False
                Dim aShowContourVOR As Boolean = pShowContour

                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)               'last message ID vor Statusänderung
                pShowContour = value
                PropertyValueChanged("SHOWCONTOUR")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pShowContour = aShowContourVOR
                    value = aShowContourVOR
                    PropertyValueChanged("SHOWCONTOUR")
                End If

            End If
        End Set
    End Property

    <System.ComponentModel.DisplayName("DGM Rasterlayer"),
             System.ComponentModel.Description("Raster/Dreiecke Layer")>
    Public Property TriangLayer As String
        Get
            Return pDgmFaceLayerName
        End Get
        Set(value As String)
            'Check for empty, avoid to set if no-change
            If Not String.IsNullOrWhiteSpace(value) Then
                If value <> pDgmFaceLayerName Then
                    If value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) < 0 Then
                        pDgmFaceLayerName = value
                        PropertyValueChanged("DGMFACELAYERNAME")
                    Else
                        MsgBox("Invalid 'DGM Rasterlayer' value, contains invalid characters")
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Clears Triangle, and through it Contours, then Rectang, and through it Colors, wherever
    ''' those flags are still True.
    ''' </summary>
    <System.ComponentModel.DisplayName("Anzeige Raster"),
             System.ComponentModel.Description("Anzeigen des Rasters/der Dreiecke")>
    Public Property ShowTriang As Boolean
        Get
            Return pShowTriang
        End Get
        Set(value As Boolean)
            If Not value = pShowTriang Then
                IsValid_Triangle = False
                IsValid_Rectang = False
                Dim aShowGridslashTriangVOR As Boolean = pShowTriang

                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)               'last message ID vor Statusänderung
                pShowTriang = value
                PropertyValueChanged("SHOWTRIANG")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pShowTriang = aShowGridslashTriangVOR
                    value = aShowGridslashTriangVOR
                    PropertyValueChanged("SHOWTRIANG")
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Degrees are not stored: the getter converts pAngRad, and the setter hands the converted
    ''' value to AngRad. Example: 90 becomes 90 / (180 / π) ≈ 1.5708 rad, and reading it back gives
    ''' 90 up to floating-point rounding.
    ''' </summary>
    <System.ComponentModel.DisplayName("Raster-Winkel"),
             System.ComponentModel.Description("Rasterwinkel, basierend auf 90° für rechten Winkel/0° = Osten/Drehrichtung gegen Uhrzeigersinn.")>
    Public Property AngDegree As Double
        Get
            Return pAngRad * 180 / Math.PI
        End Get
        Set(value As Double)
            AngRad = value / (180 / Math.PI)
        End Set
    End Property

    ''' <summary>
    ''' Any change of angle clears IsValid_GridXY and, through it, the whole chain of stages. There
    ''' is no range check, so 450° is stored as about 7.854 rad without being reduced.
    ''' </summary>
    Private Property AngRad As Double
        Get
            Return pAngRad
        End Get
        Set(value As Double)
            If Not pAngRad = value Then
                IsValid_GridXY = False
                Dim aAngRadVOR As Double = pAngRad

                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)               'last message ID vor Statusänderung
                pAngRad = value
                PropertyValueChanged("ANGRAD")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                    'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pAngRad = aAngRadVOR
                    value = aAngRadVOR
                    PropertyValueChanged("ANGRAD")
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Must be &gt; 0. A change clears IsValid_GridXY and every stage after it, and those flags
    ''' stay cleared if the value is rolled back.
    ''' </summary>
    <System.ComponentModel.DisplayName("Raster-Größe"),
            System.ComponentModel.Description("Rastergröße (Abstand Raster X und Y).")>
    Public Property GridSize As Double
        Get
            Return pGridSize
        End Get
        Set(value As Double)
            If Not value = pGridSize Then
                Dim MsgLastID As Int64 = MessagesLastID(MsgTypes.All)

                If value <= 0 Then
                    MsgBox("Invalid 'Raster-Größe' value, must be > 0.")
                    Exit Property
                End If

                IsValid_GridXY = False

                Dim dGridSizeVOR As Double = pGridSize

                pGridSize = value
                PropertyValueChanged("GRIDSIZE")

                If MsgLastID < MessagesLastID(MsgTypes.All) Then                  'neue Meldungen generiert
                    If showErrMsg Then MessagesShow(MsgLastID, MsgTypes.All, Nothing, False, False, False)
                    pGridSize = dGridSizeVOR
                    value = dGridSizeVOR
                    PropertyValueChanged("GRIDSIZE")
                End If

            End If
        End Set
    End Property
#End Region
End Class
