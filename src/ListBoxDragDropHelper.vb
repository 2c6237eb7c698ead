' Lets users attach files to a ListBox by dragging them in from the shell or as virtual files (the
' code's comments name Outlook), and remove them by double-click or the Delete key. The
' constructor enables dropping on the Telerik list element and attaches four handlers, which
' RemoveHandlers detaches. DragEnter offers a copy effect for either data format. DragDrop raises
' the cancellable Drop event, then adds each file's path to the list, writing virtual files to the
' temp folder first. Each new item's value is the item count at the moment it is added.
Imports System.IO
Imports RalnoRo.WinForms.Base
Imports RalnoRo.WinForms.Events
Imports RalnoRo.WinForms.Helpers
Imports Telerik.WinControls
Imports Telerik.WinControls.UI

Public Class ListBoxDragDropHelper
    Private ReadOnly _dragDropService As New RadDragDropService
    Private ReadOnly _listBox As ListBox

    ''' <summary>
    ''' Raised at the start of each drop not already swallowed by IsCancelDragEvent; setting Cancel
    ''' stops any file from being added.
    ''' </summary>
    Public Event Drop(sender As Object, e As CancellableDropEventArgs)

    Public Sub New(listBox As ListBox)
        _listBox = listBox
        _listBox.TelerikListControl.ListElement.AllowDrop = True
        AddHandler _listBox.DragEnter, AddressOf ListBox_DragEnter
        AddHandler _listBox.DragDrop, AddressOf ListBox_DragDrop
        AddHandler _listBox.TelerikListControl.MouseDown, AddressOf ListControl_MouseDown
        AddHandler _listBox.TelerikListControl.KeyDown, AddressOf ListControl_KeyDown
    End Sub

    'removes all ListBox handlers
    Public Sub RemoveHandlers()
        ' Detaches each handler the constructor attached, so the helper no longer reacts to the
        ' ListBox.
        RemoveHandler _listBox.DragEnter, AddressOf ListBox_DragEnter
        RemoveHandler _listBox.DragDrop, AddressOf ListBox_DragDrop
        RemoveHandler _listBox.TelerikListControl.MouseDown, AddressOf ListControl_MouseDown
        RemoveHandler _listBox.TelerikListControl.KeyDown, AddressOf ListControl_KeyDown
    End Sub

