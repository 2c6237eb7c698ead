Imports System.ComponentModel

Namespace Global.RalnoRo.WinForms.Events
    ''' <summary>
    ''' Adds nothing to CancelEventArgs; a handler signals a skip through the inherited Cancel flag.
    ''' </summary>
    Public Class CancellableDropEventArgs
        Inherits CancelEventArgs
    End Class
End Namespace
