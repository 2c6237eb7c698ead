' Stand-in for Outlook's drag data: the names' FileGroupDescriptor, each content as an IStream.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Public Class OutlookDragData
    Inherits DataObject
    Implements ComTypes.IDataObject

    Private ReadOnly _contents As Byte()()

    Public Sub New(names As String(), contents As Byte()())
        _contents = contents
        Dim descriptor(4 + 332 * names.Length - 1) As Byte
        BitConverter.GetBytes(names.Length).CopyTo(descriptor, 0)
        For i = 0 To names.Length - 1
            Text.Encoding.Default.GetBytes(names(i)).CopyTo(descriptor, 4 + 332 * i + 72)
        Next
        SetData("FileGroupDescriptor", New IO.MemoryStream(descriptor))
    End Sub

    Public Overloads Sub GetData(ByRef format As FORMATETC, ByRef medium As STGMEDIUM) Implements ComTypes.IDataObject.GetData
        medium.tymed = TYMED.TYMED_ISTREAM
        medium.unionmember = Marshal.GetComInterfaceForObject(New ContentStream With {.Content = _contents(format.lindex)}, GetType(IStream))
    End Sub

    Private Class ContentStream
        Implements IStream

        Friend Content As Byte()

        Public Sub Read(pv() As Byte, cb As Integer, pcbRead As IntPtr) Implements IStream.Read
            ' Copies cb bytes from the start on every call and leaves pcbRead unwritten, unlike a
            ' COM IStream, which reads from its seek position, advances it and reports the count.
            Array.Copy(Content, pv, cb)
        End Sub

        Public Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As Integer) Implements IStream.Stat
            pstatstg.cbSize = Content.Length
        End Sub

        Public Sub Write(pv() As Byte, cb As Integer, pcbWritten As IntPtr) Implements IStream.Write : End Sub
        Public Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements IStream.Seek : End Sub
        Public Sub SetSize(libNewSize As Long) Implements IStream.SetSize : End Sub
        Public Sub CopyTo(pstm As IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements IStream.CopyTo : End Sub
        Public Sub Commit(grfCommitFlags As Integer) Implements IStream.Commit : End Sub
        Public Sub Revert() Implements IStream.Revert : End Sub
        Public Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements IStream.LockRegion, IStream.UnlockRegion : End Sub
        Public Sub Clone(ByRef ppstm As IStream) Implements IStream.Clone : End Sub
    End Class
End Class
