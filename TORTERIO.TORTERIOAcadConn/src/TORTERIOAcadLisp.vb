''' <summary>
''' Evaluates Lisp expressions through the COM document's EvaluateLisp and unwraps results that
''' arrive as single-element arrays. The parameterless-app overload takes the COM application from
''' TORTERIOAcConn. VLInit caches a VL.Application.16 interface object in pVLApp, loading vl.arx
''' once as a fallback, and keeps the application in the shared pAcadAppCOM. VLFinalize clears both
''' shared fields, and AcadAppCOM_BeginQuit calls it.
''' </summary>
Public Class TORTERIOAcadLisp
    Private Shared WithEvents pAcadAppCOM As BricscadApp.AcadApplication
    Private Shared pVLApp As Object

    ''' <summary>
    ''' Zur Anwendung: AcadAppCOM.ActiveDocument.SendCommand Kommando ist etwas einfacher
    ''' </summary>
    ''' <param name="LispStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LispEval(ByVal LispStr As String, Optional ByVal LspFile As String = "") As Object
        LispEval = LispEval(TORTERIOAcConn.AcadAppCOM, LispStr, LspFile)
    End Function

    Public Shared Function LispEval(ByRef AcadAppCOM As BricscadApp.IAcadApplication, ByVal LispStr As String, Optional ByVal LspFile As String = "") As Object
        LispEval = Nothing

        ' Because AcadAppCOM is ByRef, a Nothing passed by the caller is replaced in the caller's
        ' variable as well.
        If AcadAppCOM Is Nothing Then AcadAppCOM = TORTERIOAcConn.AcadAppCOM
        Dim AcadDocCOM As BricscadApp.AcadDocument = AcadAppCOM.ActiveDocument
        ' LspFile is not used; the string is evaluated in the active COM document.
        LispEval = AcadDocCOM.EvaluateLisp(LispStr)

        ' A one-element array is reduced to its element. For example, {5} becomes 5, while {1, 2}
        ' stays an array.
        If IsArray(LispEval) AndAlso (CType(LispEval, Array)).Length = 1 Then LispEval = CType(LispEval, Array)(0)
    End Function

    Private Shared Function VLInit(ByRef AcadAppCOM As BricscadApp.IAcadApplication) As Boolean
        VLInit = False
        ' Works only while no interface is cached, so repeated calls reuse pVLApp.
        If pVLApp Is Nothing Then
            If pAcadAppCOM Is Nothing AndAlso AcadAppCOM IsNot Nothing Then pAcadAppCOM = CType(AcadAppCOM, BricscadApp.AcadApplication)
            Dim ObjTest As Object = Nothing
            Try
                'Suchen im ACADKompatibilitätslistenschlüssel nach "{0b38987c-e672-4022-9f54-8e374fb71164}" VL.Application.N (N steht für die ARX-Version, die die Produktion erhielt)
                ObjTest = AcadAppCOM.GetInterfaceObject("VL.Application.16")
                If ObjTest IsNot Nothing Then pVLApp = ObjTest
            Catch ex As Exception
                Try
                    ' If the first lookup throws, vl.arx is loaded and the lookup is tried once
                    ' more; a second failure is logged.
                    pAcadAppCOM.LoadArx("vl.arx")
                    ObjTest = pAcadAppCOM.GetInterfaceObject("VL.Application.16")
                    If ObjTest IsNot Nothing Then pVLApp = ObjTest
                Catch ex3 As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lisp-Interface konnte nicht initialisiert werden", ex3, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try
            End Try
        End If

        If pVLApp IsNot Nothing Then VLInit = True
    End Function


    Public Shared Sub VLFinalize()
        If pVLApp IsNot Nothing Then pVLApp = Nothing
        If pAcadAppCOM IsNot Nothing Then
            pAcadAppCOM = Nothing
        End If
    End Sub


    Private Shared Sub AcadAppCOM_BeginQuit(ByRef Cancel As Boolean)
        VLFinalize()
    End Sub
End Class
