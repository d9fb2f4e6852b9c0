' Keeps a dynamic DNS client's state in one XML file and moves it between detection and update
' steps. A settings node holds the server base URL (child 0), user (3) and password (4). Domain
' nodes hold name, last sent IP, disabled flag and detection method name. Detection nodes hold
' name, URL, keyword, current IP, user, password, method type, status, modified flag and adapter
' index (children 0 to 10, some unused here). ReadDoms syncs domains from the server,
' Maintain_IP_Detect refreshes each detection node's IP, and Send_Updates pushes any domain whose
' stored IP differs from its detection node's, so detection must run before Send_Updates for a
' change to go out. Each XML function loads and saves the file itself and logs its own errors to
' the event log.
Imports System.Xml

Module Functions

    ''' <summary>
    ''' Interval read by CheckDaily; when both are 0, CheckDaily reports false.
    ''' </summary>
    Public Hours As Int16
    Public Minutes As Int16

    ''' <summary>
    ''' Certificate callback that Connect installs process-wide; it accepts a server only when the
    ''' SSL policy check reports no errors at all.
    ''' </summary>
    Public Function ValidateRemoteCertificate( _
    ByVal sender As Object, ByVal certificate As System.Security. _
    Cryptography.X509Certificates.X509Certificate, ByVal chain As System. _
    Security.Cryptography.X509Certificates.X509Chain, ByVal _
    sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return (sslPolicyErrors = System.Net.Security.SslPolicyErrors.None)
    End Function


    Public Function ValidIP(ByVal IP As String) As Boolean
        Try
            '
            'Possibles IP = 123.321.11.22
            '
            If IP Like "*.*.*.*" Then

                Dim iPsplit() As String
                iPsplit = Split(IP, ".")
                Dim X As Integer
                '10.10.  <- Invalid
                '10.10.10.10 ' <- Valid
                '10.10.10.10.10 <- Forget this :)
                If (UBound(iPsplit) = 3) Then
                    For X = 0 To UBound(iPsplit)
                        If Trim(iPsplit(X)) = vbNullString Or Not IsNumeric(iPsplit(X)) Then
                            Exit Function
                        End If
                        ' Parts are compared with numbers, so each string is converted numerically
                        ' here; the IsNumeric check above keeps this from throwing on text.
                        If X = 0 Then
                            'First of the IP is higher then 223
                            If iPsplit(X) > 223 Or iPsplit(X) <= 0 Then
                                Exit Function
                            End If
                        Else
                            'This is if the first Digit of the IP is Legal. But the other part of the IP is illegal. Such as 255.256.10.10
                            If iPsplit(X) > 255 Or iPsplit(X) < 0 Then
                                Exit Function
                            End If
                        End If
                    Next
                    ValidIP = True
                End If
                Exit Function
            End If
            Exit Function
        Catch
            ' Any exception is logged and the function still returns False.
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try

    End Function
    'This Function finds an IP in the Source, If a Keyword is passed it searches for the first IP it comes accross
    'behind the keyword.
    Public Function FindIPInString(ByRef statspage As String, Optional ByRef Keyword As String = "") As String
        Dim IPFound As String = vbNullString
        Try
            Dim I = 0
            '123.321.11.22 = 4
            Dim P() As String
            If Trim(statspage) = vbNullString Then
                GoTo DidntFindIP
            End If
            ' Trim never returns Nothing, so InStr always runs; an empty keyword makes InStr
            ' return 1, so the scan then starts at the first character.
            If Not Trim(Keyword) Is Nothing Then
                I = InStr(statspage, Keyword)
            End If
            ' This sentinel lets UPDetect tell a missing keyword apart from a page with no
            ' address.
            If I = 0 Then
                FindIPInString = "Keyword not found"
                Exit Function
            End If

            '     +++++++++++++  <- Length 15
            '10.10.10.10.10.10.10.10
Again:
            Do Until ((Mid(statspage, I, 15) Like "*.*.*.*" And IsNumeric(Mid(statspage, I, 1))) Or I > Len(statspage))
                I += 1
            Loop

            If I > Len(statspage) Then
                GoTo DidntFindIP
            End If
            ' The Like test above guarantees at least three dots, so P always has four or more
            ' elements.
            P = Split(Mid(statspage, I, 15), ".")
            Dim X As Int16
            'make sure that the last digit of the ip address contains no letters.
            X = 1
            Do Until Not (IsNumeric(Mid(P(3), X, 1))) Or X > Len(P(3))
                X += 1
            Loop
            P(3) = Mid(P(3), 1, X - 1)

            For X = 0 To 3
                ' Joins the parts with dots and stops after the first non-numeric part, so a bad
                ' window yields a string that ValidIP rejects.
                IPFound = IIf(Trim(IPFound) = vbNullString, Nothing, IPFound & ".") & P(X)
                If Not IsNumeric(P(X)) Then Exit For
            Next


            If Not ValidIP(IPFound) And Not (IPFound = "0.0.0.0") Then
                IPFound = Nothing
                I += 1
            Else
                GoTo DidntFindIP
            End If
            If I <= Len(statspage) Then
                GoTo Again
            End If


DidntFindIP:
            If Not (Trim(IPFound) Like "*.*.*.*") Then
                IPFound = ("0.0.0.0")
            End If
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
        Return IPFound
    End Function
    ''' <summary>
    ''' Lefty and Righty return the first or last index characters and throw if the string is
    ''' shorter than index.
    ''' </summary>
    Private Function Lefty(ByVal str As String, ByVal index As Integer) As String
        Return str.Substring(0, index)
    End Function
    Private Function Righty(ByVal str As String, ByVal index As Integer) As String
        Return str.Substring(str.Length - index)
    End Function
    ''' <summary>
    ''' Takes a start time as "HH:mm" and returns True once Hours and Minutes have elapsed since it,
    ''' counting in minutes since midnight and allowing one wrap past midnight; errors are logged
    ''' and give False.
    ''' </summary>
    Public Function CheckDaily(ByRef tempTimeNow As String) As Boolean
        '00:00
        Try
            Dim exists As Boolean = False
            Dim comp, left As Integer
            'If Hours and Minutes are 0, we can safely return false.
            If (Hours = 0 And Minutes = 0) Then
                Return False
            End If
            'This Get's the current system time and works out what
            'Hours are = to it.

            comp = CInt(Lefty(FormatDateTime(TimeOfDay, vbShortTime), 2)) * 60 + CInt(Righty(FormatDateTime(TimeOfDay, vbShortTime), 2))
            ' Assumes tempTimeNow begins and ends with two-digit hours and minutes, as in "23:00",
            ' which gives 1380.
            left = CInt(Lefty(tempTimeNow, 2)) * 60 + CInt(Righty(tempTimeNow, 2))
            Dim Time As Integer = (Hours * 60) + (Minutes)
            ' Same-day case first; the else branch covers a start late in the day. With a
            ' 120-minute interval and start 23:00 (1380), 01:30 gives 90 - 120 + 1440 = 1410,
            ' which is at least 1380, so True, while 00:30 gives 1350, so False.
            If (comp >= (left + Time)) Then
                exists = True
            ElseIf (comp < left And comp - Time + 1440 >= left) Then
                exists = True
            End If
            CheckDaily = exists
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function
    ''' <summary>
    ''' The three Create functions write one entry to the Application event log under a fixed source
    ''' and return Nothing.
    ''' </summary>
    Public Function CreateInformational(ByVal msg As String, ByVal evID As Integer)
        Dim log As EventLog = New EventLog()
        log.Source = "DDNS Enterprise Client"
        log.WriteEntry(msg, EventLogEntryType.Information, evID)
        log.Dispose()
        Return Nothing
    End Function
    Public Function CreateWarning(ByVal msg As String, ByVal evID As Integer)
        Dim log As EventLog = New EventLog()
        log.Source = "DDNS Enterprise Client"
        log.WriteEntry(msg, EventLogEntryType.Warning, evID)
        log.Dispose()
        Return Nothing
    End Function
    ''' <summary>
    ''' For example, Err.Number &amp;H80070057 masked with &amp;HFFFF gives 87.
    ''' </summary>
    Public Function CreateError(ByVal msg As String, ByVal evID As Integer)
        Dim log As EventLog = New EventLog()
        log.Source = "DDNS Enterprise Client"
        ' Callers pass Err.Number, negative for a COM error's HRESULT; its low word is an event ID.
        log.WriteEntry(msg, EventLogEntryType.Error, evID And &HFFFF)
        log.Dispose()
        Return Nothing
    End Function
    ''' <summary>
    ''' Base directory of the running application domain, ending with a path separator.
    ''' </summary>
    Public Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
    ''' <summary>
    ''' Returns the response body, or the sentinels "Offline" when no network is available and
    ''' "Failed" on any exception; callers compare against these exact strings.
    ''' </summary>
    Public Function Connect(ByRef URL As String, Optional ByVal UserID As String = "", Optional ByVal Password As String = "") As String
        Try
            Dim Request As Net.HttpWebRequest
            Dim response As Net.HttpWebResponse
            Dim TransStream As IO.Stream
            Dim TransRead As IO.StreamReader
            ' Set on every call, so it governs every HTTPS request in the process, not only this
            ' one.
            System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate
            Dim Cred As System.Net.NetworkCredential = New System.Net.NetworkCredential(UserID, Password)

            ' Checked before any request is built, so an offline machine never produces a logged
            ' error here.
            If My.Computer.Network.IsAvailable = False Then
                Return "Offline"
            End If

            Request = System.Net.WebRequest.Create(URL)
            Request.UserAgent = "DDNS"
            Request.Method = "GET"
            Request.Credentials = Cred
            ' A non-success HTTP status or an authentication refusal raises a WebException here,
            ' which ends in "Failed".
            response = Request.GetResponse()
            TransStream = response.GetResponseStream()
            TransRead = New IO.StreamReader(TransStream)
            Connect = TransRead.ReadToEnd
            TransStream.Close()
            Request = Nothing
            response = Nothing
            TransStream = Nothing
            TransRead = Nothing
        Catch
            Connect = "Failed"
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function
    ''' <summary>
    ''' Syncs the domain list from the server into the file and returns True only after a successful
    ''' save. Missing credentials or a sentinel reply return False without writing.
    ''' </summary>
    Public Function ReadDoms() As Boolean
        Try
            Dim xdoc As New XmlDocument
            Dim mNode, domnode As XmlNode
            Dim nodelist As XmlNodeList
            Dim MyDDNS, MyCredentials, MyPassword, XMLResponse, Domain As String
            Dim listed As New ArrayList
            xdoc.Load("c:\\mintdata\\mintdns.xml")
            mNode = xdoc.SelectSingleNode("main/settings")
            MyDDNS = mNode.ChildNodes.Item(0).InnerText
            MyCredentials = mNode.ChildNodes.Item(3).InnerText
            MyPassword = mNode.ChildNodes.Item(4).InnerText
            ' Without both values no server request is made.
            If MyCredentials = "" Or MyPassword = "" Then
                Return False
            End If
            XMLResponse = Connect(MyDDNS + "/client/domlook.aspx", MyCredentials, MyPassword)
            ' Any other reply that is not XML, such as "Failed", throws in LoadXml and is logged.
            If XMLResponse = "Offline" Or XMLResponse = "nouser" Or XMLResponse = "nodom" Then
                Return False
            End If
            Dim doc As New XmlDocument
            doc.LoadXml(XMLResponse)
            For Each node As XmlNode In doc.SelectNodes("/records/domain")
                ' Server domain children by position: 0 host, 1 IP, 2 disabled flag.
                Domain = node.ChildNodes.Item(0).InnerText
                listed.Add(Domain.ToLower)
                domnode = Nothing
                ' Names are compared ignoring case, and when duplicates exist the last match wins.
                For Each existing As XmlNode In xdoc.SelectNodes("main/domain")
                    If String.Compare(existing.ChildNodes.Item(0).InnerText, Domain, True) = 0 Then domnode = existing
                Next
                If domnode Is Nothing Then
                    ' New domains start on the default method; an update leaves the method alone.
                    domnode = xdoc.DocumentElement.AppendChild(xdoc.CreateElement("domain"))
                    domnode.AppendChild(xdoc.CreateElement("name")).InnerText = Domain
                    domnode.AppendChild(xdoc.CreateElement("ip"))
                    domnode.AppendChild(xdoc.CreateElement("disabled"))
                    domnode.AppendChild(xdoc.CreateElement("method")).InnerText = "Default Detection Method"
                End If
                ' IP and disabled flag are taken from the server on both new and existing entries.
                domnode.ChildNodes.Item(1).InnerText = node.ChildNodes.Item(1).InnerText
                domnode.ChildNodes.Item(2).InnerText = node.ChildNodes.Item(2).InnerText
            Next
            ' Domains that the server no longer lists are removed, compared without case.
            nodelist = xdoc.SelectNodes("main/domain")
            ' Walking from the last index down means a removal never shifts an index still to be
            ' visited; an empty server list removes every local domain.
            For i As Integer = nodelist.Count - 1 To 0 Step -1
                If Not listed.Contains(nodelist.Item(i).ChildNodes.Item(0).InnerText.ToLower) Then
                    xdoc.DocumentElement.RemoveChild(nodelist.Item(i))
                End If
            Next
            xdoc.Save("c:\\mintdata\\mintdns.xml")
            ReadDoms = True
        Catch
            CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Function


    ''' <summary>
    ''' Runs each detection node through the handler for its method type in child 6: "Adapter",
    ''' "Router" or "Default". Other values are skipped. Each handler reloads and saves the file
    ''' itself, and this copy is never saved, so their writes are not overwritten.
    ''' </summary>
    Public Function Maintain_IP_Detect() As Boolean
        Try
            Dim xDoc As XmlDocument
            Dim xNode As XmlNode
            Dim xNodeList As XmlNodeList
            Dim Method As Object
            xDoc = New XmlDocument
            xDoc.Load("c:\\mintdata\\mintdns.xml")
            xNodeList = xDoc.SelectNodes("main/detection")
            ' An exception while reading a node ends the loop, so later detection nodes wait for
            ' the next call.
            For Each xNode In xNodeList
                Method = xNode.ChildNodes.Item(6).InnerText
                If (Method = "Adapter") Then
                    TAdapter(xNode.ChildNodes.Item(0).InnerText, xNode.ChildNodes.Item(10).InnerText)
                End If
                If (Method = "Router") Then
                    UPDetect(xNode.ChildNodes.Item(0).InnerText, _
                    xNode.ChildNodes.Item(1).InnerText, xNode.ChildNodes.Item(2).InnerText, _
                    xNode.ChildNodes.Item(4).InnerText, xNode.ChildNodes.Item(5).InnerText)
                End If
                If (Method = "Default") Then
                    DefaultDetect()
                End If
            Next
        Catch
            CreateError(Err.Description & " Maintain_IP_Detect " & Err.Source, Err.Number)
        End Try
    End Function

    ''' <summary>
    ''' Reads the IPv4 address of the adapter with the given WMI index and stores it on the named
    ''' detection node when it changed. A missing or address-less adapter marks the node
    ''' "Inoperable".
    ''' </summary>
    Private Function TAdapter(ByVal Name As String, ByVal IndexA As String) As Boolean
        Dim Modified As Boolean = False
        Try

            ' Integer.Parse keeps the query to a plain number; a non-numeric index throws and is
            ' logged.
            Dim searcher As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher( _
            "select * from Win32_NetworkAdapterConfiguration where index = " + Integer.Parse(IndexA).ToString() + " ")
            Dim BrandNew, OldOne, AdapterIndex, Description As String
            OldOne = ""
            BrandNew = ""
            AdapterIndex = ""
            Description = ""
            Dim xDoc As XmlDocument
            Dim xNode As XmlNode
            Dim temp As String
            Dim MULTIIP() As String
            Dim ipAddress As String
            Dim Valid As Boolean
            ipAddress = ""

            For Each obj As Management.ManagementObject In searcher.Get()
                AdapterIndex = Nothing
                Description = Nothing
                MULTIIP = Nothing
                ' Adapters reporting no address array are left with a null index and skipped
                ' below.
                If Not obj.Item("ipaddress") Is Nothing Then
                    AdapterIndex = obj.Item("Index")
                End If
                If Not obj.Item("ipaddress") Is Nothing Then
                    Description = obj.Item("Description")
                End If
                If Not obj.Item("ipaddress") Is Nothing Then
                    MULTIIP = CType(obj.Item("ipaddress"), String())
                End If

                If (Not AdapterIndex = vbNullString) Then
                    ' When an adapter reports several addresses, the last IPv4 one in the array
                    ' is kept; IPv6 addresses are passed over.
                    For Each temp In MULTIIP
                        If ValidIP(temp) Then ipAddress = temp
                        BrandNew = ipAddress
                    Next

                End If
            Next obj

            ' BrandNew stays empty when no adapter gave an IPv4 address, and that fails this
            ' check.
            Valid = ValidIP(BrandNew)

            xDoc = New XmlDocument
            xDoc.Load("c:\\mintdata\\mintdns.xml")
            xNode = xDoc.SelectSingleNode("main/detection[name='" & Name & "']")
            If Not (xNode Is Nothing) Then
                OldOne = xNode.ChildNodes.Item(3).InnerText
                ' An unchanged address writes nothing, including the status field.
                If Not (BrandNew = OldOne) Then

                    If (Valid) Then
                        Modified = True
                        CreateInformational("An IP change was detected: " & Name, 111)
                        xNode.ChildNodes.Item(3).InnerText = BrandNew
                        xNode.ChildNodes.Item(9).InnerText = (Modified.ToString)
                        xDoc.Save("c:\\mintdata\\mintdns.xml")
                    Else
                        ' Reached on a changed but invalid value, such as an adapter that has lost
                        ' its IPv4 address.
                        xNode.ChildNodes.Item(7).InnerText = "Inoperable"
                        xDoc.Save("c:\\mintdata\\mintdns.xml")
                    End If

                End If

            End If
        Catch
            CreateError(Err.Description & " TAdapter " & Err.Source, Err.Number)
        End Try

    End Function
    ''' <summary>
    ''' Fetches a status page, extracts the first address after the keyword, and stores it on the
    ''' named detection node with the modified flag set when it changed. Fetch failures, missing
    ''' keywords and invalid addresses mark the node "Inoperable"; an unknown name does nothing.
    ''' </summary>
    Public Function UPDetect(ByVal Name As String, ByVal URL As String, Optional ByVal Keyword As String = "", Optional ByVal User As String = "", Optional ByVal Password As String = "") As Boolean
        Dim OldOne As String = ""
        Try
            Dim Modified As Object
            Dim Valid As Boolean
            Dim xDoc As XmlDocument
            Dim xNode As XmlNode
            Dim KeyedIP As String
            xDoc = New XmlDocument
            xDoc.Load("c:\\mintdata\\mintdns.xml")
            xNode = xDoc.SelectSingleNode("main/detection[name='" & Name & "']")

            If Not (xNode Is Nothing) Then
                Dim statspage As String = ""
                KeyedIP = ""
                Valid = False
                statspage = Connect(URL, User, Password)

                ' Only "Failed" is caught here; an "Offline" reply goes on to the address search.
                If (statspage = "Failed") Then
                    xNode.ChildNodes.Item(7).InnerText = "Inoperable"
                    xDoc.Save("c:\\mintdata\\mintdns.xml")
                    GoTo Ending
                End If
                KeyedIP = FindIPInString(statspage, Keyword)
                If KeyedIP = "Keyword not found" Then
                    xNode.ChildNodes.Item(7).InnerText = "Inoperable"
                    xDoc.Save("c:\\mintdata\\mintdns.xml")
                    GoTo Ending
                End If
                Valid = ValidIP(KeyedIP)
                OldOne = xNode.ChildNodes.Item(3).InnerText
                ' A match with the stored address leaves the file untouched.
                If Not (KeyedIP = OldOne) Then
                    If Not Valid Then
                        xNode.ChildNodes.Item(7).InnerText = "Inoperable"
                        xDoc.Save("c:\\mintdata\\mintdns.xml")
                        GoTo Ending
                    End If
                    Modified = True
                    CreateInformational("An IP change was detected: " & Name, 111)
                    xNode.ChildNodes.Item(3).InnerText = KeyedIP
                    xNode.ChildNodes.Item(9).InnerText = Modified.ToString
                    xDoc.Save("c:\\mintdata\\mintdns.xml")
                    GoTo Ending
                End If
            End If
Ending:

        Catch
            CreateError(Err.Description & " UPDetect " & Err.Source, Err.Number)
        End Try
    End Function
    ''' <summary>
    ''' For each domain not marked "Exclude From Update", compares its last sent IP with the current
    ''' IP of its detection node and calls the server's update page when they differ. A success is
    ''' saved immediately, so earlier domains stay recorded if a later one throws.
    ''' </summary>
    Public Function Send_Updates() As Boolean
        Dim MyCredentials, MyPassword, MyDDNS As String
        Dim completed As Boolean = False
        MyCredentials = ""
        MyPassword = ""
        MyDDNS = ""
        Try
            Dim nodelist As XmlNodeList
            Dim domnode As XmlNode
            Dim xdoc As XmlDocument
            Dim mNode As XmlNode
            Dim DetectName As Object
            Dim destination As String
            Dim reply As String
            Dim Domain, oldIP, Disabled As Object
            xdoc = New XmlDocument
            xdoc.Load("c:\\mintdata\\mintdns.xml")
            mNode = xdoc.SelectSingleNode("main/settings")

            If Not (mNode Is Nothing) Then
                MyDDNS = mNode.ChildNodes.Item(0).InnerText
                MyCredentials = mNode.ChildNodes.Item(3).InnerText
                MyPassword = mNode.ChildNodes.Item(4).InnerText
                nodelist = xdoc.SelectNodes("main/domain")
                If Not (nodelist Is Nothing) Then

                    For Each domnode In nodelist
                        Domain = domnode.ChildNodes.Item(0).InnerText
                        oldIP = domnode.ChildNodes.Item(1).InnerText
                        Disabled = domnode.ChildNodes.Item(2).InnerText
                        DetectName = domnode.ChildNodes.Item(3).InnerText
                        ' Child 3 is the method name; it picks which detection node supplies the
                        ' address.
                        If Not (DetectName = "Exclude From Update") Then
                            If (DetectName = "Default Detection Method") Then
                                mNode = xdoc.SelectSingleNode("main/detection[name='Default Detection Method']")
                                If Not (mNode Is Nothing) Then
                                    ' A domain with no matching detection node, or with an
                                    ' unchanged address, is skipped.
                                    If Not (oldIP = mNode.ChildNodes.Item(3).InnerText) Then
                                        ' Logged before the request, so the entry appears whether
                                        ' or not the server accepts it.
                                        CreateInformational("A DDNS update was performed for the domain: " + Domain, 111)
                                        reply = ""
                                        completed = False
                                        ' Only the host is sent here, with no myip parameter.
                                        destination = (MyDDNS + "/client/update.aspx" + "?host=" + Domain + "")
                                        reply = Connect(destination, MyCredentials, MyPassword)
                                        ' Only the exact reply "ok" records the new address; any
                                        ' other reply, including "Failed", leaves the domain to be
                                        ' retried next run.
                                        If reply = "ok" Then 'the else, if false would be an error
                                            domnode.ChildNodes.Item(1).InnerText = mNode.ChildNodes.Item(3).InnerText
                                            ' completed is False at this point, so the detection
                                            ' node's modified flag is reset to "False" after a
                                            ' successful send.
                                            mNode.ChildNodes.Item(9).InnerText = completed
                                            xdoc.Save("c:\\mintdata\\mintdns.xml")
                                        End If
                                    End If
                                End If
                            Else
                                ' Any other method name is looked up directly, and its address
                                ' goes to the server as myip.
                                mNode = xdoc.SelectSingleNode("main/detection[name='" + DetectName + "']")
                                If Not (mNode Is Nothing) Then
                                    If Not (oldIP = mNode.ChildNodes.Item(3).InnerText) Then
                                        CreateInformational("A DDNS update was performed for the domain: " + Domain, 111)
                                        reply = ""
                                        completed = False
                                        destination = (MyDDNS + "/client/update.aspx" + "?host=" + Domain + "&myip=" + mNode.ChildNodes.Item(3).InnerText)
                                        reply = Connect(destination, MyCredentials, MyPassword)
                                        If reply = "ok" Then 'the else, if false would be an error
                                            domnode.ChildNodes.Item(1).InnerText = mNode.ChildNodes.Item(3).InnerText
                                            mNode.ChildNodes.Item(9).InnerText = completed
                                            xdoc.Save("c:\\mintdata\\mintdns.xml")
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    Next
                End If
            End If
        Catch
            CreateError(Err.Description & " Send-Updates " & Err.Source, Err.Number)
        End Try
    End Function
    ''' <summary>
    ''' Fetches the server's check page without credentials and stores the body on the default
    ''' detection node when it is a changed, valid address, setting the modified flag to "True".
    ''' </summary>
    Private Function DefaultDetect() As Boolean
        Dim lastmodified As Boolean = False
        Try
            Dim MyPath, KeyedIP, OldOne, myurl As String
            Dim ValidUsable As Boolean
            MyPath = ""
            KeyedIP = ""
            OldOne = ""
            myurl = ""
            Dim xdoc As XmlDocument
            Dim xnode As XmlNode
            xdoc = New XmlDocument
            xdoc.Load("c:\\mintdata\\mintdns.xml")
            xnode = xdoc.SelectSingleNode("main/settings")
            If Not (xnode Is Nothing) Then
                MyPath = xnode.ChildNodes.Item(0).InnerText
                xnode = xdoc.SelectSingleNode("main/detection[name='Default Detection Method']")
                If Not (xnode Is Nothing) Then
                    OldOne = xnode.ChildNodes.Item(3).InnerText
                    myurl = MyPath & "/ipcheck.aspx"
                    ' The whole body of the check page is taken as the address, so that page has
                    ' to return the address and nothing else; any other reply is not stored.
                    KeyedIP = Connect(myurl)
                    ' ValidIP also screens out the "Failed" and "Offline" sentinels, since neither
                    ' has four dotted parts.
                    ValidUsable = ValidIP(KeyedIP)
                    If Not (OldOne = KeyedIP) And ValidUsable Then
                        lastmodified = True
                        CreateInformational("An IP change was detected: " & "Default Connection Method", 111)
                        xnode.ChildNodes.Item(3).InnerText = KeyedIP
                        xnode.ChildNodes.Item(9).InnerText = lastmodified.ToString
                        xdoc.Save("c:\\mintdata\\mintdns.xml")
                    End If
                End If
            End If
        Catch
            CreateError(Err.Description & " Default-Detect " & Err.Source, Err.Number)
        End Try
    End Function
End Module
