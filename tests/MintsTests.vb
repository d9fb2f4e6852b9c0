Imports Mono.Data.Sqlite
Imports Xunit
Imports Mints

''' <summary>004_Mints: its Functions on a progdb.mdb made from the shipped schema where the code looks for it.</summary>
Public Class MintsTests

    ''' <summary>
    ''' MakeDatabase rebuilds this file beside the test assembly for each test that needs one.
    ''' </summary>
    Friend Shared ReadOnly Database As String = AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb"

    ''' <summary>A new progdb.mdb whose Settings point at the server, with the given statements run on it.</summary>
    Friend Shared Sub MakeDatabase(ByVal server As Loopback, ByVal ParamArray statements() As String)
        ' Deletes the database and every file whose name begins with it, such as the -wal and -shm
        ' files that WAL mode leaves, so no old rows or stale journal reach the new database.
        For Each file As String In IO.Directory.GetFiles(IO.Path.GetDirectoryName(Database), IO.Path.GetFileName(Database) & "*")
            IO.File.Delete(file)
        Next
        ' Builds the tables from the progdb.sql script beside the tests before Settings gets its
        ' row.
        Run(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "progdb.sql")))
        ' The Settings row points the program at this test's Loopback server with the demo/demo
        ' user held in users.xml; the extra statements may then change it.
        Run("INSERT INTO Settings VALUES ('" & server.Url & "', 'demo', 'demo', 0, 1)")
        For Each statement As String In statements
            Run(statement)
        Next
    End Sub

    Private Shared Function Run(ByVal sql As String) As Object
        ' Each call opens and closes its own connection, so the program under test can use the
        ' file between calls; ExecuteScalar returns the first column of the first row.
        Using connection As New SqliteConnection("Data Source=" & Database & ";Journal Mode=WAL"), command As New SqliteCommand(sql, connection)
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub ValidIP_TakesFourPartsWithinTheirRanges()
        Assert.True(Functions.ValidIP("192.168.1.1"))
        ' The address must have exactly four numeric parts; a first part of 224 or 0 is refused,
        ' as is any part over 255.
        Assert.False(Functions.ValidIP("224.1.1.1"))
        Assert.False(Functions.ValidIP("0.1.1.1"))
        Assert.False(Functions.ValidIP("10.1.1.256"))
        Assert.False(Functions.ValidIP("10.1.1"))
        Assert.False(Functions.ValidIP("10.1.1.1.1"))
        Assert.False(Functions.ValidIP("10.a.1.1"))
    End Sub

    <Fact>
    Public Sub FindIPInString_FindsTheFirstAddressAfterTheKeyword()
        Assert.Equal("192.168.1.1", Functions.FindIPInString("<p>LAN IP Address: 192.168.1.1</p><p>WAN IP Address: 198.51.100.7</p>"))
        Assert.Equal("198.51.100.7", Functions.FindIPInString("<p>LAN IP Address: 192.168.1.1</p><p>WAN IP Address: 198.51.100.7</p>", "WAN"))
        Assert.Equal("Keyword not found", Functions.FindIPInString("<p>LAN IP Address: 192.168.1.1</p>", "WAN"))
        Assert.Equal("0.0.0.0", Functions.FindIPInString("<p>No address here</p>"))
    End Sub

    <Fact>
    Public Sub CheckDaily_IsDueOnceTheIntervalHasPassed()
        ' Hours and Minutes set the interval that CheckDaily measures from the given short time to
        ' now: two minutes ago against 0:01 is due.
        Functions.Hours = 0
        Functions.Minutes = 1
        Assert.True(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Minute, -2, TimeOfDay), DateFormat.ShortTime)))
        Functions.Hours = 1
        ' With 1:01, the current time itself is not due.
        Assert.False(Functions.CheckDaily(FormatDateTime(TimeOfDay, DateFormat.ShortTime)))
        ' Ten minutes ahead on the clock is 23:50 ago, past midnight: due after 1:01, not after 23:55.
        Assert.True(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Minute, 10, TimeOfDay), DateFormat.ShortTime)))
        Functions.Hours = 23
        Functions.Minutes = 55
        ' Against 23:55, the same 23:50 gap is not yet due.
        Assert.False(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Minute, 10, TimeOfDay), DateFormat.ShortTime)))
        Functions.Hours = 0
        Functions.Minutes = 0
        ' A 0:00 interval reports not due here, even two hours later.
        Assert.False(Functions.CheckDaily(FormatDateTime(DateAdd(DateInterval.Hour, -2, TimeOfDay), DateFormat.ShortTime)))
    End Sub

    ''' <summary>
    ''' Passes when CreateError returns without throwing.
    ''' </summary>
    <Fact>
    Public Sub CreateError_TakesANegativeErrorNumber()
        ' A COM error's Err.Number is its HRESULT.
        Functions.CreateError("test", -2147467259)
    End Sub

    <Fact>
    Public Sub ReadDoms_AddsUpdatesAndRemovesDomains()
        Using server As New Loopback
            MakeDatabase(server, "INSERT INTO Domains VALUES ('home.demo.test', 'True', '10.0.0.1', 'Router WAN')",
                         "INSERT INTO Domains VALUES ('gone.demo.test', 'False', '10.0.0.2', 'Default Detection Method')")
            ' ReadDoms takes the demo user's domains from the server: home keeps its Method but
            ' gets the server's IP and Disabled flag, office is added with the default method, and
            ' gone, which the server lacks, is deleted.
            Functions.ReadDoms()
            ' SQLite's || joins the three columns so that one ExecuteScalar checks them together.
            Assert.Equal("192.0.2.10|False|Router WAN", Run("SELECT IP || '|' || Disabled || '|' || Method FROM Domains WHERE URL = 'home.demo.test'"))
            Assert.Equal("192.0.2.20|True|Default Detection Method", Run("SELECT IP || '|' || Disabled || '|' || Method FROM Domains WHERE URL = 'office.demo.test'"))
            ' 2L because SQLite returns COUNT as a 64-bit integer.
            Assert.Equal(2L, Run("SELECT COUNT(*) FROM Domains"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadDoms_ChangesNothingWithoutAUserTheServerKnows()
        Using server As New Loopback
            ' A wrong password and then an empty user both make ReadDoms return False, and the
            ' gone row survives both, so a failed login removes nothing.
            MakeDatabase(server, "UPDATE Settings SET Pass = 'wrong'", "INSERT INTO Domains VALUES ('gone.demo.test', 'False', '10.0.0.2', 'Default Detection Method')")
            Assert.False(Functions.ReadDoms())
            Run("UPDATE Settings SET UserID = ''")
            Assert.False(Functions.ReadDoms())
            Assert.Equal(1L, Run("SELECT COUNT(*) FROM Domains"))
        End Using
    End Sub

    <Fact>
    Public Sub MaintainIPDetect_WritesTheAddressOrMarksTheMethodInoperable()
        Using server As New Loopback
            ' Two methods that work, plus three that must fail: a page the server lacks, a page
            ' without the keyword, and an adapter index that no interface has.
            MakeDatabase(server,
                "INSERT INTO IP_Detection (Ident, Method, URL, Keyword) VALUES ('Router WAN', 'Router', '" & server.Url & "/router.html', 'WAN')",
                "INSERT INTO IP_Detection (Ident, Method, A_Index) VALUES ('Loopback', 'Adapter', " & Loopback.LoopbackIndex() & ")",
                "INSERT INTO IP_Detection (Ident, Method, URL, Keyword) VALUES ('No page', 'Router', '" & server.Url & "/missing.html', 'WAN')",
                "INSERT INTO IP_Detection (Ident, Method, URL, Keyword) VALUES ('No keyword', 'Router', '" & server.Url & "/router.html', 'DSL')",
                "INSERT INTO IP_Detection (Ident, Method, A_Index) VALUES ('No adapter', 'Adapter', 99999)")
            Functions.Maintain_IP_Detect()
            Assert.Equal("198.51.100.7", Run("SELECT IP FROM IP_Detection WHERE Ident = 'Router WAN'"))
            ' The loopback adapter, found by its IPv4 index, yields 127.0.0.1.
            Assert.Equal("127.0.0.1", Run("SELECT IP FROM IP_Detection WHERE Ident = 'Loopback'"))
            ' Each failing method is marked Inoperable and keeps no IP, three in all.
            Assert.Equal(3L, Run("SELECT COUNT(*) FROM IP_Detection WHERE Status = 'Inoperable' AND IP IS NULL"))
        End Using
    End Sub

    <Fact>
    Public Sub SendUpdates_SendsEachDomainWhoseDetectedAddressDiffers()
        Using server As New Loopback
            MakeDatabase(server,
                "INSERT INTO IP_Detection (Ident, Method, IP) VALUES ('Router WAN', 'Router', '198.51.100.7')",
                "INSERT INTO IP_Detection (Ident, Method, IP) VALUES ('Default Detection Method', 'Default', '203.0.113.9')",
                "INSERT INTO Domains VALUES ('home.demo.test', 'False', '192.0.2.10', 'Default Detection Method')",
                "INSERT INTO Domains VALUES ('office.demo.test', 'False', '192.0.2.20', 'Router WAN')")
            ' Each domain's stored address differs from its method's detected one, so both are
            ' sent.
            Functions.Send_Updates()
            ' Without myip the server takes the caller's address.
            Assert.Equal("127.0.0.1", server.ServerIP("home.demo.test"))
            ' office is sent with Router WAN's detected address.
            Assert.Equal("198.51.100.7", server.ServerIP("office.demo.test"))
        End Using
    End Sub

    <Fact>
    Public Sub SendUpdates_SkipsUnchangedAndExcludedDomains()
        Using server As New Loopback
            ' home already matches Router WAN's address and office uses the 'Exclude From Update'
            ' method, so neither is sent and the server keeps both addresses from users.xml.
            MakeDatabase(server,
                "INSERT INTO IP_Detection (Ident, Method, IP) VALUES ('Router WAN', 'Router', '192.0.2.10')",
                "INSERT INTO IP_Detection (Ident, Method, IP) VALUES ('Exclude From Update', 'Router', '198.51.100.7')",
                "INSERT INTO Domains VALUES ('home.demo.test', 'False', '192.0.2.10', 'Router WAN')",
                "INSERT INTO Domains VALUES ('office.demo.test', 'False', '192.0.2.20', 'Exclude From Update')")
            Functions.Send_Updates()
            Assert.Equal("192.0.2.10", server.ServerIP("home.demo.test"))
            Assert.Equal("192.0.2.20", server.ServerIP("office.demo.test"))
        End Using
    End Sub

End Class
