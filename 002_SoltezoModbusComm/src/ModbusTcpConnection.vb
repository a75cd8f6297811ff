' Runs one Modbus TCP client connection to a server on its own worker thread. Callers register
' unit IDs with AddTrgUid, queue request frames with SetSndFrame, drive the link through the
' connectRequest, disconnectRequest and abortRequest events, and collect matched replies with
' GetRcvFrame. The worker is a state machine. On each pass it waits at most 1 ms on an array of
' events, which those requests and the asynchronous socket callbacks signal, and it handles the
' one event that WaitAny reports. A sent frame waits for its reply under a timeout timer, and
' received bytes are parsed into frames and matched by transaction ID, unit ID and function code.
' A Mutex guards the send queue and the reply store, while SyncLock guards the wait list and the
' receive buffer.
Option Explicit On
Imports System.Net.Sockets
Imports System.Threading
Imports System.Diagnostics

''' <summary>サーバー側情報</summary>
''' <remarks>各サーバーに対して管理すべき情報を保持する。</remarks>
Friend Class ModbusTcpConnection
    Implements IDisposable

#Region "private field"
    ''' <summary>
    ''' Number of fixed WaitHandle slots, 0 to 6, one per WHIdx member. Because the array below is
    ''' declared with this value as its upper bound, it starts with 8 slots, and the constructor
    ''' puts the send-frame event in slot 7.
    ''' </summary>
    Const NUM_WHIDX_STATIC As Integer = 7
    ''' <summary>
    ''' WaitAny timeout in milliseconds. Each state pass returns within about 1 ms even when nothing
    ''' is signaled, so the worker rebuilds the handle list and picks up new wait entries that
    ''' often.
    ''' </summary>
    Const TMO_WAITANY As Integer = 1

    ''' <summary>
    ''' Limit on requests waiting for a reply at once. A new send starts only while the wait list
    ''' holds fewer entries than this.
    ''' </summary>
    Const NUM_WAITRESPFRAME As Integer = 8

    ''' <summary>排他制御用オブジェクト</summary>
    Private mMutexInstance As Mutex = New Mutex(False)

    ''' <summary>識別子</summary>
    Private mSockName As String = ""

    ''' <summary>Socket</summary>
    Private mSocket As Socket = Nothing

    ''' <summary>送信要求フレームリスト</summary>
    Private mSndFrameQueue As New List(Of ModbusTcpFrame)
    ''' <summary>受信フレームリスト</summary>
    ''' <remarks>受信フレームは、ユニットID単位なのでUnorderディクショナリーを用いて管理する。ユニットIDをキーとし、トランザクションID毎に受信フレームを格納する。</remarks>
    Private mRcvFrameQueue As New Dictionary(Of Byte, Dictionary(Of UInt32, ModbusTcpFrame))
    ''' <summary>
    ''' The single frame whose bytes are being sent, or Nothing when no send is under way. SendStart
    ''' sets it and the SENDDONE handling clears it, so at most one send is in flight at a time.
    ''' </summary>
    Private mSendingFrame As ModbusTcpFrame = Nothing
    ''' <summary>
    ''' Frames already sent and still waiting for a reply, guarded by a SyncLock on the list itself.
    ''' An entry leaves the list when AnalysisRecvData matches a reply to it or when
    ''' RecvTimerCallback times it out.
    ''' </summary>
    Private mWaitRespFrameList As New List(Of WaitRespFrameState)

    ''' <summary>
    ''' Ties a sent frame to its reply timeout. The timer fires RecvTimerCallback, and evTmo is
    ''' placed in the handle array so that a timeout also wakes WaitAny. AnalysisRecvData
    ''' additionally locks on the instance while it compares the frame.
    ''' </summary>
    Private Class WaitRespFrameState
        Friend frame As ModbusTcpFrame = Nothing
        Friend tmoTimer As System.Threading.Timer = Nothing
        Friend evTmo As AutoResetEvent = Nothing
    End Class

    ''' <summary>送信バッファ</summary>
    Private mSndDataBuff() As Byte
    ''' <summary>受信バッファ</summary>
    Private mRcvDataBuffSC(8192) As Byte
    ''' <summary>受信バッファ</summary>
    Private mRcvDataBuffAP(8192) As Byte
    ''' <summary>
    ''' Held while mRcvDataBuffAP and its length are used. The buffer itself cannot be the lock,
    ''' as it is replaced when it grows.
    ''' </summary>
    Private mRcvDataLock As New Object
    ''' <summary>有効受信データ長(mRcvDataBuffAP)</summary>
    Private mRcvDataLenAP As Integer
    ''' <summary>有効受信データ長(mRcvDataBuffSC)</summary>
    ''' <remarks>
    '''  常に1スレッドのみからアクセス
    ''' </remarks>
    Private mRcvDataLenSC As Integer

    ''' <summary>有効データ長</summary>
    Private mSndDataLen As Integer
    ''' <summary>
    ''' Bytes of mSndDataBuff that EndSend has confirmed so far. SendCallback compares this count
    ''' with mSndDataLen to decide whether the frame is complete or the rest must be sent.
    ''' </summary>
    Private mSentDataLen As Integer

    ''' <summary>内部状態</summary>
    Friend Enum SockTransState
        ''' <summary>
        ''' Transitions: INIT becomes DISCONNECTED on the first pass. A connect request leads to
        ''' CONNECTING, and a finished connect leads to CONNECTED. A disconnect request leads from
        ''' CONNECTED to DISCONNECTING, or from CONNECTING straight to DISCONNECTED. A finished
        ''' disconnect returns to DISCONNECTED.
        ''' </summary>
        STATE_INIT
        STATE_DISCONNECTING
        STATE_DISCONNECTED
        STATE_CONNECTING
        STATE_CONNECTED
    End Enum

    ''' <summary>内部状態</summary>
    Friend ReadOnly Property transState() As SockTransState
        Get
            ' Other threads read this without a lock. Only the worker writes it, through
            ' SetTransState.
            Return mSockTransState
        End Get
    End Property
    ''' <summary>動作スレッド</summary>
    Private mWorker As New Thread(AddressOf WorkerThread)
    ''' <summary>内部状態</summary>
    Private mSockTransState As SockTransState = SockTransState.STATE_INIT
    ''' <summary>中断要求通知</summary>
    Private mAbortRequest As New AutoResetEvent(False)
    ''' <summary>接続要求通知</summary>
    Private mConnectRequest As New AutoResetEvent(False)
    ''' <summary>切断要求通知</summary>
    Private mDisconnectRequest As New AutoResetEvent(False)
    ''' <summary>接続終了通知</summary>
    Private mEvConnectDone As New AutoResetEvent(False)
    ''' <summary>切断終了通知</summary>
    Private mEvDisonnectDone As New AutoResetEvent(False)
    ''' <summary>送信終了通知</summary>
    Private mEvSendDone As New AutoResetEvent(False)
    ''' <summary>受信終了通知</summary>
    Private mEvRecvDone As New AutoResetEvent(False)
    ''' <summary>受信タイマー</summary>
    Private mTmrRecvTimer As System.Threading.Timer = Nothing
    ''' <summary>送信フレーム有りイベント</summary>
    Private mEvSndFrameExist As New ManualResetEvent(False)

    ''' <summary>WaitHandle配列</summary>
    Private mWaitHandleList(NUM_WHIDX_STATIC) As WaitHandle

    ''' <summary>
    ''' The values are the slot indexes 0 to 6 of the fixed events. WaitAny reports the lowest
    ''' signaled index, so an abort request wins over everything else, and connect and disconnect
    ''' requests are seen before completion events.
    ''' </summary>
    Private Enum WHIdx As Integer
        ABORTREQUEST
        CONNECTREQUEST
        DISCONNECTREQUEST
        CONNECTDONE
        DISCONNECTDONE
        SENDDONE
        RECVDONE
    End Enum

    ''' <summary>外部接続状態通知用</summary>
    Private mExtStConnectEvent As New ManualResetEvent(False)
    ''' <summary>外部接続状態通知用</summary>
    Private mExtStDisconnectEvent As New ManualResetEvent(True)
