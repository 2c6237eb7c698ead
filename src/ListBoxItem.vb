''' <summary>
''' Immutable triple of nullable integer, string and integer, built through one constructor.
''' </summary>
Public Class ListBoxItem
    Inherits Tuple(Of Integer?, String, Integer)

    Public Sub New(item1 As Integer?, item2 As String, item3 As Integer)
        MyBase.New(item1, item2, item3)
    End Sub
End Class
