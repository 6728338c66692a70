''' <summary>
''' Connects the plugin to the host CAD application. It caches the document collection and exposes
''' the active document, editor, database and COM objects, and it wraps command-line messages,
''' synchronous command input, focus handling, block clipping, coordinate conversion and palette
''' undocking. AcConnect fills the shared pAcadDocManager and AcDisConnect clears it, but
''' AcadDocCOLL also fills it lazily, so the accessors work even if AcConnect was never called.
''' Document, editor, database and COM document are read anew from the active MDI document on each
''' access, so they follow document switches. Native calls are delegated to AcadVersionSpecific, and
''' the 32/64-bit choice is cached once in shared fields; many members swallow or log their own
''' exceptions instead of throwing.
''' </summary>
Public Class TORTERIOAcConn

    Private Declare Function SetFocus Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr
    ''' <summary>
    ''' Cached result of the platform check; it only has meaning once pRunning32BIT_evaluated is
    ''' True.
    ''' </summary>
    Private Shared pRunning32BIT As Boolean = True
    Private Shared pRunning32BIT_evaluated As Boolean = False

    Private Shared pAcadDocManager As Bricscad.ApplicationServices.DocumentCollection

    ''' <summary>
    ''' Passes the arrays straight through to AcadVersionSpecific and returns its status unchanged;
    ''' the same holds for acedSSFree and acedSSetFirst.
    ''' </summary>
    Public Shared Function acedSSAdd(ByVal eName() As Long, ByVal sName() As Long, ByVal Result() As Long) As Integer
        Return AcadVersionSpecific.acedSSAdd(eName, sName, Result)
    End Function

    Public Shared Function acedSSFree(ByVal sName() As Long) As Integer
        Return AcadVersionSpecific.acedSSFree(sName)
    End Function


    Public Shared Function acedSSetFirst(ByVal pset() As Long, ByVal unused() As Long) As Integer
        Return AcadVersionSpecific.acedSSetFirst(pset, unused)
    End Function

    Public Shared Function running32BIT(ByVal OutputMessage As Boolean) As Boolean
        ' The PLATFORM system variable is read only on the first call. Later calls return the
        ' cached value, and OutputMessage only has an effect on that first call.
        If pRunning32BIT_evaluated = False Then
            ' Counts as 32-bit unless "64" occurs after the first character. For example, any text
            ' containing "x64" gives False, and text with no "64" at all gives True.
            pRunning32BIT = Bricscad.ApplicationServices.Application.GetSystemVariable("PLATFORM").ToString.IndexOf("64") <= 0
            pRunning32BIT_evaluated = True
            If OutputMessage Then AcSendMessage(vbCrLf & "TORTERIOTools: running on 32bit = " & pRunning32BIT.ToString, True)
        End If
        running32BIT = pRunning32BIT
    End Function


    Public Shared Function acdbGetAdsName(ByVal Name() As Long, ByVal ObjID As Teigha.DatabaseServices.ObjectId) As Integer
        ' Chooses the 32-bit or 64-bit variant from the cached platform check, so the first call
        ' here triggers that check silently.
        If running32BIT(False) Then Return AcadVersionSpecific.acdbGetAdsName32(Name, ObjID)
        Return AcadVersionSpecific.acdbGetAdsName64(Name, ObjID)
    End Function

    ''' <summary>
    ''' Returns whether the document collection is now cached. If reading DocumentManager fails, the
    ''' error is skipped, the field stays Nothing and the result is False.
    ''' </summary>
    Public Shared Function AcConnect() As Boolean
        'Wird aus der Initialize Function gerufen.
        On Error Resume Next
        If pAcadDocManager Is Nothing Then
            pAcadDocManager = Bricscad.ApplicationServices.Application.DocumentManager
        End If
        AcConnect = IsInitialized()
        On Error GoTo 0
    End Function


    ''' <summary>
    ''' Only clears the cached collection; AcadDocCOLL refills it on its next access.
    ''' </summary>
    Public Shared Sub AcDisConnect()
        On Error Resume Next
        If pAcadDocManager Is Nothing = False Then
            pAcadDocManager = Nothing
        End If
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Writes to the active editor's command line, or shows a message box when no document is open.
    ''' Exceptions from either path are swallowed. The message is still logged when SendToMessaging
    ''' is set, even if displaying it failed; RundDoEvents has no effect.
    ''' </summary>
    Public Shared Sub AcSendMessage(ByVal Message As String, Optional ByVal SendCrLf As Boolean = True, Optional ByVal RundDoEvents As Boolean = False, Optional SendToMessaging As Boolean = True)
        Try
            If AcadDocEditor_Current IsNot Nothing Then
                AcadDocEditor_Current.WriteMessage(Message & IIf(SendCrLf, vbCrLf, "").ToString)
                If RundDoEvents Then

                End If
            Else
                MsgBox(Message)
            End If
        Catch ex As Exception

        End Try
        If SendToMessaging Then TORTERIOTools.TORTERIOMessaging.MessageAdd2("MsgToAcad: " & Message, Nothing, CType(64, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
    End Sub

    ''' <summary>
    ''' Entfernt Leerzeichen am Anfang und Ende der Nachricht und werden je nach Parameter ein LF, einCR, ein LF oder ein CR eingefügt.
    ''' </summary>
    ''' <param name="Message"></param>
    ''' <param name="SendLFBefore"></param>
    ''' <param name="SendCrBefore"></param>
    ''' <param name="SendLFAfter"></param>
    ''' <param name="SendCRAfter"></param>
    ''' <remarks></remarks>
    Public Shared Sub AcSendMessage(ByVal Message As String, ByVal SendLFBefore As Boolean, ByVal SendCrBefore As Boolean, ByVal SendLFAfter As Boolean, ByVal SendCRAfter As Boolean)
        ' A Nothing Message throws at Trim. An empty or whitespace-only message sends nothing at
        ' all, and it is not logged either.
        Dim Msg As String = ""
        If Message.Trim.Length > 0 Then
            Msg = Message.Trim
            ' LF is prepended before CR, so both flags give CR LF at the start. After the text, CR
            ' is appended before LF. For example, " hi " with all four flags gives vbCr & vbLf &
            ' "hi" & vbCr & vbLf.
            If SendLFBefore Then Msg = vbLf & Msg
            If SendCrBefore Then Msg = vbCr & Msg
            If SendCRAfter Then Msg &= vbCr
            If SendLFAfter Then Msg &= vbLf
            ' SendCrLf is False so that only the requested line breaks are written; logging stays
            ' on by default.
            TORTERIOAcConn.AcSendMessage(Msg, False, False)
        End If
    End Sub

    Public Shared Sub AcSendCommandPrompt()
        On Error Resume Next
        ' Errors from the native call are skipped silently.
        AcadVersionSpecific.acedPostCommandPrompt()
        On Error GoTo 0
    End Sub

    Public Shared Sub AcSendCommand(ByVal CommandStr As String)
        Try
            ' AcadDocCOM is Nothing when there is no active document, and the resulting exception
            ' is swallowed like any failure from SendCommand.
            AcadDocCOM.SendCommand(CommandStr)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the LASTPROMPT text after the commands have run, or an empty string for empty or
    ''' Nothing input or on any error.
    ''' </summary>
    Public Shared Function AcSendCommandSync(ByVal CommandStr As String) As String
        Dim AcResult As String = ""
        If CommandStr IsNot Nothing AndAlso CommandStr.Length > 0 Then
            ' Defaults to 1 so that the Finally block writes 1 back if reading CMDDIA itself
            ' fails.
            Dim sysvar_CMDDIA As Object = 1
            Try
                sysvar_CMDDIA = Bricscad.ApplicationServices.Application.GetSystemVariable("CMDDIA")
                'nicht normalen dialog	
                Bricscad.ApplicationServices.Application.SetSystemVariable("CMDDIA", 0)

                Dim RB As New Teigha.DatabaseServices.ResultBuffer

                ' Each CR-separated part becomes one text argument and LFs are dropped. For
                ' example, "LINE" & vbCrLf & "0,0" & vbCrLf yields "LINE", "0,0" and a final empty
                ' string, and that empty string is also sent.
                Dim CommandArray As String() = CommandStr.Replace(vbLf, "").Split(vbCr)
                For Each Command As String In CommandArray
                    RB.Add(New Teigha.DatabaseServices.TypedValue(Teigha.Runtime.LispDataType.Text, Command))
                Next
                'neusetzen zur Sicherheit, da bei fehlerhaftem Kommando die Pause hängen bleibt
                If Not TORTERIOAcConn.AcSendCommandSync(RB) Then Throw New System.Exception("Editor.Command failed")

                'Durchgeführte Bezeichnung rückmelden
                AcResult = CStr(Bricscad.ApplicationServices.Application.GetSystemVariable("LASTPROMPT"))
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error executing Command:" & vbCrLf & CommandStr, ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
                AcResult = ""
            Finally
                ' Restores the CMDDIA value read earlier, whether the command succeeded or failed.
                Bricscad.ApplicationServices.Application.SetSystemVariable("CMDDIA", sysvar_CMDDIA)
            End Try
        End If
        Return AcResult
    End Function

    ''' <summary>
    ''' The private overload reports an exception only as False. AcSendCommandSync(String) reports
    ''' that as an error and returns an empty string; the other callers in this class ignore it.
    ''' </summary>
    Private Shared Function AcSendCommandSync(ByRef RB As Teigha.DatabaseServices.ResultBuffer) As Boolean
        ' Editor.Command runs the whole buffer as one command call; any exception turns into
        ' False.
        Dim AcResult As Boolean = True
        Try
            Bricscad.Global.Editor.Command(RB)
        Catch ex As System.Exception
            AcResult = False
        End Try
        Return AcResult
    End Function

    ''' <summary>
    ''' Sends one text value as command input. Any failure, including a False result from the
    ''' private overload, is ignored.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_Text(ByVal CommandStr As String)
        Try
            Dim RB As New Teigha.DatabaseServices.ResultBuffer
            RB.Add(New Teigha.DatabaseServices.TypedValue(Teigha.Runtime.LispDataType.Text, CommandStr))

            'neusetzen zur Sicherheit, da bei fehlerhaftem Kommando die Pause hängen bleibt
            AcSendCommandSync(RB)
        Catch ex As System.Exception

        End Try
    End Sub

    Public Shared Sub AcSendCommandSync_TextPAUSE()
        Try
            Dim RB As New Teigha.DatabaseServices.ResultBuffer
            ' A single backslash, the pause that the existing comments refer to, is sent as text
            ' input.
            RB.Add(New Teigha.DatabaseServices.TypedValue(Teigha.Runtime.LispDataType.Text, "\"))

            'neusetzen zur Sicherheit, da bei fehlerhaftem Kommando die Pause hängen bleibt
            AcSendCommandSync(RB)
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends one 3D point as command input; the result is ignored just as for the text variants.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_Point3D(ByVal Point As Teigha.Geometry.Point3d)
        Try
            Dim RB As New Teigha.DatabaseServices.ResultBuffer
            RB.Add(New Teigha.DatabaseServices.TypedValue(Teigha.Runtime.LispDataType.Point3d, Point))
            AcSendCommandSync(RB)
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends one object id as command input, with the same silent handling of failures.
    ''' </summary>
    Public Shared Sub AcSendCommandSync_ObjectID(ByVal ObjID As Teigha.DatabaseServices.ObjectId)
        Try
            Dim RB As New Teigha.DatabaseServices.ResultBuffer
            RB.Add(New Teigha.DatabaseServices.TypedValue(Teigha.Runtime.LispDataType.ObjectId, ObjID))
            AcSendCommandSync(RB)
        Catch ex As System.Exception

        End Try
    End Sub

    Public Shared Sub AcSetFocus()
        Try
            ' Focus is only moved to the drawing view when a document is active; errors are
            ' swallowed.
            If Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument IsNot Nothing Then
                Bricscad.Internal.Utils.SetFocusToDwgView()
            End If
        Catch ex As System.Exception
        End Try
    End Sub


    Public Shared Sub AcSetFocus(ByRef Hwnd As IntPtr)
        ' Calls the Win32 SetFocus directly and discards its return value; the handle is not
        ' modified despite ByRef.
        SetFocus(Hwnd)
    End Sub

    Public Shared Sub AcSetFocusApp()
        '!!!Fehlerquelle!! Bei COM-DLL nutzen!!
        Try
            Dim acadAppCom As BricscadApp.AcadApplication = Nothing
            Dim acadDocCom As BricscadApp.AcadDocument = Nothing

            With Bricscad.ApplicationServices.Application.DocumentManager
                ' Reaches the application's window handle through the active document's COM
                ' object; with no COM document nothing happens.
                acadDocCom = AcadVersionSpecific.getAcadDocCOM(.MdiActiveDocument, False)
                If acadDocCom IsNot Nothing Then
                    acadAppCom = acadDocCom.Application
                    If acadDocCom IsNot Nothing Then SetFocus(acadAppCom.HWND)
                End If
            End With
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    '''  ExpertMode aus SystemVariable Expert 0 = Kompletten Menüs anzeigen 1 = Einige Warnungen nicht anzeigen 2 = Einige Aufforderungen nicht anzeigen 3 = Keine „Sind Sie sicher“-Abfragen speichern 4 = Keine anderen Abfragen speichern 5 = keine Abfragen speichern
    '''  Default ist 0.
    ''' </summary>
    ''' <param name="ExpertMode"></param>
    ''' <remarks>ExpertMode aus SystemVariable Expert 0 = Kompletten Menüs anzeigen 1 = Einige Warnungen nicht anzeigen 2 = Einige Aufforderungen nicht anzeigen 3 = Keine „Sind Sie sicher“-Abfragen speichern 4 = Keine anderen Abfragen speichern 5 = keine Abfragen speichern
    '''  Default ist 0.</remarks>
    Public Shared Sub AcSetExpertMode(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal ExpertMode As Integer)
        ' Only raises EXPERT, never lowers it. For example, a current value of 2 with a request of
        ' 1 stays 2, while a current value of 0 with a request of 3 becomes 3. Errors are logged
        ' with message type 160.
        Try
            Dim AcadDocCOM As BricscadApp.AcadDocument = AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
            Dim SysvarExpert As Integer = AcadDocCOM.GetVariable("Expert")
            If SysvarExpert < ExpertMode Then
                AcadDocCOM.SetVariable("EXPERT", ExpertMode)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error setting ExpertMode", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Fewer than three points cannot form a boundary and are logged without changing anything.
    ''' </summary>
    Public Shared Function BlockRefClip(ByRef BlRef As Teigha.DatabaseServices.BlockReference, ByRef ClipPnts As Teigha.Geometry.Point3dCollection) As Boolean
        Dim AcResult As Boolean = False
        If ClipPnts.Count > 2 Then

            ' The clip points are given in world coordinates. Multiplying them by the inverse
            ' block transform brings them into the block's own coordinate system, and Z is then
            ' dropped for the 2D boundary.
            Dim mBlockTransInverse As Teigha.Geometry.Matrix3d = BlRef.BlockTransform.Inverse
            Dim NewClipPnts As New Teigha.Geometry.Point2dCollection
            For Each Pnt As Teigha.Geometry.Point3d In ClipPnts
                Dim TransPoint As Teigha.Geometry.Point3d = Pnt.TransformBy(mBlockTransInverse)
                NewClipPnts.Add(New Teigha.Geometry.Point2d(TransPoint.X, TransPoint.Y))
            Next

            Try
                Dim AcSpaFilt As New Teigha.DatabaseServices.Filters.SpatialFilter
                ' Boundary in the block's normal plane with elevation 0, very large front and back
                ' clip distances, and the filter enabled.
                AcSpaFilt.Definition = New Teigha.DatabaseServices.Filters.SpatialFilterDefinition(NewClipPnts, BlRef.Normal, 0, 10 ^ 300, 10 ^ 300, True)

                Dim AcTrans As Teigha.DatabaseServices.Transaction = Nothing
                Try
                    ' Requires BlRef to belong to a database; otherwise the inner Catch returns
                    ' False without logging.
                    AcTrans = BlRef.Database.TransactionManager.StartTransaction

                    Dim pExtDic As Teigha.DatabaseServices.DBDictionary = Nothing
                    If BlRef.ExtensionDictionary.IsValid = False Then BlRef.CreateExtensionDictionary()
                    If BlRef.ExtensionDictionary.IsValid Then pExtDic = AcTrans.GetObject(BlRef.ExtensionDictionary, Teigha.DatabaseServices.OpenMode.ForWrite)

                    ' The filter lives under ACAD_FILTER/SPATIAL in the block reference's
                    ' extension dictionary. An existing ACAD_FILTER dictionary is reused,
                    ' otherwise one is created.
                    If pExtDic Is Nothing = False AndAlso pExtDic.Contains("ACAD_FILTER") Then
                        Dim AcFilterDic As Teigha.DatabaseServices.DBDictionary = AcTrans.GetObject(pExtDic.GetAt("ACAD_FILTER"), Teigha.DatabaseServices.OpenMode.ForWrite)

                        'Vorherigen Clip-Boundary-Filter entfernen, damit keine + verrechnet werden.
                        If AcFilterDic.Contains("SPATIAL") Then AcFilterDic.Remove("SPATIAL")

                        ' Removing the old entry first leaves exactly one spatial filter, so
                        ' repeated calls replace the clip instead of stacking it.
                        AcFilterDic.SetAt("SPATIAL", AcSpaFilt)
                    Else
                        Dim AcFilterDic As New Teigha.DatabaseServices.DBDictionary

                        pExtDic.SetAt("ACAD_FILTER", AcFilterDic)
                        ' The new dictionary must be registered with the transaction before the
                        ' spatial filter can be stored in it.
                        AcTrans.AddNewlyCreatedDBObject(AcFilterDic, True)

                        AcFilterDic.SetAt("SPATIAL", AcSpaFilt)
                    End If
                    ' The filter is registered only after it has been placed in its dictionary, so
                    ' it is committed together with its owner.
                    AcTrans.AddNewlyCreatedDBObject(AcSpaFilt, True)
                    AcTrans.Commit()
                    AcResult = True
                Catch ex As Exception
                    AcResult = False
                Finally
                    If AcTrans IsNot Nothing Then
                        ' Disposing a transaction without Commit aborts it, so a failed attempt
                        ' leaves the drawing unchanged.
                        AcTrans.Dispose()
                        AcTrans = Nothing
                    End If
                End Try
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei BlockClip", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        Else
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei BlockClip, weniger als 3 Punkte angegeben", Nothing, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
        End If
        Return AcResult
    End Function


#Region "Allgemeine AC Environment Funktionen"
    ''' <summary>
    ''' True after AcConnect or any successful access to AcadDocCOLL, until AcDisConnect clears the
    ''' field.
    ''' </summary>
    Public Shared ReadOnly Property IsInitialized() As Boolean
        Get
            IsInitialized = pAcadDocManager IsNot Nothing
        End Get
    End Property

    ''' <summary> 'DocumentManager</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AcadDocCOLL() As Bricscad.ApplicationServices.DocumentCollection
        Get
            ' Lazy fill, so callers can use the collection without AcConnect; if it fails, Nothing
            ' is returned and the next access retries.
            If pAcadDocManager Is Nothing Then
                Try
                    pAcadDocManager = Bricscad.ApplicationServices.Application.DocumentManager
                Catch ex As Exception
                End Try
            End If
            AcadDocCOLL = pAcadDocManager
        End Get
    End Property

    Public Shared ReadOnly Property AcadDocument_Current() As Bricscad.ApplicationServices.Document
        Get
            ' Nothing when no document is active or when the lookup throws; the error is only
            ' printed to the debug output.
            AcadDocument_Current = Nothing
            Try
                If AcadDocCOLL IsNot Nothing Then
                    If AcadDocCOLL.MdiActiveDocument Is Nothing = False Then AcadDocument_Current = AcadDocCOLL.MdiActiveDocument
                End If
            Catch ex As Exception
                Debug.Print("Fehler bei TORTERIOAcConn.AcadDocument_Current")
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property AcadDocEditor_Current() As Bricscad.EditorInput.Editor
        Get
            ' Errors are skipped, so a failing document lookup yields Nothing instead of an
            ' exception.
            On Error Resume Next
            If AcadDocument_Current IsNot Nothing Then
                Return AcadDocument_Current.Editor
            Else
                Return Nothing
            End If
            On Error GoTo 0
        End Get
    End Property

    ''' <summary>DocumentItem.MDIActiveDocument.Database</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AcadDocDatabase_Current() As Teigha.DatabaseServices.Database
        Get
            ' With no active document, reading Database fails, the error is skipped and the
            ' property returns Nothing.
            On Error Resume Next
            AcadDocDatabase_Current = AcadDocument_Current.Database
            On Error GoTo 0
        End Get
    End Property


    ''' <summary>
    ''' Autocad-Produktname z.B. AutoCAD Map
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AcadApp_ProductName() As String
        Get
            AcadApp_ProductName = ""
            Try
                ' The window caption is used as the product name, and any text from "[" on is cut
                ' off.
                AcadApp_ProductName = CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.IAcadApplication).Caption
                ' Left takes IndexOf("[") - 1 characters, which also drops the space before the
                ' bracket. For example, "Name X [a.dwg]" has "[" at index 7, so Left(…, 6) gives
                ' "Name X". A caption starting with "[" is left unchanged.
                If AcadApp_ProductName.IndexOf("[") > 0 Then AcadApp_ProductName = Left(AcadApp_ProductName, AcadApp_ProductName.IndexOf("[") - 1).Trim
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Getrennt nach Punkt
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AcadApp_VersionDouble() As Double
        Get
            AcadApp_VersionDouble = 0
            Try
                ' Val reads only the leading numeric part, so a version of "12.3.4" gives 12.3.
                ' The result is 0 if the COM call fails.
                AcadApp_VersionDouble = Val(CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.IAcadApplication).version)
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property AcadApp_VersionMain() As String
        Get
            AcadApp_VersionMain = ""
            Try
                ' Passes part index 0 and "." to TORTERIO_StringPart; AcadApp_VersionMinor passes
                ' index 1.
                AcadApp_VersionMain = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.IAcadApplication).version, 0, ".").Trim
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Shared ReadOnly Property AcadApp_VersionMinor() As String
        Get
            AcadApp_VersionMinor = ""
            Try
                AcadApp_VersionMinor = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.IAcadApplication).version, 1, ".").Trim
            Catch ex As Exception
            End Try
        End Get
    End Property
    ''' <summary>
    ''' 2D-Acad COM-Schnittstelle
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AcadAppCOM() As BricscadApp.AcadApplication
        Get
            ' A direct cast with no error handling, so a failure here reaches the caller; several
            ' members below depend on it.
            AcadAppCOM = CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.AcadApplication)
        End Get
    End Property

    ''' <summary> 'AcadDocItem_.URL_2D.Document</summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property AcadDocCOM() As BricscadApp.IAcadDocument
        Get
            AcadDocCOM = Nothing
            Try
                ' Follows the current active document, and any failure gives Nothing.
                AcadDocCOM = AcadVersionSpecific.getAcadDocCOM(AcadDocument_Current, True)
            Catch ex As Exception
            End Try
        End Get
    End Property

    Public Shared Function AcadProfileName() As String
        AcadProfileName = ""
        If AcadAppCOM Is Nothing = False Then
            ' Name of the active profile from the COM preferences; an exception from the COM call
            ' is not caught here.
            AcadProfileName = AcadAppCOM.Preferences.Profiles.ActiveProfile
        End If
    End Function
