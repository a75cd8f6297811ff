' Holds bytes in a fixed-size circular array shared between threads, with each public operation
' serialized by one Mutex waited on for up to SyncTimeout milliseconds. Writers advance
' mWritePointer and readers advance mReadPointer, and both wrap at the array length. Equal
' pointers mean empty, and one slot always stays unused, so an array of N bytes holds at most N -
' 1. When the Mutex cannot be obtained, the read, write and count methods log a verbose message
' and report 0 instead of throwing; the BuffSize setter is the one that throws on timeout.
' GetBuffCountIn and GetBuffLeftIn do no locking of their own, and their only callers here already
' hold the Mutex.
Option Strict On

Public Class RingBuffer
    ''' <summary>
    ''' This is the smallest allowed array length. A smaller size passed to the constructor or to
    ''' BuffSize is logged and leaves the buffer at its current size.
    ''' </summary>
    Private Const MIN_BUFFSIZE As Integer = 16384

    Private mDataBuff As Byte()
    Private mBuffSize As Integer
    Private mWritePointer As Integer
    Private mReadPointer As Integer
    Private mSyncTimeout As Integer
    Private mMutex As System.Threading.Mutex

#Region "Constructor"
    ''' <summary>
    ''' Allocates the minimum array first, so a size below MIN_BUFFSIZE still leaves a usable
    ''' buffer. The BuffSize assignment then replaces it when size is large enough.
    ''' </summary>
    Friend Sub New(Optional ByVal size As Integer = MIN_BUFFSIZE)
        mDataBuff = New Byte(MIN_BUFFSIZE - 1) {}
        mBuffSize = MIN_BUFFSIZE
        mWritePointer = 0
        mReadPointer = 0
        mSyncTimeout = 3000                     'default SyncTimeout = 3000 msec
        mMutex = New System.Threading.Mutex()

        BuffSize = size
    End Sub
#End Region

#Region "Description of BuffSize property"
    '//--------------------------------
    '// BuffSize property
    '//--------------------------------
#End Region
    Friend Property BuffSize() As Integer
        Get
            Return mBuffSize
        End Get
        Set(ByVal value As Integer)
            '// Mutex Request
            If Not mMutex.WaitOne(mSyncTimeout) Then
                ' This timeout is raised outside the Try, so it reaches the caller; the Mutex was
                ' not acquired and is not released.
                Throw New System.TimeoutException("RingBuffer.BuffSize")
            End If

            Try
                ' An undersized value throws inside this Try, so it is only logged and never
                ' reaches the caller. Nothing has been changed yet, so the buffer and its contents
                ' stay as they were.
                If value < MIN_BUFFSIZE Then
                    Throw New System.ArgumentException("RingBuffer.BuffSize")
                End If

                ' Resizing discards any unread data: both pointers restart at 0 over a new, zeroed
                ' array.
                mWritePointer = 0
                mReadPointer = 0
                mBuffSize = value

                mDataBuff = New Byte(value - 1) {}
            Catch ex As System.Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            Finally
                '// Mutex Release
                mMutex.ReleaseMutex()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Timeout in milliseconds passed to Mutex.WaitOne by every locked operation. It is set without
    ''' locking and takes effect on the next call; -1 waits indefinitely.
    ''' </summary>
    Friend Property SyncTimeout() As Integer
        Get
            Return mSyncTimeout
        End Get
        Set(ByVal value As Integer)
            mSyncTimeout = value
        End Set
    End Property

#Region "Description of WriteByte method"
    '//--------------------------------
    '// WriteByte method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Returns 1 when the byte was stored, and 0 when the buffer was full or the Mutex timed out.
    ''' On a full buffer the byte is dropped.
    ''' </summary>
    Friend Function WriteByte(ByVal data As Byte) As Integer
        Dim result As Integer = 0
        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return result
        End If

        Try
            ' Computes the next write position; if it lands on the read pointer, the buffer is
            ' full. With 16384 bytes, the write pointer at 16383 and the read pointer at 0, temp
            ' wraps to 0 and the byte is refused.
            Dim temp As Integer = CInt((mWritePointer + 1) Mod mDataBuff.Length)

            If temp <> mReadPointer Then
                mDataBuff(mWritePointer) = data
                mWritePointer = temp
                result = 1
            End If
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try

        Return result
    End Function

