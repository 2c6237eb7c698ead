Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace Global.RalnoRo.WinForms.Helpers
    ''' <summary>
    ''' Reads the names and contents of items dragged from Outlook.
    ''' </summary>
    Public Class OutlookDataObject
        Private ReadOnly _data As Windows.Forms.IDataObject

        Public Sub New(data As Windows.Forms.IDataObject)
            _data = data
        End Sub

        ''' <summary>
        ''' Two Outlook formats are decoded here, names as String() and contents as MemoryStream();
        ''' any other format goes straight to the wrapped object.
        ''' </summary>
        Public Function GetData(format As String) As Object
            Select Case format
                Case "FileGroupDescriptor"
                    ' A count, then 332 bytes a file ending in its NUL-ended ANSI name (260 bytes).
                    Dim bytes = DirectCast(_data.GetData("FileGroupDescriptor"), MemoryStream).ToArray()
                    ' The first four bytes hold the item count, which sizes the array; a count of
                    ' 0 gives an empty array.
                    Dim names(BitConverter.ToInt32(bytes, 0) - 1) As String
                    For i = 0 To names.Length - 1
                        ' Each 332-byte record follows the 4-byte count, with its name 72 bytes
                        ' in, so item 1's name starts at 4 + 332 + 72 = 408; the text is cut at
                        ' the first NUL.
                        names(i) = Text.Encoding.Default.GetString(bytes, 4 + i * 332 + 72, 260).Split(ChrW(0))(0)
                    Next
                    Return names
                Case "FileContents"
                    ' Calls the descriptor case to get the item count, so stream i always belongs
                    ' to name i.
                    Dim streams(DirectCast(GetData("FileGroupDescriptor"), String()).Length - 1) As MemoryStream
                    For i = 0 To streams.Length - 1
                        ' lindex picks item i, which is why the COM IDataObject is used: the
                        ' Windows Forms GetData takes no index.
                        Dim formatEtc As New FORMATETC With {
                            .cfFormat = CShort(DataFormats.GetFormat("FileContents").Id),
                            .dwAspect = DVASPECT.DVASPECT_CONTENT, .lindex = i,
                            .tymed = TYMED.TYMED_ISTREAM}
                        Dim medium As New STGMEDIUM
                        DirectCast(_data, ComTypes.IDataObject).GetData(formatEtc, medium)
                        Dim stream = DirectCast(Marshal.GetObjectForIUnknown(medium.unionmember), IStream)
                        Marshal.Release(medium.unionmember)
                        Dim stat As New ComTypes.STATSTG
                        stream.Stat(stat, 1)
                        ' Stat's cbSize sizes the buffer so one Read takes the whole item; the
                        ' number of bytes read is not reported, since pcbRead is IntPtr.Zero.
                        Dim buffer(CInt(stat.cbSize) - 1) As Byte
                        stream.Read(buffer, buffer.Length, IntPtr.Zero)
                        streams(i) = New MemoryStream(buffer)
                    Next
                    Return streams
                Case Else
                    Return _data.GetData(format)
            End Select
        End Function
    End Class
End Namespace
