' Runs three endless background loops, each on its own thread, so the service's start call can
' return quickly. One loads scheduling settings from an XML file, copies hours and minutes into
' Functions every 10 seconds, and sends updates when Functions.CheckDaily approves the last send
' time. The other two periodically call Functions.ReadDoms and Functions.Maintain_IP_Detect. Any
' exception ends that loop after it is logged through Functions.CreateError.
Imports System.Threading
Imports System.Xml
Imports System.ServiceProcess
Public Class UpThread
    Dim objThread As Thread
    Dim ChkThread As Thread
    Dim ipThread As Thread
    Dim LastUpdated As String
    Sub Update_IP()
        Dim ts As ThreadStart = AddressOf IP_Update
        objThread = New Thread(ts)
        objThread.Start()
    End Sub

    Sub IP_Update()
        Dim Xdoc As New XmlDocument()
        ' With no resolver, the document does not fetch external entities or DTDs while loading.
        Xdoc.XmlResolver = Nothing
        Try
            Xdoc.Load("c:\\mintdata\\mintdns.xml")
            While True
                Dim SettingsNode As XmlNode = Xdoc.SelectSingleNode("main/settings")
                ' A missing settings node ends this thread without logging anything.
                If SettingsNode Is Nothing Then
                    Exit Sub
                End If
                'The first element is ID,skip
                Functions.Hours = SettingsNode.ChildNodes(1).InnerText
                Functions.Minutes = SettingsNode.ChildNodes(2).InnerText
                ' LastUpdated holds the last send time as short time text, e.g. "14:30", and is empty
                ' only on the first pass.
                If LastUpdated = "" Then
                    LastUpdated = FormatDateTime(TimeOfDay, DateFormat.ShortTime)
                End If
                If Functions.CheckDaily(LastUpdated) Then
                    Functions.Maintain_IP_Detect()
                    Functions.Send_Updates()
                    LastUpdated = FormatDateTime(TimeOfDay, DateFormat.ShortTime)
                End If
                ' 10000 ms, so the schedule is checked every 10 seconds.
                Thread.Sleep(10000)
            End While
        Catch
            Functions.CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Sub

    Sub Dom_Sync()
        Try
            While True
                Functions.ReadDoms()
                ' 1800000 ms is 30 minutes between syncs.
                Thread.Sleep(1800000)
            End While
        Catch
            Functions.CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try

    End Sub

    Sub Detection_Sync()
        Try
            While True
                Functions.Maintain_IP_Detect()
                ' 300000 ms is 5 minutes between detection passes.
                Thread.Sleep(300000)
            End While
        Catch
            Functions.CreateError(Err.Description & " " & Err.Source, Err.Number)
        End Try
    End Sub

    ''' <summary>
    ''' Starts Dom_Sync on a new thread and returns at once.
    ''' </summary>
    Sub Chk_up()
        Dim ts As ThreadStart = AddressOf Dom_Sync
        ChkThread = New Thread(ts)
        ChkThread.Start()
    End Sub
    Sub IP_up()
        Dim ts As ThreadStart = AddressOf Detection_Sync
        ipThread = New Thread(ts)
        ipThread.Start()
    End Sub
End Class