#Region "Description of WriteStream method"
    '//--------------------------------
    '// WriteStream method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Stores up to len bytes from data, starting at offset, and returns how many were stored. That
    ''' count is less than len when free space runs short, and the caller must handle the rest. A
    ''' range that runs past the end of data returns 0 with nothing written.
    ''' </summary>
    Friend Function WriteStream(ByVal data As Byte(), ByVal offset As Integer, ByVal len As Integer) As Integer
        Dim result As Integer = 0

        If data.Length < offset + len Then
            Return result
        End If

        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return result
        End If

        Try
            Dim writableLen As Integer = 0
            ' Free space caps the copy; the range check above already keeps offset + len within
            ' data.
            writableLen = CInt(Math.Min(GetBuffLeftIn(), Math.Min(len, data.Length)))
            '// (1) timeing of buff full
            '// +---------------------------------------+
            '// | WRITABLE | READ | NON-WRITABLE | WRITE |
            '// +---------------------------------------+
            '// (2) timeing of non-full
            '// +---------------------------------------+
            '// | READ | WRITABLE | WRITE | NON-WRITABLE |
            '// +---------------------------------------+

            If writableLen < mDataBuff.Length - mWritePointer Then
                '// pattern (2)
                System.Buffer.BlockCopy(data, offset, mDataBuff, mWritePointer, writableLen)
                ' The single copy ended before the array end, so the pointer stays below the
                ' length. The strict less-than sends an exact fit to the wrap branch, where the
                ' pointer becomes 0.
                mWritePointer += writableLen
                result = writableLen
            Else
                '// pattern (1)
                Dim bytesToEnd As Integer = 0
                Dim bytesFromHead As Integer = 0

                '// write to end of OUTPUT buff
                bytesToEnd = mDataBuff.Length - mWritePointer
                ' On a 16384-byte array, take write pointer 16380, read pointer 100 and 10 bytes
                ' requested. Free space is 103; 4 bytes fill to the end, the other 6 go to the
                ' start, and the write pointer ends at 6.
                bytesFromHead = writableLen - bytesToEnd
                System.Buffer.BlockCopy(data, offset, mDataBuff, mWritePointer, bytesToEnd)

                If bytesFromHead > 0 Then
                    System.Buffer.BlockCopy(data, offset + bytesToEnd, mDataBuff, 0, bytesFromHead)
                End If
                ' An exact fit to the end gives bytesFromHead 0, which wraps the pointer back to
                ' the start.
                mWritePointer = bytesFromHead
                result = writableLen
            End If
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try

        Return result
    End Function

#Region "Description of ReadByte method"
    '//--------------------------------
    '// ReadByte method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Sets data to the oldest byte and returns 1 when one is available; with peekFlag True, the
    ''' byte stays in the buffer. When the buffer is empty or the Mutex times out, it returns 0 and
    ''' leaves data unchanged.
    ''' </summary>
    Friend Function ReadByte(ByRef data As Byte, ByVal peekFlag As Boolean) As Integer
        Dim result As Integer = 0

        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return result
        End If

        Try
            If mReadPointer <> mWritePointer Then
                data = mDataBuff(mReadPointer)
                If Not peekFlag Then
                    mReadPointer = (mReadPointer + 1) Mod mDataBuff.Length()
                End If
                result = 1
            End If
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try

        Return result
    End Function

