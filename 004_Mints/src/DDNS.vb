Imports System.ServiceProcess

Public Class DDNS
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DDNS}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'DDNS
        '
        Me.CanHandlePowerEvent = True
        Me.CanPauseAndContinue = True
        Me.ServiceName = "DDNS Enterprise Client"

    End Sub

#End Region
    Dim Hours As Short, Minutes As Short

    ''' <summary>
    ''' OnStart must return quickly, so each loop runs on its own thread. Each thread gets its own
    ''' UpThread and therefore its own database connection.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args As String())
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Dim UpdateIP As New UpThread
        ' The threads are never stopped or joined here, and nothing waits for them to finish.
        Dim Chk_Up As UpThread
        Dim IP_up As New UpThread
        Chk_Up = New UpThread
        Chk_Up.Chk_up()
        IP_up.IP_up()
        UpdateIP.Update_IP()
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub

End Class
