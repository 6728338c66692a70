Imports TORTERIO.TORTERIOTools
Imports MsgTypes = TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes

''' <summary>The library's message log and string helper, whose rules the library's jobs rest on.</summary>
Public Class LibraryTests

    <Fact>
    Public Sub MessagesLastID_AnswersForTheTypesOfTheFilter()
        ' The log may already hold messages, so each check is measured from this baseline; the
        ' asserts below show IDs rising by one per added message, giving before+1 and before+2.
        Dim before As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.All)
        TORTERIOMessaging.MessageAdd2("warn", Nothing, MsgTypes.Warning, False, Nothing)
        ' Type 64 is not caught by the MsgWarning filter, so that filter still answers before+1
        ' even though this message is newer.
        TORTERIOMessaging.MessageAdd2("echo", Nothing, CType(64, MsgTypes), False, Nothing)
        Assert.Equal(before + 1, TORTERIOMessaging.MessagesLastID(MsgTypes.MsgWarning))
        Assert.Equal(before + 2, TORTERIOMessaging.MessagesLastID(MsgTypes.All))
        ' NoMsg answers like All here, returning the newest ID over both messages.
        Assert.Equal(before + 2, TORTERIOMessaging.MessagesLastID(MsgTypes.NoMsg))
        ' Neither new message counts as Critical, so the Critical filter cannot report an ID past
        ' the baseline.
        Assert.True(TORTERIOMessaging.MessagesLastID(MsgTypes.Critical) <= before)
    End Sub

    <Fact>
    Public Sub MessagesErrOccured_CountsOnlyErrorsAfterTheId()
        Dim before As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.All)
        TORTERIOMessaging.MessageAdd2("note", MsgTypes.Info)
        ' Only messages after the given ID are checked, and an Info message does not count as an
        ' error.
        Assert.False(TORTERIOMessaging.MessagesErrOccured(before))
        ' Internal_Logging does count as an error, so the same check now turns True.
        TORTERIOMessaging.MessageAdd2("logged", Nothing, MsgTypes.Internal_Logging)
        Assert.True(TORTERIOMessaging.MessagesErrOccured(before))
        ' Moving the baseline to the newest ID leaves only the next message to be judged.
        before = TORTERIOMessaging.MessagesLastID(MsgTypes.All)
        TORTERIOMessaging.MessageAdd2("failed", New InvalidOperationException("boom"), CType(160, MsgTypes))
        Assert.True(TORTERIOMessaging.MessagesErrOccured(before))
        ' Nothing was logged after the newest ID, so no error can be found.
        Assert.False(TORTERIOMessaging.MessagesErrOccured(TORTERIOMessaging.MessagesLastID(MsgTypes.All)))
    End Sub

    <Fact>
    Public Sub MessagesShow_WritesTheNewMessagesOfTheFilterToTheCommandLine()
        Using d As New TestDrawing()
            Dim output As New StringWriter()
            ' The command-line text goes into this writer so the asserts can read what
            ' MessagesShow printed.
            HostShell.Console.Output = output
            Dim doc = Bricscad.ApplicationServices.Application.DocumentManager.Open(d.Name)
            Try
                Dim before As Long = TORTERIOMessaging.MessagesLastID(MsgTypes.All)
                TORTERIOMessaging.MessageAdd2("first error", New InvalidOperationException("boom"), MsgTypes.Error)
                TORTERIOMessaging.MessageAdd2("just a note", Nothing, MsgTypes.Info)
                TORTERIOMessaging.MessagesShow(before, MsgTypes.Error, Nothing, False, False, False)
            Finally
                Bricscad.ApplicationServices.Application.DocumentManager.Close(doc)
            End Try
            ' The shown line is the message text followed by the exception's message in
            ' parentheses.
            Assert.Contains("first error (boom)", output.ToString())
            Assert.DoesNotContain("just a note", output.ToString())
        End Using
    End Sub

    <Fact>
    Public Sub StringPart_CountsFromTheStartOrFromTheEnd()
        ' Parts are counted from zero, so index 1 of "22.0.5" is "0".
        Assert.Equal("22", TORTERIOString.TORTERIO_StringPart("22.0.5", 0, "."))
        Assert.Equal("0", TORTERIOString.TORTERIO_StringPart("22.0.5", 1, "."))
        ' A negative index counts from the end, -1 giving the last part.
        Assert.Equal("Door", TORTERIOString.TORTERIO_StringPart("C:\blocks\Door", -1, "\"))
        ' An index past the last part gives an empty string instead of failing.
        Assert.Equal("", TORTERIOString.TORTERIO_StringPart("22.0", 5, "."))
    End Sub

End Class
