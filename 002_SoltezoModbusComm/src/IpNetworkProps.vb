Imports System.Management
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Network Class for Ip Address manage
''' </summary>
''' <remarks></remarks>
Friend Class IpNetworkProps

#Region "Get NIC List"

    '''<summary>
    '''Get nic list by WMI
    '''</summary>
    '''<param name="NICList"></param>
    '''<returns></returns>
    '''<remarks></remarks>
    Friend Shared Function GetNICListByWMI(ByRef NICList As List(Of NICItem)) As Boolean
        Dim moc As ManagementObjectCollection, mo As ManagementObject
        Dim iNICIndex As Short, sNICName As String
        Dim sIPs() As String, sNetMasks() As String, sIPEnabled As String
        Dim iIPIndex As Int16, oIPAddress As IPAddress, oNICItem As NICItem
        Dim sFullIpLinkLocal As String

        Try

            ' The caller's list is cleared before filling. If an exception occurs mid-loop,
            ' the list keeps the items added so far while the call returns False.
            If NICList Is Nothing Then
                ' ERROR
                Return False
            End If

            ' Clear list
            NICList.Clear()

            ' Init
            iNICIndex = 1

            ' Get NIC data with WMI
            Dim os As New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")
            moc = os.Get()

            For Each mo In moc

                ' Get parameter
                sNICName = CStr(mo("Description"))
                ' IPAddress and IPSubnet are parallel arrays, so the IPSubnet entry at
                ' iIPIndex belongs to the address at the same index. For IPv6 that entry is
                ' what GetIPv6Range parses as an integer prefix length.
                sIPs = CType(mo("IPAddress"), String())
                sNetMasks = CType(mo("IPSubnet"), String())
                sIPEnabled = CStr(mo("IPEnabled"))

                ' Adapters without any address are skipped.
                If sIPs Is Nothing Then
                    Continue For
                End If

                For iIPIndex = 0 To sIPs.Length - 1

                    'need check next if no ip or no subnet
                    If sIPs Is Nothing And sNetMasks Is Nothing Then
                        Continue For
                    End If

                    'need check next if not enabled
                    If Not Convert.ToBoolean(sIPEnabled) Then
                        Continue For
                    End If

                    oNICItem = New NICItem()

                    ' No counts listed addresses, not adapters, starting at 1, so an adapter
                    ' with two addresses gets two numbers.
                    oNICItem.No = iNICIndex
                    oNICItem.Nic = sNICName

                    oNICItem.IPAddress = sIPs(iIPIndex)
                    oIPAddress = IPAddress.Parse(sIPs(iIPIndex))
                    If (oIPAddress.AddressFamily = AddressFamily.InterNetwork) Then

                        ' IpV4
                        oNICItem.Type = IpType.IPv4
                        oNICItem.Subnet = sNetMasks(iIPIndex)

                    ElseIf (oIPAddress.AddressFamily = AddressFamily.InterNetworkV6) Then

                        ' IpV6
                        If oIPAddress.IsIPv6LinkLocal Or oIPAddress.IsIPv6SiteLocal Then
                            ' Only IPv6 addresses that are neither link-local nor site-local
                            ' are listed.
                            Continue For
                        End If

                        oNICItem.Type = IpType.IPv6
                        oNICItem.Subnet = sNetMasks(iIPIndex)

                        ' IPv6 addresses are stored in expanded form here, whereas
                        ' GetNICListByNetworkInterface keeps the ToString() form.
                        sFullIpLinkLocal = GetFullIpAddressString(oNICItem.IPAddress)
                        oNICItem.IPAddress = sFullIpLinkLocal

                    Else
                        ' skip here
                        Continue For

                    End If

                    ' Save item
                    NICList.Add(oNICItem)

                    ' Index Count
                    iNICIndex += 1S
                Next

            Next

        Catch ex As Exception
            ' ERROR
            Return False

        End Try

        Return True

    End Function

    '''<summary>
    '''Get nic list by NetworkInterfaces
    '''</summary>
    '''<param name="NICList"></param>
    '''<returns></returns>
    '''<remarks></remarks>
    Friend Shared Function GetNICListByNetworkInterface(ByRef NICList As List(Of NICItem)) As Boolean
        Dim iNICIndex As Short
        Dim arrNIC() As NetworkInterface, oNIC As NetworkInterface
        Dim oNICProp As IPInterfaceProperties, uipInfoColl As UnicastIPAddressInformationCollection
        Dim oNICItem As NICItem, oUnicastAddr As UnicastIPAddressInformation


        Try

            If NICList Is Nothing Then
                ' ERROR
                Return False
            End If

            ' Clear list
            NICList.Clear()

            ' Init
            iNICIndex = 1

            'Get NIC   
            arrNIC = NetworkInterface.GetAllNetworkInterfaces()
            For Each oNIC In arrNIC

                ' Loopback and tunnel interfaces are never listed.
                If oNIC.NetworkInterfaceType = NetworkInterfaceType.Loopback Then
                    Continue For
                End If

                If oNIC.NetworkInterfaceType = NetworkInterfaceType.Tunnel Then
                    Continue For
                End If

                oNICProp = oNIC.GetIPProperties()
                uipInfoColl = oNICProp.UnicastAddresses
                For Each oUnicastAddr In uipInfoColl

                    oNICItem = New NICItem

                    If oUnicastAddr.Address.AddressFamily = AddressFamily.InterNetwork Then

                        ' Ipv4
                        oNICItem.No = iNICIndex
                        oNICItem.Nic = oNIC.Description()
                        oNICItem.Type = IpType.IPv4
                        oNICItem.IPAddress = oUnicastAddr.Address.ToString()
                        ' When no mask is reported, Subnet is not assigned.
                        If Not oUnicastAddr.IPv4Mask Is Nothing Then
                            oNICItem.Subnet = oUnicastAddr.IPv4Mask.ToString()
                        End If


                    ElseIf oUnicastAddr.Address.AddressFamily = AddressFamily.InterNetworkV6 Then

                        ' IPv6
                        If oUnicastAddr.Address.IsIPv6LinkLocal Or oUnicastAddr.Address.IsIPv6SiteLocal Then
                            Continue For
                        End If

                        oNICItem.No = iNICIndex
                        oNICItem.Nic = oNIC.Description()
                        oNICItem.Type = IpType.IPv6
                        oNICItem.IPAddress = oUnicastAddr.Address.ToString()
                        ' IPv6 items get an empty Subnet, so CalcScanRange later returns True
                        ' with an empty range for them.
                        oNICItem.Subnet = String.Empty

                    Else

                        ' skip here
                        Continue For

                    End If

                    ' Save item
                    NICList.Add(oNICItem)

                    ' Index Count
                    iNICIndex += 1S

                Next

            Next

        Catch ex As Exception
            ' ERROR
            Return False

        End Try

        Return True

    End Function
