''' <summary>
''' トレース制御コマンドに必要な各種設定値を格納
''' </summary>
''' <remarks></remarks>
Friend Class InvTraceArguments

#Region "Const Members"
    ''' <summary>
    ''' 単発トレース
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const TraceModeSingle As Byte = 0

    ''' <summary>
    ''' トレースモード=自動トレース
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const TraceModeAuto As Byte = 1

    ''' <summary>
    ''' ロールトレース
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const TraceModeRoll As Byte = 2


    ''' <summary>
    ''' 一括引き抜き
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DispModeBatch As Byte = 0

    ''' <summary>
    ''' ストリーム方式
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const DispModeStream As Byte = 1

    ''' <summary>
    ''' 取得モード=通常取得("データ取得中"がFalseでGETコマンド送信)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const ReadModeNormal As Byte = 0

    ''' <summary>
    ''' 取得モード=遅い取得("データ取得中がTrueで更にサンプリングペリオド待つ)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Const ReadModeDelay As Byte = 1
 
#End Region

#Region "Members"

    ''' <summary>
    ''' The task object, connection and lock are set only by the constructor and exposed read-only.
    ''' </summary>
    Private mTaskObj As SingleTaskEx = Nothing

    ''' <summary>
    ''' 接続オブジェクト
    ''' </summary>
    ''' <remarks></remarks>
    Private mConn As DeviceConnection = Nothing

    ''' <summary>
    ''' The event comes from the caller and is only referenced here, so every holder of the same
    ''' instance shares it. This class never sets or resets it.
    ''' </summary>
    Private mTransResourceLock As System.Threading.AutoResetEvent = Nothing

    ''' <summary>
    ''' サンプリングサイズ
    ''' </summary>
    Private mUnitSize As Integer = 0

    ''' <summary>
    ''' 表示データ数
    ''' </summary>
    ''' <remarks></remarks>
    Private mBuffSize As Integer = 0

    ''' <summary>
    ''' サンプリング毎のデータサイズ(byte)
    ''' </summary>
    ''' <remarks></remarks>
    Private mPackSize As Integer = 0

    ''' <summary>
    ''' トレースモード
    ''' </summary>
    Private mTraceMode As Byte = TraceModeSingle

    ''' <summary>
    ''' 取得モード
    ''' </summary>
    ''' <remarks></remarks>
    Private mDispMode As Byte = DispModeBatch

    ''' <summary>
    ''' 取得モード
    ''' </summary>
    ''' <remarks></remarks>
    Private mReadMode As Byte = ReadModeNormal
    ''' <summary>
    ''' データデータを読み込む上限数(パック)
    ''' </summary>
    ''' <remarks></remarks>
    Private mRetryCountMax As Integer = 5

#End Region

#Region "Properties"
    ''' <summary>
    ''' タスクオブジェクト
    ''' </summary>
    Friend ReadOnly Property TaskObj() As SingleTaskEx
        Get
            Return mTaskObj
        End Get
    End Property

    ''' <summary>
    ''' 接続ID
    ''' </summary>
    Friend ReadOnly Property Conn() As DeviceConnection
        Get
            Return mConn
        End Get
    End Property

    ''' <summary>
    ''' トレース処理用 通信排他制御Object
    ''' </summary>
    Friend ReadOnly Property TransResourceLock() As System.Threading.AutoResetEvent
        Get
            Return mTransResourceLock
        End Get
    End Property

    ''' <summary>
    ''' サンプリングサイズ(ch)
    ''' </summary>
    Friend Property UnitSize() As Integer
        Get
            Return mUnitSize
        End Get
        Set(ByVal value As Integer)
            ' Stored as given with no range check. Like BuffSize and PackSize it stays 0 until
            ' assigned; the defaults of InvTraceBuffManager do not apply here.
            mUnitSize = value
        End Set
    End Property

    ''' <summary>
    ''' 表示データ数
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property BuffSize() As Integer
        Get
            Return mBuffSize
        End Get
        Set(ByVal value As Integer)
            mBuffSize = value
        End Set
    End Property

    ''' <summary>
    ''' サンプリング毎のデータサイズ(byte)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property PackSize() As Integer
        Get
            Return mPackSize
        End Get
        Set(ByVal value As Integer)
            mPackSize = value
        End Set
    End Property

    ''' <summary>
    ''' トレースモード
    ''' </summary>
    Friend Property TraceMode() As Byte
        Get
            Return mTraceMode
        End Get
        Set(ByVal value As Byte)
            ' Any Byte is stored, as with DispMode and ReadMode. Nothing limits the value to the
            ' constants above.
            mTraceMode = value
        End Set
    End Property

    ''' <summary>
    ''' 取得モード
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property DispMode() As Byte
        Get
            Return mDispMode
        End Get
        Set(ByVal value As Byte)
            mDispMode = value
        End Set
    End Property

    ''' <summary>
    ''' 取得モード
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property ReadMode() As Byte
        Get
            Return mReadMode
        End Get
        Set(ByVal value As Byte)
            mReadMode = value
        End Set
    End Property

    ''' <summary>
    ''' データデータを読み込む上限数(パック)
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property RetryCountMax() As Integer
        Get
            Return mRetryCountMax
        End Get
        Set(ByVal value As Integer)
            ' Stored as given with a default of 5. Zero or negative values are not rejected.
            mRetryCountMax = value
        End Set
    End Property
#End Region

#Region "Constructor"
    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Friend Sub New(ByVal taskObj As SingleTaskEx, ByVal dvConn As DeviceConnection, _
                   ByVal transResourceLock As System.Threading.AutoResetEvent)
        ' Arguments are stored as passed with no Nothing checks, and they cannot be replaced
        ' afterwards.
        mTaskObj = taskObj
        mConn = dvConn
        mTransResourceLock = transResourceLock
    End Sub
#End Region




End Class
