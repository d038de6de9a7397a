' Stand-in for the outside Hov engine, which is not to be had: it reads the command as text with
' backslash escapes (basMain doubles each backslash) and answers with the text that it read.
Namespace Global.isc.Eng.Hov
    Public Class HovEngine
        Public Function ExecuteCommand(Command As String) As String
            If Command = "" Then Throw New ArgumentException("Empty command")
            Return Command.Replace("\\", "\")
        End Function
    End Class
End Namespace
