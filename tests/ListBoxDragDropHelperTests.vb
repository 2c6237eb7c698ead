Imports System.IO
Imports System.Reflection
Imports RalnoRo.WinForms.Base
Imports RalnoRo.WinForms.Controls.ListBoxes
Imports Telerik.WinControls.UI
Imports Xunit

Public Class ListBoxDragDropHelperTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh list box and helper;
    ''' these initializers run before the constructor body, so the helper exists before the list box
    ''' is put on the form.
    ''' </summary>
    Private ReadOnly _listBox As New ListBox
    Private ReadOnly _list As RadListControl = _listBox.TelerikListControl
    Private ReadOnly _helper As New ListBoxDragDropHelper(_listBox)

    ' The list box on a shown window, as the example joins them.
    Public Sub New()
        App.MainForm = New BaseForm
        App.MainForm.Controls.Add(_listBox)
        App.MainForm.Show()
    End Sub

    Private Shared Sub Raise(target As Control, name As String, args As EventArgs)
        ' Invokes Control's protected On<name> method by reflection, so the event fires and its
        ' handlers run as if Windows had raised it.
        GetType(Control).GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(target, {args})
    End Sub

    Private Function Drag(name As String, data As IDataObject) As DragDropEffects
        ' Key state 0 at point (0, 0) with every effect allowed and None set; the result is
        ' whatever the handlers left in Effect.
        Dim args As New DragEventArgs(data, 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        Raise(_listBox, "Drag" & name, args)
        Return args.Effect
    End Function

    Private Sub DropFiles(ParamArray paths As String())
        Drag("Drop", New DataObject(DataFormats.FileDrop, paths))
    End Sub

    Private Sub Click(row As Integer, clicks As Integer)
        ' The y of ItemHeight * row + 2 lies 2 pixels inside the row, e.g. row 1 at height 16
        ' gives 18; drag events go to the outer list box, mouse and key events to the inner list.
        Raise(_list, "MouseDown", New MouseEventArgs(MouseButtons.Left, clicks, 2, _list.ItemHeight * row + 2, 0))
    End Sub

    Private Sub PressDelete()
        Raise(_list, "KeyDown", New KeyEventArgs(Keys.Delete))
    End Sub

    Private Function Listed() As String()
        Return _list.Items.Cast(Of RadListDataItem).Select(Function(i) i.Text & ":" & CStr(i.Value)).ToArray()
    End Function

    <Fact>
    Public Sub FileDropListsEachNewPathWithTheCountBeforeAdding()
        DropFiles("/a", "/b")
        DropFiles("/b", "/c")
        ' "/b" is not added twice, and "/c" gets 2, the item count just before it was added.
        Assert.Equal({"/a:0", "/b:1", "/c:2"}, Listed())
    End Sub

    <Fact>
    Public Sub DragEnterCopiesFilesAndOutlookItemsOnlyAndReadOnlyRefusesAll()
        ' Only the format matters here; the payload 0 is never read.
        Dim files As New DataObject(DataFormats.FileDrop, 0)
        Assert.Equal(DragDropEffects.Copy, Drag("Enter", files))
        Assert.Equal(DragDropEffects.Copy, Drag("Enter", New DataObject("FileGroupDescriptor", 0)))
        Assert.Equal(DragDropEffects.None, Drag("Enter", New DataObject(DataFormats.Text, 0)))
        _listBox.IsReadOnly = True
        Assert.Equal(DragDropEffects.None, Drag("Enter", files))
    End Sub

    ' Windows Forms selects the row under the mouse before the helper sees the click.
    <Fact>
    Public Sub DoubleClickOrDeleteRemovesOnlyTheSelectedRow()
        DropFiles("/a", "/b", "/c")
        PressDelete()
        Click(0, 1)
        Click(5, 2)
        ' Delete with nothing selected, a single click, and a double-click on row 5 past the three
        ' rows all leave the list unchanged.
        Assert.Equal(3, _list.Items.Count)
        PressDelete()
        Click(0, 2)
        ' Delete removes the selected "/a", then the double-click removes "/b", now at row 0; "/c"
        ' keeps the value 2 it was given when added.
        Assert.Equal({"/c:2"}, Listed())
    End Sub

    <Fact>
    Public Sub RemoveHandlersDetachesEverything()
        DropFiles("/a")
        _helper.RemoveHandlers()
        Assert.Equal(DragDropEffects.None, Drag("Enter", New DataObject(DataFormats.FileDrop, 0)))
        DropFiles("/b")
        Click(0, 2)
        PressDelete()
        ' After RemoveHandlers, entering gives None, the drop adds nothing, and neither the
        ' double-click nor Delete removes "/a".
        Assert.Equal({"/a:0"}, Listed())
    End Sub

    <Fact>
    Public Sub OutlookDropSavesEachItemToTheTempFolderOnceUnderItsCleanedName()
        Dim temp = Path.GetTempPath()
        Drag("Drop", New OutlookDragData({"a/bé.msg", "c.msg"}, {New Byte() {1, 2}, New Byte() {3}}))
        Drag("Drop", New OutlookDragData({"c.msg"}, {New Byte() {4}}))
        ' The listing shows "/" and "é" dropped from the first name, and the second drop of
        ' "c.msg" adds no row.
        Assert.Equal({temp & "ab.msg:0", temp & "c.msg:1"}, Listed())
        ' The file still holds the first drop's bytes, so the second "c.msg" was not written.
        Assert.Equal(New Byte() {3}, File.ReadAllBytes(temp & "c.msg"))
    End Sub

    <Fact>
    Public Sub DropIsSkippedOnceByCancelDragEventOrByADropHandler()
        Dim calls = 0
        AddHandler _helper.Drop, Sub(sender, e)
                                     calls += 1
                                     ' Cancels only the first call, the drop of "/a".
                                     e.Cancel = calls = 1
                                 End Sub
        DropFiles("/a")
        _listBox.IsCancelDragEvent = True
        DropFiles("/b")
        ' The flag skipped "/b" without calling the handler, and it is reset after that single
        ' use.
        Assert.False(_listBox.IsCancelDragEvent)
        DropFiles("/c")
        Assert.Equal({"/c:0"}, Listed())
        ' Two calls, for "/a" and "/c", confirm that the handler never saw "/b".
        Assert.Equal(2, calls)
    End Sub
End Class
