Imports System.IO
Imports System.Net
Module Module1

    ''' <summary>
    ''' GetCommandLineArgs puts the program path in element 0, so "reg CODE" arrives as three
    ''' elements: the path, the verb and its argument.
    ''' </summary>
    Sub Main()
        Main(Environment.GetCommandLineArgs)
    End Sub

    Private Sub Main(ByVal args() As String)
        Console.WriteLine("MintDNS Enterprise [Version 4.0.0.0]")
        Console.WriteLine("Copyright 2015 Contoso Software.")
        Console.WriteLine()
        ' Two elements means a verb with no argument, which shows help without the syntax error.
        If args.Length = 2 Then
            Call Help()
            Exit Sub
        End If
        If args Is Nothing OrElse args.Length <> 3 Then
            Console.WriteLine("Syntax error.")
            Call Help()
            Exit Sub
        End If
        ' Help given with an argument prints help and then falls through; neither check below
        ' matches, so nothing else runs. Any unknown verb prints only the banner.
        If args(1) = "help" Or args(1) = "?" Then
            Call Help()
        End If
        If args(1) = "reg" Then reg(args(2))
        If args(1) = "dns" Then dns(args(2))

    End Sub
    Private Function Help()
        Console.WriteLine("                             GENERAL HELP")
        Console.WriteLine()
        Console.WriteLine("Type 'reg XXXXXXXXXXXXXXXXX' Unlocks MintDNS. Your registration")
        Console.WriteLine("                             code is the serial number that")
        Console.WriteLine("                             you recieved when you purchased MintDNS.")
        Console.WriteLine()

    End Function
    ''' <summary>
    ''' Stores the address under section DNS, key IP, in the fixed INI path. The confirmation prints
    ''' whenever the address passes validation.
    ''' </summary>
    Private Function dns(ByVal address As String)
        Dim m As New APIIniFile()
        If IsValidIPAddress(address) Then
            m.WriteTo("C:\mintdata\mintDNS.ini", "DNS", "IP", address)
            Console.WriteLine()
            Console.WriteLine("DNS server was set to. " & address)
            Console.WriteLine()
        Else
            Console.WriteLine()
            Console.WriteLine("Invalid IP address")
            Console.WriteLine()
        End If
    End Function

    ''' <summary>
    ''' Sends the code as the trans query value to the registration server, reads the whole response
    ''' body and branches on its exact text.
    ''' </summary>
    Private Function reg(ByVal txtr As String)
        Dim cmd As String
        Dim m As New APIIniFile()
        Dim k As New APIIniFile()
        Console.WriteLine(cmd)
        Dim myRequest As HttpWebRequest ' Declare an HttpWebRequest variable
        Dim myResponse As HttpWebResponse ' Declare an HttpWebResponse variable
        Dim ioStream As IO.Stream ' Declare an IO.Stream variable
        Dim sr As StreamReader ' Declare a variable sr of type StreamReader
        Dim strResponse As String
        Try
            Console.WriteLine()
            Console.WriteLine("Connecting to register server.")
            myRequest = CType(HttpWebRequest.Create("https://www.registration-server.example/regit.aspx?trans=" & txtr), HttpWebRequest)
            ' A 30000 ms (30 second) limit; when it expires, GetResponse throws and the Catch
            ' block shows the support message.
            myRequest.Timeout = 30000
            myResponse = CType(myRequest.GetResponse, HttpWebResponse)
            ' Apply GetResponseStream to instantiate the stream object ioStream,
            ' which will read in the web page through sr, an instance of StreamReader.
            ioStream = myResponse.GetResponseStream()
            sr = New StreamReader(ioStream)
            strResponse = sr.ReadToEnd()
            ' Only a body that is exactly OK or FAIL is understood. Anything else, including added
            ' whitespace or a newline, takes the generic failure branch.
            If strResponse = "OK" Or strResponse = "FAIL" Then
                If strResponse = "OK" Then
                    ' Success is recorded only as Style=777 in the Encoding section of the same
                    ' INI file that dns writes to.
                    m.WriteTo("C:\mintdata\mintDNS.ini", "Encoding", "Style", "777")
                    Console.WriteLine()
                    Console.WriteLine("Registration was sucsessful. MintDNS is unlocked.")
                    Console.WriteLine()
                    Console.Write("Press any key to continue")
                    Console.ReadLine()
                End If
                If strResponse = "FAIL" Then
                    Console.WriteLine()
                    Console.WriteLine("Registration failed. Invalid serial number.")
                    Console.Write("Press any key to continue")
                    Console.ReadLine()
                End If
            Else
                Console.WriteLine()
                Console.WriteLine("Registration failed. Email support@registration-server.example for assistance or")
                Console.WriteLine("call 555-0100 M-F 8:00am - 8:00 pm CST.")
                Console.Write("Press any key to continue")
                Console.ReadLine()
            End If

            ioStream.Close()

            myRequest = Nothing
            myResponse = Nothing
            ioStream = Nothing
            sr = Nothing


        Catch e As Exception
            Console.WriteLine()
            Console.WriteLine("Registration failed. Email support@registration-server.example for assistance or")
            Console.WriteLine("call 555-0100 M-F 8:00am - 8:00 pm CST.")
            Console.Write("Press any key to continue")
            Console.ReadLine()
        End Try

    End Function

    Private Function IsValidIPAddress(ByVal strIPAddress As String) As Boolean
        Dim lngCount As Long
        On Error GoTo ExitFunc

        Dim lngI As Long
        Dim parts As Object = Split(strIPAddress, ".", -1, CompareMethod.Text)

        If IsArray(parts) Then
            For lngI = LBound(parts, 1) To UBound(parts, 1)
                lngCount = lngCount + 1
                parts(lngI) = CByte(parts(lngI))
            Next
            IsValidIPAddress = (lngCount = 4)
        End If
' Reaching here without an assignment leaves the function's default result of False.
ExitFunc:
    End Function

End Module
