' Runs three endless background loops, each on a thread started by Update_IP, Chk_up or IP_up.
' IP_Update polls the Settings table in progdb.mdb, found in the program's base directory, every
' ten seconds, copies Hours and Minutes into Functions, and calls Send_Updates whenever CheckDaily
' accepts LastUpdated. Dom_Sync calls ReadDoms every two minutes, and Detection_Sync calls
' Maintain_IP_Detect every minute. An exception ends its loop for good after CreateError logs it.
Imports System.Threading
Imports System.Data.OleDb
Public Class UpThread
    Private objThread As Thread
    Dim ChkThread As Thread
    Dim ipThread As Thread
    Dim Conn As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & AppDomain.CurrentDomain.BaseDirectory & "progdb.mdb;")
    Dim SQL As OleDbCommand
    Dim RSet As OleDbDataReader
    Private LastUpdated As String
    Public Sub Update_IP()
        Dim objStart As New ThreadStart(AddressOf IP_Update)
        objThread = New Thread(objStart)
        objThread.Start()
    End Sub

    Public Sub IP_Update()
        Try
            SQL = New OleDbCommand("select Hours, Minutes From Settings", Conn)
            ' The connection opens once and stays open across every pass; only the Finally closes
            ' it.
            Conn.Open()

            While True
                RSet = SQL.ExecuteReader
                If RSet.HasRows Then
                    ' If Settings holds several rows, the last row read wins.
                    While RSet.Read
                        Functions.Hours = RSet.Item("Hours").ToString
                        Functions.Minutes = RSet.Item("Minutes").ToString
                    End While

                    ' The first pass seeds LastUpdated with the current short time, so CheckDaily
                    ' always has a time to compare.
                    If LastUpdated = "" Then
                        LastUpdated = FormatDateTime(TimeOfDay, DateFormat.ShortTime)
                    End If

                    If Functions.CheckDaily(LastUpdated) Then
                        Functions.Send_Updates()
                        LastUpdated = FormatDateTime(TimeOfDay, DateFormat.ShortTime)
                    End If
                End If

                ' Closing the reader lets the same command run again on the still-open connection.
                RSet.Close()
                Thread.Sleep(10000)
            End While
        Catch
            Functions.CreateError(Err.Description & " " & Err.Source, Err.Number)
        Finally
            Conn.Close()
        End Try
    End Sub

    Public Sub Dom_Sync()
        Try
            While True
                Functions.ReadDoms()
                Thread.Sleep(120000)
            End While

        Catch
            Functions.CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try

    End Sub

    Public Sub Detection_Sync()
        Try
            While True
                Functions.Maintain_IP_Detect()
                Thread.Sleep(60000)
            End While
        Catch
            Functions.CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Sub

    Public Sub Chk_up()
        Dim objStart As New ThreadStart(AddressOf Dom_Sync)
        ChkThread = New Thread(objStart)
        ChkThread.Start()
    End Sub

    Public Sub IP_up()
        Dim objStart As New ThreadStart(AddressOf Detection_Sync)
        ipThread = New Thread(objStart)
        ipThread.Start()
    End Sub
End Class
