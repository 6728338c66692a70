' Rebuilds the grid, faces, colors and contours of a DGM raster block in the active drawing
' whenever one of its settings changes, and keeps the block's stored properties in step. Setters
' store the new value, clear the validity flag of the part it affects and call
' PropertyValueChanged, which locks the document, opens a transaction and runs updateDGM.
' updateDGM first lets updateProperties set the IsValid_ flags from what the drawing already
' holds, then clears the flag tied to the changed property and runs updateDgm_ALL, which goes
' through outline, XY grid, Z grid, smoothing, rectangles, triangles, colors and contours in that
' order. getDgmOutline finds the outline by layer filter, by user selection or by automatic
' creation, and writes its handle into the block definition's properties Xrecord. The color
' setters watch the message log and, if the rebuild added any message, restore the old value and
' rebuild again.
Imports Bricscad.Geometry
Imports Bricscad.ApplicationServices
Imports Bricscad.Windows
Imports Teigha.Colors
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools

Partial Public Class TORTERIODgmRaster

    ''' <summary>
    ''' The color setters follow one pattern. They remember the last message id, store the value and
    ''' rebuild through PropertyValueChanged. If the rebuild added a message, they show the messages
    ''' when showErrMsg is set, put the old value back and rebuild with it. An unchanged value does
    ''' nothing. A failure that PropertyValueChanged reports only by message box adds no message, so
    ''' the new value stays.
    ''' </summary>
    <ComponentModel.DisplayName("Anzeige Färbung")>
    <ComponentModel.Description("Anzeigen der Färbung nach Tiefe (Eigenschaft 'Anzeige Dreiecke' muss dazu aktiv sein)")>
    Public Property ShowColors As Boolean
        Get
            Return pShowColors
        End Get
        Set(value As Boolean)
            If pShowColors <> value Then
                IsValid_Colors = False
                Dim savedValue As Boolean = pShowColors
                ' The id is taken before the field changes, so the comparison below sees only
                ' messages added by this rebuild. MsgTypes.All is used, so an Info message also
                ' counts, such as the one getDgmOutline adds when it creates an outline
                ' automatically.
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                pShowColors = value
                PropertyValueChanged("SHOWCOLORS")
                If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                    If showErrMsg Then
                        Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                    End If
                    ' Restoring only the field would leave the drawing built with the rejected
                    ' value. The second PropertyValueChanged rebuilds it with the old one.
                    pShowColors = savedValue
                    value = savedValue
                    PropertyValueChanged("SHOWCOLORS")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the upper end of the coloring by height. It uses the same revert pattern as
    ''' ShowColors, and GRIDCOLORMAX clears IsValid_Colors in updateDGM.
    ''' </summary>
    <ComponentModel.DisplayName("Färbung max/oben")>
    <ComponentModel.Description("Färbung des Rasters/der Dreicke nach Höhe, Wert oben.")>
    Public Property GridColorMax As System.Drawing.Color
        Get
            Return pGridColMax
        End Get
        Set(value As System.Drawing.Color)
            ' Colors are compared with the Color structure's equality, which also compares names.
            ' Color.Red and Color.FromArgb(255, 0, 0) therefore count as different and trigger a
            ' rebuild.
            If value <> pGridColMax Then
                IsValid_Colors = False
                Dim savedValue As System.Drawing.Color = pGridColMax
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                pGridColMax = value
                PropertyValueChanged("GRIDCOLORMAX")
                If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                    If showErrMsg Then
                        Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                    End If
                    pGridColMax = savedValue
                    value = savedValue
                    PropertyValueChanged("GRIDCOLORMAX")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the lower end of the coloring by height. It mirrors GridColorMax and is keyed
    ''' GRIDCOLORMIN.
    ''' </summary>
    <ComponentModel.DisplayName("Färbung min/unten")>
    <ComponentModel.Description("Färbung des Rasters/der Dreicke nach Höhe, Wert unten.")>
    Public Property GridColorMin As System.Drawing.Color
        Get
            Return pGridColMin
        End Get
        Set(value As System.Drawing.Color)
            If value <> pGridColMin Then
                IsValid_Colors = False
                Dim savedValue As System.Drawing.Color = pGridColMin
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                pGridColMin = value
                PropertyValueChanged("GRIDCOLORMIN")
                If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                    If showErrMsg Then
                        Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                    End If
                    pGridColMin = savedValue
                    value = savedValue
                    PropertyValueChanged("GRIDCOLORMIN")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The six private weights, SmoothingMult0 to SmoothingMult5, share this setter. A negative
    ''' value is refused with a message box and nothing changes; zero is accepted. A valid value is
    ''' always stored. The rebuild keyed DGMSMOOTHING runs only while pDgmSmoothing is on; otherwise
    ''' the value waits for a later rebuild. When a rebuild reads a grid, updateProperties sets
    ''' IsValid_GridZ again from that grid.
    ''' </summary>
    Private Property SmoothingMult0 As Double
        Get
            Return pWeightMult0
        End Get
        Set(value As Double)
            If pWeightMult0 <> value Then
                ' errId is taken before the range check, but only the rebuild branch uses it.
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'SmoothingMult0' value, must be >= 0.")
                Else
                    IsValid_GridZ = False
                    Dim savedValue As Double = pWeightMult0
                    pWeightMult0 = value
                    If pDgmSmoothing Then
                        PropertyValueChanged("DGMSMOOTHING")
                        If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                            If showErrMsg Then
                                Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                            End If
                            pWeightMult0 = savedValue
                            value = savedValue
                            PropertyValueChanged("DGMSMOOTHING")
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as SmoothingMult0, for pWeightMult1.
    ''' </summary>
    Private Property SmoothingMult1 As Double
        Get
            Return pWeightMult1
        End Get
        Set(value As Double)
            If pWeightMult1 <> value Then
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'SmoothingMult1' value, must be >= 0.")
                Else
                    IsValid_GridZ = False
                    Dim savedValue As Double = pWeightMult1
                    pWeightMult1 = value
                    If pDgmSmoothing Then
                        PropertyValueChanged("DGMSMOOTHING")
                        If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                            If showErrMsg Then
                                Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                            End If
                            pWeightMult1 = savedValue
                            value = savedValue
                            PropertyValueChanged("DGMSMOOTHING")
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as SmoothingMult0, for pWeightMult2.
    ''' </summary>
    Private Property SmoothingMult2 As Double
        Get
            Return pWeightMult2
        End Get
        Set(value As Double)
            If pWeightMult2 <> value Then
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'SmoothingMult2' value, must be >= 0.")
                Else
                    IsValid_GridZ = False
                    Dim savedValue As Double = pWeightMult2
                    pWeightMult2 = value
                    If pDgmSmoothing Then
                        PropertyValueChanged("DGMSMOOTHING")
                        If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                            If showErrMsg Then
                                Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                            End If
                            pWeightMult2 = savedValue
                            value = savedValue
                            PropertyValueChanged("DGMSMOOTHING")
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as SmoothingMult0, for pWeightMult3.
    ''' </summary>
    Private Property SmoothingMult3 As Double
        Get
            Return pWeightMult3
        End Get
        Set(value As Double)
            If pWeightMult3 <> value Then
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'SmoothingMult3' value, must be >= 0.")
                Else
                    IsValid_GridZ = False
                    Dim savedValue As Double = pWeightMult3
                    pWeightMult3 = value
                    If pDgmSmoothing Then
                        PropertyValueChanged("DGMSMOOTHING")
                        If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                            If showErrMsg Then
                                Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                            End If
                            pWeightMult3 = savedValue
                            value = savedValue
                            PropertyValueChanged("DGMSMOOTHING")
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as SmoothingMult0, for pWeightMult4.
    ''' </summary>
    Private Property SmoothingMult4 As Double
        Get
            Return pWeightMult4
        End Get
        Set(value As Double)
            If pWeightMult4 <> value Then
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'SmoothingMult4' value, must be >= 0.")
                Else
                    IsValid_GridZ = False
                    Dim savedValue As Double = pWeightMult4
                    pWeightMult4 = value
                    If pDgmSmoothing Then
                        PropertyValueChanged("DGMSMOOTHING")
                        If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                            If showErrMsg Then
                                Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                            End If
                            pWeightMult4 = savedValue
                            value = savedValue
                            PropertyValueChanged("DGMSMOOTHING")
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as SmoothingMult0, for pWeightMult5.
    ''' </summary>
    Private Property SmoothingMult5 As Double
        Get
            Return pWeightMult5
        End Get
        Set(value As Double)
            If pWeightMult5 <> value Then
                Dim errId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
                If value < 0 Then
                    MsgBox("Invalid 'SmoothingMult5' value, must be >= 0.")
                Else
                    IsValid_GridZ = False
                    Dim savedValue As Double = pWeightMult5
                    pWeightMult5 = value
                    If pDgmSmoothing Then
                        PropertyValueChanged("DGMSMOOTHING")
                        If errId < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
                            If showErrMsg Then
                                Call TORTERIOMessaging.MessagesShow(errId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
                            End If
                            pWeightMult5 = savedValue
                            value = savedValue
                            PropertyValueChanged("DGMSMOOTHING")
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' This setter only stores the flag and starts no rebuild. updateDGM also treats the name
    ''' MULTITHREADING as needing none.
    ''' </summary>
    <ComponentModel.DisplayName("Multithreading")>
    <ComponentModel.Description("Multithreading für Berechnungen nutzen, beschleunigt die Berechnungen (nur deaktivieren, wenn Fehler auftreten).")>
    Public Property Multithreading As Boolean
        Get
            Return pMultithreading
        End Get
        Set(value As Boolean)
            If value <> pMultithreading Then
                pMultithreading = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing, empty, blank or unchanged input is ignored without a message. The
    ''' disallowed-character check runs on the trimmed text, but the untrimmed text is stored, so "
    ''' Border" passes and keeps its space; getDgmOutline trims the filter again before use. A
    ''' change rebuilds with DGMOUTLINELAYER, which clears IsValid_GridXY. This setter does not
    ''' revert on messages.
    ''' </summary>
    <ComponentModel.DisplayName("Outline Layername")>
    <ComponentModel.Description("Rastergrenzlinie Layername")>
    Public Property OutlineLayerName As String
        Get
            Return pDgmOutlineLayer
        End Get
        Set(value As String)
            If Not String.IsNullOrWhiteSpace(value) AndAlso value <> pDgmOutlineLayer Then
                If value.Trim.IndexOfAny(TORTERIOAcTools.pDisallowedCharForNAMES) < 0 Then
                    pDgmOutlineLayer = value
                    Call PropertyValueChanged("DGMOUTLINELAYER")
                Else
                    MsgBox("Invalid 'Outline Layername' value, contains invalid characters")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The property grid shows this as read-only, but code can still call the public setter.
    ''' </summary>
    <ComponentModel.ReadOnly(True)>
    <ComponentModel.DisplayName("Handle Outline")>
    <ComponentModel.Description("Handle der Outline-Polylinie")>
    <ComponentModel.Category("Div")>
    Public Property OutlineObjHandle() As Teigha.DatabaseServices.Handle
        Get
            Return pOutlineObjHandle
        End Get
        Set(value As Teigha.DatabaseServices.Handle)
            ' Compared by Handle.Value. Resetting to Nothing (value 0) counts as a change. Each
            ' assignment through this property starts a rebuild, with its own lock and
            ' transaction. getDgmOutline sets the field, so it starts none inside a rebuild.
            If value.Value <> pOutlineObjHandle.Value Then
                pOutlineObjHandle = value
                Call PropertyValueChanged("DGMOUTLINE")
            End If
        End Set
    End Property

    ''' <summary>
    ''' This returns the stored block definition id as it is. Unlike getDgmBlockDefID, it does not
    ''' check whether the id is valid or erased.
    ''' </summary>
    <ComponentModel.ReadOnly(True)>
    <ComponentModel.DisplayName("Dgm BlockDefinitionID")>
    <ComponentModel.Description("ObjectID der BlockDefinition")>
    <ComponentModel.Category("Div")>
    Private ReadOnly Property DGMBlockDefID As Teigha.DatabaseServices.ObjectId
        Get
            Return pDgmBlockDefID
        End Get
    End Property

    ''' <summary>
    ''' This returns the stored block reference id as it is, without any validity check.
    ''' </summary>
    <ComponentModel.ReadOnly(True)>
    <ComponentModel.DisplayName("Dgm BlockReferenceID")>
    <ComponentModel.Description("ObjectID der BlockReference")>
    <ComponentModel.Category("Div")>
    Private ReadOnly Property DGMBlockRefID As Teigha.DatabaseServices.ObjectId
        Get
            Return pDgmBlockRefID
        End Get
    End Property

    ''' <summary>
    ''' A null, invalid or erased id is cleared in the field itself, not only in the result. Callers
    ''' get either a live id or ObjectId.Null. getDgmOutline opens the block definition through this
    ''' function.
    ''' </summary>
    Private Function getDgmBlockDefID() As Teigha.DatabaseServices.ObjectId

        If Not pDgmBlockDefID.IsValid OrElse pDgmBlockDefID.IsErased Then
            'bisher gepeicherte Block-ID ist nicht (mehr) gültig, also zurücksetzen
            pDgmBlockDefID = Teigha.DatabaseServices.ObjectId.Null
        End If

        Return pDgmBlockDefID
    End Function

    Private Function getDgmBlockName() As String
        ' Example: pDgmName "Site A " gives "TORTERIODgmRaster_Site A".
        Return If(DgmBlockPrefix & pDgmName.Trim, "")
    End Function

    ''' <summary>
    ''' The prefix test ignores case because both sides are upper-cased before StartsWith. BlockName
    ''' is passed ByRef but never changed, and it must not be Nothing.
    ''' </summary>
    Private Function isDgmBlockNameValid(ByRef BlockName As String) As Boolean
        Return BlockName.ToUpper.StartsWith(DgmBlockPrefix.ToUpper)
    End Function

    ''' <summary>
    ''' One rebuild runs inside its own document lock and transaction. The result of updateDGM is
    ''' ignored: the transaction is committed and the view regenerated even when updateDGM returned
    ''' False, so work done before a failing step stays in the drawing. An exception, including the
    ''' one raised when no document is active, is shown in a message box, and the transaction is
    ''' disposed uncommitted, which discards its changes.
    ''' </summary>
    Private Sub PropertyValueChanged(PropName As String)

        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing
        Try
            AcadDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            If AcadDoc.Database IsNot Nothing Then
                ' The lock is taken before the transaction starts, and the Finally block releases
                ' them in reverse order, transaction first.
                AcadDocLock = AcadDoc.LockDocument
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                If Not updateDGM(TrAct, PropName) Then
                End If

                TrAct.Commit()
                ' The regen comes after the commit so that the display shows the rebuilt entities.
                AcadDoc.Editor.Regen()

            End If

        Catch ex As System.Exception
            MsgBox("Error: " & ex.Message)
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If AcadDocLock IsNot Nothing Then
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' This rebuilds inside a transaction owned by the caller. PropName is upper-cased before
    ''' matching, so "gridsize" acts as GRIDSIZE. updateProperties must run first: it sets the
    ''' IsValid_ flags from the drawing, and a flag cleared before it would be overwritten. Returns
    ''' False when no outline is found, when the contour intervals are refused, for MULTITHREADING,
    ''' or when updateDgm_ALL fails.
    ''' </summary>
    Public Function updateDGM(ByRef Tract As Teigha.DatabaseServices.Transaction, PropName As String) As Boolean
        Dim updateSuccess As Boolean = True

        If updateProperties(TrAct:=Tract) Then
            ' When contIntervalValid refuses the pair, only a message box reports it and nothing
            ' is rebuilt. The color setters' message-id check does not see this failure.
            If Not contIntervalValid(pContourDistMajor, pContourDistMinor) Then
                updateSuccess = False
                MsgBox("Invalid contour interval: major interval '" & pContourDistMajor.ToString &
                       "' is not a multiple of minor interval '" & pContourDistMinor & "'.")
            End If
            If updateSuccess Then
                Select Case PropName.ToUpper
                    ' DGMLAYERNAME clears no flag but still runs the full update, and so does any
                    ' name not listed here.
                    Case "DGMLAYERNAME"
                    Case "DGMOUTLINELAYER", "DGMOUTLINE", "ANGRAD"
                        IsValid_GridXY = False
                    Case "CONTOURDISTMNR", "CONTOURMNRLAYERNAME",
                         "CONTOURDISTMJR", "CONTOURMJRLAYERNAME",
                         "CONTOURDISTALL"
                        IsValid_Contours = False
                    ' GRIDSIZE and DGMSMOOTHING clear the XY flag, as an outline change does,
                    ' rather than only the Z flag.
                    Case "GRIDSIZE", "DGMSMOOTHING"
                        IsValid_GridXY = False
                    Case "SHOWCONTOUR"
                        IsValid_Contours = False
                    Case "SHOWTRIANG", "DGMFACELAYERNAME"
                        IsValid_Triangle = False
                    ' Setting updateSuccess to False is what skips updateDgm_ALL and the save
                    ' below.
                    Case "MULTITHREADING"
                        updateSuccess = False 'Change does not require update of DGM
                    Case "SHOWCOLORS", "GRIDCOLORMIN", "GRIDCOLORMAX"
                        IsValid_Colors = False
                End Select

                If updateSuccess Then
                    'alle Daten aktualisieren
                    updateSuccess = updateDgm_ALL(TrAct:=Tract)
                    ' updateDgm_ALL has already saved the general properties. This second save
                    ' runs after it, and its result is ignored.
                    Call saveDgmDetails_GeneralProps(Tract)
                End If
            End If
        End If

        Return updateSuccess
    End Function

    ''' <summary>
    ''' The IsValid_ flags are brought in line with the entities already stored for this model. When
    ''' the stored outline is missing or erased, getDgmOutline searches by layer again, with reset
    ''' and automatic creation. If that search fails, the function returns False and reads nothing
    ''' further.
    ''' </summary>
    Private Function updateProperties(ByRef TrAct As Teigha.DatabaseServices.Transaction) As Boolean
        Dim updSuccess As Boolean = True

        Dim AcadDoc As Document = getAcadDoc()
        Dim Db As Teigha.DatabaseServices.Database = AcadDoc.Database
        Dim BorderId As New Teigha.DatabaseServices.ObjectId
        ' A handle value of 0 means no outline is stored. BorderId then stays the default null id
        ' and counts as invalid below.
        If pOutlineObjHandle.Value <> Nothing Then BorderId = Db.GetObjectId(False, pOutlineObjHandle, 0)

        If Not BorderId.IsValid OrElse BorderId.IsErased Then
            'OutlineID ist nicht (DGM-Block) gültig, also neu selektieren und ggf anlegen
            updSuccess = getDgmOutline(TrAct, False, "", pDgmOutlineLayer, True, True)
        End If
        If updSuccess Then
            Dim DgmGrid As myArrayPnt(,) = readDgmGrid(TrAct, Db)
            ' The grid counts as present only when the read returns a non-empty array. Differing Z
            ' levels set both the Z flag and the smoothing flag, and a flat grid clears both. With
            ' no grid, only the XY flag is cleared; the Z and smoothing flags keep their earlier
            ' values.
            If Not DgmGrid Is Nothing AndAlso DgmGrid.Length > 0 Then
                '2D-Grid ist vorhanden
                IsValid_GridXY = True
                'Check if Grid is 3D
                If hasDifferentZLevels(DgmGrid) Then
                    '3D
                    IsValid_GridZ = True
                    IsValid_Smoothing = True
                Else
                    '2D
                    IsValid_GridZ = False
                    IsValid_Smoothing = False
                End If
            Else
                IsValid_GridXY = False
            End If

            'Rectangles
            Dim CheckFaces As Teigha.DatabaseServices.DBObjectCollection = readDgmFaces(TrAct, Db)
            ' Any face sets the rectangle flag. The first face alone decides the triangle flag.
            ' With no faces both flags are cleared.
            If CheckFaces.Count <= 0 Then
                IsValid_Rectang = False
                IsValid_Triangle = False
            Else
                IsValid_Rectang = True
                'Triangles
                If faceIsTriangle(CheckFaces(0)) Then
                    IsValid_Triangle = True
                Else
                    IsValid_Triangle = False
                End If
            End If
            'Contours
            Dim Contours As Teigha.DatabaseServices.DBObjectCollection = readDgmContours(TrAct, Db)
            ' Any stored contour counts as valid contours.
            If Contours.Count <= 0 Then
                IsValid_Contours = False
            Else
                IsValid_Contours = True
            End If
            ' A newly selected outline makes the stored grid invalid, as a change of DGMOUTLINE does.
            If Not BorderId.IsValid OrElse BorderId.IsErased Then IsValid_GridXY = False
        End If
        Return updSuccess
    End Function

    ''' <summary>
    ''' The steps run in dependency order, and each checked step runs only while every earlier
    ''' checked step succeeded. Smoothing and colors run, but their results are not checked, so they
    ''' cannot stop the chain. Smoothing is skipped entirely while pDgmSmoothing is off. The outline
    ''' step passes reset False, so an outline that is still valid is kept.
    ''' </summary>
    Private Function updateDgm_ALL(ByRef TrAct As Teigha.DatabaseServices.Transaction) As Boolean
        Dim blnOK As Boolean = True

        '##1DGM-Outline
        If blnOK Then blnOK = getDgmOutline(TrAct, selectManual:=False, MsgText:="", OutlineLayerFilter:=pDgmOutlineLayer, reset:=False, createAutomaticallyIfNeeded:=True)

        '##2grid XY
        If blnOK Then blnOK = updateDgm_GridXY(TrAct)

        '##3grid Z
        If blnOK Then blnOK = updateDgm_GridZ(TrAct)

        '##4Smoothing
        If blnOK AndAlso pDgmSmoothing Then
            updateDgm_Smoothing(TrAct)
        End If

        '##5Rectanges
        If blnOK Then blnOK = updateDgm_Rectang(TrAct)

        '##6Triangles
        If blnOK Then blnOK = updateDgm_Triangle(TrAct)

        '##7Colors
        If blnOK Then Call updateDgm_Color(TrAct)

        '##8Contours
        If blnOK Then blnOK = updateDgm_Contour(TrAct)

        ' The properties are saved even after a failed step. The result is False when any step or
        ' the save failed.
        blnOK = saveDgmDetails_GeneralProps(TrAct) AndAlso blnOK

        Return blnOK
    End Function

    ''' <summary>
    ''' The function finds the outline curve and records its handle both in pOutlineObjHandle and in
    ''' the block's properties Xrecord. It does nothing unless IsValid_Outline is False or reset is
    ''' True. In that case the handle and the XY grid flag are cleared first, so each path below
    ''' either sets a new handle or leaves it cleared. With selectManual the user picks one curve,
    ''' with MsgText as the prompt, and no automatic creation is tried. Otherwise curves are looked
    ''' up by layer filter.
    ''' </summary>
    Private Function getDgmOutline(ByRef TrAct As Teigha.DatabaseServices.Transaction, selectManual As Boolean, MsgText As String, OutlineLayerFilter As String,
                                   reset As Boolean,
                                   createAutomaticallyIfNeeded As Boolean) As Boolean
        If Not IsValid_Outline OrElse reset Then
            pOutlineObjHandle = Nothing
            IsValid_GridXY = False
            Dim AcadDoc As Document = getAcadDoc()
            If AcadDoc IsNot Nothing Then
                'Database ist vorhanden
                If selectManual Then
                    Dim BorderId As Teigha.DatabaseServices.ObjectId = TORTERIOAcTools.selectSingleCurve_asID(TrAct, getAcadDoc(), MsgText, True)
                    If BorderId.IsValid AndAlso Not BorderId.IsErased Then pOutlineObjHandle = BorderId.Handle
                Else
                    ' An empty filter means all layers ("*"). Semicolons become commas, the
                    ' separator between filter patterns, so "A;B" becomes "A,B".
                    Dim LayerFilter As String = OutlineLayerFilter.Trim
                    If String.IsNullOrWhiteSpace(LayerFilter) Then
                        LayerFilter = "*"
                    Else
                        LayerFilter = LayerFilter.Replace(";", ",")
                    End If
                    Dim BorderIds As Teigha.DatabaseServices.ObjectIdCollection = TORTERIOAcTools.selectMultipleCurves(AcadDoc, "", LayerFilter, True, True, False, False, False, False)

                    If BorderIds IsNot Nothing Then
                        ' Only exactly one matching curve is accepted. Any other count adds an
                        ' error message and leaves the handle cleared.
                        If BorderIds.Count = 1 Then
                            'exakt 1 Id vorhanden
                            Dim BorderId As Teigha.DatabaseServices.ObjectId = BorderIds(0)
                            If BorderId.IsValid AndAlso Not BorderId.IsErased Then
                                pOutlineObjHandle = BorderId.Handle
                            Else
                                TORTERIOMessaging.MessageAdd2("No valid curve found In model-space matching layer-filter '" & LayerFilter & "'", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                            End If
                        Else
                            TORTERIOMessaging.MessageAdd2("More than on curve found in model-space matching layer-filter '" & LayerFilter & "', only one allowed.", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("No valid curve found in model-space matching layer-filter '" & LayerFilter & "'", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                    End If
                    'keine Id oder mehr als eine gefunden, also aus Outline-Layerfilter abgleiten
                    If OutlineObjHandle = Nothing Then
                        If createAutomaticallyIfNeeded Then
                            Dim newOutlineId As Teigha.DatabaseServices.ObjectId = getOutlineAutomatically(TrAct, AcadDoc.Database)
                            If newOutlineId.IsValid AndAlso Not newOutlineId.IsErased Then
                                pOutlineObjHandle = newOutlineId.Handle
                                TORTERIOMessaging.MessageAdd2("Outline has been created automatically", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
                            Else
                                TORTERIOMessaging.MessageAdd2("Outline could not be created automatically", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                            End If
                        End If
                    End If
                End If

                ' The handle is opened as a Polyline whichever path set it, and validPolyline
                ' decides whether it is kept.
                Dim actOutline As Teigha.DatabaseServices.Polyline = TrAct.GetObject(AcadDoc.Database.GetObjectId(False, OutlineObjHandle, 0), Teigha.DatabaseServices.OpenMode.ForRead)
                If validPolyline(actOutline) Then
                    'Handle in Block-Xrecors eintragen
                    Dim dgmBlockDef As Teigha.DatabaseServices.BlockTableRecord = TrAct.GetObject(getDgmBlockDefID, Teigha.DatabaseServices.OpenMode.ForWrite)
                    Dim dgmBlockDict As Teigha.DatabaseServices.DBDictionary = TrAct.GetObject(dgmBlockDef.ExtensionDictionary, Teigha.DatabaseServices.OpenMode.ForWrite)
                    Dim dgmProperties As Teigha.DatabaseServices.Xrecord = TrAct.GetObject(dgmBlockDict.GetAt(XRecName_Properties), Teigha.DatabaseServices.OpenMode.ForWrite)

                    If dgmProperties IsNot Nothing Then
                        If dgmProperties.Data IsNot Nothing Then
                            Dim resBuf() As Teigha.DatabaseServices.TypedValue = dgmProperties.Data.AsArray
                            ' Entry 8 of the Xrecord data is the outline handle slot, so the data
                            ' must already hold at least nine values. The other entries are
                            ' written back unchanged.
                            resBuf.SetValue(New Teigha.DatabaseServices.TypedValue(CInt(Teigha.DatabaseServices.DxfCode.ExtendedDataHandle), OutlineObjHandle), 8)
                            Dim newResBuf As New Teigha.DatabaseServices.ResultBuffer(resBuf)
                            dgmProperties.Data = newResBuf
                        End If
                    End If
                Else
                    ' A curve that fails validPolyline is reported, and its handle is cleared
                    ' again.
                    TORTERIOMessaging.MessageAdd2("Border on layer '" & OutlineLayerFilter & "was invalid", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                    pOutlineObjHandle = Nothing
                End If

            Else
                TORTERIOMessaging.MessageAdd2("No active AcadDocument/No current drawing loaded/active in AutoCAD", Nothing, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
                pOutlineObjHandle = Nothing
            End If
        End If
        ' When no new search was needed, this is the flag that was already True on entry.
        Return IsValid_Outline
    End Function
End Class
