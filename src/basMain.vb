' Serves as a file-based command loop: it waits for the input file named by the first argument,
' reads and deletes it, and writes a reply to the output file named by the second. One HovEngine
' handles every command for the whole run. Option Compare Text makes the /SHOW, CLOSE and TEST
' checks ignore case.
Option Compare Text
Imports System.Threading
Imports System.Windows.Forms
Module basMain
    Public Sub Main()
        Dim strArgs As String() = Environment.GetCommandLineArgs

        ' Element 0 is the program's own path, so both file paths must be given.
        If strArgs.Count < 3 Then
            Console.Out.WriteLine("Invalid arguments")
            Environment.ExitCode = 999
            Exit Sub
        End If

        Dim FileMsgIn As String = strArgs(1)
        Dim FileMsgOut As String = strArgs(2)
        Dim PrintDebug As Boolean = False

        If strArgs.Count = 4 Then
            If strArgs(3) = "/SHOW" Then PrintDebug = True
        End If

        If PrintDebug Then
            Console.Out.WriteLine("input file=" & FileMsgIn)
            Console.Out.WriteLine("output file=" & FileMsgOut)
        End If

        Dim Input As String
        Dim Output As String

        Dim CmdEngine As New isc.Eng.Hov.HovEngine

        Do While True
            ' Polls every 50 ms until the input file appears.
            Do While My.Computer.FileSystem.FileExists(FileMsgIn) = False
                Thread.Sleep(50)
                Application.DoEvents()
            Loop
            Try
                Input = My.Computer.FileSystem.ReadAllText(FileMsgIn).Trim
            Catch ex As Exception
                Thread.Sleep(100)
                Input = My.Computer.FileSystem.ReadAllText(FileMsgIn).Trim
            End Try
            ' Every backslash is doubled before use, so C:\a becomes C:\\a.
            Input = Input.Replace("\", "\\")

            If PrintDebug Then Console.Out.WriteLine("input=" & Input)
            ' The request is deleted before the reply is written, so it is not read twice; CLOSE
            ' exits without writing a reply.
            My.Computer.FileSystem.DeleteFile(FileMsgIn)
            If Input = "CLOSE" Then Exit Sub
            If Input = "TEST" Then
                Output = "TEST OK"
            Else
                ' The reply stays -1 if ExecuteCommand throws.
                Output = "-1"
                Try
                    Output = CmdEngine.ExecuteCommand(Input)
                    If PrintDebug Then Console.Out.WriteLine("output=" & Output)
                Catch ex As Exception

                End Try
            End If
            ' Each reply replaces the previous output file's contents.
            My.Computer.FileSystem.WriteAllText(FileMsgOut, Output, False)
        Loop

    End Sub


End Module
