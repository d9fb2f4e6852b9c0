Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Net
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.VisualBasic
Imports System.Diagnostics

Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Downloads ddns.exe into ddns.exu; wc1 below does the same for ddnsclient, and both clients
    ''' share the same progress and completion handlers.
    ''' </summary>
    Private wc As WebClient
    Private wc1 As WebClient
    ''' <summary>
    ''' Set by whichever download completes successfully first, so that the second successful
    ''' completion is the one that replaces the executables.
    ''' </summary>
    Private firstDownloaded As Boolean

    ''' <summary>
    ''' Both clients report into the one progress bar, so it shows whichever download raised the
    ''' latest event; a report of 100 resets it to 0, and any exception from setting the value is
    ''' swallowed.
    ''' </summary>
    Private Sub OnDownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        Try
            Dim percentage As Integer = e.ProgressPercentage
            If percentage < 100 Then
                ProgressBar1.Value = percentage
            Else
                ProgressBar1.Value = 0
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnFileDownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        ' A cancelled download does nothing, and an error shows its message and ends the program.
        If e.Cancelled Then
        ElseIf e.Error IsNot Nothing Then
            MsgBox(e.Error.Message, vbCritical)
            End
        ElseIf Not firstDownloaded Then
            ' The other file is still downloading.
            firstDownloaded = True
        Else
            Try
                'All pieces are downloaded. Download complete.
                Dim processes As Process() = Process.GetProcessesByName("DDNS")
                For Each process As Process In processes
                    process.Kill()
                Next
                Dim clientProcesses As Process() = Process.GetProcessesByName("ddnsclient")
                For Each process As Process In clientProcesses
                    process.Kill()
                Next
                ' WMI is polled until no process with each image name remains, because Kill
                ' returns before the process has actually exited.
                Do While IsProcessRunning("localhost", "ddnsclient.exe") <> False
                Loop
                Do While IsProcessRunning("localhost", "ddns.exe") <> False
                Loop

                Dim clientFile As FileInfo = New FileInfo(AppDomain.CurrentDomain.BaseDirectory & "ddnsclient.exe")
                ' The old files are deleted first because RenameFile throws if a file with the new
                ' name already exists.
                clientFile.Delete()
                Dim serviceFile As FileInfo = New FileInfo(AppDomain.CurrentDomain.BaseDirectory & "ddns.exe")
                serviceFile.Delete()

                ' RenameFile takes only the new name, so each renamed file stays in the
                ' application's base directory.
                My.Computer.FileSystem.RenameFile(AppDomain.CurrentDomain.BaseDirectory & "ddns.exu", "ddns.exe")
                My.Computer.FileSystem.RenameFile(AppDomain.CurrentDomain.BaseDirectory & "ddnsclient.exu", "ddnsclient.exe")

                ' After the replacement, ServiceStart.exe is launched and this updater ends.
                Process.Start(AppDomain.CurrentDomain.BaseDirectory & "ServiceStart.exe")

                End
            Catch ex As Exception
                MsgBox(ex.Message, vbCritical)
            End Try
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ProgressBar1.Maximum = 100
        Dim server As String = ""

        ' The server base address comes from the Settings table in progdb.mdb beside the
        ' executable; with several rows the last one read wins, and with none the address stays
        ' empty.
        Dim connection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
        connection.Open()
        Dim command As New OleDbCommand("select Server, UserID From Settings", connection)
        Dim reader As OleDbDataReader
        reader = command.ExecuteReader()
        If reader.HasRows = True Then
            Do While reader.Read()
                server = reader.Item("Server").ToString
            Loop
        End If

        reader.Close()
        connection.Close()

        wc = New WebClient
        wc1 = New WebClient

        ' Without a network connection neither download starts, and the form stays open with an
        ' idle progress bar.
        If My.Computer.Network.IsAvailable Then

            AddHandler wc.DownloadProgressChanged, New DownloadProgressChangedEventHandler(AddressOf OnDownloadProgressChanged)
            AddHandler wc.DownloadFileCompleted, New System.ComponentModel.AsyncCompletedEventHandler(AddressOf Me.OnFileDownloadCompleted)
            ' The URL is the server value followed by "/update/ddns.exe"; the download is saved as
            ' .exu so the running executable is not overwritten while in use.
            wc.DownloadFileAsync(New Uri(server & "/update/ddns.exe"), AppDomain.CurrentDomain.BaseDirectory & "ddns.exu")

            AddHandler wc1.DownloadProgressChanged, New DownloadProgressChangedEventHandler(AddressOf OnDownloadProgressChanged)
            AddHandler wc1.DownloadFileCompleted, New System.ComponentModel.AsyncCompletedEventHandler(AddressOf Me.OnFileDownloadCompleted)
            wc1.DownloadFileAsync(New Uri(server & "/update/ddnsclient.exe"), AppDomain.CurrentDomain.BaseDirectory & "ddnsclient.exu")
        End If
    End Sub

    ''' <summary>
    ''' Late-bound WMI query on the given machine that compares each Win32_Process name
    ''' case-insensitively with strProcess and returns True at the first match.
    ''' </summary>
    Function IsProcessRunning(ByVal strServer, ByVal strProcess)
        Dim objProcess, Objwmi
        IsProcessRunning = False
        Objwmi = GetObject("winmgmts://" & strServer)
        For Each objProcess In Objwmi.InstancesOf("win32_process")
            If UCase(objProcess.name) = UCase(strProcess) Then
                IsProcessRunning = True
                Exit For
            End If
        Next
    End Function
End Class