#End Region

    ''' <summary>
    ''' Get full ip address
    ''' </summary>
    ''' <param name="ipString">IpAdress</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetFullIpAddressString(ByVal ipString As String) As String

        Dim sFullIP As String = Nothing

        Dim sd As String()
        Dim i As Short

        '<20140817 for D6_2770>
        Select Case IsValidIpAddr(ipString)
            Case IpType.Empty
                sFullIP = ""
                Exit Select
            Case IpType.IPv4
                sd = ipString.Split(New Char() {"."c})
                If sd Is Nothing Then
                    Exit Select
                End If
                For i = 1 To CShort(4 - sd.Length)
                    ipString += ".0"
                Next i
                sFullIP = ipString
                Exit Select
            Case IpType.IPv6
                Dim ss As String()
                ss = ipString.Split(New Char() {":"c})
                If ss Is Nothing Then
                    Exit Select
                End If
                Dim sf(7) As String
                sf(0) = "0"
                sf(1) = "0"
                sf(2) = "0"
                sf(3) = "0"
                sf(4) = "0"
                sf(5) = "0"
                sf(6) = "0"
                sf(7) = "0"
                Dim i_head As Integer
                Dim i_tail As Integer
                ' Groups before "::" fill sf from the front. The loop stops at the first empty
                ' piece.
                For i_head = 0 To ss.Length - 1 Step 1
                    If ss(i_head) = String.Empty Then
                        Exit For
                    End If
                    sf(i_head) = ss(i_head)
                Next
                For i_tail = ss.Length - 1 To i_head Step -1
                    If ss(i_tail) = String.Empty Then
                        Exit For
                    End If
                    ' Groups after "::" are aligned so that the last piece lands in sf(7).
                    ' Example: "2001:db8::ffff:1" splits into 5 pieces, so "1" (index 4) goes
                    ' to 8 - 5 + 4 = 7 and "ffff" goes to 6. Slots 2 to 5 stay "0".
                    sf(sf.Length - ss.Length + i_tail) = ss(i_tail)
                Next

                sFullIP = ""
                For i_head = 0 To sf.Length - 1
                    If i_head > 0 Then
                        sFullIP += ":"
                    End If
                    ' Groups are not zero-padded to four digits, and the result is uppercased,
                    ' e.g. 2001:DB8:0:0:0:0:FFFF:1.
                    sFullIP += sf(i_head)
                Next
                Exit Select
        End Select

        If String.IsNullOrEmpty(sFullIP) Then
            ' Invalid input leaves sFullIP unset, so String.Empty is returned just as for
            ' empty input.
            Return String.Empty
        Else
            Return sFullIP.ToUpper()
        End If

    End Function

    ''' <summary>
    ''' Is Ip Address Valid
    ''' </summary>
    ''' <param name="ipString">IpAdress</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function IsValidIpAddr(ByVal ipString As String) As IpType

        Dim ipAddr As IpType

        ipAddr = IpType.Invalid

        ' In VB a Nothing string also equals String.Empty, so Nothing is reported as Empty
        ' rather than Invalid.
        If (ipString = String.Empty) Then
            '<D20041221 empty ip address return ipaddress empty => get all ipaddress >
            Return IpType.Empty
            '</D20041221>
        End If

        If (Regex.IsMatch(ipString, "^(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)(?:.(?:25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)){3}$") = True) Then

            Dim ipItems As String() = Nothing

            ipItems = ipString.ToString.Split(New Char() {"."c})
            ' A pattern match alone does not settle the result. Only a string that splits into
            ' exactly four dot-separated parts is IPv4; any other match falls through to
            ' Invalid.
            If (ipItems.Length = 4) Then
                For inx As Short = 0 To CShort(ipItems.Length - 1)
                    If (Convert.ToInt64(ipItems(inx)) > 255) Then
                        Return ipAddr
                    End If
                Next

                Return IpType.IPv4

            End If
        ElseIf (Regex.IsMatch(ipString, "^(?:::|(?:[0-9a-fA-F]{1,4}:){1,7}:|:(?::[0-9a-fA-F]{1,4}){1,7}|(?:[0-9a-fA-F]{1,4}:){7}[0-9a-fA-F]{1,4}|(?:[0-9a-fA-F]{1,4}:){1,6}:[0-9a-fA-F]{1,4}|(?:[0-9a-fA-F]{1,4}:){1,5}(?::[0-9a-fA-F]{1,4}){1,2}|(?:[0-9a-fA-F]{1,4}:){1,4}(?::[0-9a-fA-F]{1,4}){1,3}|(?:[0-9a-fA-F]{1,4}:){1,3}(?::[0-9a-fA-F]{1,4}){1,4}|(?:[0-9a-fA-F]{1,4}:){1,2}(?::[0-9a-fA-F]{1,4}){1,5}|[0-9a-fA-F]{1,4}:(?::[0-9a-fA-F]{1,4}){1,6})$") = True) Then

            Return IpType.IPv6
        End If

        Return ipAddr

    End Function

    ''' <summary>
    ''' Calc ip scan range
    ''' </summary>
    ''' <param name="NICItem"></param>
    ''' <param name="sStart"></param>
    ''' <param name="sEnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function CalcScanRange(ByVal NICItem As NICItem, ByRef sStart As String, ByRef sEnd As String) As Boolean

        ' Outputs are reset first, so a False return leaves both of them empty. Every type
        ' other than IPv4, including Empty and Invalid, takes the IPv6 path.
        sStart = String.Empty
        sEnd = String.Empty

        Dim bRes As Boolean = False

        'calc range
        If NICItem.Type = IpType.IPv4 Then
            ' No input prefix, we used last address as end
            ' IPAddress_Start = IP AND Subnet,  IPAddress_End = IP OR (NOT Subnet)

            bRes = GetIPv4Range(NICItem.IPAddress, NICItem.Subnet, sStart, sEnd)
            If bRes = False Then
                Return False
            End If

        Else
            'calc ipv6
            bRes = GetIPv6Range(NICItem.IPAddress, NICItem.Subnet, sStart, sEnd)
            If bRes = False Then
                Return False
            End If

        End If

        Return True

    End Function

    ''' <summary>
    ''' Get Ipv4 address start and end
    ''' </summary>
    ''' <param name="sIPAddress"></param>
    ''' <param name="sSubnet"></param>
    ''' <param name="sStart"></param>
    ''' <param name="sEnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetIPv4Range(ByVal sIPAddress As String, ByVal sSubnet As String, ByRef sStart As String, ByRef sEnd As String) As Boolean

        sStart = String.Empty
        sEnd = String.Empty

        ' No input ip 
        If String.IsNullOrEmpty(sIPAddress) Then
            ' An empty address or mask counts as success with both outputs empty. Callers must
            ' read empty strings as "no range", not as an error.
            Return True
        End If

        ' No input prefix, we used last address as end
        If String.IsNullOrEmpty(sSubnet) Then
            Return True
        End If

        Dim otherAddr As IPAddress, endAddr As IPAddress, iCount As Integer
        Dim bIPBytes() As Byte, bMaskBytes() As Byte
        Dim bTempBytes As List(Of Byte)

        Dim ip As IPAddress, subnet As IPAddress


        Try

            ip = IPAddress.Parse(sIPAddress)
            subnet = IPAddress.Parse(sSubnet)

        Catch ex As Exception
            ' A string that does not parse fails the call, unlike an empty one.
            Return False
        End Try

        ' donot create ip start and end if the ipaddress is not first one of LAN and last one of LAN
        If subnet.ToString.Equals("255.255.255.255") Or _
           subnet.ToString.Equals("255.255.255.254") Then
            ' A /32 or /31 mask leaves no host between the network and broadcast addresses.
            ' The +1/-1 steps would put the start after the end, so no range is produced.
            Return False
        End If

        iCount = 0
        bIPBytes = ip.GetAddressBytes()
        bMaskBytes = subnet.GetAddressBytes()

        bTempBytes = New List(Of Byte)

        ' build start ip with len of ip bytes
        For iCount = 0 To bIPBytes.Length - 1

            ' exist in range of intersection of two bytes array, we have to add it after & Operator
            ' else, seem the bytes array bcause the ip default exist of four bytes
            If iCount < bMaskBytes.Length Then
                bTempBytes.Add(CType(bIPBytes(iCount) And bMaskBytes(iCount), Byte))

            Else
                ' add by 0 for each byteif we have no subnet
                bTempBytes.Add(CType(bIPBytes(iCount) And &H0, Byte))
            End If

        Next

        otherAddr = New IPAddress(bTempBytes.ToArray())
        ChangeIPAddress(otherAddr, 1)

        bTempBytes.Clear()

        ' build end ip with len of ip bytes
        For iCount = 0 To bIPBytes.Length - 1

            ' exist in range of intersection of two bytes array, we have to add it after & Operator
            ' else, seem the bytes array bcause the ip default exist of four bytes
            If iCount < bMaskBytes.Length Then
                bTempBytes.Add(CType(bIPBytes(iCount) Or (Not bMaskBytes(iCount)), Byte))

            Else
                ' add by or 1 for each byteif we have no subnet
                bTempBytes.Add(CType(bIPBytes(iCount) Or 1, Byte))
            End If

        Next

        endAddr = New IPAddress(bTempBytes.ToArray())
        ChangeIPAddress(endAddr, -1)

        ' output for save address
        sStart = otherAddr.ToString()

        ' output for save address
        sEnd = endAddr.ToString()

        Return True

    End Function

    ''' <summary>
    ''' Get Ipv6 address start and end
    ''' </summary>
    ''' <param name="sIPAddress"></param>
    ''' <param name="sPrefix"></param>
    ''' <param name="sStart"></param>
    ''' <param name="sEnd"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetIPv6Range(ByVal sIPAddress As String, ByVal sPrefix As String, ByRef sStart As String, ByRef sEnd As String) As Boolean

        sStart = String.Empty
        sEnd = String.Empty

        If String.IsNullOrEmpty(sIPAddress) Then
            ' An empty address or prefix returns True with empty outputs. Only unparsable
            ' input returns False.
            Return True
        End If

        If String.IsNullOrEmpty(sPrefix) Then
            Return True
        End If

        Dim ipAddr As IPAddress, ipPrefix As Integer
        Dim iCount As Integer, iPrefixItemCount As Integer
        Dim bIPBytes() As Byte, OutBytes As List(Of Byte)
        Dim iPrefixStart() As Byte
        Dim itm As Byte, tempBytes As List(Of Byte), iVal As Byte
        Dim stTempByte As StringBuilder
        Dim itemStart As Short

        Try
            ipAddr = IPAddress.Parse(sIPAddress)

        Catch ex As Exception

            Return False
        End Try

        If Not Integer.TryParse(sPrefix, ipPrefix) Then
            Return False
        End If

        iPrefixItemCount = Convert.ToInt32(sPrefix)
        ' Any prefix up to 64, including zero or a negative number, is widened to 64, so the
        ' range never spans more than the last 64 bits. A prefix over 128 keeps every bit, so
        ' the start equals the end.
        If iPrefixItemCount < 65 Then
            iPrefixItemCount = 64
        End If

        'set default value up to 128 bits
        'set all value to 1
        iCount = 0
        ' The address is spread into 128 entries of 0 or 1, most significant bit first, so
        ' each bit position can be compared with the prefix length.
        bIPBytes = ipAddr.GetAddressBytes()
        OutBytes = New List(Of Byte)
        iPrefixStart = New Byte(127) {}
        ' These are all ones, so the And below keeps every prefix bit unchanged.
        For iCount = 0 To iPrefixStart.Length - 1
            iPrefixStart(iCount) = &H1
        Next

        'For mask bits from the start to end ( 0 to 128 ) , each item if 1 for prefix bit 1 else bit 0

        For iCount = 0 To bIPBytes.Length - 1

            itemStart = 0
            itemStart = CType(IIf((bIPBytes(iCount) And &H80) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H40) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H20) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H10) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H8) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H4) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H2) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))

            itemStart = CType(IIf((bIPBytes(iCount) And &H1) <> 0, 1, 0), Short)
            OutBytes.Add(CByte(itemStart))
        Next

        'For mask bytes from start to end ( 0 to 128) , prefix bit 0 use mask value, o use mask value 0
        tempBytes = New List(Of Byte)

        Dim sTempbinary As List(Of Byte)
        sTempbinary = New List(Of Byte)

        For iCount = 0 To OutBytes.Count - 1

            ' Bits inside the prefix are copied. The rest become 0 here for the first address
            ' and 1 in the second loop for the last address.
            If iCount < iPrefixItemCount Then
                sTempbinary.Add(CType((OutBytes(iCount) And iPrefixStart(iCount)), Byte))
            Else
                ' use  value as 0 for default value 
                sTempbinary.Add(CType(OutBytes(iCount) And &H0, Byte))
            End If

        Next

        stTempByte = New StringBuilder

        'aggregate each byte by 8 bit size to 1024/8 = 128bit
        tempBytes.Clear()

        For Each itm In sTempbinary

            stTempByte.Append(itm.ToString())

            If stTempByte.Length = 8 Then
                ' Every 8 collected digits are read as one binary string, e.g. "00100000" =
                ' 32, which gives the 16 bytes IPAddress needs.
                iVal = Convert.ToByte(stTempByte.ToString(), 2)
                tempBytes.Add(iVal)
                stTempByte.Length = 0
            End If
        Next
        Dim ipFirst As IPAddress
        ipFirst = New IPAddress(tempBytes.ToArray())
        ' Unlike IPv4, no +1/-1 is applied: start and end have all-zero and all-one host
        ' parts. Example: 2001:db8::5 with "64" gives 2001:DB8:0:0:0:0:0:0 to
        ' 2001:DB8:0:0:FFFF:FFFF:FFFF:FFFF.
        sStart = GetFullIpAddressString(ipFirst.ToString)

        'For mask bytes from start to end ( 0 to 128) , prefix bit 0 use mask value, o use mask value 1
        sTempbinary.Clear()

        For iCount = 0 To OutBytes.Count - 1

            If iCount < iPrefixItemCount Then
                sTempbinary.Add(CType((OutBytes(iCount) And iPrefixStart(iCount)), Byte))
            Else
                ' use  value as 1 for default value
                sTempbinary.Add(CType(OutBytes(iCount) Or &H1, Byte))
            End If

        Next

        stTempByte.Length = 0
        tempBytes.Clear()

        For Each itm In sTempbinary

            stTempByte.Append(itm.ToString())

            If stTempByte.Length = 8 Then
                iVal = Convert.ToByte(stTempByte.ToString(), 2)
                tempBytes.Add(iVal)
                stTempByte.Length = 0
            End If
        Next
        Dim ipLast As IPAddress
        ipLast = New IPAddress(tempBytes.ToArray())
        sEnd = GetFullIpAddressString(ipLast.ToString)

        Return True

    End Function

    ''' <summary>
    ''' Change The Ip Address
    ''' </summary>
    ''' <param name="oIPAddress"></param>
    ''' <param name="iValue"></param>
    ''' <remarks></remarks>
    Private Shared Sub ChangeIPAddress(ByRef oIPAddress As IPAddress, ByVal iValue As Integer)

        ' Only four-byte addresses are handled, because BitConverter reads the first four
        ' bytes. The bytes are reversed so that, on a little-endian machine, the first octet
        ' becomes the high byte and adding iValue steps the last octet.
        Dim iIPInteger As UInteger
        Dim bIPBytes() As Byte

        bIPBytes = oIPAddress.GetAddressBytes()
        Array.Reverse(bIPBytes)

        iIPInteger = BitConverter.ToUInt32(bIPBytes, 0)
        iIPInteger += iValue

        bIPBytes = BitConverter.GetBytes(iIPInteger)
        Array.Reverse(bIPBytes)

        iIPInteger = BitConverter.ToUInt32(bIPBytes, 0)

        oIPAddress = New IPAddress(iIPInteger)

    End Sub

End Class
