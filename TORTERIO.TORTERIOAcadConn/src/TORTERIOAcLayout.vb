Option Strict Off
Option Explicit On

Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Colors
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Shared helpers for paper space layouts and their viewports. Failures are reported through
''' TORTERIOMessaging and signalled by False, Nothing or ObjectId.Null rather than by
''' exceptions.
''' </summary>
Public Class TORTERIOAcLayout
    ''' <summary>
    ''' Legt ein neues Layout an und kopiert eines aus einer externen Template-DWG
    ''' </summary>
    ''' <param name="AcadDoc">die Zeichnung, in der das Layout angelegt werden soll</param>
    ''' <param name="SourceFileName">DWG Template Datei</param>
    ''' <param name="SourceLayoutName">das Layout von dem aus dem Template kopiert werden soll</param>
    ''' <param name="DestLayoutName">der Name des neuen Destlayouts</param>
    ''' <param name="OverwriteExistingLayout">ob das eventuell schon vorhandene Layout gelöscht und durch das aktuelle ersetzt werden soll</param>
    ''' <param name="UseLocalLayout">OPTIONAL: Wenn auf TRUE gesetzt wird vorhergehend in der lokalen Zeichnung nach einem Layout mit dem Namen SourceLayoutName gesucht
    '''                              und nur wenn es dort nicht existiert wird es aus der Template-Datei kopiert.</param>
    ''' <param name="RetRegenWillBeRequired">Rückgabeparameter, der darauf hinweist, dass noch ein Neuaufbau erfolgen muss</param>
    ''' <param name="RegenDoc">gibt an, ob innerhalb der Funktion ein Neuaufbau des Dokuments erfolgen soll. Das ist insbesondere dann nötig,
    ''' wenn parallel von mehreren Programminstanzen auf dasselbe Dokument zugegriffen wird. Ansonsten kann hier False übergeben werden und
    ''' der Parameter RetRegenWillBeRequired verwendet werden</param>
    ''' <returns>ob das Layout erfolgreich angelegt werden konnte</returns>
    ''' <remarks></remarks>
    Public Shared Function createLayoutFromTemplate(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal SourceFileName As String, ByVal SourceLayoutName As String _
                                         , ByVal DestLayoutName As String, ByVal OverwriteExistingLayout As Boolean, ByVal UseLocalLayout As Boolean _
                                         , ByRef RetRegenWillBeRequired As Boolean, ByVal RegenDoc As Boolean, Optional ByVal ignoreXRefPartInLayernames As Boolean = False) As Boolean
        ' Copies a layout either within this drawing or from a template DWG. A local layout
        ' that already has the source name is renamed for the duration of the copy and then
        ' restored. Failures are logged and return False.
        Dim bRetVal As Boolean = False
        Dim objLayoutManager As Teigha.DatabaseServices.LayoutManager = Nothing
        Dim bLayoutRenamed As Boolean = False
        Try

            ' The layout manager works on the current drawing, while the template copy writes
            ' into AcadDoc.Database. AcadDoc is therefore expected to be the current document.
            objLayoutManager = Teigha.DatabaseServices.LayoutManager.Current
            'Layoutverwaltung initialisieren
            If objLayoutManager.LayoutCount > 254 Then
                'maximale Anzahl Layouts erreicht
                TORTERIOMessaging.MessageAdd2("Maximale Anzahl Layouts erreicht")
                Exit Try
            End If
            Dim idLayout As ObjectId = objLayoutManager.GetLayoutId(SourceLayoutName)
            ' The local copy is used only when SourceLayoutName exists in this drawing and
            ' UseLocalLayout is set. Otherwise the template path runs, and a local layout with
            ' that name is first renamed out of the way.
            If (idLayout.IsValid()) AndAlso (UseLocalLayout = True) Then
                Try
                    'lokales Layout kopieren
                    idLayout = objLayoutManager.GetLayoutId(DestLayoutName)
                    If (idLayout.IsValid()) AndAlso (OverwriteExistingLayout = True) Then
                        'Das zu kopierende Layout löschen
                        objLayoutManager.DeleteLayout(DestLayoutName)
                    End If
                    idLayout = objLayoutManager.GetLayoutId(DestLayoutName)
                    If (idLayout.IsValid() = False) Then
                        ' When DestLayoutName still exists because OverwriteExistingLayout is
                        ' False, the copy is skipped but the call still counts as success.
                        objLayoutManager.CopyLayout(SourceLayoutName, DestLayoutName)
                    End If

                    'This regen is required to update the Layout Tabs
                    RetRegenWillBeRequired = True

                    bRetVal = True

                Catch ex As System.Exception
                    TORTERIOMessaging.MessageAdd2("Error while copying layout / Fehler beim Kopieren des Layouts '" & SourceLayoutName & "'")
                    bRetVal = False
                End Try

            Else
                '    ganzzahliger Zähler
                Dim counter As Integer = 1

                'erstmal prüfen ob im Zeichnungstemplate bereits das SourceLayout existiert und das könnte Probleme geben.
                'Daher temporär umbenennen
                idLayout = objLayoutManager.GetLayoutId(SourceLayoutName)
                If (idLayout.IsValid()) Then
                    'Beispiel: Layout "000_Freigabe-Zeichnung" ist schon da. Dafür wird  eine Kopie aus dem Template erstellt. 
                    '          Das Problem ist, dass sonst vorher das gesamte Layout, welches schon da ist, gelöscht werden muss.

                    ' neuer Name: "000_Freigabe-Zeichnung001"
                    ' Suche wie weit man die Nummer setzen kann vor dem Namen: 
                    '    999 mögliche Kopieen sollten eigentlich langen

                    Do While (counter <= 1000)
                        ' Format with "#000" pads to three digits, so "Plan" with counter 7
                        ' gives "Plan007", and counter 1000 would give "Plan1000".
                        idLayout = objLayoutManager.GetLayoutId(SourceLayoutName & Microsoft.VisualBasic.Format(counter, "#000"))
                        If (idLayout.IsValid() = False) Then
                            'Nummer, die noch frei ist, gefunden
                            Exit Do
                        End If
                        'counter hochersetzen
                        counter += 1
                    Loop
                    ' The search stops at 1000 at most, so counter ends between 1 and 1001,
                    ' and only suffixes 001 to 999 are used. If all of them are taken, the
                    ' local layout keeps its name. The copy below is then skipped because
                    ' SourceLayoutName still exists, and the function still reports success.
                    If (counter < 1000) Then
                        'Temporär Umbenneung
                        ' Es ist nicht möglich über die Rückgabewert des Variable.RenameLayout(Danach) das Ergebnis
                        ' nachzuprüfen. Also wird später ein Idlayout gesucht.
                        objLayoutManager.RenameLayout(SourceLayoutName, SourceLayoutName & Microsoft.VisualBasic.Format(counter, "#000"))
                        ' This flag makes the end of this branch rename the layout back using
                        ' the same counter value, but only if SourceLayoutName is still free
                        ' by then. counter must not change after this point.
                        bLayoutRenamed = True
                    End If

                End If

                'das zu kopierende Templatelayout evtl. löschen, falls es bereits im Dokument existiert
                idLayout = objLayoutManager.GetLayoutId(DestLayoutName)
                If (idLayout.IsValid()) AndAlso (OverwriteExistingLayout = True) Then
                    objLayoutManager.DeleteLayout(DestLayoutName)
                End If

                'falls nach obigem Löschen kein Layout mit Namen SourceLayoutName existiert, das Layout kopieren
                idLayout = objLayoutManager.GetLayoutId(SourceLayoutName)
                ' Copy only when SourceLayoutName is free locally after the rename above, and
                ' DestLayoutName does not exist after the optional delete. If the destination
                ' is kept because it is not overwritten, the else branch reports success
                ' without touching it.
                If (idLayout.IsValid() = False) AndAlso (objLayoutManager.GetLayoutId(DestLayoutName).IsValid = False) Then

                    'Create the Database and source database 
                    'variables within the dialog 
                    Dim acSourceDb As Teigha.DatabaseServices.Database = Nothing '  As Database
                    Dim acSrcTrans As Teigha.DatabaseServices.Transaction = Nothing ' As Transaction
                    Dim acDestTrans As Teigha.DatabaseServices.Transaction = Nothing ' As Transaction

                    'This is wrapped in a try because the DWG 
                    'may be corrupted. 
                    Try
                        'Read the template drawing as the source database 
                        acSourceDb = New Teigha.DatabaseServices.Database(False, True)
                        ' A missing or unreadable file throws into the catch below, which logs
                        ' nothing, so the function returns False.
                        acSourceDb.ReadDwgFile(SourceFileName, Teigha.DatabaseServices.FileOpenMode.OpenForReadAndAllShare, True, "")

                        acSrcTrans = acSourceDb.TransactionManager.StartTransaction
                        Dim acSrcLayoutDic As Teigha.DatabaseServices.DBDictionary = acSrcTrans.GetObject(acSourceDb.LayoutDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead)
                        ' If the template has no layout named SourceLayoutName, nothing is
                        ' copied and bRetVal stays False. The regen below is still requested.
                        If acSrcLayoutDic.Contains(SourceLayoutName) Then
                            idLayout = acSrcLayoutDic.GetAt(SourceLayoutName)

                            Dim acSrcLayout As Teigha.DatabaseServices.Layout = idLayout.GetObject(OpenMode.ForRead)

                            'Get block table record from the layout and the 
                            'block table record enumerator 
                            Dim acSrcBtr As Teigha.DatabaseServices.BlockTableRecord = acSrcTrans.GetObject(acSrcLayout.BlockTableRecordId, Teigha.DatabaseServices.OpenMode.ForRead)

                            'Add all objects in Layouts block table record 
                            'to an object ID collection 
                            Dim acObjIdColl As New Teigha.DatabaseServices.ObjectIdCollection
                            'Change starts here 
                            For Each acObjId As Teigha.DatabaseServices.ObjectId In acSrcBtr
                                ' Every entity in the template layout's block, viewports
                                ' included, is collected for a single clone call.
                                acObjIdColl.Add(acObjId)
                            Next

                            'Start a transaction on the destination 
                            acDestTrans = AcadDoc.Database.TransactionManager.StartTransaction()
                            'Creates a block table record var for 
                            'the new layout to be copied to

                            'Create and define a block table record called *Paper_Space1 
                            Dim acDestBT As Teigha.DatabaseServices.BlockTable = acDestTrans.GetObject(AcadDoc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite)
                            Dim acNewBTR As New Teigha.DatabaseServices.BlockTableRecord()
                            Dim strBTRName As String = "*Paper_Space"
                            acNewBTR.Name = strBTRName

                            'Add new layout record to the Database 
                            acDestBT.Add(acNewBTR)
                            ' The record must be in the database before cloning, because its
                            ' ObjectId is the owner passed to WblockCloneObjects.
                            acDestTrans.AddNewlyCreatedDBObject(acNewBTR, True)

                            'Copy block objects from source to destination drawing
                            Dim idMap As New Teigha.DatabaseServices.IdMapping()
                            ' DuplicateRecordCloning.Ignore keeps this drawing's own layer and
                            ' linetype records where the names already exist. That is why the
                            ' viewport overrides below are mapped onto destination records by
                            ' name.
                            acSourceDb.WblockCloneObjects(acObjIdColl, acNewBTR.ObjectId, idMap, Teigha.DatabaseServices.DuplicateRecordCloning.Ignore, False)
                            'Geht mit WblockCloneObjects
                            'jetzt sollten eigentlich alle Dateien auch die Viewports kopiert sein --> WARUM?

                            Dim acSrcLayerTable As Teigha.DatabaseServices.LayerTable = acSrcTrans.GetObject(acSourceDb.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead)
                            Dim acDestLayerTable As Teigha.DatabaseServices.LayerTable = acDestTrans.GetObject(AcadDoc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead)
                            For Each item As IdPair In idMap
                                ' idMap also holds the layers, linetypes and other records the
                                ' entities refer to. Only cloned viewports need their layer
                                ' overrides and frozen layer lists carried over.
                                If (item.IsCloned = True) AndAlso (item.Key.ObjectClass.DxfName = "VIEWPORT") Then

                                    ' Key is the template viewport, and Value is its clone in
                                    ' this drawing.
                                    Dim acSrcViewPort As Viewport = CType(acSrcTrans.GetObject(item.Key, Teigha.DatabaseServices.OpenMode.ForRead), Viewport)
                                    Dim acDestViewPort As Viewport = CType(acDestTrans.GetObject(item.Value, Teigha.DatabaseServices.OpenMode.ForRead), Viewport)

                                    'compare the PlotStyle, Color, LTW, and LineType for
                                    'each layer in the Source and Destination drawings
                                    'within the ViewPort to see it was set by the user
                                    'if so it needs to be added back
                                    For Each LayId As ObjectId In acSrcLayerTable
                                        If LayId.IsValid() AndAlso (LayId.IsErased() = False) Then
                                            Dim acSrcLayRec As LayerTableRecord = acSrcTrans.GetObject(LayId, Teigha.DatabaseServices.OpenMode.ForRead)
                                            ' Layers are matched by name. A source layer with no
                                            ' destination layer of the same name gets no
                                            ' overrides.
                                            If (acDestLayerTable.Has(acSrcLayRec.Name) = True) Then
                                                Dim idDestLayerTableRecord As ObjectId = acDestLayerTable.Item(acSrcLayRec.Name)
                                                Dim acDestLayRec As LayerTableRecord = acDestTrans.GetObject(idDestLayerTableRecord, Teigha.DatabaseServices.OpenMode.ForRead)

                                                Dim SrcLayerVpProps As Teigha.DatabaseServices.LayerViewportProperties = acSrcLayRec.GetViewportOverrides(acSrcViewPort.ObjectId)
                                                Dim DestLayerVpProps As Teigha.DatabaseServices.LayerViewportProperties = acDestLayRec.GetViewportOverrides(acDestViewPort.ObjectId)
                                                If SrcLayerVpProps.IsColorOverridden = True Then

                                                    ' UpgradeOpen runs at most once per record; later
                                                    ' overrides find it already write-enabled.
                                                    If (acDestLayRec.IsWriteEnabled = False) Then
                                                        acDestLayRec.UpgradeOpen()
                                                    End If
                                                    DestLayerVpProps.Color = SrcLayerVpProps.Color

                                                End If
                                                If SrcLayerVpProps.IsLinetypeOverridden = True Then
                                                    Dim acSrcLtyRec As LinetypeTableRecord = acSrcTrans.GetObject(SrcLayerVpProps.LinetypeObjectId, Teigha.DatabaseServices.OpenMode.ForRead)
                                                    Dim acDestLtyTable As LinetypeTable = acDestTrans.GetObject(AcadDoc.Database.LinetypeTableId, Teigha.DatabaseServices.OpenMode.ForRead)
                                                    ' Linetype overrides are mapped by name. If this
                                                    ' drawing lacks the linetype, the override is
                                                    ' dropped rather than cloned.
                                                    If (acDestLtyTable.Has(acSrcLtyRec.Name) = True) Then
                                                        If (acDestLayRec.IsWriteEnabled = False) Then
                                                            acDestLayRec.UpgradeOpen()
                                                        End If
                                                        DestLayerVpProps.LinetypeObjectId = acDestLtyTable.Item(acSrcLtyRec.Name)
                                                    End If
                                                End If
                                                If SrcLayerVpProps.IsLineWeightOverridden = True Then
                                                    If (acDestLayRec.IsWriteEnabled = False) Then
                                                        acDestLayRec.UpgradeOpen()
                                                    End If
                                                    DestLayerVpProps.LineWeight = SrcLayerVpProps.LineWeight
                                                End If
                                                If SrcLayerVpProps.IsPlotStyleOverridden = True Then
                                                    'Nicht kopieren, weil sonst Fehlermeldung!!
                                                End If
                                            End If
                                        End If
                                    Next

                                    'Je nach Case werden die Layer abgeglichen
                                    'Wenn der Layer gesperrt wurde, dann auch in der Destination sperren bzw. den bereits gesperrten kopieren

                                    'Process the view frozen layers
                                    'This is done using the viewport frozen layer list instead of the normal layer frozen
                                    'layer list. 
                                    'If you use the Layer Freeze State list in the viewport you must use the overrides
                                    'to set the color,ltype,lw,ps,properties
                                    Dim acIDsFrozen As ObjectIdCollection = acSrcViewPort.GetFrozenLayers()
                                    Dim acIDsSolFreeze As New ObjectIdCollection

                                    'Ein ObjectIdCollection von LayerIDs in der Destination auffüllen
                                    If (acIDsFrozen Is Nothing = False AndAlso acIDsFrozen.Count > 0) Then
                                        For Each idLayFrozen As ObjectId In acIDsFrozen
                                            If idLayFrozen.IsValid AndAlso idLayFrozen.IsErased = False Then
                                                Dim acSrcLayRec As LayerTableRecord = acSrcTrans.GetObject(idLayFrozen, Teigha.DatabaseServices.OpenMode.ForRead)
                                                If acDestLayerTable.Has(acSrcLayRec.Name) Then

                                                    ' Frozen layers are collected as destination ids
                                                    ' because they are applied to the cloned viewport.
                                                    acIDsSolFreeze.Add(acDestLayerTable.Item(acSrcLayRec.Name))
                                                Else
                                                    'prüfen, ob der Layer mit einem Xref verbunden ist
                                                    If (ignoreXRefPartInLayernames = True AndAlso acSrcLayRec.Name.Contains("|") = True) Then
                                                        Dim LayerNameNoXRef As String = acSrcLayRec.Name
                                                        ' Mid is 1-based and IndexOf is 0-based, so the bar
                                                        ' itself is kept. "Base|Walls" becomes "*|Walls",
                                                        ' which findLayersByName matches against every
                                                        ' destination layer ending in "|WALLS", ignoring
                                                        ' case.
                                                        LayerNameNoXRef = "*" & Mid(LayerNameNoXRef, LayerNameNoXRef.IndexOf("|") + 1)
                                                        Dim listIDs As ObjectIdCollection = findLayersByName(acDestTrans, acDestLayerTable, LayerNameNoXRef)
                                                        If listIDs Is Nothing = False Then
                                                            For Each idLayOhneXRef As ObjectId In listIDs
                                                                acIDsSolFreeze.Add(idLayOhneXRef)
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        Next

                                        ' An empty list is not passed on, and the viewport is
                                        ' opened for write only when there is something to
                                        ' freeze.
                                        If (acIDsSolFreeze.Count > 0) Then
                                            If (acDestViewPort.IsWriteEnabled = False) Then
                                                acDestViewPort.UpgradeOpen()
                                            End If
                                            acDestViewPort.FreezeLayersInViewport(acIDsSolFreeze.GetEnumerator)
                                        End If
                                    End If

                                    Debug.Print("")
                                End If
                                Debug.Print("")
                            Next
                            'Change ends here

                            'get the Layout dictionary object for the destination database
                            Dim acDestlayDic As Teigha.DatabaseServices.DBDictionary = acDestTrans.GetObject(AcadDoc.Database.LayoutDictionaryId, Teigha.DatabaseServices.OpenMode.ForWrite)

                            'Create a new Layout object and make the new Block Table Record the
                            'associated Block by using the new BTR's object id vs. a default.  If
                            'you don't use the new BTR you must still define a new Block Table
                            'Record
                            'Define a new layout object, set layout name and add
                            'it to the Layout dictionary 
                            Dim acNewLayout As New Teigha.DatabaseServices.Layout()
                            ' The name is set before AddToLayoutDictionary, which registers
                            ' the layout and ties it to acNewBTR as its paper space block.
                            acNewLayout.LayoutName = DestLayoutName
                            acNewLayout.AddToLayoutDictionary(AcadDoc.Database, acNewBTR.ObjectId)

                            'Notify the system that the object was newly
                            'created and is to be added to the database 
                            acDestTrans.AddNewlyCreatedDBObject(acNewLayout, True)

                            'Copy Layout Objects from the source database
                            'to the destination database once object is 
                            'created 
                            acNewLayout.CopyFrom(acSrcLayout)

                            'Get the PlotSettings Dictionary in the Destination 
                            'Database 
                            Dim acDestPlotSetDic As Teigha.DatabaseServices.DBDictionary = CType(acDestTrans.GetObject(AcadDoc.Database.PlotSettingsDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)

                            'now check to see if we need to add the Plot Settings
                            If Not String.IsNullOrEmpty(acNewLayout.PlotSettingsName) Then
                                If acDestPlotSetDic.Contains(acNewLayout.PlotSettingsName) = False Then
                                    acDestPlotSetDic.UpgradeOpen()
                                    Dim acDestPlotSettings As New Teigha.DatabaseServices.PlotSettings(acNewLayout.ModelType)

                                    acDestPlotSettings.PlotSettingsName = acNewLayout.PlotSettingsName
                                    'copy the PlotSetting Dictionary to the 
                                    'Destination database for use with the Layout 
                                    acDestPlotSettings.AddToPlotSettingsDictionary(AcadDoc.Database)
                                    acDestTrans.AddNewlyCreatedDBObject(acDestPlotSettings, True)

                                    'Copy objects from source PlotSetting dictionary to
                                    'destination PlotSetting dictionary 
                                    'I can do it this way to pre-create the 
                                    'object then get it and copy to the empty object. 
                                    Dim acSrcPlotSetDic As Teigha.DatabaseServices.DBDictionary = CType(acSrcTrans.GetObject(acSourceDb.PlotSettingsDictionaryId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
                                    Dim acSrcPS As Teigha.DatabaseServices.PlotSettings = CType(acSrcTrans.GetObject(acSrcPlotSetDic.GetAt(acNewLayout.PlotSettingsName), Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.PlotSettings)
                                    acDestPlotSettings.CopyFrom(acSrcPS)
                                End If
                            End If

                            ' The source transaction is disposed without a commit because
                            ' nothing in the template is changed.
                            acSrcTrans.Dispose()
                            acSrcTrans = Nothing

                            ' This is the only commit. An exception anywhere before it leaves
                            ' the destination transaction to be disposed in Finally, which
                            ' discards the new block table record and the new layout together.
                            acDestTrans.Commit()
                            acDestTrans.Dispose()
                            acDestTrans = Nothing

                            bRetVal = True
                        End If
                    Catch es As System.Exception
                        TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen des Layouts '" & DestLayoutName & "'", es)
                    Finally
                        'Ensure that any open transactions are aborted 
                        If (acSrcTrans Is Nothing = False) Then
                            ' This also runs on an early exit or an exception. The source
                            ' transaction ends before its database is disposed.
                            acSrcTrans.Dispose()
                            acSrcTrans = Nothing
                        End If
                        If (acSourceDb Is Nothing = False) Then
                            acSourceDb.Dispose()
                            acSourceDb = Nothing
                        End If
                        If (acDestTrans Is Nothing = False) Then
                            acDestTrans.Dispose()
                            acDestTrans = Nothing
                        End If
                    End Try

                    ' This runs whether or not the copy above succeeded.
                    If RegenDoc Then
                        AcadDoc.Editor.Regen()
                    Else
                        RetRegenWillBeRequired = True
                    End If
                Else
                    bRetVal = True
                End If 'layout copy

                'falls ehemaliges Duplicate-Layout wieder umbenennen
                If bLayoutRenamed = True AndAlso objLayoutManager.GetLayoutId(SourceLayoutName).IsValid = False Then
                    'muss das Originallayout wieder umbenennen, falls was SCHieF geht
                    objLayoutManager.RenameLayout(SourceLayoutName & Microsoft.VisualBasic.Format(counter, "#000"), SourceLayoutName)
                End If
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler beim Erstellen des Layouts '" & DestLayoutName & "'")
            bRetVal = False
        Finally
            If (objLayoutManager Is Nothing = False) Then
                objLayoutManager.Dispose()
            End If
        End Try
        createLayoutFromTemplate = bRetVal
    End Function

    ''' <summary>
    ''' erstellt ein neues Ausgabelayout in der gegeben Zeichnung.
    ''' </summary>
    ''' <param name="AcadDocDB">Die Database, in der das Layout erstellt werden soll</param>
    ''' <param name="DestLayoutName">Der Name des zu erzeugenden Layouts</param>
    ''' <param name="PC3Name">der Name der Druckerkonfiguration</param>
    ''' <param name="PageFormatName">der Name des Papierformats</param>
    ''' <param name="OverwriteExistingLayout">gibt an, ob das eventuell schon vorhandene Layout gelöscht und durch ein neues ersetzt werden soll</param>
    ''' <param name="LandScape">Landscape</param>
    ''' <returns>
    ''' Null: Layout konnte nicht erstellt werden
    ''' ObjectId des Layouts
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function createLayout(ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal DestLayoutName As String _
                                         , ByVal PC3Name As String, ByVal PageFormatName As String _
                                         , ByVal OverwriteExistingLayout As Boolean, ByVal LandScape As Boolean) As ObjectId
        Dim RetObjectID As ObjectId = ObjectId.Null
        Dim objLayoutManager As Teigha.DatabaseServices.LayoutManager = Nothing
        Try

            objLayoutManager = Teigha.DatabaseServices.LayoutManager.Current
            'Prüfen, ob bereits ein Layout mit dem angegebenen Namen vorhanden ist
            Dim idLayout As ObjectId = ObjectId.Null
            idLayout = objLayoutManager.GetLayoutId(DestLayoutName)
            ' When overwriting, the current layout is switched to Model first, so the layout
            ' being deleted is not the current one.
            If (idLayout.IsValid()) AndAlso (idLayout.IsErased = False) Then
                'Das Layout existiert bereits
                If (OverwriteExistingLayout = True) Then
                    'Das zu kopierende Layout löschen
                    Teigha.DatabaseServices.LayoutManager.Current.CurrentLayout = "Model"
                    objLayoutManager.DeleteLayout(DestLayoutName)
                Else
                    'Das bestehende Layout wird einfach verwendet
                    RetObjectID = objLayoutManager.GetLayoutId(DestLayoutName)
                End If
            End If

            ' An existing layout that is kept is returned as it is, and its plot settings are
            ' not changed.
            If (RetObjectID.IsValid() = False) Then
                'Layout muss noch erzeugt werden
                If objLayoutManager.LayoutCount > 254 Then
                    'maximale Anzahl Layouts erreicht
                    TORTERIOMessaging.MessageAdd2("Error creating layout, maximum number of layouts reached.")
                    ' The layout limit is checked only when a new layout has to be created.
                    Exit Try
                End If
                idLayout = objLayoutManager.CreateLayout(DestLayoutName)
                Dim tr As Transaction = Nothing
                Try
                    objLayoutManager.CurrentLayout = DestLayoutName

                    ' The layout id comes from LayoutManager.Current while the transaction
                    ' runs on AcadDocDB, so AcadDocDB must be the current drawing's database.
                    tr = AcadDocDB.TransactionManager.StartTransaction()
                    Dim lay As Teigha.DatabaseServices.Layout = tr.GetObject(objLayoutManager.GetLayoutId(DestLayoutName), OpenMode.ForWrite)
                    Dim ps As PlotSettings = New Teigha.DatabaseServices.PlotSettings(lay.ModelType)
                    ' Starting from the layout's own settings keeps every value that is not
                    ' set below.
                    ps.CopyFrom(lay)
                    ' All layouts created here share this plot settings name.
                    ps.PlotSettingsName = "OoC_RasterPlot"
                    Dim psv As Teigha.DatabaseServices.PlotSettingsValidator = Teigha.DatabaseServices.PlotSettingsValidator.Current
                    ' Spaces in the page format name become underscores, so "ISO A3" is passed
                    ' as "ISO_A3". An unknown PC3 or format throws. The layout created above
                    ' then remains, but ObjectId.Null is returned.
                    psv.SetPlotConfigurationName(ps, PC3Name, PageFormatName.Replace(" ", "_"))
                    psv.SetPlotType(ps, Teigha.DatabaseServices.PlotType.Layout)

                    psv.SetUseStandardScale(ps, True)
                    psv.SetStdScaleType(ps, Teigha.DatabaseServices.StdScaleType.StdScale1To1)
                    psv.SetPlotPaperUnits(ps, Teigha.DatabaseServices.PlotPaperUnit.Millimeters)
                    ps.ScaleLineweights = False
                    psv.RefreshLists(ps)

                    ps.ShadePlot = Teigha.DatabaseServices.PlotSettingsShadePlotType.AsDisplayed
                    ps.ShadePlotResLevel = Teigha.DatabaseServices.ShadePlotResLevel.Normal
                    ps.PrintLineweights = True
                    ps.PlotTransparency = False
                    ps.PlotPlotStyles = False
                    ps.DrawViewportsFirst = True
                    ps.PlotHidden = False

                    ' Landscape is produced by rotating the plot 90 degrees on the chosen
                    ' paper.
                    If LandScape Then
                        ' landscape
                        psv.SetPlotRotation(ps, Teigha.DatabaseServices.PlotRotation.Degrees090)
                    Else
                        ' portrait
                        psv.SetPlotRotation(ps, Teigha.DatabaseServices.PlotRotation.Degrees000)
                    End If
                    psv.SetZoomToPaperOnUpdate(ps, True)

                    ' ps is never added to the plot settings dictionary. It only carries the
                    ' values that CopyFrom writes back into the layout.
                    lay.PlotSettingsName = "OoC_RasterPlot"
                    lay.CopyFrom(ps)

                    tr.Commit()

                    RetObjectID = idLayout
                Catch ex As System.Exception
                    TORTERIOMessaging.MessageAdd2("Error creating layout", ex)
                    RetObjectID = ObjectId.Null
                Finally
                    If (tr Is Nothing = False) Then
                        tr.Dispose()
                        tr = Nothing
                    End If
                End Try
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error creating layout '" & DestLayoutName & "'.", ex)
            RetObjectID = ObjectId.Null
        End Try
        createLayout = RetObjectID
    End Function
    Public Shared Function createLayout(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal DestLayoutName As String _
                         , ByVal PC3Name As String, ByVal PageFormatName As String _
                         , ByVal OverwriteExistingLayout As Boolean, ByVal LandScape As Boolean) As ObjectId
        ' Overload for a document; it works on the document's Database.
        Return createLayout(AcadDoc.Database, DestLayoutName, PC3Name, PageFormatName, OverwriteExistingLayout, LandScape)
    End Function


    ''' <summary>
    ''' Sucht alle Layers mit dem angegebenen Namen. Statt des Layernamens kann auch ein Filter, wie sie von "Like" von VB verwendet werden, angegeben werden
    ''' </summary>
    ''' <param name="TrAct">Aktive Transaktion auf das Dokument</param>
    ''' <param name="LayTab">Die Layertable</param>
    ''' <param name="LayerNameFilter">Zu suchender Layername. Auch Platzhalter erlaubt, wie sie von VB.Like erlaubt sind, um z.B. auch Layer mit XrefParts zu finden</param>
    ''' <returns>Gibt eine Liste der ObjectID zurück, die die gefundenen Layer repräsentieren  
    ''' oder Null, wenn kein Layer gefunden wurde
    ''' </returns>
    ''' <remarks></remarks>
    Private Shared Function findLayersByName(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef LayTab As Teigha.DatabaseServices.LayerTable, ByVal LayerNameFilter As String) As ObjectIdCollection
        Dim RetVal As ObjectIdCollection = New ObjectIdCollection()
        Dim strFindeName As String = LayerNameFilter.Trim().ToUpper
        If (TrAct Is Nothing = False) AndAlso (LayTab Is Nothing = False) AndAlso (String.IsNullOrEmpty(LayerNameFilter) = False) Then

            For Each intLay As Teigha.DatabaseServices.ObjectId In LayTab
                If intLay.IsValid = True AndAlso intLay.IsErased = False Then
                    Dim LayRec As LayerTableRecord = CType(TrAct.GetObject(intLay, OpenMode.ForRead), LayerTableRecord)
                    ' Both sides are upper-cased, so the match ignores case. Like also treats
                    ' "?", "#" and "[" in the filter as wildcards.
                    If LayRec.Name.ToUpper Like strFindeName Then RetVal.Add(intLay)
                End If
            Next
        End If
        ' No match returns Nothing rather than an empty collection, so callers test for
        ' Nothing.
        If (RetVal Is Nothing = False) AndAlso (RetVal.Count = 0) Then
            RetVal = Nothing
        End If
        findLayersByName = RetVal
    End Function


    ''' <summary>
    ''' löscht das Layout, dass angegeben wurde.
    ''' </summary>
    ''' <param name="LayoutName">Name des zu löschenden Layouts</param>
    ''' <returns>Gibt zurück, ob das Layout erfolgreich gelöscht wurde.</returns>
    ''' <remarks></remarks>
    Public Shared Function deleteLayout(ByVal LayoutName As String) As Boolean
        ' A layout that does not exist counts as deleted. Only an exception from DeleteLayout
        ' returns False.
        Dim bRetval As Boolean = True
        Dim objLayoutManager As Teigha.DatabaseServices.LayoutManager = Nothing
        Try
            objLayoutManager = Teigha.DatabaseServices.LayoutManager.Current
            Dim idLayout As ObjectId = objLayoutManager.GetLayoutId(LayoutName)
            'ObjectId kann nur gelöschten werden, wenn es noch existiert
            If (idLayout.IsValid()) Then
                objLayoutManager.DeleteLayout(LayoutName)
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler beim Löschen des Layouts '" & LayoutName & "'", ex)
            bRetval = False
        Finally
            If (objLayoutManager Is Nothing = False) Then
                objLayoutManager.Dispose()
                objLayoutManager = Nothing
            End If
        End Try
        deleteLayout = bRetval
    End Function


    ''' <summary>
    ''' übergibt ein Layout aus der Database zurück
    ''' </summary>
    ''' <param name="TrAct">gerade laufende Transaktion</param>
    ''' <param name="AcadDocDB">Database aus der das Layout geholt werden soll</param>
    ''' <param name="LayoutName">Name des Layouts, das zurückgegeben werden soll</param>
    ''' <param name="OpenMode">OpenMode</param>
    ''' <returns>
    ''' Nothing: Layout nicht gefunden
    ''' ansonsten das angegebene Layout
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function getLayout(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal LayoutName As String, ByVal OpenMode As Teigha.DatabaseServices.OpenMode) As Teigha.DatabaseServices.Layout
        Dim RetVal As Teigha.DatabaseServices.Layout = Nothing
        ' A missing transaction, a missing database or an empty name return Nothing without a
        ' message. A lookup error is logged and also returns Nothing.
        If (TrAct Is Nothing = False) AndAlso (AcadDocDB Is Nothing = False) AndAlso (LayoutName Is Nothing = False) _
                AndAlso (LayoutName.Length > 0) Then
            Dim acLayoutDict As Teigha.DatabaseServices.DBDictionary = Nothing
            Dim lID As Teigha.DatabaseServices.ObjectId = Nothing
            Dim LayoutObj As Teigha.DatabaseServices.Layout = Nothing
            Try
                If AcadDocDB.LayoutDictionaryId.IsValid Then
                    acLayoutDict = CType(TrAct.GetObject(AcadDocDB.LayoutDictionaryId, OpenMode.ForRead), Teigha.DatabaseServices.DBDictionary)
                    If (acLayoutDict.Contains(LayoutName) = True) Then
                        lID = acLayoutDict.GetAt(LayoutName)
                        If (lID.IsValid() = True) Then
                            LayoutObj = CType(TrAct.GetObject(lID, OpenMode), Teigha.DatabaseServices.Layout)
                        End If
                        If (LayoutObj Is Nothing = False) Then
                            RetVal = LayoutObj
                        End If
                    End If
                End If
            Catch ex As System.Exception
                TORTERIOMessaging.MessageAdd2("Auf Layout '" & LayoutName & "' kann nicht zugegriffen werden")
            End Try
        End If
        getLayout = RetVal
    End Function

    ''' <summary>
    ''' friert in einem Ansichtsfenster den angegebenen Layer ein
    ''' Wenn dafür der Layer erzeugt werden muss, dann wird als Farbe die Standardfarbe für Viewportobjekte verwendet
    ''' </summary>
    ''' <param name="ViewPortID">Objekt-ID des Ansichtsfensters, das bearbeitet werden soll</param>
    ''' <param name="LayerNamesToFreeze">Die Namen der Layer, die unsichtbar werden sollen. 
    ''' Mehrere Layer können durch ; getrennt auch in gleichem String angegeben werden.
    ''' Es wird nicht geprüft, ob der Layer tatsächlich existiert.</param>
    ''' <returns>
    '''   true, wenn es sich um ein gültiges Viewport-Element handelt und die Parameter übergeben wurden
    '''   und false sonst
    ''' </returns>
    ''' <remarks></remarks>
    Public Shared Function ViewportFreezeLayer(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByVal ViewPortID As Teigha.DatabaseServices.ObjectId, ByVal LayerNamesToFreeze As String) As Boolean
        Dim bRetVal As Boolean = True
        Try
            ' An id that is not a viewport fails the cast and ends in the catch with False.
            Dim ViewPort As Teigha.DatabaseServices.Viewport = CType(TrAct.GetObject(ViewPortID, Teigha.DatabaseServices.OpenMode.ForWrite), Teigha.DatabaseServices.Viewport)
            ' A viewport without XData is rejected like an invalid id and returns False.
            If Not (ViewPort Is Nothing) AndAlso Not (ViewPort.XData Is Nothing) Then

                Dim lLayersID As Teigha.DatabaseServices.ObjectIdCollection = New Teigha.DatabaseServices.ObjectIdCollection
                ' "A;;B" gives "A", "" and "B". The empty entry is skipped, and non-empty
                ' entries go to createLayer untrimmed.
                Dim arrLayerList() As String = LayerNamesToFreeze.Split(";"c)
                If arrLayerList IsNot Nothing AndAlso arrLayerList.GetUpperBound(0) >= 0 Then
                    For Each strLayer As String In arrLayerList
                        If strLayer.Trim().Length > 0 Then
                            ' Each name goes through createLayer, so a layer that does not
                            ' exist yet is created rather than skipped.
                            Dim IDLayer As Teigha.DatabaseServices.ObjectId = TORTERIOAcTools.createLayer(TrAct, ViewPortID.Database, strLayer, 7, -1, 0.0,
                                                                                                 "", True, False, 0)
                            If (IDLayer.IsValid) Then
                                lLayersID.Add(IDLayer)
                            End If
                        End If
                    Next
                    ' If no layer id was obtained, the viewport is left unchanged and True is
                    ' still returned.
                    If (lLayersID.Count > 0) Then
                        ViewPort.FreezeLayersInViewport(lLayersID.GetEnumerator())
                    End If
                End If

            Else
                TORTERIOMessaging.MessageAdd2("übergebene ViewPort-ObjectID nicht gültig")
                bRetVal = False
            End If
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Fehler bei Layerstatus in Ansichtsfenster setzen", ex)
            bRetVal = False
        End Try
        ViewportFreezeLayer = bRetVal
    End Function


    ''' <summary>
    ''' ruft die Aktivierung des Ansichtsfensters über Acad AcedSetCurrentVPort auf
    ''' </summary>
    ''' <param name="Viewport">Viewport der zu aktivieren ist</param>
    ''' <returns>true, wenn erfolgreich, false sonst</returns>
    ''' <remarks></remarks>
    Public Shared Function setCurrentViewport(ByRef Viewport As Teigha.DatabaseServices.Viewport) As Boolean
        Dim blnViewPortSetActive As Boolean = True
        Try
            ' The native object behind Viewport is passed on, so the viewport must stay open
            ' while this runs.
            AcadVersionSpecific.acedSetCurrentVPort(Viewport.UnmanagedObject)
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Error setting active viewport", ex, TORTERIOMessaging.MsgTypes.ErrorEmergency)
            blnViewPortSetActive = False
        End Try
        setCurrentViewport = blnViewPortSetActive
    End Function

End Class
