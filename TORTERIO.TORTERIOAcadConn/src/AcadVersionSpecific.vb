' Wraps the BricsCAD-specific calls so the rest of the program can use fixed signatures. Native
' exports of brx22.dll are declared for Lisp evaluation, selection sets, coordinate conversion,
' window message filters, clip filters and viewports. Managed helpers cover documents, windows,
' hatch outlines, materials, text styles, block extents, intersections and transparency. Many
' helpers report failures through TORTERIOMessaging.MessageAdd2 and return Nothing, an empty
' collection or False instead of throwing. The only mutable shared state is the cached application
' version, which getIntersectPoints compares against a fixed version. Helpers that touch the
' database take an open Transaction and leave committing it to the caller.
Imports Teigha.Runtime
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Members of a Module are shared by the whole assembly without an instance, so the private version
''' fields below hold one value for every caller.
''' </summary>
Public Module AcadVersionSpecific

    'when changing values in here, don't forget to adjust constants in TORTERIO_AcadInteraction.batch
#If Debug Then
    ''' <summary>
    ''' Debug and release builds compile to the same ProgID string here, so switching the build
    ''' configuration does not change it.
    ''' </summary>
    Public Const LispActiveXName As String = "VL.Application.16"
#Else
    Public Const LispActiveXName As String = "VL.Application.16"
