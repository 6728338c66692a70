Namespace Global.TORTERIO.TORTERIOTools
''' <summary>
''' Process-wide message log. Every entry gets a rising ID and a type. Callers take
''' MessagesLastID before an operation; a higher ID afterwards means that something was logged,
''' and MessagesShow prints only the entries added since then.
''' </summary>
Public NotInheritable Class TORTERIOMessaging

    ''' <summary>
    ''' Message types are flags of one byte, so a filter can combine them. 255 (All) matches every
    ''' type, 64 marks the echo of a command-line message, and 160 is an unknown error that ends
    ''' the operation. NoMsg as a filter sets no restriction.
    ''' </summary>
    <Flags()>
    Public Enum MsgTypes
        NoMsg = 0
        Information = 1
        Info = 1
        Notice = 1
        Warning = 2
        MsgWarning = 2
        MT_Warning = 2
        [Error] = 4
        Err = 4
        MsgError = 4
        MT_Error = 4
        Icb_Error = 4
        Fehler = 4
        OwnError = 4
        [Exception] = 4
        ErrorLog = 4
        ErrLog = 4
        Critical = 8
        Seriously = 8
        MsgCritical = 8
        ErrorEmergency = 8
        Icb_CriticalInfo = 8
        Internal_Logging = 16
        OwnError_Debug = 16
        Ende = 32
        Unknown = 128
        Undefined = 128
        AllRegular = 175
        All = 255
    End Enum

    ''' <summary>The types that count as an error for MessagesErrOccured.</summary>
    Private Const ErrorTypes As MsgTypes = MsgTypes.Error Or MsgTypes.Critical Or MsgTypes.Internal_Logging Or MsgTypes.Ende Or MsgTypes.Unknown

    Private Class MessageEntry
        Public ID As Long
        Public MsgType As MsgTypes
        Public Text As String
    End Class

    Private Shared ReadOnly pMessages As New List(Of MessageEntry)
    Private Shared ReadOnly pLock As New Object
    Private Shared pLastID As Long = 0

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Adds a message. ex may be an Exception, the VB Err object or, in place of errlev, a
    ''' MsgTypes value; the text of an exception or of a set Err is appended to the message.
    ''' </summary>
    Public Shared Sub MessageAdd2(ByVal Msg As String, Optional ByVal ex As Object = Nothing, Optional ByVal errlev As MsgTypes = MsgTypes.Error,
                                  Optional ByVal showNow As Boolean = False, Optional ByVal Owner As Object = Nothing)
        Dim Text As String = If(Msg, "")
        If TypeOf ex Is MsgTypes Then
            errlev = CType(ex, MsgTypes)
        ElseIf TypeOf ex Is System.Exception Then
            Text &= " (" & CType(ex, System.Exception).Message & ")"
        ElseIf TypeOf ex Is ErrObject AndAlso CType(ex, ErrObject).Number <> 0 Then
            Text &= " (" & CType(ex, ErrObject).Number & ": " & CType(ex, ErrObject).Description & ")"
        End If
        Dim FromID As Long
        SyncLock pLock
            FromID = pLastID
            pLastID += 1
            pMessages.Add(New MessageEntry With {.ID = pLastID, .MsgType = errlev, .Text = Text})
        End SyncLock
        If showNow Then MessagesShow(FromID, MsgTypes.All, Owner, False, False, False)
    End Sub

    Private Shared Function Matches(ByVal Entry As MessageEntry, ByVal Filter As MsgTypes) As Boolean
        Return Filter = MsgTypes.NoMsg OrElse (Entry.MsgType And Filter) <> 0
    End Function

    ''' <summary>The ID of the newest message of the given types, 0 if there is none.</summary>
    Public Shared Function MessagesLastID(Optional ByVal Filter As MsgTypes = MsgTypes.All) As Long
        SyncLock pLock
            For i As Integer = pMessages.Count - 1 To 0 Step -1
                If Matches(pMessages(i), Filter) Then Return pMessages(i).ID
            Next
        End SyncLock
        Return 0
    End Function

    ''' <summary>True if an error message was added after the given ID.</summary>
    Public Shared Function MessagesErrOccured(ByVal FromID As Long) As Boolean
        SyncLock pLock
            Return pMessages.Any(Function(m) m.ID > FromID AndAlso (m.MsgType And ErrorTypes) <> 0)
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes the messages of the given types added after FromID to the command line of the
    ''' active document.
    ''' </summary>
    Public Shared Sub MessagesShow(ByVal FromID As Long, Optional ByVal Filter As MsgTypes = MsgTypes.All, Optional ByVal Owner As Object = Nothing,
                                   Optional ByVal b1 As Boolean = False, Optional ByVal b2 As Boolean = False, Optional ByVal b3 As Boolean = False)
        Dim Lines As New List(Of String)
        SyncLock pLock
            For Each m As MessageEntry In pMessages
                If m.ID > FromID AndAlso Matches(m, Filter) Then Lines.Add(m.ID & " [" & m.MsgType.ToString & "] " & m.Text)
            Next
        End SyncLock
        Dim Doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        If Doc Is Nothing Then Return
        For Each l As String In Lines
            Doc.Editor.WriteMessage(l & vbCrLf)
        Next
    End Sub

End Class
End Namespace
