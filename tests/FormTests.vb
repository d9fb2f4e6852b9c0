Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The two WinForms parts, their forms opened as the programs open them (under Xvfb).</summary>
Public Class FormTests

    ''' <summary>Clicks the button and closes the message box that the click opens; says whether one opened.</summary>
    Private Shared Function ClickAndCloseMessage(ByVal form As Form, ByVal button As Button) As Boolean
        Dim shown As Boolean = False
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        If open IsNot form Then
                                            shown = True
                                            open.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        button.PerformClick()
        closer.Stop()
        Return shown
    End Function

    Private Shared Function StoredUrl() As String
        Using form As New edithost.Form1
            form.Show()
            Return form.TextBox1.Text
        End Using
    End Function

    <Fact>
    Public Sub EditHost_ShowsTheStoredUrlAndSavesANewOne()
        Dim stored As String = StoredUrl()
        Assert.Equal("http://127.0.0.1:8080", stored)
        Try
            Using form As New edithost.Form1
                form.Show()
                form.TextBox1.Text = "https://ddns.example.test"
                Assert.True(ClickAndCloseMessage(form, form.Button1))
            End Using
            Assert.Equal("https://ddns.example.test", StoredUrl())
        Finally
            Using form As New edithost.Form1
                form.Show()
                form.TextBox1.Text = stored
                ClickAndCloseMessage(form, form.Button1)
            End Using
        End Try
    End Sub

    <Fact>
    Public Sub EditHost_RefusesAUrlWithoutSchemeOrEndingWithSlash()
        For Each url As String In New String() {"ddns.example.test", "http://ddns.example.test/"}
            Using form As New edithost.Form1
                form.Show()
                form.TextBox1.Text = url
                Assert.True(ClickAndCloseMessage(form, form.Button1))
            End Using
            Assert.Equal("http://127.0.0.1:8080", StoredUrl())
        Next
    End Sub

    <Fact>
    Public Sub Updater_DownloadsBothFilesFromTheServerInProgdb()
        Using server As New Loopback
            MintsTests.MakeDatabase(server)
            Dim expected As New Dictionary(Of String, Byte())
            For Each name As String In New String() {"ddns", "ddnsclient"}
                expected(name) = Enumerable.Range(0, 200000 + name.Length).Select(Function(i) CByte(i Mod 251)).ToArray()
                File.WriteAllBytes(Path.Combine(server.Folder, "update", name & ".exe"), expected(name))
                File.Delete(AppDomain.CurrentDomain.BaseDirectory & name & ".exu")
            Next
            Using form As New Updater.Form1
                form.Show()
                Dim deadline As Date = Now.AddSeconds(20)
                Do While Now < deadline AndAlso Not expected.All(Function(pair) File.Exists(AppDomain.CurrentDomain.BaseDirectory & pair.Key & ".exu") AndAlso
                                                                     New FileInfo(AppDomain.CurrentDomain.BaseDirectory & pair.Key & ".exu").Length = pair.Value.Length)
                    Application.DoEvents()
                    Threading.Thread.Sleep(50)
                Loop
            End Using
            For Each pair In expected
                Assert.Equal(pair.Value, File.ReadAllBytes(AppDomain.CurrentDomain.BaseDirectory & pair.Key & ".exu"))
            Next
        End Using
    End Sub

End Class
