''' <summary>
''' The log that FTPManager writes to in place of System.Diagnostics.Debugger.
''' </summary>
Public Class Debugger
    Public Shared Sub Log(message As String, ParamArray args As Object())
        Console.WriteLine(If(args.Length = 0, message, String.Format(message, args)))
    End Sub
End Class
