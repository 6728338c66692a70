''' <summary>
''' Evaluates a Lisp string through AcadVersionSpecific.acedEvaluateLisp, which fills an output
''' pointer, and logs any exception with message type 160. The function returns Nothing both when an
''' error occurs and on the path shown.
''' </summary>
Public Class TORTERIOAcadLisp2
    ''' <summary>
    ''' Nur bis A2K ansonsten Lispprozess nicht sichtbar und parallel
    ''' </summary>
    ''' <param name="LispStr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function LispEval(ByVal LispStr As String, Optional ByVal LspFile As String = "") As Teigha.DatabaseServices.ResultBuffer
        LispEval = Nothing
        Try
            Dim LngPtr As IntPtr = System.IntPtr.Zero
            AcadVersionSpecific.acedEvaluateLisp(LispStr, LngPtr)
            If LngPtr <> System.IntPtr.Zero Then
            End If
        Catch ex As System.Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lisp-Interface lieferte Fehler", ex, CType(160, TORTERIOTools.TORTERIOMessaging.MsgTypes), False, Nothing)
            LispEval = Nothing
        End Try
    End Function
End Class
