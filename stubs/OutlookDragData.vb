' Stand-in for the data Outlook puts on a drag of mail items: a FileGroupDescriptor stream
' built from the names, and each content answered as an IStream through COM's GetData.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ComTypes = System.Runtime.InteropServices.ComTypes

Public Class OutlookDragData
    Inherits DataObject
    Implements ComTypes.IDataObject

    Private ReadOnly _contents As Byte()()

    Public Sub New(names As String(), contents As Byte()())
        _contents = contents
        Dim descriptor As New MemoryStream
        descriptor.Write(BitConverter.GetBytes(names.Length), 0, 4)
        For Each name In names
            Dim fileDescriptor(331) As Byte
            System.Text.Encoding.Default.GetBytes(name).CopyTo(fileDescriptor, 72)
            descriptor.Write(fileDescriptor, 0, 332)
        Next
        SetData("FileGroupDescriptor", descriptor)
    End Sub

    Public Overloads Sub GetData(ByRef format As ComTypes.FORMATETC, ByRef medium As ComTypes.STGMEDIUM) Implements ComTypes.IDataObject.GetData
        medium.tymed = ComTypes.TYMED.TYMED_ISTREAM
        medium.unionmember = Marshal.GetComInterfaceForObject(New ContentStream(_contents(format.lindex)), GetType(ComTypes.IStream))
    End Sub

    Private Class ContentStream
        Implements ComTypes.IStream

        Private ReadOnly _content As Byte()

        Public Sub New(content As Byte())
            _content = content
        End Sub

        Public Sub Read(pv() As Byte, cb As Integer, pcbRead As IntPtr) Implements ComTypes.IStream.Read
            Array.Copy(_content, pv, cb)
        End Sub

        Public Sub Stat(ByRef pstatstg As ComTypes.STATSTG, grfStatFlag As Integer) Implements ComTypes.IStream.Stat
            pstatstg.cbSize = _content.Length
        End Sub

        ' Not called by the reader.
        Public Sub Write(pv() As Byte, cb As Integer, pcbWritten As IntPtr) Implements ComTypes.IStream.Write : End Sub
        Public Sub Seek(dlibMove As Long, dwOrigin As Integer, plibNewPosition As IntPtr) Implements ComTypes.IStream.Seek : End Sub
        Public Sub SetSize(libNewSize As Long) Implements ComTypes.IStream.SetSize : End Sub
        Public Sub CopyTo(pstm As ComTypes.IStream, cb As Long, pcbRead As IntPtr, pcbWritten As IntPtr) Implements ComTypes.IStream.CopyTo : End Sub
        Public Sub Commit(grfCommitFlags As Integer) Implements ComTypes.IStream.Commit : End Sub
        Public Sub Revert() Implements ComTypes.IStream.Revert : End Sub
        Public Sub LockRegion(libOffset As Long, cb As Long, dwLockType As Integer) Implements ComTypes.IStream.LockRegion, ComTypes.IStream.UnlockRegion : End Sub
        Public Sub Clone(ByRef ppstm As ComTypes.IStream) Implements ComTypes.IStream.Clone : End Sub
    End Class
End Class
