Imports RalnoRo.WinForms.Base
Imports RalnoRo.WinForms.Controls.ListBoxes

Module Program
    Sub Main()
        Dim listBox As New ListBox With {.Dock = DockStyle.Fill}
        App.MainForm = New BaseForm With {.Text = "Drop files here"}
        App.MainForm.Controls.Add(listBox)
        Dim helper As New ListBoxDragDropHelper(listBox)
        ' Application.Run shows the form and blocks until it is closed, so Main returns only after
        ' the window closes.
        Application.Run(App.MainForm)
    End Sub
End Module
