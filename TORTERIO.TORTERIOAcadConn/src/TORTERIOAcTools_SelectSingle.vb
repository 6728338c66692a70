' Interactive selection helpers that prompt the user in the BricsCAD editor and return picked
' objects as ObjectIds, opened DBObjects or selection sets. Most single-pick routines share one
' loop: prompt with GetEntity or GetNestedEntity, open the picked id through a transaction, test
' it against the requested class name, block name or curve state, then either accept it, report
' the wrong type and prompt again, or stop on cancel. Routines that return an ObjectId may start
' and dispose their own transaction, because an id stays usable once the transaction ends.
' Routines that return an opened DBObject need the caller's transaction, which must stay open
' while the object is used. Opening by id goes through getObjectByObjectID and block names come
' from getBlockName, so both must accept the transaction passed here.
Imports BricscadApp
Imports BricscadDb
Imports Teigha
Imports Bricscad
Imports TDb = Teigha.DatabaseServices
Imports System.Runtime.InteropServices
Imports System.Diagnostics
Imports Cursors = System.Windows.Forms.Cursors
Imports System.Windows.Forms

Partial Public Class TORTERIOAcTools

    ''' <summary>Selektieren von Objekten (cross window mode / Option F).</summary>
    ''' <param name="AcadEditor">[in] aktuelle Zeichnung</param>
    ''' <param name="LayerName">[in] Layername der selektierten Objekte</param>
    ''' <param name="modelSpaceOnly">[in] nur Objekte im Modell-Layout selektieren</param>
    ''' <param name="Pnt1">[in/out] Selektionsfenster, 1. Punkt (oben-links wählen)</param>
    ''' <param name="Pnt2">[in/out] Selektionsfenster. 2. Punkt (unten-rechts wählen)</param>
    ''' <returns>selektierte Objekte</returns>
    Public Shared Function getSelectionSet_WindowCrossing(ByRef AcadEditor As Bricscad.EditorInput.Editor,
                                                          LayerName As String, ModelSpaceOnly As Boolean,
                                                          Pnt1 As Teigha.Geometry.Point3d,
                                                          Pnt2 As Teigha.Geometry.Point3d) As Bricscad.EditorInput.SelectionSet
        ' Nothing is the result for a cancelled prompt, a non-OK status and any exception, which
        ' the empty Catch swallows.
        getSelectionSet_WindowCrossing = Nothing
        Try
            Dim AcadResult As Bricscad.EditorInput.PromptSelectionResult
            Dim FilterList As New Teigha.DatabaseServices.ResultBuffer
            ' LayoutName filters on the layout an entity belongs to, so only entities in the
            ' "Model" layout pass, not those in paper-space layouts.
            If ModelSpaceOnly = True Then FilterList.Add(New Teigha.DatabaseServices.TypedValue(Teigha.DatabaseServices.DxfCode.LayoutName, "Model"))
            ' A blank or whitespace-only layer name adds no layer filter. When both filters are
            ' present, an entity must match the layout and the layer.
            If Not LayerName Is Nothing AndAlso LayerName.Trim.Length > 0 Then FilterList.Add(New Teigha.DatabaseServices.TypedValue(Teigha.DatabaseServices.DxfCode.LayerName, LayerName))
            ' With no filter entries the unfiltered overload is called, so no SelectionFilter is
            ' ever built from an empty array.
            If FilterList.AsArray.GetLength(0) > 0 Then
                Dim SelFilter1 As New Bricscad.EditorInput.SelectionFilter(FilterList.AsArray)
                AcadResult = AcadEditor.SelectCrossingWindow(Pnt1, Pnt2, SelFilter1)
            Else
                AcadResult = AcadEditor.SelectCrossingWindow(Pnt1, Pnt2)
            End If
            ' Any status other than OK, such as a cancel or an empty crossing window, leaves the
            ' result as Nothing.
            If Not AcadResult Is Nothing AndAlso AcadResult.Status = Bricscad.EditorInput.PromptStatus.OK Then

                getSelectionSet_WindowCrossing = AcadResult.Value
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Selektieren eines kompletten Objektes (Bezeichnung als alle weiteren Optionen)
    ''' Funktionalität ist von TORTERIOAcCon-20AC auf TORTERIO-15AC portiert worden.
    ''' </summary>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="MsgText">[in] Meldungstext an Anwender</param>
    ''' <param name="TypeString">[in] Class-Name, kann auch VB-style Like sein (* und ? sind erlaubt)</param>
    ''' <returns>selektiertes Objekt</returns>
    Public Overloads Shared Function selectSingle_byGeomName_asID(ByRef TrAct As TDb.Transaction, ByRef AcadDoc As Bricscad.ApplicationServices.Document, MsgText As String, TypeString As String) As Teigha.DatabaseServices.ObjectId
        ' On Error Resume Next skips any failing statement, for example a GetObject on an
        ' unreadable id, instead of leaving the routine, so the loop keeps running on the values
        ' already set.
        On Error Resume Next
        Dim RetID As Teigha.DatabaseServices.ObjectId = Teigha.DatabaseServices.ObjectId.Null
        '*** 11-BricsCAD-05: InvalidTransAction...
        Dim transAelock As TDb.Transaction = Nothing
        ' Without a caller transaction a temporary one is started. This works here because only
        ' the ObjectId leaves the routine, and the id stays valid after the transaction is
        ' disposed.
        If IsNothing(TrAct) Then
            transAelock = AcadDoc.Database.TransactionManager.StartTransaction
        Else
            transAelock = TrAct
        End If
        ' The loop repeats only after a wrong pick. An accepted pick or any non-OK prompt status
        ' leaves it.
        Do While True
            TORTERIOAcConn.AcSetFocus()
            Dim ObjOpts As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + MsgText)
            ' Objects on locked layers can be picked because they are only read here.
            ObjOpts.AllowObjectOnLockedLayer = True
            Dim ObjResult As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(ObjOpts)

            If ObjResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
                Dim acEntity As TDb.DBObject = transAelock.GetObject(ObjResult.ObjectId, TDb.OpenMode.ForRead)
                ' A pick matches in three ways: by short .NET type name (e.g. "Line"), by full
                ' type name (e.g. "Teigha.DatabaseServices.Line"), or by a case-insensitive VB
                ' Like test of the COM ObjectName against TypeString, so "ACDB*LINE" accepts both
                ' lines and polylines.
                If Not acEntity Is Nothing AndAlso
                   ((acEntity.GetType.Name = TypeString OrElse
                     acEntity.GetType.FullName = TypeString) OrElse
                    acEntity.AcadObject.ObjectName.ToUpper Like TypeString.ToUpper) Then

                    RetID = acEntity.ObjectId
                    Exit Do

                ElseIf Not acEntity Is Nothing Then
                    ' The hint shows only the text after the last dot.
                    ' "Teigha.DatabaseServices.Line" yields "Line", and a TypeString without a dot
                    ' gives LastIndexOf = -1, so Substring(0) shows the whole string.
                    TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" + TypeString.Substring(TypeString.LastIndexOf(".") + 1) + "' sein)",
                                            True, False, True)
                    RetID = Teigha.DatabaseServices.ObjectId.Null
                End If

            Else
                RetID = Teigha.DatabaseServices.ObjectId.Null
                ' A cancel or any other non-OK status ends the prompt with ObjectId.Null.
                Exit Do
            End If
        Loop

        ' Only a transaction started here is disposed, and it is not committed. The caller's
        ' transaction is left open for the caller to finish.
        If TrAct Is Nothing AndAlso Not transAelock Is Nothing Then
            transAelock.Dispose()
            transAelock = Nothing
        End If
        Return RetID
        On Error GoTo 0
    End Function


    ''' <summary>
    ''' Selektieren eines kompletten Objektes, Varianete mit ID-Rückgabewert
    ''' </summary>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="MsgText">[in] Meldungstext an Anwender</param>
    ''' <param name="TypeString">[in] Class-Name, kann auch VB-style Like sein (* und ? sind erlaubt)</param>
    ''' <returns>selektiertes Objekt</returns>
    Public Overloads Shared Function selectSingle_byGeomName_asID(ByRef TrAct As TDb.Transaction,
                                                          ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                          MsgText As String, TypeString() As String) As Teigha.DatabaseServices.ObjectId

        ' Same transaction handling as the single-pattern overload, but matching is an exact
        ' lookup in a list and a wrong pick ends the prompt instead of repeating it.
        selectSingle_byGeomName_asID = Teigha.DatabaseServices.ObjectId.Null
        Dim transAelock As TDb.Transaction = Nothing
        If IsNothing(TrAct) Then
            transAelock = AcadDoc.Database.TransactionManager.StartTransaction
        Else
            transAelock = TrAct
        End If
        Do While True

            Try

                Dim acEntity As TDb.DBObject = Nothing
                Dim objOpts As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + MsgText)
                ' AllowNone lets the user press Enter without picking. That leaves acEntity as
                ' Nothing, which falls to the final Else and ends with ObjectId.Null.
                objOpts.AllowNone = True
                Dim acResult As Bricscad.EditorInput.PromptEntityResult = Nothing
                ' The inner Try logs failures of GetEntity or GetObject and keeps acEntity as
                ' Nothing, so the outer checks treat the case like an empty pick and exit.
                Try
                    acResult = AcadDoc.Editor.GetEntity(objOpts)
                    If Not acResult Is Nothing AndAlso acResult.Status = Bricscad.EditorInput.PromptStatus.OK Then

                        acEntity = transAelock.GetObject(acResult.ObjectId, TDb.OpenMode.ForRead)

                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion (OOC+FDO?)", ex,
                                                          TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                End Try

                ' Array.IndexOf compares whole strings case-sensitively, so entries must equal the
                ' full .NET type name or the COM ObjectName exactly. Wildcards are not interpreted
                ' here, despite the summary.
                If Not acEntity Is Nothing AndAlso (System.Array.IndexOf(TypeString, acEntity.GetType().ToString) >= 0 OrElse
                                                  System.Array.IndexOf(TypeString, acEntity.AcadObject.ObjectName) >= 0) Then

                    selectSingle_byGeomName_asID = acEntity.ObjectId
                    Exit Do

                ElseIf Not acEntity Is Nothing Then
                    ' Unlike the single-pattern overload, a wrong pick is reported once and the
                    ' routine returns ObjectId.Null without prompting again.
                    TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt",
                                True, False, True)
                    Exit Do
                Else
                    Exit Do
                End If
            Catch ex1 As System.Runtime.InteropServices.COMException
                ' A COM exception, raised for example when the AcadObject access fails, ends the
                ' selection quietly with ObjectId.Null. Other exceptions are logged first.
                selectSingle_byGeomName_asID = Teigha.DatabaseServices.ObjectId.Null
                Exit Do
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex,
                                                      TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                selectSingle_byGeomName_asID = Teigha.DatabaseServices.ObjectId.Null
                Exit Do
            End Try
        Loop

        If TrAct Is Nothing AndAlso Not transAelock Is Nothing Then
            transAelock.Dispose()
            transAelock = Nothing
        End If
    End Function

    ''' <summary>
    ''' Selektieren eines kompletten Objektes, Varianete mit Objekt-Rückgabewert
    ''' </summary>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="MsgText">[in] Meldungstext an Anwender</param>
    ''' <param name="TypeString">[in] Class-Name, kann auch VB-style Like sein (* und ? sind erlaubt)</param>
    ''' <returns>selektiertes Objekt</returns>
    <System.Obsolete("Invalid usage of TransAction for BricsCAD")>
    Public Overloads Shared Function selectSingle_byGeomName(ByRef TrAct As TDb.Transaction,
                                                          ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                          MsgText As String, TypeString As String,
                                                          OpenMode As TDb.OpenMode, Optional breakOnNoSelection As Boolean = True) As Teigha.DatabaseServices.DBObject
        ' Errors are skipped statement by statement, so a failure while opening or testing a pick
        ' leaves the current value of the result in place and the loop continues.
        On Error Resume Next
        selectSingle_byGeomName = Nothing
        '*** 11-BricsCAD-05: InvalidTransAction...
        Dim transAelock As TDb.Transaction = Nothing
        ' The returned DBObject lives in the transaction it was opened in. Without a caller
        ' transaction the routine only warns and returns Nothing without prompting, so callers
        ' must always pass an open transaction and keep it open while using the object.
        If IsNothing(TrAct) Then

            '*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            If Debugger.IsAttached Then
                ' The message box appears only under a debugger. Otherwise the warning goes to the
                ' messaging log with type All.
                MsgBox("BricsCAD invalid TransAction usage, " +
                "object return after TrAct.commit results in crashes, (TORTERIOAcTools.selectSingle_byGeomName)")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing,
                                                      TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            Exit Function
            'BricsCAD Problem with Transaction

        Else
            transAelock = TrAct
        End If

        Do While True
            TORTERIOAcConn.AcSetFocus()
            Dim objOpts1 As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + MsgText)
            ' breakOnNoSelection sets AllowNone, so when True, Enter counts as a valid "no pick"
            ' result and ends the prompt through the non-OK branch.
            objOpts1.AllowNone = breakOnNoSelection
            objOpts1.AllowObjectOnLockedLayer = True
            Dim acResult As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(objOpts1)
            ' Any status other than OK ends the loop with Nothing, so Enter, cancel and other
            ' errors look the same to the caller.
            If acResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
                ' The object is opened directly in the requested OpenMode before its type is
                ' tested, so a wrong pick is also opened, in that mode, before being rejected.
                selectSingle_byGeomName = getObjectByObjectID(transAelock, acResult.ObjectId, OpenMode)
                ' Type matching follows the ObjectId overload: short or full .NET name exactly, or
                ' a case-insensitive Like on the COM ObjectName.
                If Not selectSingle_byGeomName Is Nothing AndAlso
                   ((selectSingle_byGeomName.GetType.Name = TypeString OrElse
                     selectSingle_byGeomName.GetType.FullName = TypeString) OrElse
                    selectSingle_byGeomName.AcadObject.ObjectName.ToUpper Like TypeString.ToUpper) Then
                    Exit Do
                ElseIf Not selectSingle_byGeomName Is Nothing Then
                    ' After a wrong pick the result is reset and the user is prompted again. Only
                    ' an accepted object or a non-OK status ends the loop.
                    TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" + TypeString.Substring(TypeString.LastIndexOf(".") + 1) + "' sein)",
                                            True, False, True)
                    selectSingle_byGeomName = Nothing
                End If

            Else
                selectSingle_byGeomName = Nothing
                Exit Do
            End If
        Loop

        If TrAct Is Nothing AndAlso Not transAelock Is Nothing Then

            '*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            transAelock.Dispose()
            transAelock = Nothing
            'BricsCAD Problem with Transaction

        End If
        On Error GoTo 0
    End Function

    <System.Obsolete("Invalid usage of TransAction for BricsCAD")>
    Public Overloads Shared Function selectSingle_byGeomName(ByRef TrAct As TDb.Transaction,
                                                          ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                          MsgText As String, TypeString() As String,
                                                          OpenMode As TDb.OpenMode, Optional exitOnInvalidObject As Boolean = True) As Teigha.DatabaseServices.DBObject

        ' List-based variant that returns the opened object. It matches entries exactly by full
        ' type name or COM ObjectName, with no wildcards.
        selectSingle_byGeomName = Nothing
        '*** 11-BricsCAD-05: InvalidTransAction...
        Dim transAelock As TDb.Transaction = Nothing
        ' As with the single-pattern overload, a missing caller transaction produces only a
        ' warning and a Nothing result, with no prompt shown.
        If IsNothing(TrAct) Then

            'BricsCAD Problem with Transaction
            If Debugger.IsAttached Then
                MsgBox("BricsCAD invalid TransAction usage, " +
                "object return after TrAct.commit results in crashes, (TORTERIOAcTools.selectSingle_byGeomName)")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing,
                                                      TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            Exit Function
            'BricsCAD Problem with Transaction

        Else
            transAelock = TrAct
        End If

        Do While True
            Try

                Dim acEntity As TDb.DBObject = Nothing
                Dim objOpts As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + MsgText)
                ' AllowNone is False, so pressing Enter does not give an OK result. acEntity stays
                ' Nothing and the loop ends.
                objOpts.AllowNone = False
                Dim acResult As Bricscad.EditorInput.PromptEntityResult = Nothing
                Try
                    acResult = AcadDoc.Editor.GetEntity(objOpts)
                    If Not acResult Is Nothing AndAlso acResult.Status = Bricscad.EditorInput.PromptStatus.OK Then

                        ' The pick is opened in the caller's transaction with the requested
                        ' OpenMode, so the returned object is valid only while that transaction is
                        ' open.
                        acEntity = getObjectByObjectID(transAelock, acResult.ObjectId, OpenMode)

                    End If
                Catch ex As Exception
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion (OOC+FDO?)", ex,
                                                          TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                End Try

                ' The full .NET type name (e.g. "Teigha.DatabaseServices.Circle") or the COM
                ' ObjectName must equal one array entry exactly, including case.
                If Not acEntity Is Nothing AndAlso (System.Array.IndexOf(TypeString, acEntity.GetType().ToString) >= 0 OrElse
                                                  System.Array.IndexOf(TypeString, acEntity.AcadObject.ObjectName) >= 0) Then

                    selectSingle_byGeomName = acEntity
                    Exit Do

                ElseIf Not acEntity Is Nothing Then
                    TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt",
                                True, False, True)
                    ' exitOnInvalidObject = False keeps prompting after a wrong pick until a
                    ' matching object, an empty pick or an exception ends the loop.
                    If exitOnInvalidObject Then
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Catch ex1 As System.Runtime.InteropServices.COMException
                ' A COM exception ends the loop quietly with Nothing. Any other exception is
                ' logged with ErrorLog before returning Nothing.
                selectSingle_byGeomName = Nothing
                Exit Do
            Catch ex As Exception
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Objektselektion", ex,
                                                      TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.ErrorLog, False, Nothing)
                selectSingle_byGeomName = Nothing
                Exit Do
            End Try
        Loop

        If TrAct Is Nothing AndAlso Not transAelock Is Nothing Then

            '*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            transAelock.Dispose()
            transAelock = Nothing
            'BricsCAD Problem with Transaction

        End If
    End Function

    <System.Obsolete("Invalid usage of TransAction for BricsCAD")>
    Public Overloads Shared Function selectSingle_byGeomName(ByRef TrAct As TDb.Transaction,
                                                          ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                          MsgText As String, TypeString As String,
                                                          OpenMode As TDb.OpenMode,
                                                          ByRef SnapMode As Integer,
                                                          ByRef RetPoint As Teigha.Geometry.Point3d) As TDb.DBObject
        selectSingle_byGeomName = Nothing
        ' The current OSMODE is saved before anything else, so it can be restored after the pick
        ' even if the routine exits early.
        Dim z_os As Integer = CInt(Bricscad.ApplicationServices.Application.GetSystemVariable("OSMODE"))
        Dim transAelock As TDb.Transaction = Nothing
        ' The Finally block always runs, even on an early Exit Function or a swallowed exception,
        ' and restores the saved OSMODE whenever SnapMode is not -1.
        Try
            ' A missing caller transaction gives a warning and an early exit with Nothing. OSMODE
            ' has not been changed at that point, so restoring the saved value in Finally leaves
            ' it as it was.
            If IsNothing(TrAct) Then

                '*** 11-BricsCAD-05: InvalidTransAction...
                'BricsCAD Problem with Transaction
                If Debugger.IsAttached Then
                    MsgBox("BricsCAD invalid TransAction usage, " +
                    "object return after TrAct.commit results in crashes, (TORTERIOAcTools.selectSingle_byGeomName)")
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing,
                                                          TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                Exit Function
                'BricsCAD Problem with Transaction

            Else
                transAelock = TrAct
            End If

            ' SnapMode -1 leaves OSMODE untouched. Any other value applies for the prompt and is
            ' passed back unchanged through the ByRef argument.
            If SnapMode <> -1 Then Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", SnapMode)

            Do While True
                ' The string-only GetEntity overload is used, so none of the custom options of the
                ' other routines, such as locked-layer picking, are set here.
                Dim acResult As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(vbNewLine + MsgText)
                If acResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
                    selectSingle_byGeomName = getObjectByObjectID(transAelock, acResult.ObjectId, OpenMode)

                    ' Matching uses the full .NET type name exactly, or a case-insensitive Like on
                    ' the COM ObjectName. The short type name is not checked in this overload.
                    If Not selectSingle_byGeomName Is Nothing AndAlso
                        (selectSingle_byGeomName.GetType.ToString() = TypeString OrElse
                        selectSingle_byGeomName.AcadObject.ObjectName.ToUpper Like TypeString.ToUpper) Then
                        ' RetPoint is set only for an accepted pick, to the point where the user
                        ' clicked on the entity. On cancel or a wrong type it keeps the caller's
                        ' value.
                        RetPoint = acResult.PickedPoint
                        Exit Do
                    ElseIf Not selectSingle_byGeomName Is Nothing Then
                        TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" + TypeString.Substring(TypeString.LastIndexOf(".") + 1) + "' sein)",
                                                True, False, True)
                        selectSingle_byGeomName = Nothing
                    End If

                Else
                    selectSingle_byGeomName = Nothing
                    Exit Do
                End If
            Loop

        Catch ex As Exception
        Finally

            ''*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            If IsNothing(TrAct) AndAlso Not transAelock Is Nothing Then
                transAelock.Dispose()
                transAelock = Nothing
            End If
            'BricsCAD Problem with Transaction

            If SnapMode <> -1 Then Bricscad.ApplicationServices.Application.SetSystemVariable("OSMODE", z_os)

        End Try
    End Function

    ''' <summary>
    ''' Selektieren einer BlockReferenz mit ganz spezifischem Namen
    ''' </summary>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="BlockName">[in] Blockname der gesuchten ATTACH-Instance</param>
    ''' <returns>selektierte ObjectID</returns>
    ''' <remarks>-solange ESC-drücken bei Selektion liefert Fehlermeldung und invalid ObjectID zurück</remarks>
    Public Shared Function selectSingle_byBlockName(ByRef TrAct As TDb.Transaction,
                                                    ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                    BlockName As String, MsgText As String) As Teigha.DatabaseServices.ObjectId
        ' ObjectId.Null is returned on cancel and on any exception. The exception is only written
        ' to the debug output.
        selectSingle_byBlockName = TDb.ObjectId.Null
        Try
            Dim z_msg As String = "BlockReferenz wählen: "
            ' An empty or Nothing MsgText falls back to the default block prompt.
            If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then z_msg = MsgText
            Dim acOpts As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + z_msg)
            acOpts.SetRejectMessage("falscher ElementTyp gewählt")
            ' AddAllowedClass restricts picks to BlockReference, so the editor rejects other
            ' entities with the reject message before they reach this code. That makes the CType
            ' below a valid cast.
            acOpts.AddAllowedClass(GetType(TDb.BlockReference), True)
            acOpts.AllowObjectOnLockedLayer = False
            ' A status that is neither OK nor Cancel, for example an empty pick, repeats the
            ' prompt.
            Do While True
                Dim z_acadres As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(acOpts)
                If z_acadres.Status = Bricscad.EditorInput.PromptStatus.OK Then
                    Dim z_blkref As TDb.BlockReference = CType(getObjectByObjectID(TrAct, z_acadres.ObjectId, TDb.OpenMode.ForRead), TDb.BlockReference)
                    ' Both names are upper-cased before comparing, so the test is case-insensitive
                    ' in both the exact and the wildcard branch.
                    Dim z_blockname As String = getBlockName(TrAct, z_blkref, True).ToUpper
                    ' Like is used only when BlockName contains * or ?. For example "VALVE*"
                    ' accepts a block "Valve_01", because "VALVE_01" Like "VALVE*" is True.
                    ' Without wildcards the names must be equal.
                    If BlockName.IndexOf("*"c) > -1 OrElse BlockName.IndexOf("?"c) > -1 Then
                        If z_blockname Like BlockName.ToUpper Then
                            selectSingle_byBlockName = z_acadres.ObjectId
                            Exit Do
                        Else
                            TORTERIOAcConn.AcSendMessage("Falscher Blockname ausgewählt (sollte wie '" + BlockName + "' sein)",
                                                    True, False, True)
                        End If
                    Else
                        If z_blockname = BlockName.ToUpper Then
                            selectSingle_byBlockName = z_acadres.ObjectId
                            Exit Do
                        Else
                            TORTERIOAcConn.AcSendMessage("Falscher Blockname ausgewählt (sollte '" + BlockName + "' sein)",
                                                    True, False, True)
                        End If
                    End If
                ElseIf z_acadres.Status = Bricscad.EditorInput.PromptStatus.Cancel Then
                    ' Cancel is the only status that stops the prompt without a valid block.
                    selectSingle_byBlockName = TDb.ObjectId.Null
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            Debug.Print("Fehler beim Selektieren einer BlockReferenz")
        End Try
    End Function

    ''' <summary>
    ''' Selektieren einer BlockReferenz mit ganz spezifischem Namen
    ''' </summary>
    ''' <param name="TrAct">[in] aktuelle Transaction</param>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="BlockNames">[in] Blockname der gesuchten ATTACH-Instance</param>
    ''' <returns>selektierte ObjectID</returns>
    ''' <remarks>-solange ESC-drücken bei Selektion liefert Fehlermeldung und invalid ObjectID zurück
    ''' Gesuchte Blocknamen können mit OR (,) getrennt übergeben werden - es erfolgt immer eine Verifikation!</remarks>
    Public Overloads Shared Function selectSingle_byBlockNames(ByRef TrAct As TDb.Transaction,
                                                    ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                    BlockNames As String,
                                                    MsgText As String,
                                                    OpenMode As TDb.OpenMode) As TDb.BlockReference
        selectSingle_byBlockNames = Nothing
        ' The ObjectId overload handles the prompt and name check. This overload only opens the
        ' result in the requested mode.
        Dim objID As TDb.ObjectId = selectSingle_byBlockNames(TrAct, AcadDoc, BlockNames, MsgText)
        ' ObjectId.Null from a cancel is not valid, so no open is tried. An id whose object was
        ' erased is skipped as well.
        If objID.IsValid AndAlso Not objID.IsErased Then
            Try
                ' TryCast returns Nothing instead of throwing if the opened object is not a
                ' BlockReference. Only failures inside the open reach the Catch and its message.
                selectSingle_byBlockNames = TryCast(getObjectByObjectID(TrAct, objID, OpenMode), TDb.BlockReference)
            Catch ex As Exception
                TORTERIOAcConn.AcSendMessage("Blockselektion fehlgeschlagen", True, False, True)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Single-Selektieren einer BlockReferenz mit ganz spezifischem Namen
    ''' </summary>
    ''' <param name="TrAct">[in] aktuelle Transaction</param>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="BlockNames">[in] Blockname der gesuchten ATTACH-Instance</param>
    ''' <returns>selektierte ObjectID</returns>
    ''' <remarks>solange ESC-drücken bei Selektion liefert Fehlermeldung und invalid ObjectID zurück, Blockname darf W-Cards enthalten!</remarks>
    Public Overloads Shared Function selectSingle_byBlockNames(ByRef TrAct As TDb.Transaction,
                                                    ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                    BlockNames As String, MsgText As String) As TDb.ObjectId
        ' BlockNames is a comma-separated list whose items may contain wildcards. The result stays
        ' ObjectId.Null on cancel, on an empty pick and on any exception.
        selectSingle_byBlockNames = TDb.ObjectId.Null
        Try
            ' Wrapping the upper-cased list in commas lets each exact name be found as ",NAME,".
            ' For "Pump,Valve*" the search string is ",PUMP,VALVE*,", so block "pump" matches
            ' through ",PUMP,", while "PUMPX" does not match as a prefix.
            Dim z_blocknames As String = "," + BlockNames.ToUpper + ","
            Dim z_msg As String = "BlockReferenz wählen: "
            If Not MsgText Is Nothing AndAlso MsgText.Length > 0 Then z_msg = MsgText
            Dim acOpts As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + z_msg)
            acOpts.SetRejectMessage("falscher ElementTyp gewählt")
            acOpts.AddAllowedClass(GetType(TDb.BlockReference), True)
            acOpts.AllowObjectOnLockedLayer = False
            ' AllowNone lets Enter finish without a pick. That status carries an invalid ObjectId
            ' and leaves through the last branch of the loop.
            acOpts.AllowNone = True
            Do While True
                Dim z_acadres As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(acOpts)
                ' Requiring a valid ObjectId together with OK keeps the cast and the getBlockName
                ' call from running on an empty id.
                If z_acadres.Status = Bricscad.EditorInput.PromptStatus.OK AndAlso
                    z_acadres.ObjectId.IsValid Then
                    Dim z_blkref As TDb.BlockReference = CType(getObjectByObjectID(TrAct, z_acadres.ObjectId, TDb.OpenMode.ForRead), TDb.BlockReference)
                    Dim z_blockname As String = getBlockName(TrAct, z_blkref, True).ToUpper
                    ' An exact name is looked up first, and wildcards are tried only when that
                    ' fails and the list contains * or ?.
                    If z_blocknames.IndexOf("," + z_blockname + ",") >= 0 Then
                        selectSingle_byBlockNames = z_acadres.ObjectId
                    ElseIf z_blocknames.IndexOfAny("*?".ToCharArray) >= 0 Then
                        ' Splitting ",PUMP,VALVE*," gives "", "PUMP", "VALVE*", "". Only the items
                        ' containing wildcards are tested with Like, so "VALVE_2" matches
                        ' "VALVE*".
                        Dim BlockNames_array() As String = z_blocknames.Split(","c)
                        For Each blkname As String In BlockNames_array
                            If blkname.IndexOfAny("*?".ToCharArray) >= 0 Then
                                If z_blockname Like blkname Then
                                    selectSingle_byBlockNames = z_acadres.ObjectId
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    ' The result still being ObjectId.Null means neither test matched. The user
                    ' sees the actual block name and is prompted again.
                    If selectSingle_byBlockNames.IsValid Then
                        Exit Do
                    Else
                        TORTERIOAcConn.AcSendMessage("Falscher Blocktyp ausgewählt (Blockname '" + z_blockname + "' entspricht keinem Blocknamen, der zu selektieren wäre)",
                                                True, False, True)
                    End If
                ElseIf z_acadres.Status = Bricscad.EditorInput.PromptStatus.Cancel Then
                    ' Cancel ends the loop with ObjectId.Null. So does any other status whose
                    ' ObjectId is invalid, such as an empty pick.
                    Exit Do
                ElseIf Not z_acadres.ObjectId.IsValid Then
                    Exit Do
                End If
            Loop
        Catch ex As Exception
            Debug.Print("Fehler beim Selektieren einer BlockReferenz")
        End Try
    End Function

    ''' <summary>
    ''' Selektieren eines verschachtelten Objektes (z.B. innerhalb einer BlockReferenz)
    ''' </summary>
    ''' <param name="TrAct">[in] aktuelle Transaction</param>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="MsgText">[in] Meldungstext an Anwender</param>
    ''' <param name="TypeString">[in] Class-Name, kann auch VB-style Like sein (* und ? sind erlaubt)</param>
    ''' <param name="OpenMode">[in] in welchem open-Mode soll das gefundene Objekt geöffnet werden</param>
    ''' <param name="ErrText">[in] Meldungstext bei falschem Elementtyp</param>
    ''' <param name="RetPnt">[out] gewählter Punkt</param>
    ''' <returns>selektiertes Objekt</returns>
    <System.Obsolete("Invalid usage of TransAction for BricsCAD")>
    Public Shared Function selectSingleNested_byGeomName(ByRef TrAct As TDb.Transaction,
                                                         ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                         MsgText As String, TypeString As String,
                                                         OpenMode As TDb.OpenMode,
                                                         Optional ErrText As String = "",
                                                         Optional ByRef RetPnt() As Double = Nothing) As TDb.DBObject
        ' Errors are skipped statement by statement, so a failing open or property access leaves
        ' the current result value and the loop goes on.
        On Error Resume Next
        selectSingleNested_byGeomName = Nothing
        Dim transAelock As TDb.Transaction = Nothing
        ' Unlike the other DBObject routines, this one does not exit after warning about a missing
        ' transaction. It goes on to prompt, with transAelock still Nothing.
        If IsNothing(TrAct) Then

            '*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            If Debugger.IsAttached Then
                MsgBox("BricsCAD invalid TransAction usage, " +
                "object return after TrAct.commit results in crashes, (TORTERIOAcTools.selectSingleNested_byGeomName)")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing,
                                                      TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If

        Else
            transAelock = TrAct
        End If

        Do While True
            ' GetNestedEntity lets the user pick an entity inside a block reference, and the
            ' returned ObjectId is that of the nested entity itself.
            Dim acResult As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetNestedEntity(vbNewLine + MsgText)
            If acResult.Status = Bricscad.EditorInput.PromptStatus.OK Then
                selectSingleNested_byGeomName = getObjectByObjectID(transAelock, acResult.ObjectId, OpenMode)
                ' Matching uses the full .NET type name exactly, or a case-insensitive Like on the
                ' COM ObjectName.
                If Not selectSingleNested_byGeomName Is Nothing AndAlso
                    (selectSingleNested_byGeomName.GetType.ToString() = TypeString OrElse
                    selectSingleNested_byGeomName.AcadObject.ObjectName.ToUpper Like TypeString.ToUpper) Then
                    ' RetPnt receives only as many coordinates as it has elements. A two-element
                    ' array gets X and Y, a one-element array only X, and Nothing skips the point
                    ' entirely.
                    If Not RetPnt Is Nothing Then
                        If RetPnt.GetUpperBound(0) >= 0 Then RetPnt(0) = acResult.PickedPoint.X
                        If RetPnt.GetUpperBound(0) >= 1 Then RetPnt(1) = acResult.PickedPoint.Y
                        If RetPnt.GetUpperBound(0) >= 2 Then RetPnt(2) = acResult.PickedPoint.Z
                    End If
                    Exit Do
                Else
                    ' Here a pick that opened as Nothing also counts as wrong and triggers the
                    ' message. A non-empty ErrText replaces the default hint built from the last
                    ' part of TypeString.
                    If Not ErrText Is Nothing AndAlso ErrText.Length > 0 Then
                        TORTERIOAcConn.AcSendMessage(ErrText, True, False, True)
                    Else
                        TORTERIOAcConn.AcSendMessage("Falscher Elementtyp ausgewählt (sollte '" + TypeString.Substring(TypeString.LastIndexOf(".") + 1) + "' sein)",
                                                True, False, True)
                    End If
                    selectSingleNested_byGeomName = Nothing
                End If

            Else
                selectSingleNested_byGeomName = Nothing
                Exit Do
            End If
        Loop

        ' Only a transaction started here would be disposed. In this routine transAelock is set
        ' only from TrAct, so the caller's transaction is always left open.
        If IsNothing(TrAct) AndAlso Not transAelock Is Nothing Then
            transAelock.Dispose()
            transAelock = Nothing
        End If
        On Error GoTo 0
    End Function

    ''' <summary>
    ''' Multiple-Selektieren von Objekten auf dem gleichen Layer wie ein Muster-Objekt,
    ''' die verschiedenen Text-Optionen ermöglichen einen bessere Menu-Steuerung.
    ''' Es wird angeboten, auch die anderen Elemente auszuwählen.
    ''' </summary>
    ''' <param name="TrAct">[in] aktuelle Transaction</param>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="MsgText">[in] Meldungstext beim Muster-Objekt</param>
    ''' <param name="ModelSpaceOnly">[in] nur Elemente auf Layer im Modellbereich suchen</param>
    ''' <param name="SelectManual">[in] Bedingung, dass die anderen Elemente manuell selektiert werden sollen</param>
    ''' <returns>selektierten Elemente</returns>
    ''' <remarks>solange ESC-drücken bei 'gleich wie' liefert Fehlermeldung und leeres Selectionset</remarks>
    Public Shared Function selectMultiple_byLayerShow(ByRef TrAct As TDb.Transaction,
                                                      ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                                      MsgText As String, ModelSpaceOnly As Boolean, SelectManual As Boolean,
                                                      MsgText2 As String) As Bricscad.EditorInput.SelectionSet
        ' Nothing is returned when the sample pick is cancelled, when the object cannot be opened,
        ' or when any exception occurs, which is logged with type All.
        selectMultiple_byLayerShow = Nothing
        Try
            ' The sample entity is picked with the plain prompt string, so none of the focus or
            ' locked-layer options of the other routines apply.
            Dim acSelRes As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(MsgText)
            If acSelRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
                Dim acSelObj As TDb.DBObject = getObjectByObjectID(TrAct, acSelRes.ObjectId,
                                                                   TDb.OpenMode.ForRead)
                If Not acSelObj Is Nothing Then
                    ' Only the sample's layer name is used. The CType to Entity throws for
                    ' non-entity objects, and the Catch logs that case.
                    Dim z_layer As String = CType(acSelObj, TDb.Entity).Layer
                    Dim z_editor As Bricscad.EditorInput.Editor = AcadDoc.Editor
                    ' getSelectionSet receives the sample's layer together with the model-space
                    ' and manual-selection flags and the second prompt, and its result is returned
                    ' unchanged.
                    selectMultiple_byLayerShow = getSelectionSet(z_editor, z_layer,
                                                   ModelSpaceOnly, SelectManual, MsgText2)
                End If
            End If
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei 'selectMultiple_byLayerShow'", ex,
                                                  TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Selektieren einer Kurve (entweder offen oder geschlossen).
    ''' </summary>
    ''' <param name="AcadDoc">[in] aktuelle Zeichnung</param>
    ''' <param name="MsgText">[in] Meldung bei Operation</param>
    ''' <param name="OpenMode">[in] in welchem open-Mode soll das gefundene Objekt geöffnet werden</param>
    ''' <param name="CheckClosed">[in] True= rückweittgehende Prüfung, bis geschlossene Kurve gefunden ist
    ''' bei mehrfachen Nestings</param>
    ''' <returns>selektierte Kurve (oder Nothing)</returns>
    <System.Obsolete("Invalid usage of TransAction for BricsCAD, use 'selectSingleCurve_asID' instead")>
    Public Shared Function selectSingleCurve(ByRef TrAct As TDb.Transaction,
                                             ByRef AcadDoc As Bricscad.ApplicationServices.Document,
                                             ByVal MsgText As String,
                                             ByVal OpenMode As TDb.OpenMode,
                                             ByVal CheckClosed As Boolean) As TDb.Curve
        ' Returns the picked object cast to Curve, opened in the caller's transaction, or Nothing
        ' on cancel.
        selectSingleCurve = Nothing
        Dim transAelock As TDb.Transaction = Nothing

        ' A missing caller transaction produces only a warning. The routine still prompts, and
        ' transAelock stays Nothing.
        If IsNothing(TrAct) Then

            '*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            If Debugger.IsAttached Then
                MsgBox("BricsCAD invalid TransAction usage, " +
                "object return after TrAct.commit results in crashes, (TORTERIOAcTools.selectSingleCurve)")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("BricsCAD invalid TransAction usage", Nothing,
                                                      TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            'BricsCAD Problem with Transaction

        Else
            transAelock = TrAct
        End If

        Do While True
            TORTERIOAcConn.AcSetFocus()
            Dim acOpts As New Bricscad.EditorInput.PromptEntityOptions(vbNewLine + MsgText)
            ' Curves on locked layers can be picked as well.
            acOpts.AllowObjectOnLockedLayer = True
            Dim acSelRes As Bricscad.EditorInput.PromptEntityResult = AcadDoc.Editor.GetEntity(acOpts)
            If acSelRes.Status = Bricscad.EditorInput.PromptStatus.OK Then
                ' TryCast turns any non-curve pick, such as text or a block reference, into
                ' Nothing, which is handled as a wrong type below.
                selectSingleCurve = TryCast(getObjectByObjectID(transAelock, acSelRes.ObjectId, OpenMode),
                                            TDb.Curve)
                If Not selectSingleCurve Is Nothing Then
                    ' With CheckClosed, an open curve is rejected and the user is prompted again,
                    ' so a polyline is accepted only if its Closed property is True.
                    If CheckClosed = True Then
                        If selectSingleCurve.Closed = True Then
                            Exit Do
                        Else
                            selectSingleCurve = Nothing
                            TORTERIOAcConn.AcSendMessage(vbCr + "gewähltes Element ist nicht geschlossen", True, False, True)
                        End If
                    Else
                        Exit Do
                    End If
                Else
                    ' The leading vbCr returns the cursor to the start of the command-line row
                    ' before the message is written.
                    TORTERIOAcConn.AcSendMessage(vbCr + "Falscher Elementtyp ausgewählt", True, False, True)
                    selectSingleCurve = Nothing
                End If
            Else
                ' Cancel or any other non-OK status ends the loop with Nothing. Wrong picks never
                ' end it.
                selectSingleCurve = Nothing
                Exit Do
            End If
        Loop

        If IsNothing(TrAct) AndAlso Not transAelock Is Nothing Then

            '*** 11-BricsCAD-05: InvalidTransAction...
            'BricsCAD Problem with Transaction
            transAelock.Dispose()
            transAelock = Nothing
            'BricsCAD Problem with Transaction

        End If
    End Function


End Class
