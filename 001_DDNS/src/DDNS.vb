Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Threading
Imports System.Configuration.Install

''' <summary>
''' The service name here must match ServiceInstaller1.ServiceName in the installer, or the service
''' controller cannot start this class.
''' </summary>
Public Class DDNS
    Inherits System.ServiceProcess.ServiceBase

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()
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
  Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New DDNS}
        ' Run blocks for the life of the service and hands the DDNS instance to the service
        ' controller.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)


  End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    Private Hours As Int16
    Private Minutes As Int16

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        ' DDNS
        ' 
        Me.CanHandlePowerEvent = True
        Me.CanPauseAndContinue = True
        Me.ServiceName = "DDNS Enterprise Client"

    End Sub

    ' Set things in motion so your service can do its work.
    Protected Overrides Sub OnStart(ByVal args() As String)
        'the function should run in mutithread way.just come back quick for the timer event
        Dim t1 As New UpThread()
        Dim t2 As New UpThread()
        Dim t3 As New UpThread()
        ' Update_IP starts its own thread and returns at once, so OnStart comes back quickly as
        ' the service controller expects.
        t1.Update_IP()
        t2.Chk_up()
        t3.IP_up()
        ' This runs on the start thread once per start, alongside the worker threads started above.
        Functions.Send_Updates()

    End Sub
    ' Stop this service.
    Protected Overrides Sub OnStop()
        ' Insert code here to make your service stop working.
    End Sub

End Class
