' Frames Modbus/TCP messages and manages a pool of per-endpoint connections that carry them.
' ModbusTcpFrame turns raw bytes into a header plus PDU (Parse) and back (GetData), and tells
' waiting code about send and receive completion through optional AutoResetEvents and callback
' delegates. ModbusTcpConManager keys each ModbusTcpConnection by an "ip/port" string in one
' dictionary, guarded by SyncLock on that dictionary, and forwards connect, disconnect, unit-id
' and send requests to it. A caller must call EstablishConnection before any other per-endpoint
' call, because all the others return False or Nothing for an endpoint that is not in the pool.
' Blocking waits on connection events always happen after the lock is released.
Option Explicit On 
Imports Jigfdt

''' <summary>
''' Modbus/TCP Frame
''' </summary>
Friend Class ModbusTcpFrame
    ''' <summary>
    ''' Pairs the request frame with its response so that the receive callback gets both in one
    ''' object.
    ''' </summary>
    Friend Class RecvRespState
        Friend SendFrame As ModbusTcpFrame
        Friend respFrame As ModbusTcpFrame
    End Class
    ''' <summary>
    ''' Both callbacks take Object: the send callback gets the frame itself, and the receive
    ''' callback gets a RecvRespState.
    ''' </summary>
    Public Delegate Sub callbackFuncSendDone(ByVal obj As Object)
    Public Delegate Sub callbackFuncRecvResp(ByVal obj As Object)
    ''' <summary>
    ''' Parse returns TOOSHORTDATA when the buffer may just need more bytes. It returns INVALIDDATA
    ''' when the length field is out of range or parsing throws.
    ''' </summary>
    Friend Enum MakeFrameFromData_Rslt
        SUCCESS = 0
        TOOSHORTDATA = 1
        INVALIDDATA = 2
    End Enum

    Private mTransactionId As UShort = 0
    Private mProtocolId As UShort = 0
    ''' <summary>
    ''' Holds the header length field, which counts the unit id byte plus the PDU.
    ''' </summary>
    Private mFollowLength As UShort = 0
    Private mUnitId As Byte = 0
    Private mPdu() As Byte
    ''' <summary>
    ''' These two events are supplied by the constructor and never created here. SendCommand needs
    ''' both, while BeginSendCommand can work without them.
    ''' </summary>
    Private mSendDoneEvent As Threading.AutoResetEvent = Nothing
    Private mRecvDoneEvent As Threading.AutoResetEvent = Nothing
    Private mCallbackFuncSendDone As callbackFuncSendDone = Nothing
    Private mCallbackFuncRecvResp As callbackFuncRecvResp = Nothing

    Friend Property transactionId() As UShort
        Get
            Return mTransactionId
        End Get
        Set(ByVal Value As UShort)
            mTransactionId = Value
        End Set
    End Property

    Friend Property protocolId() As UShort
        Get
            Return mProtocolId
        End Get
        Set(ByVal Value As UShort)
            mProtocolId = Value
        End Set
    End Property

    ''' <summary>
    ''' GetData writes this value as it stands, while Parse reads it as PDU length plus one. A frame
    ''' built for sending should therefore set it to pdu.Length + 1.
    ''' </summary>
    Friend Property followLength() As UShort
        Get
            Return mFollowLength
        End Get
        Set(ByVal Value As UShort)
            mFollowLength = Value
        End Set
    End Property

    Friend Property unitId() As Byte
        Get
            Return mUnitId
        End Get
        Set(ByVal Value As Byte)
            mUnitId = Value
        End Set
    End Property

    Friend Property pdu() As Byte()
        Get
            Return mPdu
        End Get
        Set(ByVal Value() As Byte)
            mPdu = Value
        End Set
    End Property

    Friend ReadOnly Property sendDoneEvent() As Threading.AutoResetEvent
        Get
            Return mSendDoneEvent
        End Get
    End Property

    Friend ReadOnly Property recvDoneEvent() As Threading.AutoResetEvent
        Get
            Return mRecvDoneEvent
        End Get
    End Property

    Friend WriteOnly Property CallbackDelegateSendDone() As callbackFuncSendDone
        Set(ByVal Value As callbackFuncSendDone)
            mCallbackFuncSendDone = Value
        End Set
    End Property

    Friend WriteOnly Property CallbackDelegateRecvResp() As callbackFuncRecvResp
        Set(ByVal Value As callbackFuncRecvResp)
            mCallbackFuncRecvResp = Value
        End Set
    End Property

    ''' <summary>
    ''' Either event may be left out. SendDone and RecvDone skip a missing event, and Parse builds
    ''' frames with neither event set.
    ''' </summary>
    Friend Sub New(Optional ByRef sendDoneEvent As Threading.AutoResetEvent = Nothing, Optional ByRef recvDoneEvent As Threading.AutoResetEvent = Nothing)
        mSendDoneEvent = sendDoneEvent
        mRecvDoneEvent = recvDoneEvent
    End Sub

    ''' <summary>
    ''' Reads one frame from the start of data. On success, refLen holds the number of bytes used,
    ''' so the caller can drop them and parse the next frame from the rest. Example: a length field
    ''' of 6 gives a 5-byte PDU and refLen = LEN_MBAP + 5. If dataLen is smaller than that, the
    ''' result is TOOSHORTDATA and obj stays Nothing.
    ''' </summary>
    Friend Shared Function Parse(ByRef data() As Byte, ByVal dataLen As Long, ByRef obj As ModbusTcpFrame, ByRef refLen As Integer) As MakeFrameFromData_Rslt
        Dim rslt As MakeFrameFromData_Rslt = MakeFrameFromData_Rslt.INVALIDDATA
        Dim tmpTransactionId As UShort = 0
        Dim tmpProtocolID As UShort = 0
        Dim tmpFollowLength As UInteger = 0
        Dim tmpUnitId As Byte = 0
        ' The outputs are reset first, so every failed path returns obj = Nothing and refLen = 0.
        obj = Nothing
        refLen = 0

        Try
            If (data Is Nothing) Then
                Throw New ArgumentException("ModbusTcpFrame.MakeFrameFromData().data")
            End If
            ' At least nine bytes must be present before any header field is read, so a short
            ' buffer gives TOOSHORTDATA rather than an index error.
            If 9 <= dataLen Then
                ' The header fields are big-endian. For example, bytes 0x12 and 0x34 give
                ' transaction id 18 * 256 + 52 = 4660.
                tmpTransactionId = CUShort(data(0) * 256 + data(1))
                tmpProtocolID = CUShort(data(2) * 256 + data(3))
                tmpFollowLength = CUInt(data(4) * 256 + data(5))
                tmpUnitId = data(OFFSET_UNITID)
                ' The PDU length (length field minus the unit id byte) must be between 2 and
                ' MAXLEN_MBPDU. Anything else is rejected as invalid, whatever dataLen is.
                If (tmpFollowLength - 1 < 2 Or MAXLEN_MBPDU < tmpFollowLength - 1) Then
                    rslt = MakeFrameFromData_Rslt.INVALIDDATA
                    Exit Try
                End If
                ' The whole frame, header plus PDU, must be in the buffer. Otherwise the caller is
                ' told to wait for more data.
                If (dataLen < (tmpFollowLength - 1 + LEN_MBAP)) Then
                    rslt = MakeFrameFromData_Rslt.TOOSHORTDATA
                    Exit Try
                End If

                obj = New ModbusTcpFrame

                obj.transactionId = tmpTransactionId
                obj.protocolId = tmpProtocolID
                obj.followLength = CType(tmpFollowLength, UShort)
                obj.unitId = tmpUnitId
                ' VB array bounds are upper indices, so this gives exactly followLength - 1 bytes,
                ' matching the copy below.
                Dim tmpData((tmpFollowLength - 1 - 1)) As Byte
                Buffer.BlockCopy(data, OFFSET_MBPDU, tmpData, 0, (CInt(tmpFollowLength - 1)))
                obj.mPdu = tmpData
                refLen = CInt(LEN_MBAP + tmpFollowLength - 1)

                rslt = MakeFrameFromData_Rslt.SUCCESS
                Exit Try

            Else
                rslt = MakeFrameFromData_Rslt.TOOSHORTDATA
                Exit Try

            End If

        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try

        Return rslt

    End Function

    ''' <summary>
    ''' Builds the wire bytes: the header, then the PDU. It returns Nothing when no PDU is set, or
    ''' when an exception is logged.
    ''' </summary>
    Friend Function GetData() As Byte()
        Dim msgLen As Integer = LEN_MBAP
        Dim retBuf() As Byte = Nothing
        Try
            If (mPdu IsNot Nothing) Then
                msgLen += mPdu.Length
                ReDim retBuf(msgLen - 1)
                ' Big-endian split: 4660 \ 256 = 18 and 4660 Mod 256 = 52, which gives bytes 0x12
                ' and 0x34.
                retBuf(0) = CType((mTransactionId \ 256), Byte)
                retBuf(1) = CType((mTransactionId Mod 256), Byte)
                ' The protocol id is always written as zero, whatever protocolId holds.
                retBuf(2) = 0
                retBuf(3) = 0
                retBuf(4) = CType((mFollowLength \ 256), Byte)
                retBuf(5) = CType((mFollowLength Mod 256), Byte)
                retBuf(OFFSET_UNITID) = mUnitId
                Buffer.BlockCopy(mPdu, 0, retBuf, OFFSET_MBPDU, mPdu.Length)
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            retBuf = Nothing
        End Try
        Return retBuf
    End Function

    ''' <summary>
    ''' Signals the wait event before running the callback, so a thread blocked in SendCommand can
    ''' resume even if the callback throws. Exceptions are only logged.
    ''' </summary>
    Friend Sub SendDone()
        Try
            If (mSendDoneEvent IsNot Nothing) Then
                mSendDoneEvent.Set()
            End If
            If (mCallbackFuncSendDone IsNot Nothing) Then
                mCallbackFuncSendDone.Invoke(Me)
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Signals the receive event first, then passes the request and response frames to the callback
    ''' together in a new RecvRespState.
    ''' </summary>
    Friend Sub RecvDone(ByRef send As ModbusTcpFrame, ByRef resp As ModbusTcpFrame)
        Try
            If (mRecvDoneEvent IsNot Nothing) Then
                mRecvDoneEvent.Set()
            End If
            If (mCallbackFuncRecvResp IsNot Nothing) Then
                Dim recvRespState As New ModbusTcpFrame.RecvRespState
                recvRespState.SendFrame = send
                recvRespState.respFrame = resp
                mCallbackFuncRecvResp.Invoke(recvRespState)
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
    End Sub
