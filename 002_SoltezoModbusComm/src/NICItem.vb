''' <summary>
''' Mutable record of one adapter's settings. The address strings are kept as text and are not
''' parsed or validated.
''' </summary>
Friend Class NICItem

#Region "Members"

    ''' <summary>
    ''' ID No.
    ''' </summary>
    Friend No As Integer

    ''' <summary>
    ''' IPアドレス
    ''' </summary>
    Friend IPAddress As String

    ''' <summary>
    ''' サブネットマスク
    ''' </summary>
    Friend Subnet As String

    ''' <summary>
    ''' NIC
    ''' </summary>
    Friend Nic As String

    ''' <summary>
    ''' IPタイプ
    ''' </summary>
    Friend Type As IpType

#End Region

#Region "Constructor"

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' コンストラクタ
    ''' </summary>
    Friend Sub New(ByVal iNo As Integer, ByVal sIPAddress As String, ByVal sSubnet As String, ByVal sNic As String, ByVal oType As IpType)
        ' Values are stored as given. The empty constructor instead leaves the strings Nothing and
        ' No at 0.
        No = iNo
        IPAddress = sIPAddress
        Subnet = sSubnet
        Nic = sNic
        Type = oType
    End Sub
#End Region

End Class