#End Region

#Region "internal field"
    ''' <summary>相手先IPアドレス</summary>
    Private mTrgIP As String = ""
    ''' <summary>自分先IPアドレス</summary>
    Private mOwnIP As String = "0.0.0.0"
    ''' <summary>相手先ポート番号</summary>
    Private mTrgPort As UShort = TCPPORT_MODBUS_TCP
    ''' <summary>
    ''' Set only by the constructor. WorkerThread also uses it as the thread name.
    ''' </summary>
    Friend ReadOnly Property sockName() As String
        Get
            Return mSockName
        End Get
    End Property
    ''' <summary>相手先IPアドレス</summary>
    Friend Property trgIp() As String
        Get
            Return mTrgIP
        End Get
        Set(ByVal value As String)
            ' The string is parsed with IPAddress.Parse only when a connect request is handled, so
            ' a malformed address fails at that point and not here.
            mTrgIP = value
        End Set
    End Property
    ''' <summary>自分先IPアドレス</summary>
    Friend Property ownIp() As String
        Get
            Return mOwnIP
        End Get
        Set(ByVal value As String)
            mOwnIP = Trim(value)
        End Set
    End Property
    ''' <summary>相手先ポート番号</summary>
    Friend Property trgPort() As UShort
        Get
            Return mTrgPort
        End Get
        Set(ByVal value As UShort)
            ' Read when a connect request is handled, so a change takes effect on the next
            ' connection.
            mTrgPort = value
        End Set
    End Property

    ''' <summary>接続完了タイムアウト</summary>
    Private mConnectTime As UInt32 = 5000
    ''' <summary>接続完了タイムアウト</summary>
    Friend Property connectTime() As UInt32
        Get
            Return mConnectTime
        End Get
        Set(ByVal value As UInt32)
            mConnectTime = value
        End Set
    End Property

    ''' <summary>送信完了タイムアウト</summary>
    Private mSendTime As UInt32 = 3000
    Friend Property sendTime() As UInt32
        Get
            Return mSendTime
        End Get
        Set(ByVal value As UInt32)
            mSendTime = value
        End Set
    End Property

    ''' <summary>受信完了タイムアウト</summary>
    Private mRecvTime As UInt32 = 3000
    Friend Property recvTime() As UInt32
        Get
            Return mRecvTime
        End Get
        Set(ByVal value As UInt32)
            ' Used as both the due time and the period of each reply timer, so a change applies
            ' only to frames whose send finishes afterwards.
            mRecvTime = value
        End Set
    End Property

    ''' <summary>KeepAlive機能有効</summary>
    Private mKeepAliveEnable As Boolean = False
    Friend Property keepAliveEnable() As Boolean
        Get
            Return mKeepAliveEnable
        End Get
        Set(ByVal value As Boolean)
            ' MakeSocket reads this when it creates a socket, so a change applies from the next
            ' connect.
            mKeepAliveEnable = value
        End Set
    End Property

    ''' <summary>KeepAlive Timer</summary>
    Private mKeepAliveTime As UInt32 = 5000 '5000miliseconds
    Friend Property keepAliveTime() As UInt32
        Get
            Return mKeepAliveTime
        End Get
        Set(ByVal value As UInt32)
            ' In milliseconds. SetKeepAlive writes it into bytes 4 to 7 of the KeepAliveValues
            ' buffer.
            mKeepAliveTime = value
        End Set
    End Property

    ''' <summary>
    ''' In milliseconds. The default of 7200000 is two hours, and SetKeepAlive writes the value into
    ''' bytes 8 to 11 of the KeepAliveValues buffer.
    ''' </summary>
    Private mKeepAliveInterval As UInt32 = 7200000
    Friend Property keepAliveInterval() As UInt32
        Get
            Return mKeepAliveInterval
        End Get
        Set(ByVal value As UInt32)
            mKeepAliveInterval = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this event has the same effect as the first step of EndTrans: in every state the
    ''' worker closes the socket and ends its loop.
    ''' </summary>
    Friend ReadOnly Property abortRequest() As AutoResetEvent
        Get
            Return mAbortRequest
        End Get
    End Property
    ''' <summary>
    ''' Acted on only in DISCONNECTED. In the other states WaitAny consumes the auto-reset event and
    ''' the request is dropped.
    ''' </summary>
    Friend ReadOnly Property connectRequest() As AutoResetEvent
        Get
            Return mConnectRequest
        End Get
    End Property
    ''' <summary>
    ''' Acted on in CONNECTING and CONNECTED. The socket callbacks and AnalysisRecvData also set
    ''' this event when a socket call fails or invalid data arrives.
    ''' </summary>
    Friend ReadOnly Property disconnectRequest() As AutoResetEvent
        Get
            Return mDisconnectRequest
        End Get
    End Property
    ''' <summary>
    ''' Set only while the state is CONNECTED. WaitConnect waits on this event.
    ''' </summary>
    Friend ReadOnly Property extStConnectEvent() As ManualResetEvent
        Get
            Return mExtStConnectEvent
        End Get
    End Property
    ''' <summary>
    ''' Starts set, and afterwards is set only while the state is DISCONNECTED. Both external events
    ''' are reset during CONNECTING and DISCONNECTING.
    ''' </summary>
    Friend ReadOnly Property extStDisconnectEvent() As ManualResetEvent
        Get
            Return mExtStDisconnectEvent
        End Get
    End Property
