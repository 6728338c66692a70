' Stand-in for the CAD host program: a console shell. It opens the drawing file named on its
' command line (or a new drawing), loads each plug-in assembly given with --netload, registers
' the methods marked with CommandMethod, and then reads standard input line by line: outside a
' prompt a line is a command name; inside a prompt it is the answer. Its own commands:
' SAVEAS <file> writes the drawing text file, QUIT ends the shell.
Imports System.Reflection
Imports Bricscad.ApplicationServices

Namespace HostShell

    ''' <summary>The shell's console: what prompts read and what messages write.</summary>
    Public NotInheritable Class Console
        Private Sub New()
        End Sub

        Public Shared Property Input As IO.TextReader = System.Console.In
        Public Shared Property Output As IO.TextWriter = System.Console.Out

        ''' <summary>Prints the message, reads the answer and echoes it; Nothing at the end of input.</summary>
        Public Shared Function Prompt(message As String) As String
            Output.Write(message & ": ")
            Dim line As String = Input.ReadLine()
            Output.WriteLine(If(line, "*Cancel*"))
            Return line
        End Function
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
            Dim doc As Document
            Try
                doc = Application.DocumentManager.Open(drawing)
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
                    Dim line As String = input.ReadLine()
                    If line Is Nothing Then Exit While
                    line = line.Trim()
                    output.WriteLine(line)
                    If line.Length = 0 Then Continue While
                    Dim name As String = line.Split(" "c)(0)
                    Dim rest As String = line.Substring(name.Length).Trim()
                    If name.ToUpperInvariant() = "QUIT" Then Exit While
                    RunCommand(doc, name, rest)
                End While
            Finally
                Application.DocumentManager.Close(doc)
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