#End Region

#Region "Bildschirm und Scenen Handling"
    Public Shared Function getWorldCoordsFromScreenCoords(ByVal ScreenX As Integer, ByVal ScreenY As Integer) As Teigha.Geometry.Point3d
        On Error Resume Next
        Dim Result As New Teigha.Geometry.Point3d, Pnt As New Teigha.Geometry.Point3d
        ' Pixel position is converted through the current editor by AcadVersionSpecific, with 0
        ' passed as the last argument.
        Pnt = AcadVersionSpecific.acedCoordFromPixelToWorld(AcadDocEditor_Current, New System.Drawing.Point(ScreenX, ScreenY), 0)
        ' On any error the result stays the default Point3d, so a failed conversion returns
        ' (0,0,0) rather than throwing.
        If Err.Number = 0 Then Result = Pnt
        On Error GoTo 0
        Return Result
    End Function

    Public Shared Function getScreenCoordsFromWorldCoords(ByVal Pnt As Teigha.Geometry.Point3d) As System.Drawing.Point
        Dim Result As System.Drawing.Point
        Dim PointScr As System.Drawing.Point
        ' No error trap is active here, so an exception from the conversion reaches the caller.
        PointScr = AcadVersionSpecific.acedCoordFromWorldToPixel(AcadDocEditor_Current, Pnt, 0)
        If Err.Number = 0 Then Result = PointScr
        Return Result
    End Function

#End Region

    Public Shared Sub PaletteSetUnDock(ByRef PalSet As Bricscad.Windows.PaletteSet)
        Try
            If PalSet IsNot Nothing AndAlso PalSet.IsDisposed = False Then
                ' Undocks the palette set, places it at screen position 100,100, activates it and
                ' shows it. Disposed or Nothing palettes are skipped and errors are swallowed.
                PalSet.Dock = Bricscad.Windows.DockSides.None
                PalSet.Location = New System.Drawing.Point(100, 100)
                PalSet.Activate(1)
                PalSet.Visible = True
                ' Auto roll-up is switched off and a rolled-up palette is unrolled, so the
                ' floating palette stays open.
                If PalSet.AutoRollUp = True Then
                    If PalSet.RolledUp Then PalSet.RolledUp = False
                    PalSet.AutoRollUp = False
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