#Region "Drag and Drop helpers"
    Private Sub ListBox_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs)
        ' Shell file lists and virtual files both get a copy effect; other data leaves the effect
        ' unchanged.
        If e.Data.GetDataPresent(DataFormats.FileDrop) OrElse
           e.Data.GetDataPresent("FileGroupDescriptor") Then
            e.Effect = DragDropEffects.Copy
        End If
        ' Read-only overrides the copy effect set above, so this check must come last.
        If _listBox.IsReadOnly Then e.Effect = DragDropEffects.None
    End Sub


    Private Sub ListBox_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs)
        ' One-shot flag on the ListBox: it swallows exactly one drop and is cleared so the next
        ' drop is handled normally.
        If _listBox.IsCancelDragEvent Then
            _listBox.IsCancelDragEvent = False
            Exit Sub
        End If
        Dim dropArgs As New CancellableDropEventArgs
        RaiseEvent Drop(Me, dropArgs)
        If dropArgs.Cancel Then Exit Sub
        If e.Data.GetDataPresent("FileGroupDescriptor") Then
            'Outlook file
            Try
                ''get files here
                Dim outlookData As New OutlookDataObject(e.Data)
                ' The two arrays are matched by position: the name at index i belongs to the
                ' stream at index i.
                Dim fileNames As String() = CType(outlookData.GetData("FileGroupDescriptor"), String())
                Dim fileStreams As MemoryStream() = CType(outlookData.GetData("FileContents"), MemoryStream())

                For fileIndex As Integer = 0 To fileNames.Length - 1
                    'use the fileindex to get the name and data stream

                    Dim fileName As String = fileNames(fileIndex)
                    ' Strips characters not allowed in file names, e.g. "a:b?.msg" becomes
                    ' "ab.msg".
                    For Each badChar As Char In System.IO.Path.GetInvalidFileNameChars()
                        fileName = fileName.Replace(badChar, "")
                    Next

                    'make sure we don't create invalid characters
                    fileName = System.Text.Encoding.ASCII.GetString(System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.GetEncoding(System.Text.Encoding.ASCII.EncodingName, New System.Text.EncoderReplacementFallback(String.Empty), New System.Text.DecoderExceptionFallback()), System.Text.Encoding.UTF8.GetBytes(fileName)))

                    ' The encoder fallback above drops each non-ASCII character, e.g. "Résumé.msg"
                    ' becomes "Rsum.msg". GetTempPath ends with a separator, so the name is
                    ' appended directly.
                    Dim fullPath As String = Path.GetTempPath() & fileName

                    ' Checked before the temp file is touched, so a path already listed is neither
                    ' deleted nor rewritten.
                    If _listBox.TelerikListControl.Items.Contains(fullPath) Then
                        Continue For
                    End If

                    If File.Exists(fullPath) Then
                        File.Delete(fullPath)
                    End If

                    'create temp file
                    Using fileStream As FileStream = File.Create(fullPath)
                        ' Copies the whole attachment buffer into the new temp file.
                        fileStreams(fileIndex).WriteTo(fileStream)
                    End Using

                    'add temp file to list
                    _listBox.TelerikListControl.Items.Add(New RadListDataItem(fullPath, _listBox.TelerikListControl.Items.Count))
                Next
            Catch ex As Exception
                ' A failure stops the remaining attachments; files added before it stay in the
                ' list.
                Dim uiMessage = String.Format("An error occurred while attaching the Outlook email(s).{0}{0}If this happens again you may need to restart your computer.", vbNewLine)
                App.MainForm.LogHandledWindowsException("ListBoxDragDropHelper.ListBox_DragDrop", uiMessage, ex.ToString(), ex)
                MessageBoxHelper.ShowOK(uiMessage, False)
            End Try
        Else
            ' Shell paths are listed as they are, without copying; the value is the new item's
            ' index, e.g. 3 when three items are listed.
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())
            For Each filename As String In files
                If Not _listBox.TelerikListControl.Items.Contains(filename) Then
                    _listBox.TelerikListControl.Items.Add(New RadListDataItem(filename, _listBox.TelerikListControl.Items.Count))
                End If
            Next
        End If
        If _listBox.IsReadOnly Then e.Effect = DragDropEffects.None
    End Sub

    Private Sub ListControl_MouseDown(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        ' Hit-tests the click point; anything other than a list row yields Nothing.
        Dim elementUnderMouse = TryCast(_listBox.TelerikListControl.ListElement.ElementTree.GetElementAtPoint(e.Location), RadListVisualItem)
        ' Only a left double-click (Clicks of 2 or more) on a row that is already selected removes
        ' anything, and the removal uses the list's SelectedItem.
        If e.Button = System.Windows.Forms.MouseButtons.Left AndAlso
           e.Clicks >= 2 AndAlso
           Not elementUnderMouse Is Nothing AndAlso
           elementUnderMouse.Data.Selected Then
            Dim listBoxItem As RadListDataItem = _listBox.TelerikListControl.ListElement.SelectedItem
            _listBox.TelerikListControl.Items.Remove(listBoxItem)
        End If
    End Sub

    Private Sub ListControl_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs)
        ' Delete removes the current SelectedItem; with nothing selected the key does nothing.
        Dim listBoxItem As RadListDataItem = _listBox.TelerikListControl.ListElement.SelectedItem
        If listBoxItem IsNot Nothing AndAlso e.KeyCode = Keys.Delete Then
            _listBox.TelerikListControl.Items.Remove(listBoxItem)
        End If
    End Sub

#End Region

End Class
