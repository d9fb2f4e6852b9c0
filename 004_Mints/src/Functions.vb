' Collects the helpers of a client that keeps per-domain IP records on a server in step with this
' machine's detected IPv4 address, storing its state in the local progdb.mdb Jet database.
' ReadDoms pulls the domain list from the configured server into the Domains table.
' Maintain_IP_Detect refreshes the IP column of each IP_Detection rule, either from a local
' network adapter through WMI or by scraping a router status page. Send_Updates joins the two
' tables and requests an update for each domain whose stored IP differs from its rule's IP.
' Connect is the single HTTP path, and callers test its sentinel strings; nearly every method
' catches its own errors and logs them through CreateError, so callers see a default return value
' rather than an exception.
Imports System.Net
Imports System.Data.OleDb
Imports System.IO
Imports System.Xml
Imports System.Collections
Imports Microsoft.Win32
Imports System.Management

Module Functions
    
    ''' <summary>
    ''' Interval for CheckDaily, split into hours and minutes; the pair 0 and 0 makes CheckDaily
    ''' return False. Being module fields, they hold one process-wide value.
    ''' </summary>
    Public Hours As Short
    Public Minutes As Short
    
    'Name: ValidIP
    'Description: Validates the four sets of the IP address
    Public Function ValidIP(ByVal IP As String) As Boolean
        '*********************************************************************************************
        '*** Function: ValidIP                                                                      ***
        '*** Description: Validates the four sets of the IP address                                 ***
        '*** Arguments:                                                                             ***
        '***        IP = String containing the IP Address                                           ***
        '*********************************************************************************************
        Try
            ValidIP = False
            If IP Like "*.*.*.*" Then
                Dim strIP() As String
                strIP = Split(IP, ".")
                ' Like only proves there are at least three dots; this check rejects strings with
                ' more than four parts.
                If UBound(strIP) = 3 Then
                    For i As Integer = 0 To UBound(strIP)
                        If Trim(strIP(i)) = vbNullString Or Not IsNumeric(strIP(i)) Then Exit Function
                        Select Case i
                            Case 0 'sets are not > 223 and not 0 (0 < strIP(0) <= 223)
                                If CDbl(strIP(i)) > 223 Or CDbl(strIP(i)) <= 0 Then Exit Function
                            Case 1 To 3 'sets are not > 255 and not < 0 (0 <= strIP(1 - 3) <= 255)
                                If CDbl(strIP(i)) > 255 Or CDbl(strIP(i)) < 0 Then Exit Function
                        End Select
                    Next
                    ValidIP = True
                End If
            End If
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function


    ''' <summary>
    ''' Scans the page from the first occurrence of Keyword and returns the first dotted quad that
    ''' ValidIP accepts, or 0.0.0.0. It returns the literal "Keyword not found" when the keyword is
    ''' absent, which UPDetect tests for. An empty Keyword still works because InStr with an empty
    ''' search string returns 1, so the scan starts at the top of the page. A blank page skips the
    ''' scan entirely and yields 0.0.0.0.
    ''' </summary>
    Public Function FindIPInString(ByRef statspage As String, Optional ByRef Keyword As String = "") As String
        '*********************************************************************************************
        '*** Function: FindIPInString                                                               ***
        '*** Description: Takes webpage and finds IP within the text by searching for *.*.*.*      ***
        '*** Arguments:                                                                             ***
        '***        statspage = webpage containing status information                               ***
        '***        keyword = keyword to search for with the IP address                             ***
        '*********************************************************************************************
        Dim srvip, strIP() As String, start As Object
        start = 0
        Try
            If Trim(statspage) <> vbNullString Then
                If Trim(Keyword) IsNot Nothing Then
                    start = InStr(statspage, Keyword)
                End If
                If start = 0 Then 'If keyword is not on the page
                    Return "Keyword not found"
                End If
                Do Until start > Len(statspage)
                    ' Fifteen characters is the length of the longest dotted quad,
                    ' 255.255.255.255. A window may hold more than four parts; only the first four
                    ' are used.
                    If Mid(statspage, start, 15) Like "*.*.*.*" And IsNumeric(Mid(statspage, start, 1)) Then
                        strIP = Split(Mid(statspage, start, 15), ".")

                        Dim iEnd As Short = 1
                        ' Counts the leading digits of the last part so trailing markup such as
                        ' "</td" is dropped; iEnd ends one past the last digit.
                        Do Until IsNumeric(Mid(strIP(3), iEnd, 1)) = False Or iEnd > Len(strIP(3))
                            iEnd = iEnd + 1
                        Loop
                        strIP(3) = Mid(strIP(3), 1, iEnd - 1)
                        For i As Short = 0 To 3
                            ' Rebuilds the address with dots between parts, stopping after the
                            ' first part that is not numeric, so a broken candidate fails ValidIP,
                            ' is cleared, and the scan moves on by one character.
                            srvip = IIf(Trim(srvip) = vbNullString, vbNullString, srvip & ".") & strIP(i)
                            If IsNumeric(strIP(i)) = False Then Exit For
                        Next
                        If ValidIP(srvip) Or srvip = "0.0.0.0" Then Exit Do
                        srvip = vbNullString
                    End If
                    start = start + 1
                Loop
            End If
            If Not Trim(srvip) Like "*.*.*.*" Then srvip = "0.0.0.0"
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
        Return srvip
    End Function

    '*********************************************************************************************
    '*** Function: CheckDaily                                                                   ***
    '*** Description: Checks if time to Send_Updates                        ***
    '*** Arguments: None                                                                        ***
    '*********************************************************************************************
    Private Function Lefty(ByVal str As String, ByVal index As Integer) As String
        ' Returns the first index characters; Substring throws when the string is shorter, and
        ' CheckDaily's Catch then logs the error.
        Return str.Substring(0, index)
    End Function

    Private Function Righty(ByVal str As String, ByVal index As Integer) As String
        ' Returns the last index characters, with the same length requirement as Lefty.
        Return str.Substring(str.Length - index)
    End Function
    
    ''' <summary>
    ''' Reports whether at least Hours:Minutes has passed since tempTimeNow, comparing minutes since
    ''' midnight. Both times are read as two hour digits at the start and two minute digits at the
    ''' end, so they must be in a form such as 09:05. The parameter is not changed despite ByRef. On
    ''' an exception the error is logged and False is returned.
    ''' </summary>
    Public Function CheckDaily(ByRef tempTimeNow As String) As Boolean
        Try
            Dim satisfied As Boolean = False
            If Hours = 0 And Minutes = 0 Then Return False
            Dim iTime As Integer
            Dim ntime, ptime As Integer
            ntime = (CInt(Lefty(FormatDateTime(TimeOfDay, DateFormat.ShortTime), 2)) * 60) + CInt(Righty(FormatDateTime(TimeOfDay, DateFormat.ShortTime), 2))
            ptime = (CInt(Lefty(tempTimeNow, 2)) * 60) + CInt(Righty(tempTimeNow, 2))
            iTime = (Hours * 60) + Minutes
            ' Same-day case. With a 90-minute interval and a previous time of 10:00 (600), 11:29
            ' (689) is too early and 11:30 (690) satisfies it. A previous time near midnight can
            ' push ptime + iTime past 1440, which this branch never reaches; the next branch
            ' covers that.
            If ntime >= (ptime + iTime) Then
                satisfied = True
            ElseIf ntime < ptime And (ntime - iTime + 1440) >= ptime Then
                satisfied = True
            End If
            Return satisfied
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function


    'Type: Informational
    'Description: Creates Eventviewer entries
    Public Function CreateInformational(ByVal msg As String, ByVal evID As Integer)
        '*********************************************************************************************
        '*** Function: CreateInformational                                                          ***
        '*** Description: Creates Information level eventviewer entries                             ***
        '*** Arguments:                                                                             ***
        '***        msg = The message to be written to the eventlog                                 ***
        '***        evID = The eventlog ID (Must be > 1000 for info and warning level events        ***
        '*********************************************************************************************
        Dim e1 As New System.Diagnostics.EventLog
        ' Each call builds, uses and disposes its own EventLog, so these log helpers share no
        ' state. The return value, declared without a type, is an empty string and carries no
        ' information.
        e1.Source = "DDNS Enterprise Client"
        e1.WriteEntry(msg, System.Diagnostics.EventLogEntryType.Information, evID)
        e1.Dispose()
        Return vbNullString
    End Function

    ''' <summary>
    ''' Same as CreateInformational except that the entry type is Warning.
    ''' </summary>
    Public Function CreateWarning(ByVal msg As String, ByVal evID As Integer)
        '*********************************************************************************************
        '*** Function: CreateWarning                                                                ***
        '*** Description: Creates Warning level eventviewer entries                                 ***
        '*** Arguments:                                                                             ***
        '***        msg = The message to be written to the eventlog                                 ***
        '***        evID = The eventlog ID (Must be > 1000 for info and warning level events        ***
        '*********************************************************************************************
        Dim e1 As New System.Diagnostics.EventLog
        e1.Source = "DDNS Enterprise Client"
        e1.WriteEntry(msg, System.Diagnostics.EventLogEntryType.Warning, evID)
        e1.Dispose()
        Return vbNullString
    End Function

    ''' <summary>
    ''' Called from the Catch blocks of this module with Err.Description, Err.Source and Err.Number,
    ''' so its entries record the failure that reached each handler.
    ''' </summary>
    Public Function CreateError(ByVal msg As String, ByVal evID As Integer)
        '*********************************************************************************************
        '*** Function: CreateError                                                                  ***
        '*** Description: Creates error level eventviewer entries                                   ***
        '*** Arguments:                                                                             ***
        '***        msg = The message to be written to the eventlog                                 ***
        '***        evID = The eventlog ID (Can be created by user)                                 ***
        '*********************************************************************************************
        Dim e1 As New System.Diagnostics.EventLog
        e1.Source = "DDNS Enterprise Client"
        ' Callers pass Err.Number as the event ID, and WriteEntry throws for an ID outside 0 to
        ' 65535. A COM error's number is its negative HRESULT, so only its low word is passed.
        e1.WriteEntry(msg, System.Diagnostics.EventLogEntryType.Error, evID And &HFFFF)
        e1.Dispose()
        Return vbNullString
    End Function


    'Name: App_Path
    'Description: Finds the application path
    Public Function App_Path() As String
        ' BaseDirectory is the folder the application loaded from, the same folder in which the
        ' database methods below expect progdb.mdb.
        App_Path = AppDomain.CurrentDomain.BaseDirectory
    End Function


    ''' <summary>
    ''' Performs one HTTP GET and returns the whole response body as text. Two sentinel strings
    ''' share the return channel with page content: "Offline" when the machine reports no network,
    ''' and "Failed" when any exception occurs, which includes HTTP error statuses because
    ''' GetResponse throws for them. The user name and password are handed to the request as
    ''' credentials; empty strings are used when none are given.
    ''' </summary>
    Public Function Connect(ByRef URL As String, Optional ByVal UserID As String = "", Optional ByVal Password As String = "") As String
        '*********************************************************************************************
        '*** Function: Connect                                                            ***
        '*** Description: Connects using http                             ***
        '*** Arguments:                                                                             ***
        '***        URL - URL to navigate to                    ***
        '*********************************************************************************************
        Dim NetCredentials As System.Net.NetworkCredential = New System.Net.NetworkCredential(UserID, Password)
        If My.Computer.Network.IsAvailable = False Then
            Return "Offline"
        End If
        Try
            Dim Request As System.Net.HttpWebRequest = _
                CType(WebRequest.Create(URL), Net.HttpWebRequest)
            Request.UserAgent = "DDNS-Enterprise-Client-v2.0"
            Request.Method = "GET"
            Request.Credentials = NetCredentials

            Dim Response As System.Net.HttpWebResponse = _
                CType(Request.GetResponse, Net.HttpWebResponse)

            Dim s As IO.Stream = Response.GetResponseStream
            Dim sr As New System.IO.StreamReader(s)

            ' ReadToEnd buffers the full body in memory before the stream is closed.
            Connect = sr.ReadToEnd
            s.Close()
            Request = Nothing
            Response = Nothing
            s = Nothing
            sr = Nothing
        Catch
            Connect = "Failed"
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Synchronises the Domains table with the server's list: it inserts new domains, refreshes IP
    ''' and Disabled for existing ones, then deletes rows the server no longer lists. Returns True
    ''' only when all stages finish; a missing settings row, empty credentials, the replies
    ''' "Offline", "nouser" or "nodom", or any exception give False. A "Failed" reply is not tested
    ''' by name, but it cannot be parsed as XML, so LoadXml throws and the Catch returns False.
    ''' </summary>
    Public Function ReadDoms() As Boolean
        '*********************************************************************************************
        '*** Function: ReadDoms                                                           ***
        '*** Description: Obtains domain list from webserver and adds to database. Checks for domains based upon connected server ***
        '*** No arguments.                                                                          ***
        '*********************************************************************************************
        Dim dbConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
        Dim dbCommand As OleDbCommand
        Dim odr As OleDbDataReader
        Dim UserID As String = ""
        Dim Password As String = ""
        Dim serverLoc As String = ""
        Dim domName As String = ""
        Dim index As Integer
        Dim arrXML As New ArrayList
        Dim arrDB As New ArrayList

        Try

            'Get Connection Information
            dbCommand = New OleDbCommand("Select Server, UserID, Pass From Settings", dbConn)
            dbConn.Open()
            odr = dbCommand.ExecuteReader
            If odr.HasRows Then
                ' If Settings holds several rows the last one read wins; Send_Updates reads its
                ' settings the same way.
                While odr.Read
                    serverLoc = odr.Item("Server").ToString
                    UserID = odr.Item("UserID").ToString
                    Password = odr.Item("Pass").ToString
                End While
            Else
                ' Exit Function still runs the Finally block, so the connection is closed, and the
                ' result is the default False.
                Exit Function
            End If
            odr.Close()
            If UserID = "" Or Password = "" Then
                Return False
            End If

            'Get Domain List from Web Server and populate temp db
            Dim XMLResponse As String = Connect(serverLoc & "/client/domlook.asp", UserID, Password)
            If XMLResponse = "Offline" Then
                Return False
            End If
            If XMLResponse = "nouser" Or XMLResponse = "nodom" Then
                Return False
            End If
            Dim doc As New XmlDocument()
            doc.LoadXml(XMLResponse)
            ' Each domain element is read by child position, not by name: first the domain name,
            ' then the IPs, then the disabled flag. An element with fewer than three children
            ' makes Item return Nothing and the InnerText access throw, which ends the whole sync
            ' in the Catch.
            Dim nodes As XmlNodeList = doc.SelectNodes("/records/domain")
            Dim node As XmlNode
            Dim dname, ips, disable As Object
            For Each node In nodes
                dname = node.ChildNodes.Item(0).InnerText
                ips = node.ChildNodes.Item(1).InnerText
                disable = node.ChildNodes.Item(2).InnerText
                ' Every server name is remembered for the deletion pass below, whether it is
                ' inserted or updated.
                arrXML.Add(dname)
                dbCommand = New OleDbCommand("SELECT  * FROM Domains WHERE URL = ?", dbConn)
                ' OleDb binds ? placeholders by position, not by name, so parameters must be added
                ' in the order the placeholders appear.
                dbCommand.Parameters.AddWithValue("?", dname)
                odr = dbCommand.ExecuteReader
                If Not odr.HasRows Then
                    odr.Close()
                    ' New domains start with the Default Detection Method; existing rows keep
                    ' their Method, because the UPDATE below touches only IP and Disabled.
                    dbCommand = New OleDbCommand("INSERT INTO Domains (URL, Disabled, IP, Method) VALUES (?, ?, ?, 'Default Detection Method')", dbConn)
                    dbCommand.Parameters.AddWithValue("?", dname)
                    dbCommand.Parameters.AddWithValue("?", disable)
                    dbCommand.Parameters.AddWithValue("?", ips)
                    ' ExecuteReader runs the non-query statement; the reader is closed at once,
                    ' before the next command is built.
                    odr = dbCommand.ExecuteReader
                    odr.Close()
                    Continue For
                End If
                odr.Close()
                ' Parameter order here is IP, Disabled, URL, matching the placeholders.
                dbCommand = New OleDbCommand("UPDATE Domains SET IP = ?, Disabled = ? Where (URL = ?)", dbConn)
                dbCommand.Parameters.AddWithValue("?", ips)
                dbCommand.Parameters.AddWithValue("?", disable)
                dbCommand.Parameters.AddWithValue("?", dname)
                odr = dbCommand.ExecuteReader
                odr.Close()
            Next

            'Compare Temp db to domain db list and remove what is no longer valid.
            dbCommand = New OleDbCommand("Select * From Domains", dbConn)
            ' The whole URL list is read and its reader closed before any delete runs.
            odr = dbCommand.ExecuteReader
            If odr.HasRows Then
                While odr.Read
                    arrDB.Add(odr.Item("URL").ToString)
                End While
            End If
            odr.Close()

            arrXML.Sort()
            arrDB.Sort()

            For Each domName In arrDB
                ' BinarySearch needs a sorted list and returns a negative index when the name is
                ' absent, which marks the row for deletion. Example: the server lists a.com and
                ' b.com and the table holds a.com, b.com and c.com, so only c.com is deleted.
                index = arrXML.BinarySearch(domName, New CaseInsensitiveComparer)
                If index < 0 Then
                    dbCommand = New OleDbCommand("Delete From Domains Where URL = ?", dbConn)
                    dbCommand.Parameters.AddWithValue("?", domName)
                    odr = dbCommand.ExecuteReader
                    odr.Close()
                End If
            Next
            ReadDoms = True

        Catch
            ReadDoms = False
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        Finally
            dbConn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Runs every detection rule in IP_Detection: rows whose Method is Adapter go to TAdapter with
    ''' Ident and A_Index, rows whose Method is Router go to UPDetect with Ident, URL, Keyword and
    ''' credentials, and any other Method is skipped. Each helper opens its own connection to the
    ''' same database while this reader is still open. The helpers log their own errors, so one
    ''' failing rule does not stop the loop.
    ''' </summary>
    Public Function Maintain_IP_Detect() As Boolean
        Dim dbConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
        Dim method As String = ""

        Try
            Dim dbCommand As New OleDbCommand("Select * from IP_Detection", dbConn)
            dbConn.Open()
            Dim odr As OleDbDataReader = dbCommand.ExecuteReader
            If odr.HasRows Then
                While odr.Read
                    method = odr.Item("Method").ToString
                    If method = "Adapter" Then
                        TAdapter(odr.Item("Ident").ToString, odr.Item("A_Index").ToString)
                    End If
                    If method = "Router" Then
                        UPDetect(odr.Item("Ident").ToString, odr.Item("URL").ToString, odr.Item("Keyword").ToString, odr.Item("UserID").ToString, odr.Item("Password").ToString)
                    End If
                End While
            Else
                Exit Function
            End If
            odr.Close()
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        Finally
            dbConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the IPv4 address of the local network adapter whose WMI Index is IndexA and writes it
    ''' to the IP column of the IP_Detection row whose Ident is Name, or sets that row's Status to
    ''' Inoperable when no valid address is found. A success writes only IP and leaves Status as it
    ''' was.
    ''' </summary>
    Private Function TAdapter(ByVal Name As String, ByVal IndexA As String) As Boolean
        Dim dbConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
        Try
            dbConn.Open()
            Dim dbCommand As OleDbCommand
            Dim odr As OleDbDataReader
            Dim objMO As ManagementObject
            ' CInt converts IndexA before it enters the WQL text, so a non-numeric value throws
            ' here and is logged by the Catch.
            Dim objMOS As New ManagementObjectSearcher("select * from Win32_NetworkAdapterConfiguration where index = " & CInt(IndexA) & " ")
            Dim strIP As String = ""
            Dim strIX As String = ""
            Dim strDesc As String = ""
            Dim ipVal As String = ""

            For Each objMO In objMOS.Get
                strIX = vbNullString
                strDesc = vbNullString
                Dim strIPs() As String = Nothing
                ' An adapter with no IP configuration returns Nothing for ipaddress; strIX then
                ' stays empty and the adapter is skipped below.
                If Not objMO.Item("ipaddress") Is Nothing Then
                    strIX = CType(objMO("Index"), String)
                End If
                If Not objMO.Item("ipaddress") Is Nothing Then
                    strDesc = CType(objMO("Description"), String)
                End If
                If Not objMO.Item("ipaddress") Is Nothing Then
                    strIPs = CType(objMO("ipaddress"), String())
                End If
                If strIX <> "" Then
                    ' Only the last valid IPv4 address in the adapter's list is kept; IPv6
                    ' addresses are passed over. Without one the row is marked Inoperable.
                    For Each ipVal In strIPs
                        If ValidIP(ipVal) Then strIP = ipVal
                    Next
                End If
            Next

            ' strIP holds the last accepted address across all matching adapters; if none was
            ' found it is empty and ValidIP rejects it.
            If ValidIP(strIP) Then
                dbCommand = New OleDbCommand("UPDATE IP_Detection SET IP = ? Where (Ident = ?)", dbConn)
                dbCommand.Parameters.AddWithValue("?", strIP)
                dbCommand.Parameters.AddWithValue("?", Name)
                odr = dbCommand.ExecuteReader
            Else
                dbCommand = New OleDbCommand("UPDATE IP_Detection SET Status = 'Inoperable' Where (Ident = ?)", dbConn)
                dbCommand.Parameters.AddWithValue("?", Name)
                odr = dbCommand.ExecuteReader
            End If

            dbConn.Close()
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Fetches a router or status page with optional credentials, extracts an address with
    ''' FindIPInString, and records it in the IP_Detection row whose Ident is Name. Any failed step
    ''' sets that row's Status to Inoperable and leaves its IP unchanged; each Exit Function still
    ''' runs Finally, which closes the connection.
    ''' </summary>
    Public Function UPDetect(ByVal Name As String, ByVal URL As String, Optional ByVal Keyword As String = "", Optional ByVal User As String = "", Optional ByVal Password As String = "") As Boolean
        Dim dbConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
        Try
            dbConn.Open()
            Dim dbCommand As OleDbCommand
            Dim odr As OleDbDataReader
            Dim statpage As String = ""
            Dim ipVal As String = ""
            Dim passChk As Boolean = False
            statpage = Connect(URL, User, Password)
            If statpage = "Failed" Then
                dbCommand = New OleDbCommand("UPDATE IP_Detection SET Status = 'Inoperable' Where (Ident = ?)", dbConn)
                dbCommand.Parameters.AddWithValue("?", Name)
                odr = dbCommand.ExecuteReader
                Exit Function
            End If
            ipVal = FindIPInString(statpage, Keyword)
            If ipVal = "Keyword not found" Then
                dbCommand = New OleDbCommand("UPDATE IP_Detection SET Status = 'Inoperable' Where (Ident = ?)", dbConn)
                dbCommand.Parameters.AddWithValue("?", Name)
                odr = dbCommand.ExecuteReader
                Exit Function
            End If
            passChk = ValidIP(ipVal)
            If passChk = False Then
                dbCommand = New OleDbCommand("UPDATE IP_Detection SET Status = 'Inoperable' Where (Ident = ?)", dbConn)
                dbCommand.Parameters.AddWithValue("?", Name)
                odr = dbCommand.ExecuteReader
                Exit Function
            End If
            dbCommand = New OleDbCommand("UPDATE IP_Detection SET IP = ? Where (Ident = ?)", dbConn)
            dbCommand.Parameters.AddWithValue("?", ipVal)
            dbCommand.Parameters.AddWithValue("?", Name)
            odr = dbCommand.ExecuteReader
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        Finally
            dbConn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Sends an update request for each domain whose stored IP differs from the IP of its detection
    ''' rule. Server address and credentials come from Settings, and each request goes through
    ''' Connect, whose reply is ignored. Nothing is written back to Domains here, so a domain keeps
    ''' qualifying until its IP column changes, for instance through ReadDoms's UPDATE.
    ''' </summary>
    Public Function Send_Updates() As Boolean
        '*********************************************************************************************
        '*** Function: Send_Updates                                                                 ***
        '*** Description: Sends the updates to the DNS server                                       ***
        '*** Arguments:                                                                             ***
        '***        none                                                                            ***
        '*********************************************************************************************

        Dim UserID As String = ""
        Dim Password As String = ""
        Dim serverLoc As String = ""
        Dim dname As String = ""

        Dim dbConn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
        Dim dbCommand As OleDbCommand
        Dim odr As OleDbDataReader
        Try
            dbCommand = New OleDbCommand("Select Server, UserID, Pass From Settings", dbConn)
            dbConn.Open()
            odr = dbCommand.ExecuteReader
            If odr.HasRows Then
                While odr.Read
                    serverLoc = odr.Item("Server").ToString
                    UserID = odr.Item("UserID").ToString
                    Password = odr.Item("Pass").ToString
                End While
            Else
                Exit Function
            End If
            odr.Close()
            ' The join pairs each domain with the IP_Detection row whose Ident equals the domain's
            ' Method, so a domain appears only when such a row exists, including a row named
            ' Default Detection Method. With no wildcard characters in either value, Not Like acts
            ' as inequality; a NULL IP on either side makes the test NULL and the row is left out.
            dbCommand = New OleDbCommand("SELECT A1.URL, A1.Method, A2.IP FROM Domains A1, IP_Detection A2 WHERE A1.Method = A2.Ident And A1.IP Not Like A2.IP", dbConn)
            odr = dbCommand.ExecuteReader
            If odr.HasRows Then
                While odr.Read
                    ' Excluded domains are skipped here, though they still pass the join when a
                    ' matching rule row exists.
                    If odr.Item("method").ToString = "Exclude From Update" Then
                        Continue While
                    ElseIf odr.Item("method").ToString = "Default Detection Method" Then
                        ' The default method sends only the host, with no myip parameter; every
                        ' other method passes the IP detected for its rule.
                        Connect(serverLoc & "/client/update.asp?host=" & odr.Item("URL").ToString & "", UserID, Password)
                    Else
                        Connect(serverLoc & "/client/update.asp?host=" & odr.Item("URL").ToString & "&myip=" & odr.Item("IP").ToString & "", UserID, Password)
                    End If
                End While
            Else
                ' An empty join result exits early, with the Finally block still closing the
                ' connection.
                Exit Function
            End If
            odr.Close()
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        Finally
            dbConn.Close()
        End Try
    End Function
End Module