#End Region
    ''' <summary>
    ''' The queues are cleared only after EndTrans has stopped the worker, or has given up on it
    ''' after 1000 ms and a forced abort.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Ends the worker, which closes the socket.
        EndTrans(1000, True)
        mSndFrameQueue.Clear()
        mSendingFrame = Nothing
        mRcvFrameQueue.Clear()
        mRcvFrameQueue.Clear()
        mWaitRespFrameList.Clear()
    End Sub
#Region "internal function"
    ''' <summary>コンストラクタ（内部クラスのため）</summary>
    ''' <remarks></remarks>
    Friend Sub New(ByVal name As String)
        ' The worker thread is created with the field but is not started until BeginTrans is
        ' called.
        mSockName = name
        mSocket = Nothing
        mSndFrameQueue.Clear()
        mRcvFrameQueue.Clear()
        mWaitHandleList(WHIdx.ABORTREQUEST) = mAbortRequest
        mWaitHandleList(WHIdx.CONNECTREQUEST) = mConnectRequest
        mWaitHandleList(WHIdx.DISCONNECTREQUEST) = mDisconnectRequest
        mWaitHandleList(WHIdx.CONNECTDONE) = mEvConnectDone
        mWaitHandleList(WHIdx.DISCONNECTDONE) = mEvDisonnectDone
        mWaitHandleList(WHIdx.SENDDONE) = mEvSendDone
        mWaitHandleList(WHIdx.RECVDONE) = mEvRecvDone
        ' Length - 1 is 7 here, the slot after the seven fixed events. RebuildWaitHandleList keeps
        ' this event in the last slot as the array grows.
        mWaitHandleList(mWaitHandleList.Length - 1) = mEvSndFrameExist
        mSentDataLen = 0
        mRcvDataLenAP = 0
        mRcvDataLenSC = 0
        mSendingFrame = Nothing
    End Sub

    ''' <summary>スレッド動作開始</summary>
    Friend Function BeginTrans() As Boolean
        Dim rc As Boolean = True
        Try
            ' A Thread can be started only once, so a second call throws ThreadStateException,
            ' which is logged, and the method returns False.
            mWorker.Start()
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            rc = False
        End Try
        Return rc
    End Function

    ''' <summary>スレッド動作終了</summary>
    Friend Function EndTrans(ByVal millisecondsTimeout As Integer, ByVal forceAbort As Boolean) As Boolean
        Dim rc As Boolean = False
        Try
            ' The abort is signaled before the Join. The worker checks for it in every state on
            ' each pass, and each pass waits at most 1 ms, so a running worker normally ends well
            ' inside the timeout.
            mAbortRequest.Set()
            Try
                ' Join returns False when the thread is still running after millisecondsTimeout.
                rc = mWorker.Join(millisecondsTimeout)
            Catch ex As System.Threading.ThreadStateException
                '　スレッド生成前など、Join出来ない個所で呼ばれた場合するため。
                rc = True
                Exit Try
            Catch ex As Exception
                rc = False
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                Exit Try
            End Try
            ' The worker is aborted only when the Join timed out and the caller asked for
            ' forceAbort.
            If rc = False And forceAbort = True Then
                Try
                    mWorker.Abort()
                Catch ex As System.Threading.ThreadAbortException
                    SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                    rc = True
                    Exit Try
                Catch ex As Exception
                    SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                    rc = False
                    Exit Try
                End Try
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rc
    End Function

    ''' <summary>トランザクション処理対象UID追加</summary>
    ''' <param name="uid">対象UID</param>
    ''' <returns>成否</returns>
    Friend Function AddTrgUid(ByVal uid As Byte) As Boolean
        Dim rc As Boolean = False
        Try
            ' A unit must be registered before AnalysisRecvData stores its replies. Registering it
            ' a second time returns True and keeps the existing dictionary along with any replies
            ' already in it.
            mMutexInstance.WaitOne()
            If mRcvFrameQueue.ContainsKey(uid) = True Then
                rc = True
                Exit Try
            End If
            Dim dict As New Dictionary(Of UInt32, ModbusTcpFrame)
            mRcvFrameQueue.Add(uid, dict)
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>トランザクション処理対象UID削除</summary>
    ''' <param name="uid">対象UID</param>
    ''' <returns>成否</returns>
    Friend Function RemoveTrgUid(ByVal uid As Byte) As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            '送信フレーム削除
            For i As Integer = mSndFrameQueue.Count - 1 To 0 Step -1
                If mSndFrameQueue.Item(i).unitId = uid Then
                    mSndFrameQueue.RemoveAt(i)
                End If

            Next
            ' The manual-reset event is recomputed from what is left. It stays set while frames
            ' for other units remain, and it is reset on an empty queue so that the worker stops
            ' waking for it.
            If mSndFrameQueue.Count <= 0 Then
                mEvSndFrameExist.Reset()
            Else
                mEvSndFrameExist.Set()
            End If
            If mRcvFrameQueue.ContainsKey(uid) = False Then
                rc = True
                Exit Try
            End If
            ' Once the unit is removed, replies for it are still parsed and matched, but the
            ' ContainsKey check in AnalysisRecvData no longer stores them.
            mRcvFrameQueue.Item(uid).Clear()
            mRcvFrameQueue.Remove(uid)
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>トランザクション処理対象UID数取得</summary>
    ''' <returns>対象UID数</returns>
    Friend Function GetUidCount() As Integer
        Return mRcvFrameQueue.Count
    End Function

    ''' <summary>トランザクション処理対象UID比較</summary>
    ''' <param name="uid">比較対象情報</param>
    ''' <returns>結果</returns>
    Friend Function IsContainsTrgUid(ByVal uid As Byte) As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            rc = mRcvFrameQueue.ContainsKey(uid)
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>送信要求フレーム設定</summary>
    ''' <param name="sndFrame">送信要求フレーム</param>
    ''' <returns>成否</returns>
    Friend Function SetSndFrame(ByVal sndFrame As ModbusTcpFrame) As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            ' Frames are appended here and SendStart always takes index 0, so the queue is first
            ' in, first out. After the Add the count is at least 1, so the event is set.
            mSndFrameQueue.Add(sndFrame)
            If mSndFrameQueue.Count <= 0 Then
                mEvSndFrameExist.Reset()
            Else
                mEvSndFrameExist.Set()
            End If
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>送信要求フレーム削除</summary>
    ''' <param name="uid">対象UID</param>
    ''' <returns>成否</returns>
    Friend Function RemoveSndFrame(ByVal uid As Byte) As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            '送信フレーム削除
            For i As Integer = mSndFrameQueue.Count - 1 To 0 Step -1
                If mSndFrameQueue.Item(i).unitId = uid Then
                    mSndFrameQueue.RemoveAt(i)
                End If

            Next
            ' Only frames still queued are removed. A frame already being sent or waiting for a
            ' reply is not affected, and the unit's registration and stored replies are kept.
            If mSndFrameQueue.Count <= 0 Then
                mEvSndFrameExist.Reset()
            Else
                mEvSndFrameExist.Set()
            End If
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>送信要求フレーム、対象ユニットＩＤ削除</summary>
    ''' <returns>成否</returns>
    Friend Function ClearFrameAndUidList() As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            mSndFrameQueue.Clear()
            ' This also drops every unit registration, so replies are discarded until AddTrgUid is
            ' called again.
            mRcvFrameQueue.Clear()
            mEvSndFrameExist.Reset()
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function
    ''' <summary>送信要求フレーム削除</summary>
    ''' <returns>成否</returns>
    Friend Function ClearSndFrame() As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            If True Then
                ' Only the queue is cleared. The frame being sent and the wait list are left as
                ' they are. The worker calls this on each connect request.
                mSndFrameQueue.Clear()
            End If
            mEvSndFrameExist.Reset()
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function
    ''' <summary>通信相手の識別子に対する受信フレーム取得</summary>
    ''' <param name="uid">識別子</param>
    ''' <param name="tid">トランザクションID</param>
    ''' <returns>引数の識別子に対する受信リストの値フレーム</returns>
    Friend Function GetRcvFrame(ByVal uid As Byte, ByVal tid As UInt16) As ModbusTcpFrame
        Dim rc As ModbusTcpFrame
        rc = Nothing
        Try
            mMutexInstance.WaitOne()
            ' If the unit is not registered or no reply with this ID is stored, the dictionary
            ' lookup throws, the exception is swallowed, and Nothing is returned. The reply is
            ' removed once read, so it is returned only once. For example, after AnalysisRecvData
            ' stores transaction 5 for unit 1, the first GetRcvFrame(1, 5) returns it and a second
            ' call returns Nothing. The UInt16 ID widens to the UInt32 key.
            rc = mRcvFrameQueue(uid)(tid)
            mRcvFrameQueue(uid).Remove(tid)
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>通信相手の識別子に対する受信フレーム削除</summary>
    ''' <param name="uid">識別子</param>
    ''' <returns>成否</returns>
    Friend Function RemoveRcvFrame(ByVal uid As Byte) As Boolean
        Dim rc As Boolean = False
        Try
            mMutexInstance.WaitOne()
            ' An unregistered uid makes Item throw inside the Try, so the method returns False.
            ' The registration itself is kept.
            mRcvFrameQueue.Item(uid).Clear()
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function

    ''' <summary>通信相手の識別子に対する受信フレーム削除</summary>
    ''' <returns>成否</returns>
    Friend Function ClearRcvFrame() As Boolean
        Dim rc As Boolean
        Try
            mMutexInstance.WaitOne()
            ' Clearing the inner dictionaries does not change the outer key collection, so the For
            ' Each can keep enumerating it. Each unit stays registered with an empty store.
            For Each uid As Byte In mRcvFrameQueue.Keys
                Try
                    mRcvFrameQueue(uid).Clear()
                Catch ex As Exception
                End Try
            Next
            rc = True
        Catch ex As Exception
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        Return rc
    End Function


    ''' <summary>Connection状態待ち</summary>
    ''' <returns>成否</returns>
    Friend Function WaitConnect(ByVal millisecondsTimeout As Integer) As Boolean
        Dim rc As Boolean = False
        Try
            ' The event is manual-reset, so this returns True at once for as long as the state is
            ' CONNECTED, and False if that state is not reached within the timeout.
            rc = mExtStConnectEvent.WaitOne(millisecondsTimeout)
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rc
    End Function

    ''' <summary>Disconnection状態待ち</summary>
    ''' <returns>成否</returns>
    Friend Function WaitDisconnect(ByVal millisecondsTimeout As Integer) As Boolean
        Dim rc As Boolean = False
        Try
            ' The event starts set, so this returns True even before the worker has started.
            rc = mExtStDisconnectEvent.WaitOne(millisecondsTimeout)
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rc
    End Function
#End Region

#Region "callback function"
    ''' <summary>接続完了処理</summary>
    ''' <remarks></remarks>
    Public Sub ConnectCallback(ByVal ar As IAsyncResult)
        ' Runs on a thread-pool thread. AsyncState is the socket that was passed to BeginConnect,
        ' which may already have been replaced or closed by the time this runs.
        Dim clientsock As Socket = CType(ar.AsyncState, Socket)

        Try
            Try
                ' On any failure DisconnectDone is signaled, which moves CONNECTING back to
                ' DISCONNECTED. ObjectDisposedException means the socket was closed by an abort or
                ' a disconnect while the connect was pending.
                clientsock.EndConnect(ar)
            Catch ex As System.ObjectDisposedException
                mEvDisonnectDone.Set()
                Return
            Catch ex As Exception
                mEvDisonnectDone.Set()
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                Return
            End Try
            ' In CONNECTING this makes the worker start the receive loop and enter CONNECTED. The
            ' other states ignore it.
            mEvConnectDone.Set()
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            mDisconnectRequest.Set()
        End Try
    End Sub

    ''' <summary>切断完了処理</summary>
    ''' <param name="ar">非同期処理状況</param>
    ''' <remarks></remarks>
    Public Sub DisconnectCallback(ByVal ar As IAsyncResult)
        Dim clientsock As Socket = CType(ar.AsyncState, Socket)
        Try
            Try
                ' The Finally signals DisconnectDone whether or not EndDisconnect succeeds, so
                ' DISCONNECTING always moves on to DISCONNECTED.
                clientsock.EndDisconnect(ar)
            Catch ex As System.ObjectDisposedException

            Catch ex As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            Finally
                mEvDisonnectDone.Set()
            End Try
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            mDisconnectRequest.Set()
        End Try
    End Sub

    Public Sub SendCallback(ByVal ar As IAsyncResult)
        Dim rtv As Long = 0
        Dim bSendNext As Boolean = True
        Dim clientsock As Socket = CType(ar.AsyncState, Socket)

        Try
            Try
                ' EndSend returns the number of bytes accepted by this send, which can be fewer
                ' than were requested.
                rtv = clientsock.EndSend(ar)
            Catch ex As System.ObjectDisposedException
                bSendNext = False
                mEvDisonnectDone.Set()
                Exit Try
            Catch ex As Exception
                bSendNext = False
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                mDisconnectRequest.Set()
                Exit Try
            End Try
            ' Example: a 12-byte frame whose first EndSend returns 8 gives mSentDataLen 8, which
            ' is less than 12, so the remaining 4 bytes are sent from offset 8. When that send
            ' also finishes, 12 reaches 12 and SENDDONE is signaled.
            If 0 < rtv Then
                mSentDataLen += rtv
                If mSndDataLen <= mSentDataLen Then
                    '送信完了
                    mEvSendDone.Set()
                ElseIf True = bSendNext Then
                    '残り送信
                    Try
                        clientsock.BeginSend(mSndDataBuff, mSentDataLen, mSndDataLen - mSentDataLen, SocketFlags.None, AddressOf SendCallback, clientsock)
                    Catch ex As System.ObjectDisposedException
                        mEvDisonnectDone.Set()
                        Exit Try
                    Catch ex As Exception
                        SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                        mDisconnectRequest.Set()
                        Exit Try
                    End Try
                End If
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            mDisconnectRequest.Set()
        End Try
    End Sub


    ''' <summary>受信完了処理</summary>
    ''' <param name="ar">非同期処理状況</param>
    Public Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim rtvrecv As Integer
        Dim clientsock As Socket = CType(ar.AsyncState, Socket)
        Try
            Try
                ' AsyncState is the socket passed to BeginReceive. A closed socket or a receive
                ' error ends the receive loop and asks for a disconnect.
                rtvrecv = clientsock.EndReceive(ar)
            Catch ex As System.ObjectDisposedException
                mDisconnectRequest.Set()
                Return
            Catch ex As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                mDisconnectRequest.Set()
                Return
            End Try
            ' Zero bytes means the peer closed the connection, so the Else branch requests a
            ' disconnect and the receive is not re-armed.
            If 0 < rtvrecv Then
                ' mRcvDataBuffSC is only a landing area. Its length goes up by the received count
                ' and drops back by the same count after the copy, so every receive starts at
                ' offset 0.
                mRcvDataLenSC += rtvrecv
                SyncLock mRcvDataLock
                    ' The assembly buffer grows to exactly the size that is needed. Example: the
                    ' 8193-byte initial buffer holding 8000 bytes receives 500 more; 8500 exceeds
                    ' 8193, so it is resized to 8500 bytes and the new bytes are copied to offset
                    ' 8000.
                    If mRcvDataBuffAP.Length < mRcvDataLenAP + rtvrecv Then
                        ReDim Preserve mRcvDataBuffAP(mRcvDataLenAP + rtvrecv - 1)
                    End If
                    Buffer.BlockCopy(mRcvDataBuffSC, 0, mRcvDataBuffAP, mRcvDataLenAP, rtvrecv)
                    mRcvDataLenAP += rtvrecv
                    mRcvDataLenSC -= rtvrecv
                End SyncLock

                ' The next receive is started before RecvDone is signaled, so the socket is read
                ' again while the worker parses what has arrived.
                clientsock.BeginReceive(mRcvDataBuffSC, mRcvDataLenSC, mRcvDataBuffSC.Length - mRcvDataLenSC, SocketFlags.None, AddressOf ReceiveCallback, clientsock)
            Else
                mDisconnectRequest.Set()
            End If
            ' Signaled in both branches. The worker then parses mRcvDataBuffAP under mRcvDataLock.
            mEvRecvDone.Set()
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            mDisconnectRequest.Set()
        End Try
    End Sub

    ''' <summary>受信タイムアウト処理</summary>
    ''' <param name="stateinfo">非同期処理状況</param>
    Public Sub RecvTimerCallback(ByVal stateinfo As Object)
        ' The state object is the WaitRespFrameState passed when the timer was created.
        Dim waitState As WaitRespFrameState = CType(stateinfo, WaitRespFrameState)

        Try
            ' The list's lock, which the worker holds wherever it reads or changes the list,
            ' also guards this wait state.
            SyncLock mWaitRespFrameList
                If Not (waitState.tmoTimer Is Nothing) Then
                    ' The timer is created with the same due time and period. Disposing it here
                    ' stops it, so the timeout fires once.
                    waitState.tmoTimer.Dispose()
                End If
                If Not (waitState.evTmo Is Nothing) Then
                    ' Setting evTmo wakes WaitAny, but its slot lies between the fixed slots and
                    ' the last one, so every state handles it as Case Else. The frame gets no
                    ' RecvDone call, and a reply that arrives later finds no wait entry and is not
                    ' stored.
                    waitState.evTmo.Set()
                End If
                If mWaitRespFrameList.Contains(waitState) = True Then
                    mWaitRespFrameList.Remove(waitState)
                End If
            End SyncLock
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            mDisconnectRequest.Set()
        End Try
    End Sub
