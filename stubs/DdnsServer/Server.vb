' Stand-in for the DDNS server that the services (001_DDNS, 004_Mints) and the updater (003_Updater)
' talk to. It keeps users and their domains in an XML data file of its own (users.xml) and serves
' any other path as a file from a folder (the updater's downloads, a router's status page).
' Start: mono DdnsServer.exe PORT DATAFILE FOLDER   (listens on http://127.0.0.1:PORT/)
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Public Module Server

    Sub Main(ByVal args() As String)
        Start(CInt(args(0)), args(1), args(2))
        Console.WriteLine("DDNS server stand-in on http://127.0.0.1:" & args(0) & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    ''' <summary>Serves one request at a time until the listener that it returns is closed.</summary>
    Public Function Start(ByVal port As Integer, ByVal dataFile As String, ByVal folder As String) As HttpListener
        Dim data As New XmlDocument
        data.Load(dataFile)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' No thread waits on the listener, so nothing is left blocked once it is closed.
        Dim serve As AsyncCallback = Nothing
        serve = Sub(result As IAsyncResult)
                    Try
                        Handle(listener.EndGetContext(result), data, dataFile, folder)
                        listener.BeginGetContext(serve, Nothing)
                    Catch ex As HttpListenerException
                    Catch ex As ObjectDisposedException
                    End Try
                End Sub
        listener.BeginGetContext(serve, Nothing)
        Return listener
    End Function

    Private Sub Handle(ByVal context As HttpListenerContext, ByVal data As XmlDocument, ByVal dataFile As String, ByVal folder As String)
        Dim request As HttpListenerRequest = context.Request
        Dim response As HttpListenerResponse = context.Response
        Dim path As String = request.Url.AbsolutePath.ToLower()
        Dim caller As String = request.RemoteEndPoint.Address.ToString()
        Dim body As Byte() = Nothing
        Select Case path
            Case "/ipcheck.aspx"
                body = Encoding.ASCII.GetBytes(caller)
            Case "/client/update.aspx", "/client/update.asp", "/client/domlook.aspx", "/client/domlook.asp"
                Dim user As XmlElement = Nothing
                If request.Headers("Authorization") Is Nothing Then
                    ' HttpWebRequest sends its credentials only when challenged.
                    response.AddHeader("WWW-Authenticate", "Basic realm=""DDNS""")
                    response.StatusCode = 401
                Else
                    Dim pair As String() = Encoding.UTF8.GetString(Convert.FromBase64String(request.Headers("Authorization").Substring(6))).Split(New Char() {":"c}, 2)
                    For Each candidate As XmlElement In data.SelectNodes("users/user")
                        If candidate.GetAttribute("name") = pair(0) AndAlso candidate.GetAttribute("password") = pair(1) Then user = candidate
                    Next
                    If path.StartsWith("/client/update") Then
                        body = Encoding.ASCII.GetBytes(Update(user, request.QueryString("host"), If(request.QueryString("myip"), caller), response))
                        data.Save(dataFile)
                    Else
                        body = Encoding.UTF8.GetBytes(Lookup(user))
                    End If
                End If
            Case Else
                Dim file As String = IO.Path.Combine(folder, Uri.UnescapeDataString(request.Url.AbsolutePath).TrimStart("/"c))
                If IO.File.Exists(file) Then
                    body = IO.File.ReadAllBytes(file)
                Else
                    response.StatusCode = 404
                End If
        End Select
        If body IsNot Nothing Then
            response.ContentLength64 = body.Length
            response.OutputStream.Write(body, 0, body.Length)
        End If
        response.Close()
    End Sub

    ''' <summary>Gives the user's host the new address: "ok", or "nohost" for a host the user lacks.</summary>
    Private Function Update(ByVal user As XmlElement, ByVal host As String, ByVal ip As String, ByVal response As HttpListenerResponse) As String
        If user Is Nothing Then
            response.StatusCode = 401
            Return "badauth"
        End If
        For Each domain As XmlElement In user.SelectNodes("domain")
            If String.Compare(domain.GetAttribute("host"), host, True) = 0 Then
                domain.SetAttribute("ip", ip)
                Return "ok"
            End If
        Next
        Return "nohost"
    End Function

    ''' <summary>The user's domains as records/domain elements: host, IP and disabled flag, in that order.</summary>
    Private Function Lookup(ByVal user As XmlElement) As String
        If user Is Nothing Then Return "nouser"
        Dim domains As XmlNodeList = user.SelectNodes("domain")
        If domains.Count = 0 Then Return "nodom"
        Dim records As New XmlDocument
        records.AppendChild(records.CreateElement("records"))
        For Each domain As XmlElement In domains
            Dim record As XmlElement = records.CreateElement("domain")
            For Each name As String In New String() {"host", "ip", "disabled"}
                record.AppendChild(records.CreateElement(name)).InnerText = domain.GetAttribute(name)
            Next
            records.DocumentElement.AppendChild(record)
        Next
        Return records.OuterXml
    End Function

End Module
