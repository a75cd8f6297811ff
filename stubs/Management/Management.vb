' Stand-in for WMI (System.Management), which Mono does not provide: the one query the USB scan
' makes, Win32_PnPEntity by the drivers' class GUIDs, answered with the devices that the USB
' driver stand-in (stubs/husbd) presents. Other WMI classes are not replaced.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Get parses the WQL, reads newline-separated device IDs from the driver and wraps each in an
''' object holding only DeviceID and ClassGuid; a where clause naming only other class GUIDs yields
''' nothing.
''' </summary>
Public Class ObjectQuery
    Public Sub New(ByVal queryString As String)
        Me.QueryString = queryString
    End Sub

    Public Property QueryString As String
End Class

Public Class ManagementObject
    Private ReadOnly mProperties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal properties As IDictionary(Of String, Object))
        For Each item As KeyValuePair(Of String, Object) In properties
            mProperties.Add(item.Key, item.Value)
        Next
    End Sub

    Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
        Get
            ' Unknown property names throw KeyNotFoundException here, where System.Management
            ' throws ManagementException.
            Return mProperties(propertyName)
        End Get
    End Property
End Class

Public Class ManagementObjectCollection
    Inherits ObjectModel.ReadOnlyCollection(Of ManagementObject)

    Friend Sub New(ByVal items As IList(Of ManagementObject))
        MyBase.New(items)
    End Sub
End Class

Public Class ManagementObjectSearcher
    ''' <summary>
    ''' The GUID of the device class the USB driver stand-in's devices belong to.
    ''' </summary>
    Private Const UsbDriverClassGuid As String = "{D9ADF376-7210-44d5-A25F-324B480AC304}"

    <DllImport("husbd.dll")>
    Private Shared Function Husbd_StandIn_DeviceIds(ByVal buffer As StringBuilder, ByVal size As Integer) As Integer
    End Function

    Public Sub New()
    End Sub

    Public Sub New(ByVal queryString As String)
        Query = New ObjectQuery(queryString)
    End Sub

    Public Property Query As ObjectQuery

    Public Function [Get]() As ManagementObjectCollection
        Dim statement As Match = Regex.Match(Query.QueryString, "^\s*select\s+\*\s+from\s+(\w+)(?:\s+where\s+(.*))?$", RegexOptions.IgnoreCase)
        If Not statement.Success OrElse Not statement.Groups(1).Value.Equals("Win32_PnPEntity", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException(Query.QueryString)
        End If
        Dim classGuids As New List(Of String)
        For Each condition As Match In Regex.Matches(statement.Groups(2).Value, "ClassGuid\s*=\s*'([^']*)'", RegexOptions.IgnoreCase)
            classGuids.Add(condition.Groups(1).Value.ToUpperInvariant())
        Next
        Dim found As New List(Of ManagementObject)
        If classGuids.Count = 0 OrElse classGuids.Contains(UsbDriverClassGuid.ToUpperInvariant()) Then
            Dim ids As New StringBuilder(4096)
            Husbd_StandIn_DeviceIds(ids, ids.Capacity)
            For Each id As String In ids.ToString().Split(New Char() {ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                found.Add(New ManagementObject(New Dictionary(Of String, Object) From {{"DeviceID", id}, {"ClassGuid", UsbDriverClassGuid}}))
            Next
        End If
        Return New ManagementObjectCollection(found)
    End Function
End Class