#End Region

#Region "worker thread"
    ''' <summary>作業用スレッド</summary>
    ''' <remarks></remarks>
    Private Sub WorkerThread()
        ' The thread takes the connection's identifier as its name.
        mWorker.Name = mSockName
        Dim next_done As Boolean = False
        Try
            ' The loop ends when a state handler returns True, which happens after an abort
            ' request or when an exception escapes a handler.
            While next_done = False
                next_done = ModbusTcpTransaction()
            End While
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        Finally
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConnection Thread end." & mWorker.Name)
        End Try

    End Sub
    Private Function ModbusTcpTransaction() As Boolean
        Dim rc As Boolean = False
        Try
            ' Each call handles at most one signaled event and then returns, so the state is
            ' re-read on every pass.
            Select Case mSockTransState
                Case SockTransState.STATE_INIT
                    rc = ModbusTcpTrans_INIT()
                Case SockTransState.STATE_DISCONNECTING
                    rc = ModbusTcpTrans_DISCONNECTING()
                Case SockTransState.STATE_DISCONNECTED
                    rc = ModbusTcpTrans_DISCONNECTED()
                Case SockTransState.STATE_CONNECTING
                    rc = ModbusTcpTrans_CONNECTING()
                Case SockTransState.STATE_CONNECTED
                    rc = ModbusTcpTrans_CONNECTED()
                Case Else
                    rc = True
            End Select
        Catch ex As Exception
            ' An exception that escapes a state handler ends the worker thread.
            rc = True
        End Try
        Return rc
    End Function
