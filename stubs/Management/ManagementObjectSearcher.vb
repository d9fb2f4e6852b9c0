' Stand-in for WMI's System.Management, which Mono lacks. It answers only the query that the
' services' TAdapter sends (Win32_NetworkAdapterConfiguration where index = N) from this
' machine's real network interfaces, listing an adapter's IPv4 addresses before its IPv6 ones as WMI does.
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Namespace System.Management

    Public Class ManagementObjectSearcher
        Private ReadOnly queryString As String

        Public Sub New(ByVal queryString As String)
            Me.queryString = queryString
        End Sub

        ''' <summary>The adapter whose interface index is the query's index; none when no adapter has it.</summary>
        Public Function [Get]() As ManagementObject()
            Dim found As New List(Of ManagementObject)
            Dim index As Integer = CInt(Regex.Match(queryString, "index\s*=\s*(\d+)", RegexOptions.IgnoreCase).Groups(1).Value)
            For Each adapter As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                Dim properties As IPInterfaceProperties = adapter.GetIPProperties()
                If Not adapter.Supports(NetworkInterfaceComponent.IPv4) OrElse properties.GetIPv4Properties().Index <> index Then Continue For
                Dim addresses = From unicast In properties.UnicastAddresses
                                Order By unicast.Address.AddressFamily = AddressFamily.InterNetworkV6
                                Select text = unicast.Address.ToString()
                Dim item As New ManagementObject
                item.values("Index") = index
                item.values("Description") = adapter.Description
                ' WMI gives no address list for an adapter without IP.
                item.values("ipaddress") = If(addresses.Any(), addresses.ToArray(), Nothing)
                found.Add(item)
            Next
            Return found.ToArray()
        End Function
    End Class

    Public Class ManagementObject
        Friend ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return values(propertyName)
            End Get
        End Property
    End Class

End Namespace
