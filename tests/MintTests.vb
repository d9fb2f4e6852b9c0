Imports System.IO
Imports System.Reflection
Imports Xunit

''' <summary>005_mint: its console answers, read from what Main writes.</summary>
Public Class MintTests

    ''' <summary>
    ''' The dns tests delete this file first so each starts without one, then read it back to check
    ''' what Main wrote.
    ''' </summary>
    Private Const IniFile As String = "C:\mintdata\mintDNS.ini"

    ''' <summary>
    ''' xUnit builds a new instance for every test, so the folder exists before each one;
    ''' CreateDirectory does nothing when it is already there.
    ''' </summary>
    Public Sub New()
        ' Where MONO_IOMAP=all (for 002_edithost) maps the file to.
        Directory.CreateDirectory("C:/mintdata")
    End Sub

    ''' <summary>Runs Module1's Main as the command line "mint.exe args" would, and returns what it prints.</summary>
    Private Shared Function Mint(ByVal ParamArray args() As String) As String
        ' Kept so the real console is restored in Finally even when Main throws; otherwise later
        ' tests would print into this StringWriter.
        Dim screen As TextWriter = Console.Out
        Dim output As New StringWriter
        Console.SetOut(output)
        ' One empty line on standard input, so a line that Main reads comes back empty at once
        ' instead of waiting on the console.
        Console.SetIn(New StringReader(vbCrLf))
        Try
            GetType(mint.Module1).GetMethod("Main", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, {GetType(String())}, Nothing) _
                .Invoke(Nothing, {New String() {"mint.exe"}.Concat(args).ToArray()})
        Finally
            Console.SetOut(screen)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub Main_WithoutArgument_SaysSyntaxErrorThenHelp()
        Dim output As String = Mint()
        ' Newlines are normalised: "a" & vbCrLf & "b" becomes "a" & vbCr & vbCrLf & "b" after the
        ' first Replace and "a" & vbCrLf & "b" after the second, so the check holds whether Main
        ' writes LF or CRLF.
        Assert.Contains("Syntax error." & vbCrLf & "                             GENERAL HELP", output.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
    End Sub

    <Fact>
    Public Sub Main_WithOneArgument_ShowsHelp()
        Dim output As String = Mint("word")
        ' One argument gives help without the syntax-error line that no arguments produce.
        Assert.DoesNotContain("Syntax error.", output)
        Assert.Contains("GENERAL HELP", output)
    End Sub

    ''' <summary>Needs the licence-server stand-in that tests/run starts for www.registration-server.example.</summary>
    <Fact>
    Public Sub Reg_IsRefusedByTheLicenceServer()
        Dim output As String = Mint("reg", "XXXXXXXXXXXXXXXXX")
        Assert.Contains("Registration failed. Invalid serial number.", output)
        Assert.DoesNotContain("unlocked", output)
    End Sub

    <Fact>
    Public Sub Dns_WritesTheAddressUnderDNS()
        File.Delete(IniFile)
        Assert.Contains("DNS server was set to. 10.0.0.53", Mint("dns", "10.0.0.53"))
        ' A second dns call replaces the address instead of adding a line; the file holds only the
        ' [DNS] section, with LF line endings.
        Mint("dns", "10.0.0.54")
        Assert.Equal("[DNS]" & vbLf & "IP=10.0.0.54" & vbLf, File.ReadAllText(IniFile))
    End Sub

    <Fact>
    Public Sub Dns_RefusesAnInvalidAddress()
        File.Delete(IniFile)
        Assert.Contains("Invalid IP address", Mint("dns", "300.1.1.1"))
        ' A refused address must leave no file behind, which is why the file was deleted first.
        Assert.False(File.Exists(IniFile))
    End Sub

    <Fact>
    Public Sub TextParser_KeepsKeysSortedAndRebuildsTheExpression()
        Dim parser As New mint.TextParser("name=mint b=2 A=1 flag")
        ' Keys come back sorted without regard to case, "A" before "b", and "flag", which has no
        ' operator, is kept as a key with no value.
        Assert.Equal(New String() {"A", "b", "flag", "name"}, parser.GetKeyList())
        Assert.Equal("2", parser("b"))
        Assert.Equal("A=1 b=2 flag name=mint", parser.Expression)
        parser.Add("path", "C:\my files")
        ' The value containing a space is stored wrapped in double quotes, the default qualifier.
        Assert.Equal("""C:\my files""", parser("path"))
        parser.Remove("b")
        Assert.Equal("A=1 flag name=mint path=""C:\my files""", parser.Expression)
        ' Adding a key that already exists throws instead of replacing it.
        Assert.Throws(Of ArgumentException)(Sub() parser.Add("flag"))
    End Sub

    <Fact>
    Public Sub TextParser_TakesLongerDelimitersAndOperatorsAndNoQualifier()
        ' The arguments are expression, delimiter, qualifier and operator, as the rebuilt
        ' Expression shows: ";;" separates pairs, ":=" splits key from value, and no qualifier is
        ' used.
        Dim parser As New mint.TextParser("b:=2;;a:=1", ";;", Nothing, ":=")
        Assert.Equal(New String() {"a", "b"}, parser.GetKeyList())
        Assert.Equal("1", parser("a"))
        Assert.Equal("a:=1;;b:=2", parser.Expression)
        ' An empty expression starts with no keys, and a key-only Add still works on it.
        parser = New mint.TextParser("", ";", """", "=")
        parser.Add("flag")
        Assert.Equal(New String() {"flag"}, parser.GetKeyList())
    End Sub

End Class