#Region "status change"
    ''' <summary>
    ''' The handle array for WaitAny, rebuilt on every pass of a state. Slots 0 to 6 are the fixed
    ''' events, then one timeout event per waiting frame, then the send-frame event last. For
    ''' example, 3 waiting frames give 11 slots: 7 to 9 for timeouts and 10 for the send-frame
    ''' event.
    ''' </summary>
    Private Sub RebuildWaitHandleList()
        SyncLock mWaitRespFrameList
            ' ReDim Preserve keeps slots 0 to 6 as the constructor filled them. Only the timeout
            ' slots and the final slot are rewritten.
            ReDim Preserve mWaitHandleList((NUM_WHIDX_STATIC + mWaitRespFrameList.Count + 1) - 1)
            For i As Integer = 0 To mWaitRespFrameList.Count - 1
                mWaitHandleList(NUM_WHIDX_STATIC + i) = mWaitRespFrameList.Item(i).evTmo
            Next
        End SyncLock
        mWaitHandleList(mWaitHandleList.Length - 1) = mEvSndFrameExist
    End Sub

    ''' <summary>状態初期化</summary>
    ''' <remarks></remarks>
    Private Function ModbusTcpTrans_INIT() As Boolean
        Dim rc As Boolean = False
        ' Returns False so that the loop continues, now in DISCONNECTED.
        SetTransState(SockTransState.STATE_DISCONNECTED)
        Return rc
    End Function

    ''' <summary>状態切断中</summary>
    ''' <remarks></remarks>
    Private Function ModbusTcpTrans_DISCONNECTING() As Boolean
        Dim rc As Boolean = False
        Try
            RebuildWaitHandleList()

            Dim idx As Integer = WaitHandle.WaitAny(mWaitHandleList, TMO_WAITANY)
            Select Case idx
                Case WHIdx.ABORTREQUEST
                    If Not (mSocket Is Nothing) Then
                        ' Handled the same way in every state: the socket is closed and True ends
                        ' the worker loop.
                        mSocket.Close()
                    End If
                    rc = True
                Case WHIdx.CONNECTREQUEST
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.DISCONNECTREQUEST
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.CONNECTDONE
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.DISCONNECTDONE
                    ' Reached through DisconnectCallback after BeginDisconnect, or through a
                    ' failed connect or send that signaled DisconnectDone.
                    SetTransState(SockTransState.STATE_DISCONNECTED)
                Case WHIdx.SENDDONE
                    ' The send counters are reset and the frame is told its send finished, but no
                    ' wait entry is created outside CONNECTED, so no reply will be matched to it.
                    mSndDataLen = 0
                    mSentDataLen = 0
                    If mSendingFrame Is Nothing Then
                        Exit Select
                    End If
                    mSendingFrame.SendDone()
                    mSendingFrame = Nothing
                Case WHIdx.RECVDONE
                    ' Bytes received before the disconnect are still parsed, and matching replies
                    ' are stored.
                    AnalysisRecvData()
                ' This is the send-frame event in the last slot, which is not acted on here.
                ' Timeout events in the slots between fall through to Case Else.
                Case mWaitHandleList.Length - 1
                    '切断中なので無視
                Case WaitHandle.WaitTimeout
                    '次のループへ
                Case Else
                    '不明なイベント番号
            End Select
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try

        Return rc
    End Function

    ''' <summary>状態切断完了</summary>
    ''' <remarks></remarks>
    Private Function ModbusTcpTrans_DISCONNECTED() As Boolean
        Dim rc As Boolean = False
        Try
            RebuildWaitHandleList()

            Dim idx As Integer = WaitHandle.WaitAny(mWaitHandleList, TMO_WAITANY)
            Select Case idx
                Case WHIdx.ABORTREQUEST
                    If Not (mSocket Is Nothing) Then
                        mSocket.Close()
                    End If
                    rc = True
                Case WHIdx.CONNECTREQUEST
                    Try
                        ' Queued frames and stored replies from the previous connection are
                        ' cleared, but unit registrations are kept. The receive length is reset so
                        ' that stale bytes are not parsed.
                        ClearSndFrame()
                        ClearRcvFrame()
                        mSentDataLen = 0
                        mRcvDataLenAP = 0
                        mSendingFrame = Nothing
                        ' IPAddress.Parse throws on a malformed address. The exception is caught
                        ' below and the state stays DISCONNECTED.
                        Dim ipepTrg As System.Net.IPEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(mTrgIP), mTrgPort)
                        If MakeSocket(ipepTrg.AddressFamily) = False Then
                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ModbusTcpConnection(" & mSockName & ").MakeSocket() fail")
                            Exit Try
                        End If
                        If mOwnIP <> "" Then
                            Dim ipepOwn As System.Net.IPEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(mOwnIP), 0)
                            mSocket.Bind(ipepOwn)
                        End If
                        ' The result arrives through ConnectCallback as CONNECTDONE on success or
                        ' DISCONNECTDONE on failure.
                        mSocket.BeginConnect(mTrgIP, mTrgPort, AddressOf ConnectCallback, mSocket)
                        SetTransState(SockTransState.STATE_CONNECTING)
                    Catch ex As Exception
                        SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                        SharedResource.TraceEvent(TraceEventType.Error, 0, "ModbusTcpComm(" & mSockName & ").Connect fail")
                    End Try
                Case WHIdx.DISCONNECTREQUEST
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.CONNECTDONE
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.DISCONNECTDONE
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.SENDDONE
                    mSndDataLen = 0
                    mSentDataLen = 0
                    If mSendingFrame Is Nothing Then
                        Exit Select
                    End If
                    mSendingFrame.SendDone()
                    mSendingFrame = Nothing
                Case WHIdx.RECVDONE
                    AnalysisRecvData()
                Case mWaitHandleList.Length - 1
                    '切断中なので無視
                Case WaitHandle.WaitTimeout
                    '次のループへ
                Case Else
                    '不明なイベント番号
            End Select

        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rc
    End Function
    ''' <summary>状態接続中</summary>
    ''' <remarks></remarks>
    Private Function ModbusTcpTrans_CONNECTING() As Boolean
        Dim rc As Boolean = False
        Try
            RebuildWaitHandleList()

            Dim idx As Integer = WaitHandle.WaitAny(mWaitHandleList, TMO_WAITANY)
            Select Case idx
                Case WHIdx.ABORTREQUEST
                    If Not (mSocket Is Nothing) Then
                        mSocket.Close()
                    End If
                    rc = True
                Case WHIdx.CONNECTREQUEST
                    '状態エラーだがどうしようもないため無視
                Case WHIdx.DISCONNECTREQUEST
                    Try
                        ' A disconnect while the connect is still pending closes the socket, which
                        ' makes the pending ConnectCallback fail. Shutdown errors are ignored
                        ' because the socket may not be connected yet.
                        mSocket.Shutdown(SocketShutdown.Both)
                    Catch ex As Exception
                        'シャットダウン出来なくても無視
                    Finally
                        mSocket.Close()
                        SetTransState(SockTransState.STATE_DISCONNECTED)
                    End Try
                Case WHIdx.CONNECTDONE
                    ' This starts the receive loop that ReceiveCallback keeps going until the
                    ' socket closes.
                    mRcvDataLenSC = 0
                    mSocket.BeginReceive(mRcvDataBuffSC, mRcvDataLenSC, mRcvDataBuffSC.Length - mRcvDataLenSC, SocketFlags.None, AddressOf ReceiveCallback, mSocket)
                    SetTransState(SockTransState.STATE_CONNECTED)
                Case WHIdx.DISCONNECTDONE
                    SetTransState(SockTransState.STATE_DISCONNECTED)
                Case WHIdx.SENDDONE
                    mSndDataLen = 0
                    mSentDataLen = 0
                    If mSendingFrame Is Nothing Then
                        Exit Select
                    End If
                    mSendingFrame.SendDone()
                    mSendingFrame = Nothing
                Case WHIdx.RECVDONE
                    AnalysisRecvData()
                Case mWaitHandleList.Length - 1
                    '接続中なので無視
                Case WaitHandle.WaitTimeout
                    '次のループへ
                Case Else
                    '不明なイベント番号
            End Select

        Catch ex As System.Net.Sockets.SocketException

            ' A SocketException here, for example from BeginReceive, closes the socket and falls
            ' back to DISCONNECTED.
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            Try
                mSocket.Close()
            Catch ex1 As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex1.Message & vbCr & ex1.StackTrace)
            Finally
                SetTransState(SockTransState.STATE_DISCONNECTED)
            End Try
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try

        Return rc
    End Function

    ''' <summary>状態通信中</summary>
    ''' <remarks></remarks>
    Private Function ModbusTcpTrans_CONNECTED() As Boolean
        Dim rc As Boolean = False
        Try

            If True Then
                RebuildWaitHandleList()

                Dim idx As Integer = WaitHandle.WaitAny(mWaitHandleList, TMO_WAITANY)
                Select Case idx
                    Case WHIdx.ABORTREQUEST
                        If Not (mSocket Is Nothing) Then
                            mSocket.Close()
                        End If
                        rc = True
                    Case WHIdx.CONNECTREQUEST
                        '既に通信中のため無視
                    Case WHIdx.DISCONNECTREQUEST
                        Try
                            mSocket.Shutdown(SocketShutdown.Both)
                            mSocket.BeginDisconnect(False, AddressOf DisconnectCallback, mSocket)
                            SetTransState(SockTransState.STATE_DISCONNECTING)
                        Catch ex As Exception
                            SharedResource.TraceEvent(TraceEventType.Error, 0, "ModbusTcpConnection(" & mSockName & ").Disconnect fail")
                            Try
                                mSocket.Close()
                            Catch ex1 As Exception
                            Finally
                                SetTransState(SockTransState.STATE_DISCONNECTED)
                            End Try
                        End Try
                    Case WHIdx.CONNECTDONE
                        '既に通信中のため無視
                    Case WHIdx.DISCONNECTDONE
                        SetTransState(SockTransState.STATE_DISCONNECTED)
                    Case WHIdx.SENDDONE
                        If Not (mSendingFrame Is Nothing) Then
                            ' The frame is told its bytes are out before its reply wait starts.
                            mSendingFrame.SendDone()
                            If mWaitRespFrameList.Count <= NUM_WAITRESPFRAME Then
                                Dim evt As New WaitRespFrameState
                                evt.frame = mSendingFrame
                                ' Each sent frame gets a timer with mRecvTime as both due time and
                                ' period. With the default of 3000, a request that has no reply 3
                                ' s after its send finished is removed by RecvTimerCallback.
                                evt.tmoTimer = New System.Threading.Timer(AddressOf RecvTimerCallback, evt, mRecvTime, mRecvTime)
                                evt.evTmo = New AutoResetEvent(False)
                                SyncLock mWaitRespFrameList
                                    mWaitRespFrameList.Add(evt)
                                End SyncLock
                            End If
                            ' Clearing the frame lets the send-frame slot start the next send on a
                            ' later pass.
                            mSendingFrame = Nothing
                        End If

                        ' A finished send immediately tries the next queued frame while fewer
                        ' than NUM_WAITRESPFRAME replies are pending. Otherwise the next attempt
                        ' waits for the send-frame event on a later pass.
                        If mWaitRespFrameList.Count < NUM_WAITRESPFRAME Then SendStart(True)
                    Case WHIdx.RECVDONE
                        AnalysisRecvData()
                    Case mWaitHandleList.Length - 1
                        ' Starts a send only when nothing is in flight and the wait list is under
                        ' the limit. The event is manual-reset and stays set while the queue is
                        ' non-empty, so WaitAny keeps returning this slot until the queue drains.
                        If (mSendingFrame Is Nothing) And mWaitRespFrameList.Count < NUM_WAITRESPFRAME Then
                            SendStart(True)
                        Else
                            'なにもしない
                        End If
                    Case WaitHandle.WaitTimeout
                        '次のループへ
                    Case Else
                        '不明なイベント番号
                End Select
            End If

        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rc
    End Function

    ''' <summary>低レベル状態変更</summary>
    ''' <param name="newState">新しい通信状態</param>
    Private Sub SetTransState(ByVal newState As SockTransState)
        ' Only real changes are logged, but the external events are updated on every call.
        If mSockTransState <> newState Then
            SharedResource.TraceEvent(TraceEventType.Verbose, 0, "ModbusTcpConnection(" & mSockName & ") state " & mSockTransState.ToString & "-> " & newState.ToString)
        End If
        mSockTransState = newState
        ' Exactly one of the two external events can be set: connect in CONNECTED, disconnect in
        ' DISCONNECTED. Neither is set in the other states.
        If newState = SockTransState.STATE_CONNECTED Then
            mExtStConnectEvent.Set()
        Else
            mExtStConnectEvent.Reset()
        End If
        If newState = SockTransState.STATE_DISCONNECTED Then
            mExtStDisconnectEvent.Set()
        Else
            mExtStDisconnectEvent.Reset()
        End If
    End Sub
