Imports System.Xml
Imports Xunit
Imports DDNS

''' <summary>001_DDNS: its Functions on c:\\mintdata\\mintdns.xml (a file of that name in the working directory).</summary>
Public Class DDNSTests

    ''' <summary>
    ''' Visual Basic does not escape backslashes, so the doubled ones are part of the name itself.
    ''' Every test here reads and writes this one path, and each writes it afresh before using it.
    ''' </summary>
    Private Const SettingsFile As String = "c:\\mintdata\\mintdns.xml"

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. CreateDirectory
    ''' does nothing when the folder already exists.
    ''' </summary>
    Public Sub New()
        ' Where MONO_IOMAP=all (for 002_edithost) maps the file to.
        IO.Directory.CreateDirectory("c:/mintdata")
    End Sub

    ''' <summary>The shipped settings, pointed at the loopback server, with the given elements added.</summary>
    Private Shared Sub WriteSettings(ByVal server As Loopback, ByVal ParamArray elements() As String)
        Dim doc As New XmlDocument
        ' The shipped settings file beside the test assembly is the template. It is only read,
        ' never overwritten.
        doc.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mintdns.xml"))
        ' Only the first child of settings is changed: it receives the server address. The other
        ' tests reach the remaining settings by their position in the same way.
        doc.SelectSingleNode("main/settings").ChildNodes(0).InnerText = server.Url
        ' Appending to InnerXml reparses the whole root content, so each fragment must be
        ' well-formed. The new elements follow the shipped ones.
        doc.DocumentElement.InnerXml &= String.Concat(elements)
        doc.Save(SettingsFile)
    End Sub

    ''' <summary>
    ''' Values are inserted as raw text, so they must hold no XML markup characters. modified starts
    ''' as True and status as empty.
    ''' </summary>
    Private Shared Function Detection(ByVal name As String, ByVal method As String, Optional ByVal url As String = "", Optional ByVal keyword As String = "", Optional ByVal ip As String = "", Optional ByVal index As String = "") As String
        Return "<detection><name>" & name & "</name><url>" & url & "</url><keyword>" & keyword & "</keyword><ip>" & ip &
            "</ip><user/><password/><method>" & method & "</method><status/><reserved/><modified>True</modified><index>" & index & "</index></detection>"
    End Function

    ''' <summary>
    ''' Domains are built enabled; method names the detection whose address the domain follows.
    ''' </summary>
    Private Shared Function Domain(ByVal host As String, ByVal ip As String, ByVal method As String) As String
        Return "<domain><name>" & host & "</name><ip>" & ip & "</ip><disabled>False</disabled><method>" & method & "</method></domain>"
    End Function

    Private Shared Function Read(ByVal xpath As String) As String
        Dim doc As New XmlDocument
        doc.Load(SettingsFile)
        Dim node As XmlNode = doc.SelectSingleNode(xpath)
        ' Returns Nothing for a missing node and "" for an empty one, so tests can tell a removed
        ' element from a blank value.
        Return If(node Is Nothing, Nothing, node.InnerText)
    End Function

    <Fact>
    Public Sub ValidIP_TakesFourPartsWithinTheirRanges()
        Assert.True(Functions.ValidIP("192.168.1.1"))
        ' 224 and 0 are refused as first parts although both lie within 0 to 255, so the first
        ' part has a narrower range than the last.
        Assert.False(Functions.ValidIP("224.1.1.1"))
        Assert.False(Functions.ValidIP("0.1.1.1"))
        Assert.False(Functions.ValidIP("10.1.1.256"))
        Assert.False(Functions.ValidIP("10.1.1"))
        Assert.False(Functions.ValidIP("10.1.1.1.1"))
        ' Wrong part counts and a non-numeric part are refused as well as out-of-range values.
        Assert.False(Functions.ValidIP("10.a.1.1"))
    End Sub

    <Fact>
    Public Sub FindIPInString_FindsTheFirstAddressAfterTheKeyword()
        Assert.Equal("192.168.1.1", Functions.FindIPInString("<p>LAN IP Address: 192.168.1.1</p><p>WAN IP Address: 198.51.100.7</p>"))
        ' With a keyword, the search starts after it, so the WAN address is found instead of the
        ' earlier LAN one.
        Assert.Equal("198.51.100.7", Functions.FindIPInString("<p>LAN IP Address: 192.168.1.1</p><p>WAN IP Address: 198.51.100.7</p>", "WAN"))
        Assert.Equal("Keyword not found", Functions.FindIPInString("<p>LAN IP Address: 192.168.1.1</p>", "WAN"))
        ' Two different replies mark the two failures: a missing keyword versus a page with no
        ' address.
        Assert.Equal("0.0.0.0", Functions.FindIPInString("<p>No address here</p>"))
    End Sub

    <Fact>
    Public Sub CheckDaily_IsDueOnceTheIntervalHasPassed()
        ' Hours and Minutes are shared fields that set the interval, so each case sets them before
        ' calling.
        Functions.Hours = 0
        Functions.Minutes = 1
        ' Interval 0:01, last run two minutes ago: due. ShortTime drops seconds, so the gap is
        ' close to two minutes.
        Assert.True(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Minute, -2, TimeOfDay), DateFormat.ShortTime)))
        Functions.Hours = 1
        Assert.False(Functions.CheckDaily(FormatDateTime(TimeOfDay, DateFormat.ShortTime)))
        ' Ten minutes ahead on the clock is 23:50 ago, past midnight: due after 1:01, not after 23:55.
        Assert.True(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Minute, 10, TimeOfDay), DateFormat.ShortTime)))
        ' Interval 23:55 against 23:50 elapsed (the same wrapped time as above) is not yet due.
        Functions.Hours = 23
        Functions.Minutes = 55
        Assert.False(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Minute, 10, TimeOfDay), DateFormat.ShortTime)))
        Functions.Hours = 0
        Functions.Minutes = 0
        ' A zero interval is asserted not due, even two hours after the last run.
        Assert.False(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Hour, -2, TimeOfDay), DateFormat.ShortTime)))
    End Sub

    ''' <summary>
    ''' Passes as long as no exception escapes.
    ''' </summary>
    <Fact>
    Public Sub CreateError_TakesANegativeErrorNumber()
        ' A COM error's Err.Number is its HRESULT.
        Functions.CreateError("test", -2147467259)
    End Sub

    <Fact>
    Public Sub Connect_OverHttpsTakesOnlyAValidCertificate()
        ' The licence-server stand-in that tests/run starts, with a certificate trusted for its name alone.
        Assert.Equal("FAIL", Functions.Connect("https://www.registration-server.example/"))
        ' The same server reached by address does not match the certificate's name. The handshake
        ' fails, and Connect answers "Failed" rather than passing on the server's FAIL.
        Assert.Equal("Failed", Functions.Connect("https://127.0.0.1/"))
    End Sub

    <Fact>
    Public Sub UpdateWorker_LogsAnUnreadableSettingsFileAndEnds()
        ' An empty file is not XML. The worker must log this and return; the test fails only if an
        ' exception escapes.
        IO.File.WriteAllText(SettingsFile, "")
        ' Call is needed to invoke a method on a New expression as a statement.
        Call New UpThread().IP_Update()
    End Sub

    <Fact>
    Public Sub MaintainIPDetect_WritesTheAddressThatEachMethodFinds()
        Using server As New Loopback
            ' The router method reads router.html from the server and takes the address after WAN.
            ' The adapter method's index is matched against the loopback interface's IPv4 index.
            WriteSettings(server, Detection("Router WAN", "Router", server.Url & "/router.html", "WAN"),
                          Detection("Loopback", "Adapter", index:=Loopback.LoopbackIndex().ToString()))
            Functions.Maintain_IP_Detect()
            Assert.Equal("127.0.0.1", Read("main/detection[name='Default Detection Method']/ip"))
            Assert.Equal("198.51.100.7", Read("main/detection[name='Router WAN']/ip"))
            Assert.Equal("127.0.0.1", Read("main/detection[name='Loopback']/ip"))
        End Using
    End Sub

    <Fact>
    Public Sub MaintainIPDetect_MarksAFailingMethodInoperable()
        Using server As New Loopback
            ' The default method's check page is on a server that is gone; its reply is not an address.
            Dim gone As New Loopback
            gone.Dispose()
            ' The settings point at the disposed server, while the pages stay on the live one. The
            ' three methods fail in three ways: a missing page, a keyword (DSL) absent from the
            ' page, and an index no adapter has.
            WriteSettings(gone, Detection("No page", "Router", server.Url & "/missing.html", "WAN", "10.0.0.1"),
                          Detection("No keyword", "Router", server.Url & "/router.html", "DSL", "10.0.0.1"),
                          Detection("No adapter", "Adapter", ip:="10.0.0.1", index:="99999"))
            Functions.Maintain_IP_Detect()
            For Each name As String In New String() {"No page", "No keyword", "No adapter"}
                Assert.Equal("Inoperable", Read("main/detection[name='" & name & "']/status"))
                ' A failing method keeps its previous address instead of being cleared.
                Assert.Equal("10.0.0.1", Read("main/detection[name='" & name & "']/ip"))
            Next
            ' The default method's ip element exists but stays empty, so Read returns "" rather
            ' than Nothing.
            Assert.Equal("", Read("main/detection[name='Default Detection Method']/ip"))
        End Using
    End Sub

    <Fact>
    Public Sub SendUpdates_SendsChangedAddressesAndRecordsThemOnOk()
        Using server As New Loopback
            WriteSettings(server, Detection("Router WAN", "Router", ip:="198.51.100.7"),
                          Domain("home.demo.test", "192.0.2.10", "Default Detection Method"),
                          Domain("office.demo.test", "192.0.2.20", "Router WAN"))
            Dim doc As New XmlDocument
            doc.Load(SettingsFile)
            ' Gives the default method an address directly, with no detection run, so both domains
            ' have a changed address to send.
            doc.SelectSingleNode("main/detection[name='Default Detection Method']/ip").InnerText = "127.0.0.1"
            doc.Save(SettingsFile)
            Functions.Send_Updates()
            Assert.Equal("127.0.0.1", server.ServerIP("home.demo.test"))
            Assert.Equal("198.51.100.7", server.ServerIP("office.demo.test"))
            Assert.Equal("127.0.0.1", Read("main/domain[name='home.demo.test']/ip"))
            Assert.Equal("198.51.100.7", Read("main/domain[name='office.demo.test']/ip"))
            ' Once every domain using the method has been accepted, the method's modified flag is
            ' cleared.
            Assert.Equal("False", Read("main/detection[name='Router WAN']/modified"))
        End Using
    End Sub

    <Fact>
    Public Sub SendUpdates_KeepsTheOldAddressUnlessTheServerSaysOk()
        Using server As New Loopback
            WriteSettings(server, Detection("Router WAN", "Router", ip:="198.51.100.7"),
                          Domain("stranger.demo.test", "192.0.2.30", "Router WAN"),
                          Domain("home.demo.test", "192.0.2.10", "Exclude From Update"))
            Functions.Send_Updates()
            ' The server's user has no such host and does not answer ok, so the stored address
            ' stays.
            Assert.Equal("192.0.2.30", Read("main/domain[name='stranger.demo.test']/ip"))
            ' The server still holds its own address for home.demo.test, so nothing was sent for
            ' an excluded domain.
            Assert.Equal("192.0.2.10", server.ServerIP("home.demo.test"))
            ' The flag stays True because the only domain using the method was not accepted.
            Assert.Equal("True", Read("main/detection[name='Router WAN']/modified"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadDoms_AddsUpdatesAndRemovesDomains()
        Using server As New Loopback
            WriteSettings(server, Domain("HOME.demo.test", "10.0.0.1", "Router WAN"), Domain("gone.demo.test", "10.0.0.2", "Default Detection Method"))
            Functions.ReadDoms()
            ' The local name matches the server's host regardless of case. It keeps its own
            ' spelling and method and takes the server's address.
            Assert.Equal("192.0.2.10", Read("main/domain[name='HOME.demo.test']/ip"))
            Assert.Equal("Router WAN", Read("main/domain[name='HOME.demo.test']/method"))
            Assert.Equal("192.0.2.20", Read("main/domain[name='office.demo.test']/ip"))
            ' A domain known only to the server is added with the server's disabled flag and the
            ' default method.
            Assert.Equal("True", Read("main/domain[name='office.demo.test']/disabled"))
            Assert.Equal("Default Detection Method", Read("main/domain[name='office.demo.test']/method"))
            ' A local domain the server does not list is removed.
            Assert.Null(Read("main/domain[name='gone.demo.test']"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadDoms_ReturnsFalseWithoutAUserTheServerKnows()
        Using server As New Loopback
            WriteSettings(server, Domain("gone.demo.test", "10.0.0.2", "Default Detection Method"))
            Dim doc As New XmlDocument
            doc.Load(SettingsFile)
            doc.SelectSingleNode("main/settings").ChildNodes(4).InnerText = "wrong"
            doc.Save(SettingsFile)
            Assert.False(Functions.ReadDoms())
            ' doc still holds "wrong" in the fifth setting, so the second call has both settings
            ' changed.
            doc.SelectSingleNode("main/settings").ChildNodes(3).InnerText = ""
            doc.Save(SettingsFile)
            Assert.False(Functions.ReadDoms())
            ' A failing lookup leaves the local domains untouched.
            Assert.Equal("10.0.0.2", Read("main/domain[name='gone.demo.test']/ip"))
        End Using
    End Sub

End Class
