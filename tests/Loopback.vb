Imports System.IO
Imports System.Net

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The DDNS server stand-in on a loopback port, with user demo/demo, two domains and a router page.</summary>
Public Class Loopback
    Implements IDisposable

    Private Shared lastPort As Integer = 18080
    ''' <summary>Each server has a port of its own, so that no kept-alive connection reaches a closed one.</summary>
    Public ReadOnly Port As Integer = Threading.Interlocked.Increment(lastPort)
    Public ReadOnly Url As String = "http://127.0.0.1:" & Port
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly listener As HttpListener

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "update"))
        File.WriteAllText(Path.Combine(Folder, "users.xml"),
            "<users><user name='demo' password='demo'>" &
            "<domain host='home.demo.test' ip='192.0.2.10' disabled='False'/>" &
            "<domain host='office.demo.test' ip='192.0.2.20' disabled='True'/></user></users>")
        File.WriteAllText(Path.Combine(Folder, "router.html"), "<p>LAN IP Address: 192.168.1.1</p><p>WAN IP Address: 198.51.100.7</p>")
        listener = DdnsServer.Server.Start(Port, Path.Combine(Folder, "users.xml"), Folder)
    End Sub

    ''' <summary>The address that the server now holds for a host.</summary>
    Public Function ServerIP(ByVal host As String) As String
        Dim data As New Xml.XmlDocument
        data.Load(Path.Combine(Folder, "users.xml"))
        Return data.SelectSingleNode("users/user/domain[@host='" & host & "']/@ip").Value
    End Function

    Public Shared Function LoopbackIndex() As Integer
        Return NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().First(
            Function(n) n.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Loopback).GetIPProperties().GetIPv4Properties().Index
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
