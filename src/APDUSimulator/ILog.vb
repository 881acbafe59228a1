''' <summary>
''' Friend, so only this assembly can call loggers through this interface; code elsewhere must use a
''' public type such as WelroVoLog.
''' </summary>
Friend Interface ILog
    ''' <summary>
    ''' log message as information in output window
    ''' </summary>
    ''' <param name="Message">message template</param>
    ''' <param name="params">params to message template</param>
    Sub Info(Message As String, ParamArray params As String())

    ''' <summary>
    ''' log message as error in output window
    ''' </summary>
    ''' <param name="Message">message template</param>
    ''' <param name="params">params to message template</param>
    Sub [Error](Message As String, ParamArray params As String())

    ''' <summary>
    ''' log message as debug in output window
    ''' </summary>
    ''' <param name="Message">message template</param>
    ''' <param name="params">params to message template</param>
    Sub Debug(Message As String, ParamArray params As String())

    ''' <summary>
    ''' log message as fatal error in output window
    ''' </summary>
    ''' <param name="Message">message template</param>
    ''' <param name="params">params to message template</param>
    Sub Fatal(Message As String, ParamArray params As String())

    ''' <summary>
    ''' Flush log
    ''' </summary>
    Sub Flush()
End Interface
