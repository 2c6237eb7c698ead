Imports Telerik.WinControls.UI

''' <summary>
''' A list box that holds a Telerik RadListControl, docked to fill.
''' </summary>
Public Class ListBox
    Inherits UserControl

    Public ReadOnly Property TelerikListControl As New RadListControl With {.Dock = DockStyle.Fill}
    Public Property IsReadOnly As Boolean
    Public Property IsCancelDragEvent As Boolean

    Public Sub New()
        Controls.Add(TelerikListControl)
        AllowDrop = True
    End Sub
End Class
