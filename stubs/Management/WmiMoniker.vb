' Stand-in for the one member of Visual Basic's run-time that 003_Updater needs and that fails under
' Mono: GetObject with a "winmgmts:" path (Mono lacks Marshal.BindToMoniker: error 429). A module in
' the global namespace is found before the imported Microsoft.VisualBasic, so the updater's call binds
' to it unchanged. A winmgmts: path answers with this machine's running processes as WMI's
' Win32_Process instances; any other call goes on to Microsoft.VisualBasic's GetObject.
Public Module WmiMoniker

    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If PathName IsNot Nothing AndAlso PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return New WmiServices
        Return Microsoft.VisualBasic.Interaction.GetObject(PathName, [Class])
    End Function

End Module

''' <summary>What a winmgmts: path names: WMI on this machine.</summary>
Public Class WmiServices

    ''' <summary>The instances of Win32_Process, the one class answered here.</summary>
    Public Function InstancesOf(ByVal className As String) As List(Of Win32Process)
        If String.Compare(className, "win32_process", True) <> 0 Then Throw New NotSupportedException("Only Win32_Process is answered here.")
        Dim found As New List(Of Win32Process)
        For Each running As Process In Process.GetProcesses()
            Try
                found.Add(New Win32Process(running.ProcessName & ".exe"))
            Catch ex As InvalidOperationException
                ' It ended before its name was read.
            End Try
        Next
        Return found
    End Function

End Class

Public Class Win32Process

    ''' <summary>The program's file name, as Windows gives it (under Mono another managed program's is mono-sgen.exe).</summary>
    Public ReadOnly Property Name As String

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

End Class
