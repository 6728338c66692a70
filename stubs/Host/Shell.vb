' Stand-in for the CAD host program: a console shell. It opens the drawing file named on its
' command line (or a new drawing), loads each plug-in assembly given with --netload, registers
' the methods marked with CommandMethod, and then reads standard input line by line: outside a
' prompt a line is a command name; inside a prompt it is the answer. Its own commands:
' SAVEAS <file> writes the drawing text file, QUIT ends the shell. A command that a plug-in sends
' runs like a typed one: AcadDocument.SendCommand types its lines ahead of the input, and
' Editor.Command runs one at once (SentCommand).
Imports System.Reflection
Imports System.Threading
Imports Bricscad.ApplicationServices

Namespace HostShell

    ''' <summary>The shell's console: what prompts read and what messages write.</summary>
    Public NotInheritable Class Console
        Private Sub New()
        End Sub

        Private Shared pOutput As New CommandLine(System.Console.Out)

        Public Shared Property Input As IO.TextReader = System.Console.In

        ''' <summary>Lines that are read before the input, as if they had been typed.</summary>
        Friend Shared ReadOnly TypedAhead As New Queue(Of String)

        Public Shared Property Output As IO.TextWriter
            Get
                Return pOutput
            End Get
            Set(value As IO.TextWriter)
                pOutput = If(TryCast(value, CommandLine), New CommandLine(value))
            End Set
        End Property

        ''' <summary>The last line written that is not blank (LASTPROMPT).</summary>
        Friend Shared ReadOnly Property LastLine As String
            Get
                Return pOutput.LastLine
            End Get
        End Property

        ''' <summary>The next line typed ahead or of the input; Nothing at the end of input.</summary>
        Friend Shared Function ReadLine() As String
            If TypedAhead.Count > 0 Then Return TypedAhead.Dequeue()
            Return Input.ReadLine()
        End Function

        ''' <summary>Prints the message, reads the answer and echoes it; Nothing at the end of input.</summary>
        Public Shared Function Prompt(message As String) As String
            Output.Write(message & ": ")
            Dim line As String = SentCommand.NextValue()
            If line Is Nothing Then line = ReadLine()
            Output.WriteLine(If(line, "*Cancel*"))
            Return line
        End Function
    End Class

    ''' <summary>The command line: passes the text on and keeps its last line that is not blank.</summary>
    Friend NotInheritable Class CommandLine
        Inherits IO.TextWriter

        Private ReadOnly pInner As IO.TextWriter
        Private ReadOnly pLine As New Text.StringBuilder()
        Private pLast As String = ""

        Friend Sub New(inner As IO.TextWriter)
            pInner = inner
        End Sub

        Public Overrides ReadOnly Property Encoding As Text.Encoding
            Get
                Return pInner.Encoding
            End Get
        End Property

        Public Overrides Sub Write(value As Char)
            pInner.Write(value)
            If value <> vbCr AndAlso value <> vbLf Then
                pLine.Append(value)
            ElseIf pLine.ToString().Trim().Length > 0 Then
                pLast = pLine.ToString()
                pLine.Clear()
            End If
        End Sub

        Public Overrides Sub Flush()
            pInner.Flush()
        End Sub

        Friend ReadOnly Property LastLine As String
            Get
                Return If(pLine.ToString().Trim().Length > 0, pLine.ToString(), pLast)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A command that a plug-in runs with Editor.Command. It runs on a thread of its own, by turns
    ''' with the thread that sent it: the sender waits until the command has ended or asks for a value
    ''' that has not been sent yet, and the next send goes on with it. A value "\" is read from the
    ''' input. When the sender's own command ends, the sent command reads what it still asks from the input.
    ''' </summary>
    Friend NotInheritable Class SentCommand
        Private Shared ReadOnly pRunning As New List(Of SentCommand)
        Private ReadOnly pSender As Thread = Thread.CurrentThread
        Private ReadOnly pValues As New Queue(Of String)
        Private ReadOnly pToCommand As New SemaphoreSlim(0)
        Private ReadOnly pToSender As New SemaphoreSlim(0)
        Private pThread As Thread
        Private pReleased As Boolean

        ''' <summary>Sends the values to the command that this thread sent and that still runs, or runs the first as a command line.</summary>
        Friend Shared Sub Send(values As IList(Of String))
            Dim c As SentCommand = pRunning.Find(Function(r) r.pSender Is Thread.CurrentThread)
            If c Is Nothing Then
                If values.Count = 0 Then Return
                c = New SentCommand()
                For Each v As String In values.Skip(1)
                    c.pValues.Enqueue(v)
                Next
                c.pThread = New Thread(Sub() c.Run(values(0))) With {.IsBackground = True}
                pRunning.Add(c)
                c.pThread.Start()
            Else
                For Each v As String In values
                    c.pValues.Enqueue(v)
                Next
                c.pToCommand.Release()
            End If
            c.pToSender.Wait()
        End Sub

        Private Sub Run(line As String)
            Try
                Program.RunLine(line)
            Catch ex As Exception
                Console.Output.WriteLine("Error: " & ex.Message)
            Finally
                pRunning.Remove(Me)
                pToSender.Release()
            End Try
        End Sub

        ''' <summary>The next value sent to the command on this thread; Nothing when the input answers.</summary>
        Friend Shared Function NextValue() As String
            Dim c As SentCommand = pRunning.Find(Function(r) r.pThread Is Thread.CurrentThread)
            If c Is Nothing Then Return Nothing
            While c.pValues.Count = 0 AndAlso Not c.pReleased
                c.pToSender.Release()
                c.pToCommand.Wait()
            End While
            If c.pValues.Count = 0 Then Return Nothing
            Dim value As String = c.pValues.Dequeue()
            Return If(value = "\", Nothing, value)
        End Function

        ''' <summary>Lets the command that this thread sent read from the input, and waits for its end.</summary>
        Friend Shared Sub Release()
            Dim c As SentCommand = pRunning.Find(Function(r) r.pSender Is Thread.CurrentThread)
            If c Is Nothing Then Return
            c.pReleased = True
            c.pToCommand.Release()
            c.pToSender.Wait()
        End Sub
    End Class

    Public Module Program

        Private ReadOnly pCommands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly pInstances As New Dictionary(Of Type, Object)

        Public Function Main(args As String()) As Integer
            Return Run(args, System.Console.In, System.Console.Out)
        End Function

        ''' <summary>Runs the shell on the given input and output; returns 0, or 1 on a bad start.</summary>
        Public Function Run(args As String(), input As IO.TextReader, output As IO.TextWriter) As Integer
            Console.Input = input
            Console.Output = output
            pCommands.Clear()
            pInstances.Clear()
            Console.TypedAhead.Clear()
            Dim drawing As String = ""
            Dim plugins As New List(Of String)
            Dim i As Integer = 0
            While i < args.Length
                If args(i) = "--netload" AndAlso i + 1 < args.Length Then
                    plugins.Add(args(i + 1))
                    i += 2
                Else
                    drawing = args(i)
                    i += 1
                End If
            End While
            Try
                Application.DocumentManager.Open(drawing)
                For Each p As String In plugins
                    NetLoad(Assembly.LoadFrom(p))
                Next
            Catch ex As Exception
                output.WriteLine("Error: " & ex.Message)
                Return 1
            End Try
            output.WriteLine("Drawing: " & If(drawing = "", "(new)", drawing))
            Try
                While True
                    output.Write("Command: ")
                    Dim line As String = Console.ReadLine()
                    If line Is Nothing Then Exit While
                    line = line.Trim()
                    output.WriteLine(line)
                    If line.ToUpperInvariant() = "QUIT" Then Exit While
                    RunLine(line)
                End While
            Finally
                For Each d As Document In Application.DocumentManager.Cast(Of Document)().ToList()
                    Application.DocumentManager.Close(d)
                Next
            End Try
            Return 0
        End Function

        ''' <summary>Registers the methods of the assembly that carry CommandMethod.</summary>
        Public Sub NetLoad(asm As Assembly)
            For Each t As Type In asm.GetTypes()
                For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                    Dim a As Teigha.Runtime.CommandMethodAttribute = m.GetCustomAttribute(Of Teigha.Runtime.CommandMethodAttribute)()
                    If a IsNot Nothing Then pCommands(a.GlobalName) = m
                Next
            Next
        End Sub

        ''' <summary>Runs a command line, its name and what follows, in the active document.</summary>
        Friend Sub RunLine(line As String)
            If line.Trim().Length = 0 Then Return
            Dim name As String = line.Trim().Split(" "c)(0)
            RunCommand(Application.DocumentManager.MdiActiveDocument, name, line.Trim().Substring(name.Length).Trim())
            SentCommand.Release()
        End Sub

        Private Sub RunCommand(doc As Document, name As String, rest As String)
            Dim output As IO.TextWriter = Console.Output
            If name.ToUpperInvariant() = "SAVEAS" Then
                Dim file As String = If(rest.Length > 0, rest, Console.Prompt("File name"))
                If file Is Nothing Then Return
                doc.Database.SaveAs(file)
                output.WriteLine("Saved " & file)
                Return
            End If
            Dim m As MethodInfo = Nothing
            If Not pCommands.TryGetValue(name, m) Then
                output.WriteLine("Unknown command """ & name & """.")
                Return
            End If
            ' One instance of a command class per document, as the host keeps it.
            Dim target As Object = Nothing
            If Not m.IsStatic Then
                If Not pInstances.TryGetValue(m.DeclaringType, target) Then
                    target = Activator.CreateInstance(m.DeclaringType)
                    pInstances(m.DeclaringType) = target
                End If
            End If
            doc.Editor.OnCommandStarted()
            Try
                m.Invoke(target, Nothing)
            Catch ex As TargetInvocationException
                output.WriteLine("Error in command " & name & ": " & ex.InnerException.GetType().Name & ": " & ex.InnerException.Message)
            End Try
            doc.Editor.OnCommandEnded()
        End Sub

    End Module

End Namespace
