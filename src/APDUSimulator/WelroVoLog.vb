''' <summary>
''' Sends each log message to the debug output, to one of three shared timestamped text buffers and
''' to the shared OnLog event, formatting it first when params are given. Info also routes through
''' Debug, so an info message lands in both InfoOutput and DebugOutput and raises OnLog twice.
''' Buffers empty themselves once they pass 200 characters.
''' </summary>
Public Class WelroVoLog
    Implements ILog
    ''' <summary>
    ''' Raised with the formatted message but without the timestamp the buffers add; because it is
    ''' Shared, handlers hear every instance.
    ''' </summary>
    Public Shared Event OnLog(e As String)
    Public Shared Property InfoOutput As New System.Text.StringBuilder
    Public Shared Property DebugOutput As New System.Text.StringBuilder
    Public Shared Property ErrorOutput As New System.Text.StringBuilder

    Public Sub Info(ByVal Message As String, ParamArray ByVal params() As String) Implements ILog.Info
        If params.Count = 0 Then
            System.Diagnostics.Debug.WriteLine(Message)
        Else
            System.Diagnostics.Debug.WriteLine(Message, params)
        End If
        ' Buffers and OnLog get the message with its params filled in.
        If params.Length > 0 Then Message = String.Format(Message, params)
        Dim txt As String = [Now].ToString() & ": " & Message
        Try
            ' Passed with no params, so the already formatted text is not formatted a second time.
            Debug(Message)
            RaiseEvent OnLog(Message)
        Catch ex As Exception

        End Try
        Try
            InfoOutput.AppendLine(txt)
            ' Example: a buffer at 150 characters plus a 60-character line reaches 210, which is
            ' over 200, so the whole buffer is emptied rather than trimmed.
            If InfoOutput.Length > 200 Then
                InfoOutput.Clear()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub [Error](ByVal Message As String, ParamArray ByVal params() As String) Implements ILog.[Error]
        If params.Count = 0 Then
            System.Diagnostics.Debug.WriteLine(Message)
        Else
            System.Diagnostics.Debug.WriteLine(Message, params)
        End If
        If params.Length > 0 Then Message = String.Format(Message, params)
        Dim txt As String = [Now].ToString() & ": " & Message
        ' One Try covers both steps here, so a throwing OnLog handler also skips the ErrorOutput
        ' append.
        Try
            RaiseEvent OnLog(Message)
            ErrorOutput.AppendLine(txt)
            If ErrorOutput.Length > 200 Then
                ErrorOutput.Clear()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Debug(Message As String, ParamArray params() As String) Implements ILog.Debug
        If params.Length > 0 Then
            System.Diagnostics.Debug.WriteLine(Message, params)
        Else
            System.Diagnostics.Debug.WriteLine(Message)
        End If
        If params.Length > 0 Then Message = String.Format(Message, params)
        Dim txt As String = [Now].ToString() & ": " & Message
        Try
            RaiseEvent OnLog(Message)
            DebugOutput.AppendLine(txt)
            If DebugOutput.Length > 200 Then
                DebugOutput.Clear()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears only buffers still under 200 characters; a buffer of exactly 200 is left alone here
    ''' and by the appenders.
    ''' </summary>
    Public Sub Flush() Implements ILog.Flush
        If DebugOutput.Length < 200 Then
            DebugOutput.Clear()
        End If
        If InfoOutput.Length < 200 Then
            InfoOutput.Clear()
        End If
        If ErrorOutput.Length < 200 Then
            ErrorOutput.Clear()
        End If
    End Sub

    Public Sub Fatal(Message As String, ParamArray params() As String) Implements ILog.Fatal
    End Sub
End Class