#End Region
#End Region

#Region "private method"

    ''' <summary>ソケット生成処理</summary>
    ''' <param name="af">アドレスファミリー</param>
    ''' <returns>成否</returns>
    Private Function MakeSocket(ByVal af As System.Net.Sockets.AddressFamily) As Boolean
        Dim rc As Boolean = False
        ' Any family other than IPv4 or IPv6 returns False before the old socket is touched.
        If (af <> System.Net.Sockets.AddressFamily.InterNetwork) And (af <> System.Net.Sockets.AddressFamily.InterNetworkV6) Then
            Return rc
        End If
        ' A socket left from an earlier connection is shut down, if it is still connected, and
        ' closed before a new one is created.
        If Not (mSocket Is Nothing) Then
            'ソケット切断
            Try
                ' A SocketException from this shutdown returns False, and the old socket is kept
                ' in mSocket.
                If mSocket.Connected Then mSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
            Catch ex As System.ObjectDisposedException
            Catch ex As System.Net.Sockets.SocketException
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & "(" & ex.ErrorCode & ")" & vbCr & ex.StackTrace)
                Return rc
            Catch ex As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                Return rc
            End Try
            Try
                mSocket.Close()
            Catch ex As Exception
            End Try
            mSocket = Nothing
        End If
        Try
            mSocket = New Socket(af, SocketType.Stream, ProtocolType.Tcp)
            mSocket.ReceiveBufferSize = 8192
            mSocket.SendBufferSize = 8192
            ' Turning off Nagle's algorithm sends small Modbus frames at once instead of holding
            ' them back to combine them.
            mSocket.NoDelay = True
            ' ReuseAddress lets a new socket bind the same local address while an earlier socket
            ' on it is still lingering.
            mSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            If mKeepAliveEnable = True Then
                mSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                SetKeepAlive(mSocket, True, mKeepAliveTime, mKeepAliveInterval)
            Else
                'KeepAliveオフにする
                mSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, False)
            End If
            rc = True
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
        End Try
        Return rc
    End Function

    ''' <summary>keep alive設定</summary>
    ''' <param name="socket">対象ソケット</param>
    ''' <param name="onoff">状態</param>
    ''' <param name="keepalivetime">仮死監視開始時間</param>
    ''' <param name="keepaliveinterval">仮死監視間隔</param>
    ''' <remarks></remarks>
    Private Sub SetKeepAlive(ByRef socket As Socket, ByVal onoff As Boolean, ByVal keepalivetime As UInt32, ByVal keepaliveinterval As UInt32)
        ' The input buffer has 13 bytes. Only the first 12 are written, as three 4-byte values:
        ' the on flag 1, then the keep-alive time, then the interval.
        Dim buff(12) As Byte
        Dim rtv(3) As Byte
        rtv(0) = 0 : rtv(1) = 0 : rtv(2) = 0 : rtv(3) = 0
        If True = onoff Then
            socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            BitConverter.GetBytes(1UI).CopyTo(buff, 0)
            BitConverter.GetBytes(keepalivetime).CopyTo(buff, 4)
            BitConverter.GetBytes(keepaliveinterval).CopyTo(buff, 8)
            ' IOControl with KeepAliveValues applies the time and interval in milliseconds to this
            ' socket. rtv is the 4-byte output buffer.
            socket.IOControl(IOControlCode.KeepAliveValues, buff, rtv)
        Else
            socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, False)
        End If
    End Sub

    ''' <summary>送信開始</summary>
    ''' <remarks>送信処理スレッドとして処理</remarks>
    Private Sub SendStart(ByVal checkWaitResp As Boolean)
        ' Stays True when the queue is empty. In that case mSendingFrame is Nothing on both
        ' calling paths, so no send starts.
        Dim bSendNow As Boolean = True
        Try
            mMutexInstance.WaitOne()
            If 0 < mSndFrameQueue.Count Then
                If checkWaitResp Then
                    'レスポンス待ち要求にある場合は処理しない
                    SyncLock mWaitRespFrameList
                        For Each elm As WaitRespFrameState In mWaitRespFrameList
                            ' Only the head of the queue is checked. If its unit already has a
                            ' request waiting for a reply, nothing is sent. Example: with unit 1
                            ' waiting and the queue holding unit 1 then unit 2, the unit 2 frame
                            ' also waits until unit 1's reply or timeout clears the entry.
                            If elm.frame.unitId = mSndFrameQueue.Item(0).unitId Then
                                bSendNow = False
                                Exit For
                            End If
                        Next
                    End SyncLock
                Else
                    bSendNow = True
                End If
                ' 送信実行
                If bSendNow Then
                    ' The frame is taken from the queue under the mutex, but the socket send below
                    ' runs after the mutex is released.
                    mSendingFrame = mSndFrameQueue.Item(0)
                    mSndFrameQueue.RemoveAt(0)
                End If
            End If
        Catch ex As Exception
            SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            bSendNow = False
        Finally
            mMutexInstance.ReleaseMutex()
        End Try
        If bSendNow = True Then
            Try
                If Not (mSendingFrame Is Nothing) Then
                    mSndDataBuff = mSendingFrame.GetData
                    If Not (mSndDataBuff Is Nothing) Then
                        mSndDataLen = mSndDataBuff.Length
                        mSentDataLen = 0
                        ' Only the first part of the send starts here. SendCallback sends any
                        ' remainder and signals SENDDONE once every byte is out.
                        mSocket.BeginSend(mSndDataBuff, 0, mSndDataBuff.Length, SocketFlags.None, AddressOf SendCallback, mSocket)
                    End If
                End If
            Catch ex As Exception
                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
            End Try
        End If
    End Sub

    ''' <summary>受信解析処理</summary>
    ''' <remarks></remarks>
    Private Sub AnalysisRecvData()
        Dim rcvframe As ModbusTcpFrame = Nothing
        Dim pos As Integer = 0
        Dim rtn As ModbusTcpFrame.MakeFrameFromData_Rslt = ModbusTcpFrame.MakeFrameFromData_Rslt.INVALIDDATA
        Do
            SyncLock mRcvDataLock
                ' On SUCCESS, pos is the number of bytes the parse consumed from the front of the
                ' buffer. The loop repeats while parses succeed, so several frames that arrived
                ' together are handled in one call.
                rtn = ModbusTcpFrame.Parse(mRcvDataBuffAP, mRcvDataLenAP, rcvframe, pos)
                Select Case rtn
                    Case ModbusTcpFrame.MakeFrameFromData_Rslt.SUCCESS
                        '有効データ分取得したので、前に詰める
                        Buffer.BlockCopy(mRcvDataBuffAP, pos, mRcvDataBuffAP, 0, mRcvDataLenAP - pos)
                        mRcvDataLenAP -= pos
                        If Not (rcvframe Is Nothing) Then
                            '解析にて有効データとして取得出来た場合
                            SyncLock mWaitRespFrameList
                                For Each respframe As WaitRespFrameState In mWaitRespFrameList
                                    ' Lock order here is receive buffer, then wait list, then wait
                                    ' state, then mutex. RecvTimerCallback takes only the wait
                                    ' list's lock, so the two cannot hold each other's locks in
                                    ' reverse.
                                    SyncLock respframe
                                        ' The request's function code is compared with the reply's
                                        ' code after its top bit is cleared, so a Modbus exception
                                        ' reply matches too: code 0x83 And 0x7F gives 0x03.
                                        If (respframe.frame.transactionId = rcvframe.transactionId) And _
                                                (respframe.frame.unitId = rcvframe.unitId) And _
                                                (respframe.frame.pdu(0) = (rcvframe.pdu(0) And &H7F)) Then
                                            '一致した場合の処理内容
                                            Try
                                                mMutexInstance.WaitOne()
                                                If mRcvFrameQueue.ContainsKey(rcvframe.unitId) = True Then
                                                    ' Replies are stored only for registered units. A
                                                    ' second reply with an ID that is already stored
                                                    ' makes Dictionary.Add throw, which is logged and
                                                    ' leads to a disconnect request.
                                                    mRcvFrameQueue.Item(rcvframe.unitId).Add(rcvframe.transactionId, rcvframe)
                                                End If
                                            Catch ex As Exception
                                                SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message & vbCr & ex.StackTrace)
                                                mDisconnectRequest.Set()
                                            Finally
                                                mMutexInstance.ReleaseMutex()
                                            End Try
                                            '受信完了による状態変化
                                            respframe.frame.RecvDone(respframe.frame, rcvframe)
                                            ' Only the request the reply answers stops waiting; the
                                            ' others keep waiting for their own replies.
                                            respframe.tmoTimer.Dispose()
                                            If mWaitRespFrameList.Contains(respframe) = True Then
                                                mWaitRespFrameList.Remove(respframe)
                                            End If
                                            ' The loop exits right after the Remove, so the For
                                            ' Each enumerator is never advanced over the changed
                                            ' list.
                                            Exit For
                                        End If
                                    End SyncLock
                                Next
                            End SyncLock
                        End If

                    Case ModbusTcpFrame.MakeFrameFromData_Rslt.INVALIDDATA
                        ' Invalid data leads to a disconnect. The bytes stay in the buffer until
                        ' the next connect request resets its length.
                        mDisconnectRequest.Set()
                        Return
                    Case ModbusTcpFrame.MakeFrameFromData_Rslt.TOOSHORTDATA
                        ' An incomplete frame stays in the buffer, and parsing resumes on the next
                        ' RecvDone once more bytes have been appended.
                        Return
                End Select
            End SyncLock
        Loop While rtn = ModbusTcpFrame.MakeFrameFromData_Rslt.SUCCESS
    End Sub

#End Region
End Class

'********************************* End of File ********************************