#Region "Description of ReadStream method"
    '//--------------------------------
    '// ReadStream method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Copies up to len bytes into data from index 0 and returns the count. data must already be
    ''' allocated, because its length also caps the copy. With peekFlag True, the same bytes remain
    ''' for the next read.
    ''' </summary>
    Friend Function ReadStream(ByRef data As Byte(), ByVal len As Integer, ByVal peekFlag As Boolean) As Integer
        Dim result As Integer = 0

        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return result
        End If

        Try
            ' Works on a copy of the read pointer so a peek can handle the wrap without moving
            ' mReadPointer; only a real read stores the new position.
            Dim localReadPointer As Integer = mReadPointer
            Dim readableLen As Integer = 0
            readableLen = Math.Min(GetBuffCountIn(), Math.Min(len, data.Length))
            '// (1) timeing of buff full
            '// +---------------------------------------+
            '// | WRITABLE | READ | NON-WRITABLE | WRITE |
            '// +---------------------------------------+
            '// (2) timeing of non-full
            '// +---------------------------------------+
            '// | READ | WRITABLE | WRITE | NON-WRITABLE |
            '// +---------------------------------------+

            If readableLen < mDataBuff.Length - localReadPointer Then
                '// pattern (2)
                System.Buffer.BlockCopy(mDataBuff, localReadPointer, data, 0, readableLen)
                localReadPointer += readableLen
                result = readableLen
            Else
                '// pattern (1)
                Dim bytesToEnd As Integer = 0
                Dim bytesFromHead As Integer = 0

                '// write to end of OUTPUT buff
                bytesToEnd = mDataBuff.Length - localReadPointer
                ' For example, a 16384-byte array with read pointer 16382 and write pointer 3
                ' holds 5 bytes. Reading 5 copies 2 from the end and 3 from the start and leaves
                ' the pointer at 3, equal to the write pointer, so the buffer is empty.
                bytesFromHead = readableLen - bytesToEnd
                System.Buffer.BlockCopy(mDataBuff, localReadPointer, data, 0, bytesToEnd)
                If bytesFromHead > 0 Then
                    System.Buffer.BlockCopy(mDataBuff, 0, data, bytesToEnd, bytesFromHead)
                End If
                localReadPointer = bytesFromHead
                result = readableLen
            End If

            If Not peekFlag Then
                mReadPointer = localReadPointer
            End If
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try

        Return result
    End Function

#Region "Description of ClearBuff method"
    '//--------------------------------
    '// ClearBuff method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Empties the buffer by resetting both pointers. The stored bytes are not erased, only treated
    ''' as free.
    ''' </summary>
    Friend Sub ClearBuff()
        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return
        End If

        Try
            mReadPointer = 0
            mWritePointer = 0
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try
    End Sub

#Region "Description of GetBuffCount method"
    '//--------------------------------
    '// GetBuffCount method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Locked wrapper over GetBuffCountIn. A Mutex timeout reports 0, the same value as an empty
    ''' buffer.
    ''' </summary>
    Friend Function GetBuffCount() As Integer
        Dim result As Integer = 0

        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return result
        End If

        Try
            result = GetBuffCountIn()
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try

        Return result
    End Function

#Region "Description of GetBuffLeft method"
    '//--------------------------------
    '// GetBuffLeft method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Locked wrapper over GetBuffLeftIn. A timeout reports 0, the same value as a full buffer.
    ''' </summary>
    Friend Function GetBuffLeft() As Integer
        Dim result As Integer = 0

        '// Mutex Request
        If Not mMutex.WaitOne(mSyncTimeout) Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "RingBuff : Mutex Sync Error")
            Return result
        End If

        Try
            result = GetBuffLeftIn()
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            '// Mutex Release
            mMutex.ReleaseMutex()
        End Try

        Return result
    End Function

#Region "Description of GetBuffCountIn method"
    '//--------------------------------
    '// GetBuffCountIn method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Counts the unread bytes, adding the array length when the write pointer has wrapped behind
    ''' the read pointer. With write 5 and read 16380 on 16384 bytes, the result is 9.
    ''' </summary>
    Private Function GetBuffCountIn() As Integer
        Dim result As Integer = 0

        Try
            If mWritePointer >= mReadPointer Then
                result = CInt(mWritePointer - mReadPointer)
            Else
                result = CInt((mWritePointer) - mReadPointer + mDataBuff.Length())
            End If
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            ' Set result = 0
            result = 0
        End Try

        Return result
    End Function

#Region "Description of GetBuffLeftIn method"
    '//--------------------------------
    '// GetBuffLeftIn method
    '//--------------------------------
#End Region
    ''' <summary>
    ''' Free space is one less than the gap up to the read pointer, so the write pointer never
    ''' catches up to it. An empty 16384-byte buffer gives 16383, and this value plus GetBuffCountIn
    ''' always equals the array length minus 1.
    ''' </summary>
    Private Function GetBuffLeftIn() As Integer
        Dim result As Integer = 0

        Try
            If mReadPointer > mWritePointer Then
                result = CInt((mReadPointer - mWritePointer - 1))
            Else
                result = CInt((mReadPointer - mWritePointer - 1 + mDataBuff.Length()))
            End If
        Catch ex As System.Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            ' Set result = 0
            result = 0
        End Try

        Return result
    End Function
End Class
