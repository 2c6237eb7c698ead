Namespace Global.RalnoRo.WinForms.Helpers
    Public Module MessageBoxHelper
        Public Sub ShowOK(message As String, isInformation As Boolean)
            ' The caption is the application's product name, and isInformation picks the
            ' information icon, otherwise the error icon, always with a single OK button.
            MessageBox.Show(message, Application.ProductName, MessageBoxButtons.OK,
                            If(isInformation, MessageBoxIcon.Information, MessageBoxIcon.Error))
        End Sub
    End Module
End Namespace
