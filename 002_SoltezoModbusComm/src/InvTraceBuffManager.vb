''' <summary>
''' トレースバッファ管理クラス
''' </summary>
Friend Class InvTraceBuffManager


#Region "Const"
#End Region

#Region "Members"
    ''' <summary>
    ''' 表示データ数
    ''' </summary>
    ''' <remarks></remarks>
    Private mDataBufferSize As Integer = 8670

    ''' <summary>
    ''' サンプリング毎のデータサイズ(byte)
    ''' </summary>
    ''' <remarks></remarks>
    Private mSingleSampleDataSize As Integer = 33

    ''' <summary>
    ''' 1パック分のデータサイズ(byte)
    ''' </summary>
    ''' <remarks></remarks>
    Private mPackDataSize As Integer = 8670

    ''' <summary>
    ''' Ring buffer that holds raw trace bytes from RegTraceInfo until enough have built up to cut a
    ''' pack, with a starting capacity of 16384 bytes. The DataBufferSize setter can only raise that
    ''' capacity, never lower it.
    ''' </summary>
    Private mDataBuff As New RingBuffer(16384)

    ''' <summary>
    ''' FIFO of packs cut from mDataBuff by RegTraceInfo. Each array is normally mPackDataSize
    ''' bytes, but the last pack of a trace holds whatever was left when endOfTrace was passed.
    ''' ReadTracePackBuff and ReadTraceInfoOrPackBuff take packs from the front.
    ''' </summary>
    Private mPackBuffQueue As New Queue(Of Byte())

    ''' <summary>
    ''' 排他制御
    ''' </summary>
    ''' <remarks></remarks>
    Private mMutex As New System.Threading.Mutex

    ''' <summary>
    ''' 1パック分のデータを読み込んだか確認するために使用
    ''' </summary>
    ''' <remarks></remarks>
    Private mReadDataCount As Integer = 0

    ''' <summary>
    ''' 一回の取り出しにおいて、パックバッファを跨ぐデータの一時保管
    ''' </summary>
    ''' <remarks></remarks>
    Private mHalfReadPackBuff() As Byte = Nothing

    ''' <summary>
    ''' 取り出し済みのデータ数
    ''' </summary>
    ''' <remarks></remarks>
    Private mHalfReadLen As UInt16 = 0
#End Region

#Region "Property"
    ''' <summary>
    ''' トレース情報バッファサイズを設定する
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend Property DataBufferSize() As Integer
        Get
            Return mDataBufferSize
        End Get

        Set(ByVal value As Integer)
            ' WaitOne with no timeout blocks until the mutex is held. If the new size is larger,
            ' the ring buffer's capacity is raised; otherwise its bytes are cleared and its
            ' capacity kept, so setting 8670 on a 16384 buffer only empties it. mHalfReadPackBuff
            ' and mReadDataCount are not touched here.
            If mMutex.WaitOne Then
                Try
                    mDataBufferSize = value
                    If mDataBuff.BuffSize < value Then
                        mDataBuff.BuffSize = value
                    Else
                        Call mDataBuff.ClearBuff()

                    End If
                    Call mPackBuffQueue.Clear()

                Catch ex As Exception
                    ' Errors are logged and swallowed, so a failed set leaves no sign to the
                    ' caller; Finally still releases the mutex.
                    Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
                Finally
                    mMutex.ReleaseMutex()
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' サンプリング毎のデータサイズ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend Property SingleSampleDataSize() As Integer
        Get
            Return mSingleSampleDataSize
        End Get

        Set(ByVal value As Integer)
            If mMutex.WaitOne Then
                Try
                    ' ReadTraceInfoOrPackBuff rounds its partial reads down to multiples of this
                    ' value, so a change clears queued packs that were cut under the old settings.
                    mSingleSampleDataSize = value

                    'パックバッファは個別に初期化
                    Call mPackBuffQueue.Clear()
                Catch ex As Exception
                    Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
                Finally
                    mMutex.ReleaseMutex()
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' 1パック分のデータサイズ
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend Property PackDataSize() As Integer
        Get
            Return mPackDataSize
        End Get
        Set(ByVal value As Integer)
            If mMutex.WaitOne Then
                Try
                    ' RegTraceInfo cuts packs of this many bytes, and ReadTraceInfoOrPackBuff
                    ' counts raw-buffer reads up to it to signal the end of a pack.
                    mPackDataSize = value

                    'パックバッファは個別に初期化
                    Call mPackBuffQueue.Clear()
                Catch ex As Exception
                    Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
                Finally
                    mMutex.ReleaseMutex()
                End Try
            End If
        End Set
    End Property

#End Region

#Region "Constructor"
    Friend Sub New(Optional ByVal buffSize As Integer = 8670, _
                   Optional ByVal samplingSize As Integer = 33, _
                   Optional ByVal packSize As Integer = 8670)
        ' Going through the property setters sizes and clears the buffers under the mutex, exactly
        ' as a later change would.
        Me.DataBufferSize = buffSize
        Me.SingleSampleDataSize = samplingSize
        Me.PackDataSize = packSize
    End Sub

#End Region

#Region "Method"
    ''' <summary>
    ''' トレース情報バッファを初期化する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ClearTraceInfoBuff() As Boolean
        Dim ret As Boolean = False

        If mMutex.WaitOne Then
            Try
                ' Clears only the raw ring buffer; queued packs, a pack being returned in pieces
                ' and mReadDataCount all remain. It returns False only if an exception was logged.
                Call mDataBuff.ClearBuff()
                ret = True
            Catch ex As Exception
                Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End If

        Return ret
    End Function

    ''' <summary>
    ''' トレースパックバッファを初期化する
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ClearTracePackBuff() As Boolean
        Dim ret As Boolean = False

        If mMutex.WaitOne Then
            Try
                ' Drops queued packs only; a pack already taken into mHalfReadPackBuff is still
                ' returned by later calls to ReadTraceInfoOrPackBuff.
                Call mPackBuffQueue.Clear()
                ret = True
            Catch ex As Exception
                Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' 関数 ReadTraceInfoOrPackBuff 内において，
    ''' パックバッファにデータが入っていない時に，
    ''' トレースバッファを確認する処理でデータが不足しているバック数を読み込んだ場合の
    ''' 既読のデータ数をクリアする
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ClearReadDataCount() As Boolean
        Dim ret As Boolean = False

        If mMutex.WaitOne Then
            Try
                ' Resets the count that the raw-buffer branch of ReadTraceInfoOrPackBuff keeps
                ' toward mPackDataSize, so the next pack boundary is counted from zero.
                mReadDataCount = 0
                ret = True
            Catch ex As Exception
                Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' 引数で指定されたデータをバッファに格納する
    ''' </summary>
    ''' <param name="traceinfo">格納データ</param>
    ''' <param name="offset"></param>
    ''' <param name="len">要求格納データサイズ</param>
    ''' <param name="endOfTrace"></param>
    ''' <returns>True:成功/False:失敗</returns>
    Friend Function RegTraceInfo(ByRef traceinfo() As Byte, _
                                 ByVal offset As Integer, _
                                 ByVal len As Integer, _
                                 ByVal endOfTrace As Boolean) As Boolean
        Dim ret As Boolean = False
        If mMutex.WaitOne = False Then
            Return ret
        End If

        Try
            ' A Nothing traceinfo throws on Length here; it is caught below and gives False. Exit
            ' Try goes straight to Finally with ret still False.
            If len < 0 Or offset < 0 Or offset + len > traceinfo.Length Then
                Exit Try
            End If
            ' The whole write must fit in free space up front, so nothing is stored when it does
            ' not fit. A zero-length write to a full buffer fails later, at the buffSize <= 0
            ' test.
            If mDataBuff.GetBuffLeft < len Then
                Exit Try
            End If

            Dim offsetIn As Integer = offset
            ret = True

            Do
                Dim buffSize As Integer = 0

                ' Because the free-space check already passed, the first pass writes all len
                ' bytes. offsetIn then equals offset + len, which is at least len, so the loop
                ' ends after one pass.
                buffSize = mDataBuff.GetBuffLeft
                If buffSize <= 0 Then
                    ret = False
                    Exit Do
                End If

                buffSize = System.Math.Min(buffSize, len)

                If mDataBuff.WriteStream( _
                            traceinfo, _
                            offsetIn, _
                            buffSize) <> buffSize Then
                    ret = False
                    Exit Do
                End If
                offsetIn = offsetIn + buffSize

                Dim go As Boolean = True
                While go
                    Dim tempPackBuff() As Byte = Nothing
                    ' When endOfTrace is set, everything in the ring buffer becomes one pack, even
                    ' if it is more than mPackDataSize. Example with pack size 8670: 9340 bytes
                    ' stored gives one 9340-byte pack at end of trace. Otherwise it gives one
                    ' 8670-byte pack and leaves 670 bytes for later.
                    If (endOfTrace) And (mDataBuff.GetBuffCount > 0) Then
                        ReDim tempPackBuff(0 To mDataBuff.GetBuffCount - 1)
                    ElseIf mDataBuff.GetBuffCount >= mPackDataSize Then
                        ReDim tempPackBuff(0 To mPackDataSize - 1)
                    End If
                    If tempPackBuff IsNot Nothing Then

                        '・44h 指定データ個数が0の場合の応答について
                        '-44h にてパックデータ数が0だった場合、パックバッファは作られませんが、波形データのトレースバッファには溜まります。
                        '本処理に入ってくるということはパックバッファにデータぶん入ったということ。これがなくなる時を検証する。
                        '本通信の波形取得において、初回はパックデータが0の(44h)通信が来る。その後パックデータを入れてくる
                        If mDataBuff.ReadStream(tempPackBuff, tempPackBuff.Length, False) < tempPackBuff.Length Then
                            ret = False
                            Exit Do
                        End If

                        ' Each pack is a new array that is queued and later handed to readers by
                        ' reference.
                        mPackBuffQueue.Enqueue(tempPackBuff)
                    Else
                        go = False
                    End If
                End While
                If offsetIn >= len Then Exit Do
            Loop

        Catch ex As Exception
            Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            mMutex.ReleaseMutex()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' 現在のトレース情報バッファのバイト数を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetCntTraceInfoBuff() As Integer
        ' A result of 0 may mean an empty buffer or a failed wait or read; the caller cannot tell
        ' them apart.
        Dim cnt As Integer = 0
        If mMutex.WaitOne Then
            Try
                cnt = mDataBuff.GetBuffCount
            Catch ex As Exception
                Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End If

        Return cnt
    End Function

    ''' <summary>
    ''' トレースデータから溜まったパック数を返す
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetCntTracePackBuff() As Integer
        Dim cnt As Integer = 0
        If mMutex.WaitOne Then
            Try
                cnt = mPackBuffQueue.Count
            Catch ex As Exception
                Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
            Finally
                mMutex.ReleaseMutex()
            End Try
        End If

        Return cnt
    End Function

    ''' <summary>
    ''' トレース情報バッファからデータを取り出す
    ''' </summary>
    ''' <param name="data">取り出し情報</param>
    ''' <param name="len">要求パケット数</param>
    ''' <returns>取り出し成功パケット数</returns>
    ''' <remarks></remarks>
    Friend Function ReadTraceInfoBuff(ByRef data() As Byte, _
                                      ByVal len As Long) As Integer
        Dim readDataLen As Integer = 0

        If mMutex.WaitOne = False Then
            Return readDataLen
        End If

        Try
            ' len is a byte count. data must already be at least len bytes long, since it is
            ' filled, not resized; a Nothing array throws and gives 0.
            If data.Length < len Then
                Exit Try
            End If
            ' Bytes read here skip the pack queue and are not added to mReadDataCount, so they do
            ' not move the pack boundary that ReadTraceInfoOrPackBuff tracks.
            readDataLen = mDataBuff.ReadStream(data, len, False)

        Catch ex As Exception
            Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            mMutex.ReleaseMutex()
        End Try

        Return readDataLen
    End Function

    ''' <summary>
    ''' トレースパックバッファからデータを取り出す
    ''' </summary>
    ''' <param name="data">取り出し情報</param>
    ''' <param name="cnt">要求パケット数</param>
    ''' <returns>取り出し成功パケット数</returns>
    ''' <remarks></remarks>
    Friend Function ReadTracePackBuff(ByRef data As List(Of Byte()), _
                                      ByVal cnt As Long) As Integer
        Dim readCnt As Integer = 0

        If mMutex.WaitOne = False Then
            Return readCnt
        End If

        Try
            ' Appends up to cnt packs to the caller's list, oldest first, and stops early when the
            ' queue is empty. A cnt of zero or less reads nothing, and data must already be a
            ' list.
            For count As Integer = 1 To cnt
                If mPackBuffQueue.Count <= 0 Then
                    'bufferに1パック分データがない場合，もう一度トレースバッファを見に行く
                    Exit For
                End If
                data.Add(mPackBuffQueue.Dequeue)

                readCnt += 1
            Next
        Catch ex As Exception
            Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            mMutex.ReleaseMutex()
        End Try
        Return readCnt
    End Function

    ''' <summary>
    ''' トレースパックバッファを確認し，
    ''' パックデータがあれば取り出し，ない場合はトレースバッファから
    ''' 取り出すことでデータを返す
    ''' </summary>
    ''' <param name="data"></param>
    ''' <param name="maxLen">最大要求サイズ</param>
    ''' <param name="endOfTrace">1パック分のデータを取り出したか</param>
    ''' <returns>実際に返したデータ長</returns>
    ''' <remarks> 指定数以上にデータを返すことはない</remarks>
    Friend Function ReadTraceInfoOrPackBuff(ByRef data() As Byte, _
                                            ByVal maxLen As UInt16, _
                                            ByRef endOfTrace As Boolean) As Integer
        ' Serves one source per call, in order of priority: the rest of a pack already begun, then
        ' the next queued pack, then raw bytes from the ring buffer. The return value is the byte
        ' count, and endOfTrace reports that a pack has been completed.
        Dim ret As Integer = 0

        If mMutex.WaitOne = False Then
            Return ret
        End If

        Try
            ' Reset first so that every early return and every exception reports False unless a
            ' pack actually ends in this call.
            endOfTrace = False
            '--------------------------------
            '既にトレースパックデータを前回取り込んでおり，
            'まだ要求サイズより小さいデータが残っている場合
            '取り出せるだけ取り出す
            If mHalfReadPackBuff IsNot Nothing Then
                Dim readPackDataNum As UInt16 = 0
                ' A maxLen of 0, or one that holds all that remains, returns the rest even if it
                ' is not whole samples, as a whole pack is returned. Example: an 8670-byte pack
                ' read with maxLen 1000 gives 990 bytes per call. After eight calls 750 remain,
                ' and the next call returns all 750 and ends the pack.
                If maxLen = 0 Or maxLen >= CType(mHalfReadPackBuff.Length, UInt16) - mHalfReadLen Then
                    '要求値が0の場合は，残っているデータ全部返す
                    readPackDataNum = CType(mHalfReadPackBuff.Length, UInt16) - mHalfReadLen
                Else
                    '要求値より読み込めるデータが小さい場合は，小さい方のサイズ分を返す
                    readPackDataNum = Math.Min(maxLen, (CType(mHalfReadPackBuff.Length, UInt16) - mHalfReadLen))

                    '要求データの1サンプリングサイズの倍数となるように
                    readPackDataNum = (readPackDataNum \ mSingleSampleDataSize) * mSingleSampleDataSize
                End If

                'サンプリングサイズの1つ分もない場合は，今は返さない
                If readPackDataNum > 0 Then
                    ' data is replaced with a new array of exact size. When rounding gives 0
                    ' (maxLen below one sample), data is left as it was and the pack stays held,
                    ' so each such call returns 0 until a larger or zero maxLen is asked for.
                    ReDim data(0 To readPackDataNum - 1)
                    System.Buffer.BlockCopy(mHalfReadPackBuff, mHalfReadLen, _
                                            data, 0, readPackDataNum)
                    mHalfReadLen += readPackDataNum

                    ' Lengths pass through UInt16, so packs over 65535 bytes overflow the
                    ' conversion and end in the Catch with 0 returned.
                    If mHalfReadLen >= CType(mHalfReadPackBuff.Length, UInt16) Then
                        mHalfReadPackBuff = Nothing
                        mHalfReadLen = 0

                        endOfTrace = True
                        ' The pack is done, so the cursor and the raw-buffer count both restart
                        ' for the next pack.
                        mReadDataCount = 0
                    Else
                        endOfTrace = False
                    End If

                End If

                Return readPackDataNum
            End If

            '--------------------------------
            ' トレースパックデータが保持されている状態なら返す
            If mPackBuffQueue.Count > 0 Then
                ' The pack leaves the queue now and stays in mHalfReadPackBuff until all of it has
                ' been returned.
                mHalfReadPackBuff = mPackBuffQueue.Dequeue
                mHalfReadLen = 0

                If maxLen = 0 Or maxLen >= CType(mHalfReadPackBuff.Length, UInt16) Then
                    ' The caller receives the queued array itself, with no copy, and the whole
                    ' pack ends in this call.
                    data = mHalfReadPackBuff
                    mHalfReadPackBuff = Nothing

                    ret = data.Length
                    endOfTrace = True
                    mReadDataCount = 0
                Else
                    '指定の長さのデータを返す
                    Dim readPackDataNum As UInt16 = 0
                    ' maxLen is below the pack length here, so this is maxLen rounded down to
                    ' whole samples. Example: maxLen 1000 on an 8670-byte pack gives 990, and the
                    ' first branch serves the rest later.
                    readPackDataNum = Math.Min(maxLen, (CType(mHalfReadPackBuff.Length, UInt16) - mHalfReadLen))

                    '要求データの1サンプリングサイズの倍数となるように
                    readPackDataNum = (readPackDataNum \ mSingleSampleDataSize) * mSingleSampleDataSize

                    '返すデータがある場合
                    If readPackDataNum > 0 Then
                        ReDim data(0 To readPackDataNum - 1)
                        System.Buffer.BlockCopy(mHalfReadPackBuff, 0, _
                                                data, 0, readPackDataNum)
                        ' Set rather than added, because the first piece always starts at index 0.
                        ' When 0 is returned, the pack is still held with cursor 0.
                        mHalfReadLen = readPackDataNum
                    End If

                    ret = readPackDataNum
                End If
                Return ret
            End If

            '--------------------------------
            'パックデータの保持がなければ
            'トレースバッファの残量から取得を試みる

            Dim buffUsedSize As UInt16 = Math.Min(CType(mDataBuff.GetBuffCount, UInt16), maxLen)

            ' The test is strict, so exactly one sample's worth of bytes is not read yet. A maxLen
            ' of 0 reads nothing in this branch, unlike the pack branches, where 0 means
            ' everything.
            If buffUsedSize > mSingleSampleDataSize Then
                Dim readPackDataNum As Integer = 0
                readPackDataNum = Me.mSingleSampleDataSize _
                                    * (buffUsedSize \ Me.mSingleSampleDataSize)
                ' The read is capped at the bytes still missing from the current pack, which can
                ' break sample alignment. Example: 500 bytes held, maxLen 1000, count 8500 of 8670
                ' gives 495, which is capped to 170, and the pack then ends.
                readPackDataNum = Math.Min(readPackDataNum, (mPackDataSize - mReadDataCount))

                ReDim data(0 To readPackDataNum - 1)
                ret = mDataBuff.ReadStream(data, readPackDataNum, False)
                If ret <> 0 Then
                    ' The count grows by the size of the array asked for, and the boundary is
                    ' signalled once it reaches mPackDataSize, even though these bytes never
                    ' passed through the queue.
                    mReadDataCount += data.Length
                    If mReadDataCount >= mPackDataSize Then
                        'End Of Trace
                        endOfTrace = True
                        mReadDataCount = 0
                    End If
                End If
            Else
                ret = 0
            End If

        Catch ex As Exception
            Call SharedResource.TraceEvent(TraceEventType.Error, 0, ex.Message + vbCr + ex.StackTrace)
        Finally
            mMutex.ReleaseMutex()
        End Try

        ' After a caught exception, ret may already hold a byte count from a read done before the
        ' failure.
        Return ret
    End Function
#End Region

End Class
