' Accumulates the bytes of a protocol data unit as a growable byte list. Its + operators append
' single bytes, byte arrays, 16-, 32- and 64-bit integers with the high byte first, coil states,
' bit strings and hex text. Every operator adds to the left operand and returns that same list, so
' pdu += value grows the caller's object rather than building a new one. The PduManager builders
' chain these appends and then set objectCount. Compare checks a range of the list against another
' array.
Option Strict On

<System.Runtime.InteropServices.ComVisible(False)> Friend Class PduData : Inherits List(Of Byte)

#Region "EZSQ_COMMAND"
    Public Const EzSQ_RequestCode_CodeAndData As UInt16 = 1
    Public Const EzSQ_RequestCode_DataOnly As UInt16 = 2
    Public Const EzSQ_RequestCode_NextFrame As UInt16 = 0
    Public Const EzSQ_RequestCode_RetryFrame As UInt16 = 1
    Public Const EzSQ_RequestCode_Load As UInt16 = 0
    Public Const EzSQ_RequestCode_Save As UInt16 = 1
    Public Const EzSQ_PwCtrlCode_MonitorState As Byte = 0
    Public Const EzSQ_PwCtrlCode_PasswordSet As Byte = 1
    Public Const EzSQ_PwCtrlCode_PasswordClear As Byte = 2
#End Region

    ''' <summary>
    ''' Taken from the host in the constructor. When True, the integer operators emit the
    ''' BitConverter bytes in reverse, so the wire order is most significant byte first on either
    ''' kind of host.
    ''' </summary>
    Friend isLittleEndian As Boolean
    ''' <summary>
    ''' This class never reads it. The request builders store the requested quantity for reads, the
    ''' data byte count for diagnostics, and 0 for the rest.
    ''' </summary>
    Friend objectCount As Integer

    Public Sub New()
        isLittleEndian = System.BitConverter.IsLittleEndian
    End Sub

    ''' <summary>
    ''' Appends in place and returns arg1 itself, so a builder's pdu += b never swaps the instance.
    ''' </summary>
    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As Byte) As PduData
        arg1.Add(arg2)
        Return arg1
    End Operator

    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As Byte()) As PduData
        For ix As Integer = 0 To arg2.Length - 1
            arg1.Add(arg2(ix))
        Next
        Return arg1
    End Operator

    ''' <summary>
    ''' Emits two bytes with the high byte first. On a little-endian host, 0x1234 comes back from
    ''' GetBytes as 34 12 and is added as 12 34.
    ''' </summary>
    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As UInt16) As PduData
        Dim data As Byte() = System.BitConverter.GetBytes(arg2)
        If arg1.isLittleEndian Then
            arg1.Add(data(1))
            arg1.Add(data(0))
        Else
            arg1.Add(data(0))
            arg1.Add(data(1))
        End If
        Return arg1
    End Operator

    ''' <summary>
    ''' Uses the same ordering over four bytes, so a frame count of 1 is appended as 00 00 00 01.
    ''' </summary>
    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As UInt32) As PduData
        Dim data As Byte() = System.BitConverter.GetBytes(arg2)
        If arg1.isLittleEndian Then
            For ix As Integer = 3 To 0 Step -1
                arg1.Add(data(ix))
            Next
        Else
            For ix As Integer = 0 To 3
                arg1.Add(data(ix))
            Next
        End If
        Return arg1
    End Operator

    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As UInt64) As PduData
        Dim data As Byte() = System.BitConverter.GetBytes(arg2)
        If arg1.isLittleEndian Then
            For ix As Integer = 7 To 0 Step -1
                arg1.Add(data(ix))
            Next
        Else
            For ix As Integer = 0 To 7
                arg1.Add(data(ix))
            Next
        End If
        Return arg1
    End Operator

    ''' <summary>
    ''' Encodes one coil state as a 16-bit value: '0' gives 00 00 and '1' gives FF 00. Any other
    ''' character throws before anything is appended.
    ''' </summary>
    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As Char) As PduData
        Dim data As Byte()
        Dim data2 As UShort
        Select Case arg2
            Case "0"c
                data2 = 0
            Case "1"c
                data2 = &HFF00US
            Case Else
                Throw New System.ArgumentOutOfRangeException
        End Select
        data = System.BitConverter.GetBytes(data2)
        If arg1.isLittleEndian Then
            arg1.Add(data(1))
            arg1.Add(data(0))
        Else
            arg1.Add(data(0))
            arg1.Add(data(1))
        End If
        Return arg1
    End Operator

    ''' <summary>
    ''' Packs "0"/"1" characters eight per byte, with the first character in the lowest bit.
    ''' "10110" becomes 0D.
    ''' </summary>
    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As Char()) As PduData
        Dim digitPackage As Integer
        Dim dataString As Char()
        Dim sendData As Char()
        ' Rounds the bit count up to whole bytes: 5 characters give 1 byte and 9 give 2. The zero
        ' fill below sets the unused tail bits to 0. An empty array appends nothing.
        digitPackage = CInt((arg2.Length + 7) \ 8)
        dataString = New Char(digitPackage * 8 - 1) {}
        For ix As Integer = 0 To dataString.Length - 1
            dataString(ix) = "0"c
        Next
        System.Array.Copy(arg2, 0, dataString, 0, arg2.Length)
        For ix As Integer = 0 To digitPackage - 1
            sendData = New Char(7) {}
            System.Array.Copy(dataString, ix * 8, sendData, 0, 8)

            ' The reversal puts the first character in the lowest bit, because Convert.ToByte
            ' reads the leftmost digit as the highest. A character other than '0' or '1' makes the
            ' conversion throw FormatException.
            System.Array.Reverse(sendData, 0, 8)

            Dim sendData2 As Byte = System.Convert.ToByte(New String(sendData), 2)
            arg1.Add(sendData2)
        Next

        Return arg1
    End Operator

    ''' <summary>
    ''' Reads the text as hex digit pairs, one byte per pair. An odd character count throws
    ''' ArgumentException before anything is appended. A pair that is not hex throws after the
    ''' earlier pairs were already added.
    ''' </summary>
    Public Shared Operator +(ByVal arg1 As PduData, ByVal arg2 As String) As PduData
        If arg2.Length Mod 2 <> 0 Then
            Throw New System.ArgumentException
        End If

        Dim byteCount As Integer = CInt(arg2.Length / 2)
        For ix As Integer = 0 To byteCount - 1
            Dim data As Byte = System.Convert.ToByte(arg2.Substring(ix * 2, 2), 16)
            arg1.Add(data)
        Next
        ' Keeps the appended length even: "0A0B0C" appends 0A 0B 0C 00.
        If byteCount Mod 2 <> 0 Then
            arg1.Add(CByte(0))
        End If

        Return arg1
    End Operator

    ''' <summary>
    ''' Returns True only when the list holds at least index + length bytes and each of those
    ''' positions equals the same position in bytearray. Both sides use the same offset, so
    ''' bytearray must be at least index + length long too. A length of 0 returns True whenever the
    ''' list is long enough.
    ''' </summary>
    Friend Function Compare(ByVal bytearray As Byte(), ByVal index As Integer, ByVal length As Integer) As Boolean
        If Me.Count < index + length Then
            Return False
        End If
        Dim match As Boolean = True
        For ix As Integer = index To index + length - 1
            If Me(ix) <> bytearray(ix) Then
                match = False
                Exit For
            End If
        Next
        Return match
    End Function
End Class
