Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports Xunit

''' <summary>The two WinForms parts under Xvfb: edithost's form opened as the program opens it, the updater run as its own program.</summary>
Public Class FormTests

    ''' <summary>Clicks the button and closes the message box that the click opens; says whether one opened.</summary>
    Private Shared Function ClickAndCloseMessage(ByVal form As Form, ByVal button As Button) As Boolean
        Dim shown As Boolean = False
        ' A WinForms timer ticks on the UI thread. It runs while PerformClick is blocked inside a
        ' modal box's own message loop. A click that opens no box returns before any tick is
        ' handled, leaving shown False.
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    ' The list is copied first, because closing a form changes
                                    ' OpenForms during the loop. A box is found only if it appears
                                    ' in OpenForms.
                                    For Each open As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        If open IsNot form Then
                                            shown = True
                                            open.Close()
                                        End If
                                    Next
                                End Sub
        closer.Start()
        button.PerformClick()
        ' Stopped before returning so that it cannot later close forms opened by other steps.
        closer.Stop()
        Return shown
    End Function

    Private Shared Function StoredUrl() As String
        Using form As New edithost.Form1
            ' The text box is read after Show, so whatever the form does on opening has run. Using
            ' then disposes the form.
            form.Show()
            Return form.TextBox1.Text
        End Using
    End Function

    <Fact>
    Public Sub EditHost_ShowsTheStoredUrlAndSavesANewOne()
        Dim stored As String = StoredUrl()
        ' The URL stored before the test, restored in Finally so that later tests see it even when
        ' an assertion fails.
        Assert.Equal("http://127.0.0.1:8080", stored)
        Try
            Using form As New edithost.Form1
                form.Show()
                form.TextBox1.Text = "https://ddns.example.test"
                ' The click must open a message box; it is closed so that the click can return.
                Assert.True(ClickAndCloseMessage(form, form.Button1))
            End Using
            ' A fresh form shows the new URL, so the value was stored and not just held by the
            ' first form.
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
                ' An invalid URL still opens a message box, but the stored value must stay
                ' unchanged.
                Assert.True(ClickAndCloseMessage(form, form.Button1))
            End Using
            Assert.Equal("http://127.0.0.1:8080", StoredUrl())
        Next
    End Sub

    ''' <summary>Serves the update folder on a port of its own, the second half of ddnsclient.exe two seconds after the first.</summary>
    Private Shared Function SlowUpdates(ByVal folder As String, ByVal port As Integer) As HttpListener
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim serve As AsyncCallback = Nothing
        serve = Sub(result As IAsyncResult)
                    Try
                        Dim context As HttpListenerContext = listener.EndGetContext(result)
                        ' The next request is accepted before this one is served, so ddns.exe can
                        ' be sent while ddnsclient.exe is paused.
                        listener.BeginGetContext(serve, Nothing)
                        Dim body As Byte() = File.ReadAllBytes(Path.Combine(folder, context.Request.Url.AbsolutePath.TrimStart("/"c)))
                        ' The full length is announced first, so the client keeps waiting for the
                        ' second half instead of ending at the pause.
                        context.Response.ContentLength64 = body.Length
                        context.Response.OutputStream.Write(body, 0, body.Length \ 2)
                        ' Only ddnsclient.exe pauses, for two seconds between its halves.
                        If context.Request.Url.AbsolutePath.EndsWith("ddnsclient.exe") Then Threading.Thread.Sleep(2000)
                        context.Response.OutputStream.Write(body, body.Length \ 2, body.Length - body.Length \ 2)
                        context.Response.Close()
                    Catch ex As HttpListenerException
                    Catch ex As ObjectDisposedException
                    End Try
                End Sub
        listener.BeginGetContext(serve, Nothing)
        Return listener
    End Function

    <Fact>
    Public Sub Updater_SwapsInTheDownloadedFilesAndStartsTheService()
        Using server As New Loopback, slow As HttpListener = SlowUpdates(server.Folder, server.Port + 1000)
            ' ddns.exe comes in whole while ddnsclient.exe is still coming.
            MintsTests.MakeDatabase(server, "UPDATE Settings SET Server = 'http://127.0.0.1:" & (server.Port + 1000) & "'")
            ' The updater in a folder of its own, as it is installed, beside ServiceStart.exe and the service's settings.
            Dim folder As String = Path.Combine(server.Folder, "app")
            Directory.CreateDirectory(folder)
            Dim built As String = AppDomain.CurrentDomain.BaseDirectory
            For Each name As String In New String() {"Updater.exe", "OleDb.dll", "Management.dll", "ServiceStart.exe"}
                File.Copy(Path.Combine(built, name), Path.Combine(folder, name))
            Next
            File.Copy(MintsTests.Database, Path.Combine(folder, "progdb.mdb"))
            ' Where MONO_IOMAP=all (set by tests/run) finds the service's c:\\mintdata\\mintdns.xml.
            Directory.CreateDirectory(Path.Combine(folder, "c:", "mintdata"))
            File.Copy(Path.Combine(built, "mintdns.xml"), Path.Combine(folder, "c:", "mintdata", "mintdns.xml"))
            ' The downloads are put under update in the folder the slow listener serves.
            File.Copy(Path.Combine(built, "DDNS.exe"), Path.Combine(server.Folder, "update", "ddns.exe"))
            File.Copy(Path.Combine(built, "mint.exe"), Path.Combine(server.Folder, "update", "ddnsclient.exe"))
            Dim lockFile As String = Path.Combine(folder, "ddns.lock")
            ' The process id that mono-service writes in its lock file; 0 while there is none.
            Dim serviceId As Func(Of Integer) = Function() If(File.Exists(lockFile) AndAlso IsNumeric(File.ReadAllText(lockFile)), CInt(File.ReadAllText(lockFile)), 0)
            Try
                ' Its own process: the updater ends with End.
                Using updater As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(folder, "Updater.exe") & """") With {.UseShellExecute = False})
                    Dim ended As Boolean = updater.WaitForExit(30000)
                    ' A hung updater is killed before the assertion fails, so it cannot outlive
                    ' the test.
                    If Not ended Then updater.Kill()
                    Assert.True(ended)
                End Using
                For Each name As String In New String() {"ddns.exe", "ddnsclient.exe"}
                    ' Each installed file must equal its download byte for byte, including
                    ' ddnsclient.exe, which arrived with a pause in the middle.
                    Assert.Equal(File.ReadAllBytes(Path.Combine(server.Folder, "update", name)), File.ReadAllBytes(Path.Combine(folder, name)))
                Next
                ' No file with the .exu extension may remain after the swap.
                Assert.Empty(Directory.GetFiles(folder, "*.exu"))
                ' ServiceStart started the new ddns.exe under mono-service, whose lock file holds its process id.
                Dim deadline As Date = Now.AddSeconds(20)
                Do While Now < deadline AndAlso serviceId() = 0
                    Threading.Thread.Sleep(100)
                Loop
                ' The extra second catches a service that starts and exits at once.
                Threading.Thread.Sleep(1000)
                Assert.False(Process.GetProcessById(serviceId()).HasExited)
            Finally
                If serviceId() <> 0 Then
                    Try
                        ' GetProcessById throws ArgumentException once the process has ended,
                        ' which is the wanted outcome here.
                        Process.GetProcessById(serviceId()).Kill()
                    Catch ex As ArgumentException
                    End Try
                End If
            End Try
        End Using
    End Sub

End Class