#End If

    'BricsCAD Runtime Constants
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, charSet:=Runtime.InteropServices.CharSet.Unicode, entrypoint:="?acedEvaluateLisp@@YAHPEB_WAEAPEAUresbuf@@@Z")> _
    Public Function acedEvaluateLisp(ByVal lispLine As String, ByRef result As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Declared with Declare rather than DllImport, so it uses the Declare defaults (Winapi calling
    ''' convention, ANSI strings) instead of the explicit Cdecl used by the imports around it; it
    ''' takes no arguments and returns nothing.
    ''' </summary>
    Public Declare Sub acedPostCommandPrompt Lib "brx22.dll" ()
    ''' <summary>
    ''' Exports that have 32-bit and 64-bit variants are declared twice, with the same managed
    ''' signature and a 32 or 64 suffix; only the entry point string differs. The caller must pick
    ''' the suffix that matches the running process, or the call fails with
    ''' EntryPointNotFoundException. Name is a Long array passed ByVal, which marshals as a pointer
    ''' to its first element, so native code writes into the caller's array and that array must be
    ''' allocated before the call.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, charSet:=Runtime.InteropServices.CharSet.Unicode, entrypoint:="?acdbGetAdsName@@YA?AW4ErrorStatus@Acad@@AAY01JVAcDbObjectId@@@Z")> _
    Public Function acdbGetAdsName32(ByVal Name() As Long, ByVal ObjID As Teigha.DatabaseServices.ObjectId) As Integer
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, charSet:=Runtime.InteropServices.CharSet.Unicode, entrypoint:="?acdbGetAdsName@@YA?AW4ErrorStatus@Acad@@AEAY01_JVAcDbObjectId@@@Z")> _
    Public Function acdbGetAdsName64(ByVal Name() As Long, ByVal ObjID As Teigha.DatabaseServices.ObjectId) As Integer
    End Function
    ''' <summary>
    ''' The ByRef Point3d and Point structures are passed to native code as pointers, and the native
    ''' int result is returned as Boolean. The unsuffixed managed functions further down use the
    ''' Editor instead of these imports.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="?acedCoordFromPixelToWorld@@YAHHVCPoint@@QAN@Z")> _
    Public Function acedCoordFromPixelToWorld32(ByVal viewportNumber As Integer, ByVal pixel As System.Drawing.Point, ByRef worldPt As Teigha.Geometry.Point3d) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="?acedCoordFromPixelToWorld@@YAHHVCPoint@@QEAN@Z")> _
    Public Function acedCoordFromPixelToWorld64(ByVal viewportNumber As Integer, ByVal pixel As System.Drawing.Point, ByRef worldPt As Teigha.Geometry.Point3d) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="?acedCoordFromWorldToPixel@@YAHHQBNAAVCPoint@@@Z")> _
    Public Function acedCoordFromWorldToPixel32(ByVal viewportNumber As Integer, ByRef worldPt As Teigha.Geometry.Point3d, ByRef pixel As System.Drawing.Point) As Boolean
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="?acedCoordFromWorldToPixel@@YAHHQEBNAEAVCPoint@@@Z")> _
    Public Function acedCoordFromWorldToPixel64(ByVal viewportNumber As Integer, ByRef worldPt As Teigha.Geometry.Point3d, ByRef pixel As System.Drawing.Point) As Boolean
    End Function
    ''' <summary>
    ''' CharSet.Unicode makes FileName marshal as a UTF-16 string; Hwnd and BackColor are passed
    ''' through unchanged.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, charSet:=Runtime.InteropServices.CharSet.Unicode, entrypoint:="?acdbDisplayPreviewFromDwg@@YA_NPB_WPAXPBK@Z")> _
    Public Function acdbDisplayPreviewFromDwg32(ByVal FileName As String, ByVal Hwnd As IntPtr, ByVal BackColor As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, charSet:=Runtime.InteropServices.CharSet.Unicode, entrypoint:="?acdbDisplayPreviewFromDwg@@YA_NPEB_WPEAXPEBK@Z")> _
    Public Function acdbDisplayPreviewFromDwg64(ByVal FileName As String, ByVal Hwnd As IntPtr, ByVal BackColor As Integer) As Integer
    End Function
    ''' <summary>
    ''' This delegate marshals to a Cdecl function pointer. The instance given to
    ''' acedRegisterFilterWinMsg64 must stay referenced by managed code until
    ''' acedRemoveFilterWinMsg64 is called with that same instance. Otherwise the garbage collector
    ''' can free the thunk while native code still calls it.
    ''' </summary>
    <Runtime.InteropServices.UnmanagedFunctionPointer(Runtime.InteropServices.CallingConvention.Cdecl)> _
    Public Delegate Function WindowHookProc(ByRef Msg As System.Windows.Forms.Message) As Integer
    ''' <summary>
    ''' Only 64-bit entry points are declared for registering and removing the message filter.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, CharSet:=Runtime.InteropServices.CharSet.Ansi, entrypoint:="?acedRegisterFilterWinMsg@@YAHQ6AHPEAUtagMSG@@@Z@Z")> _
    Public Function acedRegisterFilterWinMsg64(ByVal callBackFunc As WindowHookProc) As Integer
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, CharSet:=Runtime.InteropServices.CharSet.Ansi, entrypoint:="?acedRemoveFilterWinMsg@@YAHQ6AHPEAUtagMSG@@@Z@Z")> _
    Public Function acedRemoveFilterWinMsg64(ByVal callBackFunc As WindowHookProc) As Integer
    End Function
    ''' <summary>
    ''' The selection-set functions bind by plain export names rather than the decorated strings
    ''' used above. Entity and set names travel as Long arrays that the caller allocates and native
    ''' code reads or fills.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="acedSSAdd")> _
    Public Function acedSSAdd(ByVal eName As Long(), ByVal sName As Long(), ByVal Result As Long()) As Integer
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="acedSSFree")> _
    Public Function acedSSFree(ByVal sName As Long()) As Integer
    End Function
    ''' <summary>
    ''' The managed name acedSSetFirst binds to the export acedSSSetFirst, so callers must use the
    ''' managed spelling.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="acedSSSetFirst")> _
    Public Function acedSSetFirst(ByVal pset As Long(), ByVal unused As Long()) As Integer
    End Function
    ''' <summary>
    ''' Both arguments are raw native object pointers, not ObjectIds. The status comes back as an
    ''' IntPtr that callers interpret themselves.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, CharSet:=Runtime.InteropServices.CharSet.Ansi, entrypoint:="?addFilter@AcDbIndexFilterManager@@YA?AW4ErrorStatus@Acad@@PAVAcDbBlockReference@@PAVAcDbFilter@@@Z")> _
    Public Function addClipFilter32(ByVal pBlkRef As System.IntPtr, pFilter As System.IntPtr) As System.IntPtr
    End Function
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, CharSet:=Runtime.InteropServices.CharSet.Ansi, entrypoint:="?addFilter@AcDbIndexFilterManager@@YA?AW4ErrorStatus@Acad@@PEAVAcDbBlockReference@@PEAVAcDbFilter@@@Z")> _
    Public Function addClipFilter64(ByVal pBlkRef As System.IntPtr, pFilter As System.IntPtr) As System.IntPtr
    End Function

    'BricsCAD Runtime Constants
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, charSet:=Runtime.InteropServices.CharSet.Unicode, entrypoint:="?acedPostCommand@@YAHPEB_W@Z")> _
    Public Function acedPostCommand64(ByVal CommandStr As String) As Integer
    End Function
    ''' <summary>
    ''' Takes a raw native viewport pointer and is declared once, without 32/64 variants.
    ''' </summary>
    <Runtime.InteropServices.DllImport("brx22.dll", CallingConvention:=Runtime.InteropServices.CallingConvention.Cdecl, entrypoint:="?acedSetCurrentVPort@@YA?AW4ErrorStatus@Acad@@PEBVAcDbViewport@@@Z")> _
    Public Function acedSetCurrentVPort(ByVal AcDbVport As System.IntPtr) As System.IntPtr
    End Function

    'Get Version of BricsCAD
    Private pAppVersion As Version = Nothing
    ''' <summary>
    ''' Threshold for getIntersectPoints under System.Version ordering: an application version of
    ''' 20.2.0.14931 is below it, so block references are refused; 20.2.0.14932 and later are passed
    ''' on to IntersectWith.
    ''' </summary>
    Private pAppVersion_IntersectionWithBlock_Working As New Version("20.2.0.14932")
    ''' <summary>
    ''' Guards pAppVersion: getIntersectPoints reads Application.Version again whenever this flag is
    ''' False.
    ''' </summary>
    Private pAppVersionEvaluated As Boolean = False

    ''' <summary>
    ''' Converts through Editor.PointToWorld for the given viewport number rather than through the
    ''' suffixed native imports, so no bitness choice is needed.
    ''' </summary>
    Public Function acedCoordFromPixelToWorld(ByRef AcadDocED As Bricscad.EditorInput.Editor, ByRef PntScreen As System.Drawing.Point, ByVal ViewPortNumber As Integer) As Teigha.Geometry.Point3d
        acedCoordFromPixelToWorld = AcadDocED.PointToWorld(PntScreen, ViewPortNumber)
    End Function

    ''' <summary>
    ''' Inverse of acedCoordFromPixelToWorld; it goes through Editor.PointToScreen for the given
    ''' viewport number.
    ''' </summary>
    Public Function acedCoordFromWorldToPixel(ByRef AcadDocED As Bricscad.EditorInput.Editor, ByRef PntWorld As Teigha.Geometry.Point3d, ByVal ViewPortNumber As Integer) As System.Drawing.Point
        acedCoordFromWorldToPixel = AcadDocED.PointToScreen(PntWorld, ViewPortNumber)
    End Function

    ''' <summary>
    ''' Reads the HWND of the application's active document through the COM IAcadDocument interface,
    ''' not of any particular document. The handle comes back as an Integer.
    ''' </summary>
    Public Function getDocumentWindowHandle(ByRef AcadAppCOM As BricscadApp.AcadApplication) As Integer
        getDocumentWindowHandle = CType(CType(AcadAppCOM, BricscadApp.IAcadApplication).ActiveDocument, BricscadApp.IAcadDocument).HWND
    End Function

    ''' <summary>
    ''' The position comes from WindowLeft and WindowTop of the main application's COM object. It
    ''' passes through a WPF Point of doubles and is converted back with CInt; whole-number inputs
    ''' come through unchanged.
    ''' </summary>
    Public Function getAppWindowLocation(ByRef AcadWindow As Bricscad.Windows.Window) As System.Drawing.Point
        'Bildschirmpositionen bei Version und Touchscreen berücksichtigen
        Dim MainBrxApp As BricscadApp.AcadApplication = Bricscad.ApplicationServices.Application.AcadApplication
        Dim Pos As New Windows.Point(CType(MainBrxApp, BricscadApp.IAcadApplication).WindowLeft, CType(MainBrxApp, BricscadApp.IAcadApplication).WindowTop)
        getAppWindowLocation = New System.Drawing.Point(CInt(Pos.X), CInt(Pos.Y))
    End Function

    ''' <summary>
    ''' The size comes from the Width and Height of the main application window, read through the
    ''' COM interface.
    ''' </summary>
    Public Function getAppWindowSize(ByRef AcadWindow As Bricscad.Windows.Window) As System.Drawing.Size
        'Bildschirmpositionen bei Version und Touchscreen berücksichtigen
        Dim MainBrxApp As BricscadApp.AcadApplication = Bricscad.ApplicationServices.Application.AcadApplication
        getAppWindowSize = New System.Drawing.Size(CType(MainBrxApp, BricscadApp.IAcadApplication).Width, CType(MainBrxApp, BricscadApp.IAcadApplication).Height)
    End Function

    ''' <summary>
    ''' Flow: first check that the file exists, then open it through COM Documents.Open, then find
    ''' the managed Document in DocColl whose COM FullName matches. The result is Nothing whenever
    ''' the file is missing, no match is found or an exception occurs. OutputMsgAsErr only chooses
    ''' whether the same message is logged as an error or as a warning.
    ''' </summary>
    Public Function openAcadDocument(ByRef DocColl As Bricscad.ApplicationServices.DocumentCollection, ByVal FileName As String, ByVal OutputMsgAsErr As Boolean) As Bricscad.ApplicationServices.Document
        openAcadDocument = Nothing
        Dim AcadDoc As BricscadApp.AcadDocument
        Try
            'Zeichnung existiert
            If My.Computer.FileSystem.FileExists(FileName) Then
                AcadDoc = CType(Bricscad.ApplicationServices.Application.AcadApplication, BricscadApp.IAcadApplication).Documents.Open(FileName)
                ' Comparing FullName links the COM document just opened to its managed Document
                ' wrapper; the first match wins and the loop stops.
                For Each document As Bricscad.ApplicationServices.Document In DocColl
                    If CType(document.AcadDocument, BricscadApp.IAcadDocument).FullName = CType(AcadDoc, BricscadApp.IAcadDocument).FullName Then
                        openAcadDocument = document
                        Exit For
                    End If
                Next
                ' Opening succeeded on the COM side but no managed Document matched, so the caller
                ' still gets Nothing, together with a message.
                If openAcadDocument Is Nothing Then
                    'Zielzeichnung konnte nicht geöffnet werden
                    If OutputMsgAsErr = True Then
                        TORTERIOMessaging.MessageAdd2("Document could not be opened '" & FileName & "'", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Document could not be opened '" & FileName & "'", Nothing, TORTERIOMessaging.MsgTypes.MsgWarning, False, Nothing)
                    End If
                End If
            Else
                'Zielzeichnung existiert nicht
                If OutputMsgAsErr = True Then
                    TORTERIOMessaging.MessageAdd2("Document does not exist '" & FileName & "'", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Document does not exist '" & FileName & "'", Nothing, TORTERIOMessaging.MsgTypes.MsgWarning, False, Nothing)
                End If
            End If
        Catch ex As Exception
            ' Exceptions from Open or from reading FullName are logged with the exception
            ' attached, and the result stays Nothing.
            If OutputMsgAsErr = True Then
                TORTERIOMessaging.MessageAdd2("Document could not be opened '" & FileName & "'", ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Document could not be opened '" & FileName & "'", ex, TORTERIOMessaging.MsgTypes.MsgWarning, False, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Close receives Not DiscardChanges as its save flag, so DiscardChanges True closes without
    ''' saving. The result is False only when Close throws.
    ''' </summary>
    Public Function closeAcadDocument(ByRef DocColl As Bricscad.ApplicationServices.DocumentCollection, ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal DiscardChanges As Boolean, ByVal OutputMsgAsErr As Boolean) As Boolean
        closeAcadDocument = True
        Try
            CType(AcadDoc.AcadDocument, BricscadApp.IAcadDocument).Close(Not DiscardChanges)
        Catch ex As Exception
            closeAcadDocument = False
            If OutputMsgAsErr Then
                TORTERIOMessaging.MessageAdd2("Document-closing failed.", ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Document-closing failed.", ex, TORTERIOMessaging.MsgTypes.MsgWarning, False, Nothing)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing document or when the cast of AcadDocument fails; a message is
    ''' logged only if ExportErrMsg is True.
    ''' </summary>
    Public Function getAcadDocCOM(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal ExportErrMsg As Boolean) As BricscadApp.AcadDocument
        getAcadDocCOM = Nothing
        Try
            If Not AcadDoc Is Nothing Then getAcadDocCOM = CType(AcadDoc.AcadDocument, BricscadApp.AcadDocument)
        Catch ex As Exception
            If ExportErrMsg = True Then TORTERIOMessaging.MessageAdd2("AcadDocCOM konnte nicht ermittelt werden", ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            getAcadDocCOM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False without touching the entity when it is already disposed, and also when
    ''' Highlight or Unhighlight throws; otherwise it returns True.
    ''' </summary>
    Public Function setObjectHighlight(ByRef Ent As Teigha.DatabaseServices.Entity, ByVal HighLight As Boolean) As Boolean
        'Objekt highlighten (in anderen Zeichnungen/Ebenen-Attribute gültig. Evtl. vergleichen mit AcadDocED.SelectImplied())
        setObjectHighlight = True
        Try
            If Not Ent.IsDisposed Then
                If HighLight Then
                    Ent.Highlight()
                Else
                    Ent.Unhighlight()
                End If
            Else
                setObjectHighlight = False
            End If
        Catch ex As Exception
            setObjectHighlight = False
        End Try
    End Function

    Public Function TORTERIOGetVectorTo(ByRef FromPoint As Teigha.Geometry.Point3d, ByRef ToPoint As Teigha.Geometry.Point3d) As Teigha.Geometry.Vector3d
        TORTERIOGetVectorTo = FromPoint.GetVectorTo(ToPoint)
    End Function

    '  Wird in BricsCAD API nicht unterstützt 
    '  mit Version oder evtl. anderer API-Klassen inkompatibel
    Public Function getMoveJigSampled(ByVal prompts As Bricscad.EditorInput.JigPrompts, ByVal InputControls As Bricscad.EditorInput.UserInputControls, ByVal Message As String) As Bricscad.EditorInput.PromptPointResult
        ' The caller supplies the JigPrompts and input controls. The vbLf prefix starts the prompt
        ' on a fresh command line, and the PromptPointResult is returned unchanged, so the caller
        ' must check its Status.
        Dim getPointOpts As New Bricscad.EditorInput.JigPromptPointOptions
        getPointOpts.UserInputControls = InputControls
        getPointOpts.Message = (vbLf + Message)
        getMoveJigSampled = prompts.AcquirePoint(getPointOpts)
    End Function

    ''' <summary>
    ''' Both getHatchOutlines overloads reach loop data through these two wrappers.
    ''' </summary>
    Private Function HatchLoop_isPolyline(ByRef HatchLoop As Teigha.DatabaseServices.HatchLoop) As Boolean
        Return HatchLoop.IsPolyline
    End Function

    Private Function HatchLoop_getVertizes(ByRef HatchLoop As Teigha.DatabaseServices.HatchLoop) As Teigha.DatabaseServices.BulgeVertexCollection
        Return HatchLoop.Polyline
    End Function

    ''' <summary>
    ''' Each polyline loop becomes one closed Polyline that keeps its bulges. Each edge loop becomes
    ''' one entity per edge: a line becomes a two-vertex open Polyline, an arc becomes an Arc or a
    ''' Circle, and a NURBS curve becomes a Spline. The entities are not added to any database, so
    ''' the caller owns them and must dispose them or add them to a database. TrAct is only checked
    ''' for Nothing.
    ''' </summary>
    Public Function getHatchOutlines(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef Hatch As Teigha.DatabaseServices.Hatch) As Teigha.DatabaseServices.DBObjectCollection
        getHatchOutlines = New Teigha.DatabaseServices.DBObjectCollection
        ' A Nothing transaction, a Nothing hatch or a hatch with zero loops yields an empty
        ' collection.
        If Not TrAct Is Nothing AndAlso Not Hatch Is Nothing AndAlso Hatch.NumberOfLoops > 0 Then
            For c As Integer = 0 To Hatch.NumberOfLoops - 1
                Dim TAHatchLoop As Teigha.DatabaseServices.HatchLoop = Hatch.GetLoopAt(c)
                If HatchLoop_isPolyline(TAHatchLoop) Then
                    Dim Poly As New Teigha.DatabaseServices.Polyline
                    For Each TABulgeVertex As Teigha.DatabaseServices.BulgeVertex In HatchLoop_getVertizes(TAHatchLoop)
                        ' Appending at NumberOfVertices keeps the loop's vertex order. Copying
                        ' each bulge keeps arc segments curved, and the start and end widths are
                        ' zero.
                        Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(TABulgeVertex.Vertex.X, TABulgeVertex.Vertex.Y), TABulgeVertex.Bulge, 0, 0)
                    Next
                    ' Closed adds the segment from the last vertex back to the first, so the
                    ' outline is complete without repeating the first point.
                    Poly.Closed = True
                    getHatchOutlines.Add(Poly)
                Else
                    Dim Curve2DColl As Teigha.Geometry.Curve2dCollection = TAHatchLoop.Curves
                    For Each TACurve2D As Teigha.Geometry.Curve2d In Curve2DColl
                        Try
                            ' The dispatch compares type name strings, so only these exact types
                            ' match; any subclass or other curve type falls to Case Else and is
                            ' logged.
                            Select Case TACurve2D.GetType.ToString
                                Case GetType(Teigha.Geometry.LineSegment2d).ToString
                                    Dim TALine As Teigha.Geometry.LineSegment2d = TACurve2D
                                    Dim Poly As New Teigha.DatabaseServices.Polyline
                                    Poly.AddVertexAt(0, New Teigha.Geometry.Point2d(TALine.StartPoint.X, TALine.StartPoint.Y), 0, 0, 0)
                                    Poly.AddVertexAt(1, New Teigha.Geometry.Point2d(TALine.EndPoint.X, TALine.EndPoint.Y), 0, 0, 0)
                                    getHatchOutlines.Add(Poly)
                                Case GetType(Teigha.Geometry.CircularArc2d).ToString
                                    Dim TACircularArc As Teigha.Geometry.CircularArc2d = TACurve2D
                                    ' Only sweeps above 2π are reduced. For example, start 0 and
                                    ' end 7.0 give 7.0 − 6.283 ≈ 0.717, a partial arc. A sweep
                                    ' within 1e-6 of 0 or of 2π is treated as a full circle.
                                    Dim TAAngDiff As Double = TACircularArc.EndAngle - TACircularArc.StartAngle
                                    While TAAngDiff > 2 * Math.PI : TAAngDiff -= 2 * Math.PI : End While
                                    If Math.Abs(TAAngDiff) > 0.000001 AndAlso Math.Abs(TAAngDiff - 2 * Math.PI) > 0.000001 Then
                                        Dim StartAng As Double = TACircularArc.StartAngle
                                        Dim EndAng As Double = TACircularArc.EndAngle
                                        Dim PolyVector As New Teigha.Geometry.Vector3d(0, 0, 1)
                                        ' For clockwise arcs, both angles are shifted by π and the
                                        ' normal is set to −Z before the Arc is built.
                                        ' Counterclockwise arcs use their angles as given with a
                                        ' +Z normal; the centre keeps Z = 0.
                                        If TACircularArc.IsClockWise Then
                                            StartAng = TACircularArc.StartAngle - System.Math.PI
                                            EndAng = TACircularArc.EndAngle - System.Math.PI
                                            PolyVector = New Teigha.Geometry.Vector3d(0, 0, -1)
                                        End If
                                        Dim ArcEnt As New Teigha.DatabaseServices.Arc(New Teigha.Geometry.Point3d(TACircularArc.Center.X, TACircularArc.Center.Y, 0), PolyVector, TACircularArc.Radius, StartAng, EndAng)
                                        getHatchOutlines.Add(ArcEnt)
                                    Else
                                        ' Full sweeps (and zero sweeps) become a Circle at the arc
                                        ' centre, with a +Z normal and the same radius.
                                        Dim CircEnt As New Teigha.DatabaseServices.Circle(New Teigha.Geometry.Point3d(TACircularArc.Center.X, TACircularArc.Center.Y, 0), New Teigha.Geometry.Vector3d(0, 0, 1), TACircularArc.Radius)
                                        getHatchOutlines.Add(CircEnt)
                                    End If
                                Case GetType(Teigha.Geometry.NurbCurve2d).ToString
                                    Dim TANurbCurve2d As Teigha.Geometry.NurbCurve2d = TACurve2D
                                    Dim PntColl As New Teigha.Geometry.Point3dCollection
                                    Dim Pt2d As Teigha.Geometry.Point2d
                                    ' Control points are lifted to Z = 0, and knots and weights
                                    ' are copied in order. The Spline takes degree, rational and
                                    ' closed from the curve, with periodic False and both
                                    ' tolerances 1e-6.
                                    For d As Integer = 0 To TANurbCurve2d.NumControlPoints - 1
                                        Pt2d = TANurbCurve2d.GetControlPointAt(d)
                                        PntColl.Add(New Teigha.Geometry.Point3d(Pt2d.X, Pt2d.Y, 0))
                                    Next
                                    Dim KnotColl As New Teigha.Geometry.DoubleCollection
                                    For d As Integer = 0 To TANurbCurve2d.Knots.Count - 1
                                        KnotColl.Add(TANurbCurve2d.Knots(d))
                                    Next
                                    Dim WeightColl As New Teigha.Geometry.DoubleCollection
                                    For d As Integer = 0 To TANurbCurve2d.NumWeights - 1
                                        WeightColl.Add(TANurbCurve2d.GetWeightAt(d))
                                    Next
                                    Dim Spline_ As New Teigha.DatabaseServices.Spline(TANurbCurve2d.Degree, TANurbCurve2d.IsRational, TANurbCurve2d.IsClosed, False, PntColl, KnotColl, WeightColl, 0.000001, 0.000001)
                                    getHatchOutlines.Add(Spline_)
                                Case Else
                                    ' Unknown curve types are logged with the hatch handle in hex,
                                    ' and the loop continues with the next curve.
                                    TORTERIOMessaging.MessageAdd2("HatchLoopEval error for hatch &h" & Hex(Hatch.Handle.Value) & vbNewLine & "unknown LoopType '" & TACurve2D.GetType.ToString & "'", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                            End Select
                        Catch ex As Exception
                            ' An exception for one curve is logged and only that curve is skipped;
                            ' the rest of the loop is still converted.
                            TORTERIOMessaging.MessageAdd2("HatchLoopEval error for hatch &h" & Hex(Hatch.Handle.Value), ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                        End Try
                    Next
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' ACHTUNG: durch diese Funktion wird eine fehlinterpretation von schraffuren implementiert, die nur für die Flächeberechnung entwickelt wurde. Ist nur eine Hilfsfunktion
    ''' </summary>
    Public Function getHatchOutlines(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef Hatch As Teigha.DatabaseServices.Hatch, ByVal SegSize As Double) As Teigha.DatabaseServices.DBObjectCollection
        ' Unlike the first overload, each loop that is included becomes exactly one closed
        ' Polyline made of straight segments, with arcs and other curves sampled at roughly
        ' SegSize spacing. The result comes back ordered by descending area. SegSize must be
        ' positive: with zero, CurvLength / SegSize is infinite and the Integer conversion throws,
        ' so each sampled curve is logged as an error and skipped.
        getHatchOutlines = New Teigha.DatabaseServices.DBObjectCollection

        'Aussenkontur und größten Aussenkontur
        If Not TrAct Is Nothing AndAlso Not Hatch Is Nothing AndAlso Hatch.NumberOfLoops > 0 Then
            For c As Integer = 0 To Hatch.NumberOfLoops - 1
                Dim Poly As New Teigha.DatabaseServices.Polyline
                Dim TAHatchLoop As Teigha.DatabaseServices.HatchLoop = Hatch.GetLoopAt(c)
                ' Which loops count depends on HatchStyle. Normal includes every loop, Ignore
                ' includes only loops with the External bit, and Outer includes loops with the
                ' External or Outermost bit; any other style or loop is skipped. The bits are
                ' tested with And masks, so other flags on the loop do not matter.
                If Hatch.HatchStyle = Teigha.DatabaseServices.HatchStyle.Normal _
                    OrElse (Hatch.HatchStyle = Teigha.DatabaseServices.HatchStyle.Ignore AndAlso (TAHatchLoop.LoopType And Teigha.DatabaseServices.HatchLoopTypes.External) = Teigha.DatabaseServices.HatchLoopTypes.External) _
                    OrElse (Hatch.HatchStyle = Teigha.DatabaseServices.HatchStyle.Outer AndAlso ((TAHatchLoop.LoopType And Teigha.DatabaseServices.HatchLoopTypes.External) = Teigha.DatabaseServices.HatchLoopTypes.External OrElse (TAHatchLoop.LoopType And Teigha.DatabaseServices.HatchLoopTypes.Outermost) = Teigha.DatabaseServices.HatchLoopTypes.Outermost)) Then

                    If HatchLoop_isPolyline(TAHatchLoop) Then
                        Dim PolyCurve As New Teigha.DatabaseServices.Polyline
                        For Each TABulgeVertex As Teigha.DatabaseServices.BulgeVertex In HatchLoop_getVertizes(TAHatchLoop)
                            PolyCurve.AddVertexAt(PolyCurve.NumberOfVertices, New Teigha.Geometry.Point2d(TABulgeVertex.Vertex.X, TABulgeVertex.Vertex.Y), TABulgeVertex.Bulge, 0, 0)
                        Next
                        PolyCurve.Closed = True
                        ' The bulged polyline is first built as a temporary curve, turned into
                        ' points by CurveToPoints_SegArcsOnly, and rebuilt as Poly with zero
                        ' bulges, so Poly.Area is a polygon area. The temporary curve is disposed
                        ' afterwards.
                        Dim PointList As Teigha.Geometry.Point3dCollection = TORTERIOAcTools.CurveToPoints_SegArcsOnly(PolyCurve, SegSize)
                        For Each TAPoint3d As Teigha.Geometry.Point3d In PointList
                            Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(TAPoint3d.X, TAPoint3d.Y), 0, 0, 0)
                        Next
                        Poly.Closed = True
                        getHatchOutlines.Add(Poly)
                        PolyCurve.Dispose()
                    Else '-- fill polyline with segments given by HatchLoop
                        Dim Curve2DColl As Teigha.Geometry.Curve2dCollection = TAHatchLoop.Curves
                        For Each TACurve2D As Teigha.Geometry.Curve2d In Curve2DColl
                            Try
                                Select Case TACurve2D.GetType.ToString
                                    Case GetType(Teigha.Geometry.LineSegment2d).ToString
                                        Dim TALine As Teigha.Geometry.LineSegment2d = TACurve2D
                                        ' The start point is added only when it differs from the
                                        ' last vertex, so consecutive edges do not produce
                                        ' duplicate vertices. For example, after a vertex at
                                        ' (1,0), the edge (1,0)-(1,1) adds only (1,1).
                                        If Poly.NumberOfVertices > 0 AndAlso Poly.GetPoint2dAt(Poly.NumberOfVertices - 1) <> TALine.StartPoint Then Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(TALine.StartPoint.X, TALine.StartPoint.Y), 0, 0, 0)
                                        Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(TALine.EndPoint.X, TALine.EndPoint.Y), 0, 0, 0)
                                    Case GetType(Teigha.Geometry.CircularArc2d).ToString
                                        Dim TACircularArc As Teigha.Geometry.CircularArc2d = TACurve2D
                                        Dim TAAngDiff As Double = TACircularArc.EndAngle - TACircularArc.StartAngle
                                        While TAAngDiff > 2 * Math.PI : TAAngDiff -= 2 * Math.PI : End While
                                        If Math.Abs(TAAngDiff) > 0.000001 AndAlso Math.Abs(TAAngDiff - 2 * Math.PI) > 0.000001 Then
                                            Dim SP As Double = TACurve2D.GetParameterOf(TACurve2D.StartPoint)
                                            Dim EP As Double = TACurve2D.GetParameterOf(TACurve2D.EndPoint)
                                            Dim CurvLength As Double = TACurve2D.GetLength(SP, EP)
                                            ' The sample count is Int(length / SegSize + 3). For
                                            ' example, length 10 and SegSize 2 give Int(8) = 8
                                            ' points. Any arc gets at least 3 samples, and these
                                            ' are appended without the duplicate check used for
                                            ' lines.
                                            Dim Points() As Teigha.Geometry.Point2d = TACurve2D.GetSamplePoints(CType(Int(CurvLength / SegSize + 3), Integer))
                                            For Each EndPt As Teigha.Geometry.Point2d In Points
                                                Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(EndPt.X, EndPt.Y), 0, 0, 0)
                                            Next
                                        Else
                                            ' A full circle is sampled through a temporary Circle
                                            ' at Z = 0 passed to CurveToPoints and disposed right
                                            ' after.
                                            Dim CircEnt As New Teigha.DatabaseServices.Circle(New Teigha.Geometry.Point3d(TACircularArc.Center.X, TACircularArc.Center.Y, 0), New Teigha.Geometry.Vector3d(0, 0, 1), TACircularArc.Radius)
                                            Dim PointList As Teigha.Geometry.Point3dCollection = TORTERIOAcTools.CurveToPoints(CircEnt, SegSize, False, True)
                                            For Each TAPoint3d As Teigha.Geometry.Point3d In PointList
                                                Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(TAPoint3d.X, TAPoint3d.Y), 0, 0, 0)
                                            Next
                                            CircEnt.Dispose()
                                        End If
                                    ' Curve types other than lines and circular arcs (for example
                                    ' NURBS edges) are sampled the same way as partial arcs.
                                    Case Else
                                        Dim SP As Double = TACurve2D.GetParameterOf(TACurve2D.StartPoint)
                                        Dim EP As Double = TACurve2D.GetParameterOf(TACurve2D.EndPoint)
                                        Dim CurvLength As Double = TACurve2D.GetLength(SP, EP)
                                        Dim Points() As Teigha.Geometry.Point2d = TACurve2D.GetSamplePoints(CType(Int(CurvLength / SegSize + 3), Integer))
                                        For Each EndPt As Teigha.Geometry.Point2d In Points
                                            Poly.AddVertexAt(Poly.NumberOfVertices, New Teigha.Geometry.Point2d(EndPt.X, EndPt.Y), 0, 0, 0)
                                        Next
                                End Select
                            Catch ex As Exception
                                TORTERIOMessaging.MessageAdd2("HatchLoopEval error for hatch &h" & Hex(Hatch.Handle.Value), ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
                            End Try
                        Next
                        ' The polyline is closed after all edges, including when some edges failed
                        ' and were skipped.
                        Poly.Closed = True
                        getHatchOutlines.Add(Poly)
                    End If
                    ' The collection now holds the polyline, so only the local reference is
                    ' cleared here.
                    Poly = Nothing
                Else
                    ' An excluded loop's fresh Polyline was never added anywhere, so it is
                    ' disposed here.
                    If Not Poly Is Nothing Then
                        Poly.Dispose()
                        Poly = Nothing
                    End If
                End If
            Next
        End If

        ' A selection sort by area: each pass moves the largest remaining polyline into DBObjColl.
        ' For example, areas 5, 20 and 12 come out as 20, 12, 5. Only Polylines are added above,
        ' which is what the typed For Each relies on.
        Dim DBObjColl As New Teigha.DatabaseServices.DBObjectCollection
        '-- sort by area

        While getHatchOutlines.Count > 0
            ' Starting at −1 means a zero-area polyline still beats the start value and gets
            ' moved.
            Dim MaxArea As Double = -1
            Dim OneOutline As Teigha.DatabaseServices.Polyline = Nothing
            For Each P As Teigha.DatabaseServices.Polyline In getHatchOutlines
                If P.Area > MaxArea Then
                    MaxArea = P.Area
                    OneOutline = P
                End If
            Next
            If Not OneOutline Is Nothing Then
                Debug.Print(OneOutline.Area.ToString)
                DBObjColl.Add(OneOutline)
                ' Removing the chosen polyline shrinks getHatchOutlines, which is what ends the
                ' While loop.
                getHatchOutlines.Remove(OneOutline)
                OneOutline = Nothing
            Else
                TORTERIOMessaging.MessageAdd2("Error sorting entities", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            End If
        End While

        ' The sorted collection holds the same polyline objects; getHatchOutlines is empty by this
        ' point.
        Return DBObjColl
    End Function

    Public Function getAcadOrigGeomExtents3D(ByRef Ent As Teigha.DatabaseServices.Entity) As Teigha.DatabaseServices.Extents3d
        getAcadOrigGeomExtents3D = Ent.GeometricExtents
    End Function

    ''' <summary>
    ''' When MatName already exists, the id of the existing entry is returned. Otherwise a new
    ''' material with only its Name set is stored under MatName. The caller must commit TrAct for
    ''' the material to persist.
    ''' </summary>
    Public Function createMaterial(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal MatName As String, ByVal MatColor As System.Drawing.Color, ByVal Specular As Double) As Teigha.DatabaseServices.ObjectId
        'Returns Null if material already exists
        createMaterial = Teigha.DatabaseServices.ObjectId.Null
        ' The dictionary is opened for write up front because SetAt may be needed.
        Dim pMaterialDictionary As Teigha.DatabaseServices.DBDictionary = TrAct.GetObject(AcadDocDB.MaterialDictionaryId, Teigha.DatabaseServices.OpenMode.ForWrite)

        If Not pMaterialDictionary.Contains(MatName) Then
            Dim material = New Teigha.DatabaseServices.Material
            Dim materialColor = New Teigha.GraphicsInterface.MaterialColor(Teigha.GraphicsInterface.Method.Override, 1.0, New Teigha.Colors.EntityColor(MatColor.ToArgb))
            material.Name = MatName
            Debug.Print("TODO ............ Error while assigning diffuse/specular component in BricsCAD")
            ' SetAt gives the new material its ObjectId in the dictionary. AddNewlyCreatedDBObject
            ' then hands it to the transaction, so it is committed or rolled back with TrAct.
            createMaterial = pMaterialDictionary.SetAt(MatName, material)
            TrAct.AddNewlyCreatedDBObject(material, True)
        Else
            ' Returning the existing id lets callers call this repeatedly with the same name
            ' without creating duplicates.
            createMaterial = pMaterialDictionary.GetAt(MatName)
        End If
    End Function

    ''' <summary>
    ''' Same lookup-or-create rule as the overload above, but a new material also gets a texture map
    ''' from TextureFileName for its diffuse and specular components, and for its bump component if
    ''' requested.
    ''' </summary>
    Public Function createMaterial(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef AcadDocDB As Teigha.DatabaseServices.Database, ByVal MatName As String, ByVal MatColor As System.Drawing.Color, ByVal Specular As Double, ByVal TextureFileName As String, ByVal UseTextureAsBump As Boolean) As Teigha.DatabaseServices.ObjectId
        'Returns Null if material already exists
        createMaterial = Teigha.DatabaseServices.ObjectId.Null
        Dim pMaterialDictionary As Teigha.DatabaseServices.DBDictionary = TrAct.GetObject(AcadDocDB.MaterialDictionaryId, Teigha.DatabaseServices.OpenMode.ForWrite)
        If Not pMaterialDictionary.Contains(MatName) Then
            'Constants for Mapper
            Dim scaleFactor As Double = 1.0 'Konstante for Mapper
            ' The mapper projects the texture planar with scale 1, tiles it in both directions,
            ' and uses no auto transform and an identity matrix.
            Dim tiling As Teigha.GraphicsInterface.Tiling = Teigha.GraphicsInterface.Tiling.Tile 'cst for Mapper

            'Mapper
            Dim mapper = New Teigha.GraphicsInterface.Mapper(Teigha.GraphicsInterface.Projection.Planar, tiling, tiling, _
                                                             Teigha.GraphicsInterface.AutoTransform.None, _
                                                              Teigha.Geometry.Matrix3d.Identity)

            Dim materialTexture = New Teigha.GraphicsInterface.ImageFileTexture() With {.SourceFileName = TextureFileName}
            Dim materialMap = New Teigha.GraphicsInterface.MaterialMap(Teigha.GraphicsInterface.Source.File, _
                                                   materialTexture, scaleFactor, mapper)

            'Material
            Dim material = New Teigha.DatabaseServices.Material()
            Dim materialColor = New Teigha.GraphicsInterface.MaterialColor(Teigha.GraphicsInterface.Method.Override, 1.0, New Teigha.Colors.EntityColor(MatColor.ToArgb))
            material.Name = MatName
            ' One MaterialColor and one MaterialMap are shared by the diffuse and specular
            ' components; Specular is the specular gloss factor.
            material.Diffuse = New Teigha.GraphicsInterface.MaterialDiffuseComponent(materialColor, materialMap)
            material.Specular = New Teigha.GraphicsInterface.MaterialSpecularComponent(materialColor, materialMap, Specular)
            ' Bump uses the same texture map only when UseTextureAsBump is True; otherwise the
            ' material's bump is left as it is.
            If UseTextureAsBump = True Then material.Bump = materialMap
            createMaterial = pMaterialDictionary.SetAt(MatName, material)
            TrAct.AddNewlyCreatedDBObject(material, True)
        Else
            createMaterial = pMaterialDictionary.GetAt(MatName)
        End If
    End Function

    ''' <summary>
    ''' Returns False and logs a generic error when the assignment throws; the exception itself is
    ''' not attached to the message.
    ''' </summary>
    Public Function setMaterial(ByRef Ent As Teigha.DatabaseServices.Entity, ByRef MatID As Teigha.DatabaseServices.ObjectId) As Boolean
        setMaterial = True
        Try
            Ent.MaterialId = MatID
        Catch ex As System.Exception
            TORTERIOMessaging.MessageAdd2("Assigning material to entity failed", Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            setMaterial = False
        End Try
    End Function

    ''' <summary>
    ''' These overloads copy the style id from source to destination. AttributeReference derives
    ''' from DBText, so the DirectCast calls only change the static type.
    ''' </summary>
    Public Sub setTextStyle(ByRef SourceObj As Teigha.DatabaseServices.DBText, ByRef DestObj As Teigha.DatabaseServices.DBText)
        DestObj.TextStyleId = SourceObj.TextStyleId
    End Sub
    Public Sub setTextStyle(ByRef SourceObj As Teigha.DatabaseServices.AttributeReference, ByRef DestObj As Teigha.DatabaseServices.DBText)
        DestObj.TextStyleId = SourceObj.TextStyleId
    End Sub
    Public Sub setTextStyle(ByRef SourceObj As Teigha.DatabaseServices.DBText, ByRef DestObj As Teigha.DatabaseServices.AttributeReference)
        DirectCast(DestObj, Teigha.DatabaseServices.DBText).TextStyleId = SourceObj.TextStyleId
    End Sub
    Public Sub setTextStyle(ByRef SourceObj As Teigha.DatabaseServices.AttributeReference, ByRef DestObj As Teigha.DatabaseServices.AttributeReference)
        DirectCast(DestObj, Teigha.DatabaseServices.DBText).TextStyleId = DirectCast(SourceObj, Teigha.DatabaseServices.DBText).TextStyleId
    End Sub

    ''' <summary>
    ''' Returns False when the assignment throws, for example for an invalid id; nothing is logged.
    ''' </summary>
    Public Function setTextStyle(ByRef AttRefObj As Teigha.DatabaseServices.AttributeReference, ByRef TextStyleID As Teigha.DatabaseServices.ObjectId) As Boolean
        setTextStyle = True
        Try
            CType(AttRefObj, Teigha.DatabaseServices.DBText).TextStyleId = TextStyleID
        Catch ex As System.Exception
            setTextStyle = False
        End Try
    End Function

    Public Function setTextStyle(ByRef TextObj As Teigha.DatabaseServices.DBText, ByRef TextStyleID As Teigha.DatabaseServices.ObjectId) As Boolean
        setTextStyle = True
        Try
            TextObj.TextStyleId = TextStyleID
        Catch ex As System.Exception
            setTextStyle = False
        End Try
    End Function

    Public Function setTextStyle(ByRef TextObj As Teigha.DatabaseServices.MText, ByRef TextStyleID As Teigha.DatabaseServices.ObjectId) As Boolean
        setTextStyle = True
        Try
            TextObj.TextStyleId = TextStyleID
        Catch ex As System.Exception
            setTextStyle = False
        End Try
    End Function

    ''' <summary>
    ''' These getters read TextStyleId through the DBText base class, which AttributeReference and
    ''' AttributeDefinition inherit.
    ''' </summary>
    Public Function getTextStyleID(ByRef AttRefObj As Teigha.DatabaseServices.AttributeReference) As Teigha.DatabaseServices.ObjectId
        getTextStyleID = CType(AttRefObj, Teigha.DatabaseServices.DBText).TextStyleId
    End Function

    Public Function getTextStyleID(ByRef AttDefObj As Teigha.DatabaseServices.AttributeDefinition) As Teigha.DatabaseServices.ObjectId
        getTextStyleID = CType(AttDefObj, Teigha.DatabaseServices.DBText).TextStyleId
    End Function

    Public Function getTextStyleID(ByRef TextObj As Teigha.DatabaseServices.DBText) As Teigha.DatabaseServices.ObjectId
        getTextStyleID = TextObj.TextStyleId
    End Function
    Public Function getTextStyleID(ByRef MTextObj As Teigha.DatabaseServices.MText) As Teigha.DatabaseServices.ObjectId
        getTextStyleID = MTextObj.TextStyleId
    End Function

    ''' <summary>
    ''' Combines the COM bounding boxes of the block's entities into one min/max pair. It returns a
    ''' two-element array of min and max corners, or Nothing when no entity contributed a box.
    ''' </summary>
    Public Function BlockDefExtents(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef BlDef As Teigha.DatabaseServices.BlockTableRecord, ByVal IncludeAttDefs As Boolean) As Teigha.Geometry.Point3d()
        'Geometrische Ausdehnung der Bl-Def
        Dim bentsgefunden As Boolean = False
        ' Seeding min with Double.MaxValue and max with Double.MinValue lets the first box replace
        ' both seeds.
        Dim TAExtentsMin() As Double = New Double() {Double.MaxValue, Double.MaxValue, Double.MaxValue}
        Dim TAExtentsMax() As Double = New Double() {Double.MinValue, Double.MinValue, Double.MinValue}
        Dim TAPropertyResult As Object = Nothing
        Dim TAPropertyResult2 As Object = Nothing
        Using BlDefEntEnum As Teigha.DatabaseServices.BlockTableRecordEnumerator = BlDef.GetEnumerator()
            While BlDefEntEnum.MoveNext()
                '-- OBJECTS
                Dim EntObjID As Teigha.DatabaseServices.ObjectId = BlDefEntEnum.Current
                ' Entities whose DXF class name is AECC_ROADWAYSTATE (compared in upper case) are
                ' skipped entirely and never opened.
                If EntObjID.ObjectClass.DxfName.ToUpper = "AECC_ROADWAYSTATE" Then
                Else
                    '-- ENTITY-TYPES
                    Dim TAEnt As Teigha.DatabaseServices.DBObject = TrAct.GetObject(EntObjID, Teigha.DatabaseServices.OpenMode.ForRead)
                    'geometrische Ausdehnung Block prüfen
                    If Not TAEnt.GetType.Equals(GetType(Teigha.DatabaseServices.AttributeDefinition)) OrElse IncludeAttDefs = True Then
                        Dim TAEntAcad = TAEnt.AcadObject
                        Try
                            ' GetBoundingBox fills the two Object variables with Double arrays of
                            ' three coordinates, which are then cast and compared axis by axis.
                            CType(TAEntAcad, BricscadDb.IAcadEntity).GetBoundingBox(TAPropertyResult, TAPropertyResult2)
                            Dim TAExtMin() As Double = CType(TAPropertyResult, Double())
                            Dim TAExtMax() As Double = CType(TAPropertyResult2, Double())
                            If TAExtMin(0) < TAExtentsMin(0) Then TAExtentsMin(0) = TAExtMin(0)
                            If TAExtMin(1) < TAExtentsMin(1) Then TAExtentsMin(1) = TAExtMin(1)
                            If TAExtMin(2) < TAExtentsMin(2) Then TAExtentsMin(2) = TAExtMin(2)
                            If TAExtMax(0) > TAExtentsMax(0) Then TAExtentsMax(0) = TAExtMax(0)
                            If TAExtMax(1) > TAExtentsMax(1) Then TAExtentsMax(1) = TAExtMax(1)
                            If TAExtMax(2) > TAExtentsMax(2) Then TAExtentsMax(2) = TAExtMax(2)
                            ' Set only after a box was read, so entities whose bounding box throws
                            ' do not count.
                            bentsgefunden = True
                        Catch ex As Exception
                            ' An entity whose bounding box cannot be read is ignored and the scan
                            ' continues.
                            Debug.Print("")
                        End Try
                    End If
                End If ' ROAD
            End While
        End Using
        ' For example, boxes (0,0,0)-(1,1,0) and (2,−1,0)-(3,0,5) give min (0,−1,0) and max
        ' (3,1,5).
        If bentsgefunden Then
            Return New Teigha.Geometry.Point3d() {New Teigha.Geometry.Point3d(TAExtentsMin), New Teigha.Geometry.Point3d(TAExtentsMax)}
        Else
            Return Nothing
        End If
    End Function

    'Schnittpunkte von 2 Kurven
    Public Function getIntersectPoints(ByRef SourceEnt As Teigha.DatabaseServices.Entity, ByRef IntersectWithCurve As Teigha.DatabaseServices.Entity, ByRef ExtendType As Teigha.DatabaseServices.Intersect) As Teigha.Geometry.Point3dCollection
        ' Returns an empty collection when no intersection is found, when a block reference is
        ' refused, or when IntersectWith throws.
        getIntersectPoints = New Teigha.Geometry.Point3dCollection
        Try
            ' The application version is read whenever pAppVersionEvaluated is False.
            If Not pAppVersionEvaluated Then pAppVersion = Bricscad.ApplicationServices.Application.Version
            ' Only an exact BlockReference as the source is refused, and only below the threshold
            ' version; other entity types always go to IntersectWith.
            If pAppVersion < pAppVersion_IntersectionWithBlock_Working _
            AndAlso SourceEnt.GetType.Equals(GetType(Teigha.DatabaseServices.BlockReference)) Then
                '-- ISSUE: this is not working in BricsCAD if IntersectWith is tried before bricscad 20.2.0.14932 for containing nested block references.
                '-- it leads to a crash (probably stackoverflow) after 20 seconds of processing.
                TORTERIOMessaging.MessageAdd2("Error getting intersection of BlockReference with Curve, not implemented in BricsCAD", Nothing, TORTERIOMessaging.MsgTypes.MsgCritical, False, Nothing)
            Else
                ' IntersectWith appends the points into the returned collection; IntPtr.Zero is
                ' passed for both graphics-system markers.
                SourceEnt.IntersectWith(IntersectWithCurve, ExtendType, getIntersectPoints, IntPtr.Zero, IntPtr.Zero)
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during Intersection-Calculation", ex, TORTERIOMessaging.MsgTypes.MsgCritical, False, Nothing)
        End Try
    End Function

    'Schnittpunkte von 2 Kurven in einer Ebene 
    Public Function getIntersectPoints(ByRef Curve As Teigha.DatabaseServices.Entity, ByRef IntersectWithCurve As Teigha.DatabaseServices.Entity, ByRef ExtendType As Teigha.DatabaseServices.Intersect, ByRef ProjectionPlane As Teigha.Geometry.Plane) As Teigha.Geometry.Point3dCollection
        getIntersectPoints = New Teigha.Geometry.Point3dCollection
        Try
            ' Both curves are intersected as projected onto ProjectionPlane. This overload has no
            ' version guard for block references.
            Curve.IntersectWith(IntersectWithCurve, ExtendType, ProjectionPlane, getIntersectPoints, IntPtr.Zero, IntPtr.Zero)
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during Intersection-Calculation", ex, TORTERIOMessaging.MsgTypes.MsgCritical, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' The percentage is turned into an alpha value: 0 gives 255 (opaque); 30 gives Fix(255 × 70 /
    ''' 100) = Fix(178.5) = 178; 90, the highest accepted value, gives Fix(25.5) = 25. Values
    ''' outside 0–90 only log an error and leave the layer unchanged.
    ''' </summary>
    Public Function setLayerTransparency(ByRef LayerTableRecord As Teigha.DatabaseServices.LayerTableRecord, ByVal Transparency As Short) As Boolean
        'transparency in percent (0=opaque)
        setLayerTransparency = False
        Try
            If Transparency >= 0 AndAlso Transparency <= 90 Then
                LayerTableRecord.Transparency = New Teigha.Colors.Transparency(CByte(Fix(255 * (100 - Transparency) / 100.0)))
            Else
                TORTERIOMessaging.MessageAdd2("Error during Transparency-Setting for Layer, invalid transparency-value '" & Transparency.ToString, Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            End If
            setLayerTransparency = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during Transparency-Setting for Layer", ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same percent-to-alpha conversion as setLayerTransparency. In addition, 256 sets the
    ''' entity's transparency to ByLayer, and other values outside 0–90 only log an error.
    ''' </summary>
    Public Function setEntTransparency(ByRef Ent As Teigha.DatabaseServices.Entity, ByVal Transparency As Short) As Boolean
        'transparency in percent (0=opaque)
        setEntTransparency = False
        Try
            If Transparency >= 0 AndAlso Transparency <= 90 Then
                Ent.Transparency = New Teigha.Colors.Transparency(CByte(Fix(255 * (100 - Transparency) / 100.0)))
            ElseIf Transparency = 256 Then
                Ent.Transparency = New Teigha.Colors.Transparency(Teigha.Colors.TransparencyMethod.ByLayer)
            Else
                TORTERIOMessaging.MessageAdd2("Error during Transparency-Setting for Entity, invalid transparency-value '" & Transparency.ToString, Nothing, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
            End If
            setEntTransparency = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during Transparency-Setting for Entity", ex, TORTERIOMessaging.MsgTypes.MsgError, False, Nothing)
        End Try
    End Function

End Module
