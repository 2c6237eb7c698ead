Namespace Global.RalnoRo.WinForms.Base
    ''' <summary>
    ''' The program's main window, set at start.
    ''' </summary>
    Public Class App
        ''' <summary>
        ''' Shared, so it holds one form for the whole process; it is Nothing until something
        ''' assigns it.
        ''' </summary>
        Public Shared Property MainForm As BaseForm
    End Class

    Public Class BaseForm
        Inherits Form

        Public Sub LogHandledWindowsException(source As String, uiMessage As String, details As String, ex As Exception)
            ' Writes the source, the message and, on a new line, the details to the trace
            ' listeners; nothing is shown to the user.
            Trace.TraceError("{0}: {1}{2}{3}", source, uiMessage, vbNewLine, details)
        End Sub
    End Class
End Namespace
