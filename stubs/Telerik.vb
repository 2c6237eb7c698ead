' Stand-in for Telerik UI for WinForms: the members ListBoxDragDropHelper calls, on a ListBox.
Namespace Telerik.WinControls
    ''' <summary>
    ''' Empty here, unlike Telerik's service, which carries the drag-and-drop members.
    ''' </summary>
    Public Class RadDragDropService
    End Class

    Public Class RadElementTree
        Friend List As UI.RadListControl

        ' The row at the point, else Nothing.
        Public Function GetElementAtPoint(point As Drawing.Point) As UI.RadListVisualItem
            Dim index = List.IndexFromPoint(point)
            If index < 0 Then Return Nothing
            Dim item As UI.RadListDataItem = List.Items(index)
            item.Owner = List
            Return New UI.RadListVisualItem With {.Data = item}
        End Function
    End Class
End Namespace

Namespace Telerik.WinControls.UI
    ''' <summary>
    ''' Derives from the Windows Forms ListBox here, so rows, hit-testing, selection and mouse and
    ''' key events are ListBox's; Telerik's RadListControl is a RadControl that draws its own
    ''' elements.
    ''' </summary>
    Public Class RadListControl
        Inherits ListBox

        Public ReadOnly Property ListElement As New RadListElement With {.List = Me, .ElementTree = New RadElementTree With {.List = Me}}

        Public Shadows ReadOnly Property Items As RadListDataItemCollection
            Get
                Return MyBase.Items
            End Get
        End Property

        Protected Overrides Function CreateItemCollection() As ObjectCollection
            Return New RadListDataItemCollection(Me)
        End Function
    End Class

    Public Class RadListElement
        Friend List As RadListControl

        Public Property AllowDrop As Boolean
        Public Property ElementTree As RadElementTree

        Public ReadOnly Property SelectedItem As RadListDataItem
            Get
                Return List.SelectedItem
            End Get
        End Property
    End Class

    Public Class RadListVisualItem
        Public Property Data As RadListDataItem
    End Class

    Public Class RadListDataItem
        Friend Owner As RadListControl

        Public Property Text As String
        Public Property Value As Object

        Public Sub New(text As String, value As Object)
            Me.Text = text
            Me.Value = value
        End Sub

        Public ReadOnly Property Selected As Boolean
            Get
                Return Owner.SelectedItems.Contains(Me)
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class RadListDataItemCollection
        Inherits ListBox.ObjectCollection

        Public Sub New(owner As ListBox)
            MyBase.New(owner)
        End Sub

        ' Matches an item's text.
        Public Overloads Function Contains(text As String) As Boolean
            Return Cast(Of RadListDataItem).Any(Function(i) i.Text = text)
        End Function
    End Class
End Namespace
