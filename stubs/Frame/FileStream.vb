Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' The COM stream a frame hands IPersistStreamInit.Save and Load, over a file.
''' </summary>
Public Class FileStream
    Implements UCOMIStream

    Private ReadOnly mStream As Stream

    Public Sub New(ByVal stream As Stream)
        mStream = stream
    End Sub

    Public Sub Read(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbRead As IntPtr) Implements UCOMIStream.Read
        Dim count As Integer = mStream.Read(pv, 0, cb)
        If pcbRead <> IntPtr.Zero Then Marshal.WriteInt32(pcbRead, count)
    End Sub

    Public Sub Write(ByVal pv() As Byte, ByVal cb As Integer, ByVal pcbWritten As IntPtr) Implements UCOMIStream.Write
        mStream.Write(pv, 0, cb)
        If pcbWritten <> IntPtr.Zero Then Marshal.WriteInt32(pcbWritten, cb)
    End Sub

    ''' <summary>
    ''' Only cbSize is filled and grfStatFlag is ignored, where a COM stream's Stat also gives the
    ''' stream's type and, unless the flag asks for no name, its name.
    ''' </summary>
    Public Sub Stat(ByRef pstatstg As STATSTG, ByVal grfStatFlag As Integer) Implements UCOMIStream.Stat
        pstatstg = New STATSTG()
        pstatstg.cbSize = mStream.Length
    End Sub

    Public Sub Seek(ByVal dlibMove As Long, ByVal dwOrigin As Integer, ByVal plibNewPosition As IntPtr) Implements UCOMIStream.Seek
        Dim position As Long = mStream.Seek(dlibMove, CType(dwOrigin, SeekOrigin))
        If plibNewPosition <> IntPtr.Zero Then Marshal.WriteInt64(plibNewPosition, position)
    End Sub

    Public Sub SetSize(ByVal libNewSize As Long) Implements UCOMIStream.SetSize
        mStream.SetLength(libNewSize)
    End Sub

    Public Sub Commit(ByVal grfCommitFlags As Integer) Implements UCOMIStream.Commit
        mStream.Flush()
    End Sub

    Public Sub CopyTo(ByVal pstm As UCOMIStream, ByVal cb As Long, ByVal pcbRead As IntPtr, ByVal pcbWritten As IntPtr) Implements UCOMIStream.CopyTo
        Throw New NotSupportedException()
    End Sub

    Public Sub Revert() Implements UCOMIStream.Revert
        Throw New NotSupportedException()
    End Sub

    Public Sub LockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements UCOMIStream.LockRegion
        Throw New NotSupportedException()
    End Sub

    Public Sub UnlockRegion(ByVal libOffset As Long, ByVal cb As Long, ByVal dwLockType As Integer) Implements UCOMIStream.UnlockRegion
        Throw New NotSupportedException()
    End Sub

    Public Sub Clone(ByRef ppstm As UCOMIStream) Implements UCOMIStream.Clone
        Throw New NotSupportedException()
    End Sub
End Class