End Class

''' <summary>
'''     Modbus/TCP Connection Manager
''' </summary>
Friend Class ModbusTcpConManager
    Implements IDisposable

    ''' <summary>
    ''' Maps "ip/port" keys to connections and is the lock object for every pool access. The key
    ''' form comes from MakeSockName.
    ''' </summary>
    Private mSockPoolDict As New Dictionary(Of String, ModbusTcpConnection)
    Private mMaxCntSockPool As Integer = 64
    Private mOwnIp As String = String.Empty
    ''' <summary>
    ''' The three timeouts are in seconds and keepAliveInterval is in minutes. EstablishConnection
    ''' converts them to milliseconds, so changes affect only connections created afterwards.
    ''' </summary>
    Private mConnectTimeout As Integer = 5
    Private mSendTimeout As Integer = 3
    Private mRecvTimeout As Integer = 3
    Private mKeepAliveEnable As Boolean = False
    Private mKeepAliveInterval As Integer = 120

    Friend ReadOnly Property maxCntSockPool() As Integer
        Get
            Return mMaxCntSockPool
        End Get
    End Property

    Friend Property ownIp() As String
        Get
            Return mOwnIp
        End Get
        Set(ByVal Value As String)
            mOwnIp = Value
        End Set
    End Property

    Friend Property connectTimeout() As Integer
        Get
            Return mConnectTimeout
        End Get
        Set(ByVal Value As Integer)
            ' Each timeout setter accepts 1 to 60 seconds and throws ArgumentException otherwise.
            If (Value < 1 Or 60 < Value) Then
                Throw New ArgumentException("ModbusTcpManager.connectTimeout")
            End If
            mConnectTimeout = Value
        End Set
    End Property

    Friend Property sendTimeout() As Integer
        Get
            Return mSendTimeout
        End Get
        Set(ByVal Value As Integer)
            If (Value < 1 Or 60 < Value) Then
                Throw New ArgumentException("ModbusTcpManager.sendTimeout")
            End If
            mSendTimeout = Value
        End Set
    End Property

    Friend Property recvTimeout() As Integer
        Get
            Return mRecvTimeout
        End Get
        Set(ByVal Value As Integer)
            If (Value < 1 Or 60 < Value) Then
                Throw New ArgumentException("ModbusTcpManager.recvTimeout")
            End If
            mRecvTimeout = Value
        End Set
    End Property

    Friend Property keepAliveEnable() As Boolean
        Get
            Return mKeepAliveEnable
        End Get
        Set(ByVal Value As Boolean)
            mKeepAliveEnable = Value
        End Set
    End Property

    Friend Property keepAliveInterval() As Integer
        Get
            Return mKeepAliveInterval
        End Get
        Set(ByVal Value As Integer)
            ' The keep-alive interval accepts 1 to 120 minutes. For example, 120 becomes 7,200,000
            ' ms on the connection.
            If (Value < 1 Or 120 < Value) Then
                Throw New ArgumentException("ModbusTcpManager.keepAliveInterval")
            End If
            mKeepAliveInterval = Value
        End Set
    End Property

    ''' <summary>
    ''' Only empties the pool. The connections are not signalled or ended here; ReleaseAllConnection
    ''' is what shuts them down.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        mSockPoolDict.Clear()
    End Sub

    Friend Sub New(Optional ByVal maxCntSockPool As Integer = 64)
        mMaxCntSockPool = maxCntSockPool
    End Sub

    ''' <summary>
    ''' Adds the endpoint to the pool and starts its connection. It returns True if the endpoint is
    ''' already pooled, and False for a bad address, a full pool, or a failed start.
    ''' </summary>
    Friend Function EstablishConnection(ByVal ipAddr As String, ByVal port As UShort) As Boolean
        Dim rslt As Boolean = False
        Try
            Dim tmpIp As System.Net.IPAddress = Nothing
            If Not System.Net.IPAddress.TryParse(ipAddr, tmpIp) Then
                rslt = False
                Throw New ArgumentException("ModbusTcpManager.EstablishConnection(ipAddr)")
            End If
            SyncLock (mSockPoolDict)
                ' The capacity check runs before the existing-key check, so once the pool is full
                ' this returns False even for an endpoint that is already pooled.
                If mSockPoolDict.Count >= mMaxCntSockPool Then
                    rslt = False
                    Exit Try
                End If

                ' The key is built from the parsed address's text form. Other methods build it
                ' from the caller's raw string, so callers should pass the address in the form
                ' IPAddress.ToString produces, or lookups will miss.
                Dim tmpBindIp As System.Net.IPAddress = System.Net.IPAddress.Parse(ipAddr)
                Dim sockName As String = MakeSockName(tmpBindIp.ToString(), port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    Dim conn As ModbusTcpConnection = New ModbusTcpConnection(sockName)
                    conn.trgIp = tmpBindIp.ToString()
                    conn.ownIp = mOwnIp
                    conn.trgPort = port
                    conn.connectTime = CUInt(mConnectTimeout * 1000)
                    conn.sendTime = CUInt(mSendTimeout * 1000)
                    conn.recvTime = CUInt(mRecvTimeout * 1000)
                    conn.keepAliveEnable = mKeepAliveEnable
                    conn.keepAliveInterval = CUInt(mKeepAliveInterval * 1000 * 60)
                    ' The connection is added before BeginTrans. If starting fails, it is aborted
                    ' with a 1000 ms limit and removed again, and rslt stays False.
                    mSockPoolDict.Add(sockName, conn)
                    If Not conn.BeginTrans() Then
                        conn.EndTrans(1000, True)
                        mSockPoolDict.Remove(sockName)
                        Exit Try
                    End If
                End If
            End SyncLock
            rslt = True

        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Removes the endpoint from the pool, then asks the connection to disconnect and end. Each
    ''' wait is limited to 1000 ms and only logged on timeout, so the result is True even then. It
    ''' is also True when the endpoint was not pooled.
    ''' </summary>
    Friend Function ReleaseConnection(ByVal ipAddr As String, ByVal port As UShort) As Boolean
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As Boolean = False
        Try
            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipAddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    rslt = True
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
                mSockPoolDict.Remove(sockName)
            End SyncLock
            ' The key is already removed and the lock released at this point, so other pool calls
            ' are not blocked by the waits below.
            conn.disconnectRequest.Set()
            If Not conn.extStDisconnectEvent.WaitOne(1000) Then
                SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConnection(" & conn.sockName & ") Disconnection timed out.")
            End If
            If Not conn.EndTrans(1000, True) Then
                SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConnection(" & conn.sockName & ") Abort timed out.")
            End If
            rslt = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Works on a copy of the keys, because ReleaseConnection removes entries from the dictionary
    ''' while the loop runs. With an empty pool, ReDim to -1 gives an empty array and the loop does
    ''' nothing.
    ''' </summary>
    Friend Sub ReleaseAllConnection()
        Dim keysArray() As String
        SyncLock (mSockPoolDict)
            ReDim keysArray(mSockPoolDict.Count - 1)
            mSockPoolDict.Keys.CopyTo(keysArray, 0)
        End SyncLock
        For Each key As String In keysArray
            Try
                Dim sockName As String = CStr(key)
                ' Splits the key back into address and port. A failed conversion is logged and
                ' only skips that key.
                Dim words() As String = sockName.Split("/"c)
                If (2 <= words.Length) Then
                    ReleaseConnection(words(0), CUShort(words(1)))
                End If
            Catch ex As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            End Try
        Next key
    End Sub

    ''' <summary>
    ''' Registers a unit id on an already pooled endpoint. It never creates a connection, so an
    ''' unknown endpoint returns False.
    ''' </summary>
    Friend Function AddUnitID(ByVal ipAddr As String, ByVal port As UShort, ByVal uid As Byte) As Boolean
        Dim rslt As Boolean = False
        Try
            Dim strSockPoolKey As String = ipAddr.ToString() + "/" + port.ToString()
            SyncLock (mSockPoolDict)
                If Not mSockPoolDict.ContainsKey(strSockPoolKey) Then
                    Exit Try
                End If
                If mSockPoolDict(strSockPoolKey).AddTrgUid(uid) Then
                    rslt = True
                End If
            End SyncLock
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Once the last unit id is removed from an endpoint, the whole connection is released.
    ''' </summary>
    Friend Sub RemoveUnitID(ByVal ipAddr As String, ByVal port As UShort, ByVal uid As Byte)
        Try
            Dim strSockPoolKey As String = ipAddr.ToString() + "/" + port.ToString()
            Dim release As Boolean = False
            SyncLock (mSockPoolDict)
                If mSockPoolDict.ContainsKey(strSockPoolKey) Then
                    mSockPoolDict(strSockPoolKey).RemoveTrgUid(uid)
                    release = (mSockPoolDict(strSockPoolKey).GetUidCount() = 0)
                End If
            End SyncLock
            ' Released outside the lock, as ReleaseConnection waits outside it.
            If release Then
                ReleaseConnection(ipAddr, port)
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
    End Sub

    Friend Function IsContainsUnitID(ByVal ipAddr As String, ByVal port As UShort, ByVal uid As Byte) As Boolean
        Dim rslt As Boolean = False
        Try
            Dim strSockPoolKey As String = ipAddr.ToString() + "/" + port.ToString()
            SyncLock (mSockPoolDict)
                If mSockPoolDict.ContainsKey(strSockPoolKey) Then
                    If mSockPoolDict(strSockPoolKey).IsContainsTrgUid(uid) Then
                        rslt = True
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' True only when the endpoint is pooled, the unit id is registered on it, and its state is
    ''' STATE_CONNECTED. Each failed check leaves rslt False.
    ''' </summary>
    Friend Function IsConnectedUnitID(ByVal ipAddr As String, ByVal port As UShort, ByVal uid As Byte) As Boolean
        Dim rslt As Boolean = False
        Try
            Dim strSockPoolKey As String = ipAddr.ToString() + "/" + port.ToString()
            SyncLock (mSockPoolDict)
                If Not mSockPoolDict.ContainsKey(strSockPoolKey) Then
                    Exit Try
                End If
                If Not mSockPoolDict(strSockPoolKey).IsContainsTrgUid(uid) Then
                    Exit Try
                End If
                If (mSockPoolDict(strSockPoolKey).transState <> ModbusTcpConnection.SockTransState.STATE_CONNECTED) Then
                    Exit Try
                End If
            End SyncLock
            rslt = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Asks the connection thread to connect, then blocks for up to millisecTimeout ms. The
    ''' connection stays in the pool even when this returns False.
    ''' </summary>
    Friend Function Connect(ByVal ipAddr As String, ByVal port As UShort, ByVal millisecTimeout As Integer) As Boolean
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As Boolean = False

        Try
            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipAddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    rslt = False
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
            End SyncLock
            conn.connectRequest.Set()
            If Not conn.WaitConnect(millisecTimeout) Then
                rslt = False
                Exit Try
            End If
            rslt = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Non-blocking version of Connect. It returns the connection's connect event for the caller to
    ''' wait on, or Nothing if the endpoint is not pooled.
    ''' </summary>
    Friend Function BeginConnect(ByVal ipAddr As String, ByVal port As UShort) As Threading.WaitHandle
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As Threading.WaitHandle = Nothing

        Try
            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipAddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
            End SyncLock
            conn.connectRequest.Set()
            rslt = conn.extStConnectEvent
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = Nothing
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Unlike ReleaseConnection, this keeps the endpoint in the pool so that it can be connected
    ''' again. An unknown endpoint counts as already disconnected and returns True.
    ''' </summary>
    Friend Function Disconnect(ByVal ipAddr As String, ByVal port As UShort, ByVal millisecTimeout As Integer) As Boolean
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As Boolean = False

        Try
            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipAddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    rslt = True
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
            End SyncLock
            conn.disconnectRequest.Set()
            If Not conn.extStDisconnectEvent.WaitOne(millisecTimeout) Then
                rslt = False
                Exit Try
            End If
            rslt = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Returns the disconnect event for the caller to wait on, or Nothing when the endpoint is not
    ''' pooled.
    ''' </summary>
    Friend Function BeginDisconnect(ByVal ipaddr As String, ByVal port As UShort) As Threading.WaitHandle
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As Threading.WaitHandle = Nothing

        Try
            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipaddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
            End SyncLock
            conn.disconnectRequest.Set()
            rslt = conn.extStDisconnectEvent
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = Nothing
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Sends a frame and blocks until the response arrives. Returns the response, or Nothing on any
    ''' validation failure, missing endpoint, lack of connection, or timeout. The frame must carry
    ''' both events, since the two waits below depend on them.
    ''' </summary>
    Friend Function SendCommand(ByVal ipAddr As String, ByVal port As UShort, ByRef frame As ModbusTcpFrame, ByVal millisecTimeoutS As Integer, ByVal millisecTimeoutR As Integer) As ModbusTcpFrame
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As ModbusTcpFrame = Nothing
        Try
            If (frame.pdu Is Nothing) OrElse (frame.pdu.Length <= 0) Then
                Throw New ArgumentException("ModbusTcpConManager.SendCommand(frame.pdu)")
            End If
            If (frame.sendDoneEvent Is Nothing) Then
                Throw New ArgumentException("ModbusTcpConManager.SendCommand(frame.sendDoneEvent)")
            End If
            If (frame.recvDoneEvent Is Nothing) Then
                Throw New ArgumentException("ModbusTcpConManager.SendCommand(frame.recvDoneEvent)")
            End If
            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipAddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
            End SyncLock
            ' A 1 ms wait acts as a near-immediate check that the connection is already up. This
            ' method never starts a connection.
            If Not conn.WaitConnect(1) Then
                SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConManager.SendCommand:" & conn.sockName & " is not connected.")
                Exit Try
            End If
            ' Unit id 0 is sent without being registered on the connection.
            If Not (frame.unitId = 0) Then
                If Not conn.AddTrgUid(frame.unitId) Then
                    SharedResource.TraceEvent(TraceEventType.Error, 0, "ModbusTcpConManager.SendCommand:" & conn.sockName & " UID=" & frame.unitId.ToString() & " registration failed.")
                    Exit Try
                End If
            End If
            ' GetRcvFrame is called once with its result ignored before the frame is queued, and
            ' again after the receive event to obtain the response.
            conn.GetRcvFrame(frame.unitId, frame.transactionId)
            If Not conn.SetSndFrame(frame) Then
                SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConManager.SendCommand:send frame registration failed.")
                Exit Try
            End If
            ' Both events are AutoResetEvents, so each WaitOne uses up its signal. The send wait
            ' comes first, and the receive timeout starts only after the send completes.
            If Not frame.sendDoneEvent.WaitOne(millisecTimeoutS) Then
                SharedResource.TraceEvent(TraceEventType.Error, 0, ("ModbusTcpConManager.SendCommand:" & conn.sockName & " UID=" & frame.unitId.ToString() & ", TID=") & frame.transactionId _
                         & " send timed out.")
                Exit Try
            End If
            If Not frame.recvDoneEvent.WaitOne(millisecTimeoutR) Then
                SharedResource.TraceEvent(TraceEventType.Error, 0, ("ModbusTcpConManager.SendCommand:" & conn.sockName & " UID=" & frame.unitId.ToString() & ", TID=") & frame.transactionId _
                         & " receive timed out.")
                Exit Try
            End If
            Dim respFrame As ModbusTcpFrame = conn.GetRcvFrame(frame.unitId, frame.transactionId)
            rslt = respFrame
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = Nothing
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Queues the frame and returns at once. The frame does not need wait events; the response is
    ''' obtained through its callback or through GetRecvFrame with the same unit id and transaction
    ''' id.
    ''' </summary>
    Friend Function BeginSendCommand(ByVal ipAddr As String, ByVal port As UShort, ByVal frame As ModbusTcpFrame) As Boolean
        Dim conn As ModbusTcpConnection = Nothing
        Dim rslt As Boolean = False
        Try
            If (frame.pdu Is Nothing) OrElse (frame.pdu.Length <= 0) Then
                Throw New ArgumentException("ModbusTcpConManager.BeginSendCommand(frame.pdu)")
            End If

            SyncLock (mSockPoolDict)
                Dim sockName As String = MakeSockName(ipAddr, port)
                If Not mSockPoolDict.ContainsKey(sockName) Then
                    Exit Try
                End If
                conn = mSockPoolDict(sockName)
            End SyncLock
            ' The log messages in this method use the SendCommand name.
            If Not conn.WaitConnect(1) Then
                SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConManager.SendCommand:" & conn.sockName & " is not connected.")
                Exit Try
            End If
            If Not (frame.unitId = 0) Then
                If Not conn.AddTrgUid(frame.unitId) Then
                    SharedResource.TraceEvent(TraceEventType.Error, 0, "ModbusTcpConManager.SendCommand:" & conn.sockName & " UID=" & frame.unitId.ToString() & " registration failed.")
                    Exit Try
                End If
            End If
            conn.GetRcvFrame(frame.unitId, frame.transactionId)
            If Not conn.SetSndFrame(frame) Then
                SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConManager.SendCommand:send frame registration failed.")
                Exit Try
            End If

            rslt = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = False
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Looks up the response held on the pooled connection for this unit id and transaction id. It
    ''' returns Nothing when the endpoint is not pooled.
    ''' </summary>
    Friend Function GetRecvFrame(ByVal ipAddr As String, ByVal port As UShort, ByVal uid As Byte, ByVal tid As UShort) As ModbusTcpFrame
        Dim rslt As ModbusTcpFrame = Nothing
        Try
            Dim strSockPoolKey As String = ipAddr.ToString() + "/" + port.ToString()
            SyncLock (mSockPoolDict)
                If Not mSockPoolDict.ContainsKey(strSockPoolKey) Then
                    Exit Try
                End If
                rslt = mSockPoolDict(strSockPoolKey).GetRcvFrame(uid, tid)
            End SyncLock
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rslt = Nothing
        End Try
        Return rslt
    End Function

    ''' <summary>
    ''' Joins address text and port with "/". For example, port 502 gives the address followed by
    ''' "/502". ReleaseAllConnection splits keys on this same separator.
    ''' </summary>
    Private Function MakeSockName(ByVal ip As String, ByVal port As UShort) As String
        Dim fname As String = String.Empty
        Try
            fname = ip & "/" & port.ToString()
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return fname
    End Function
End Class
