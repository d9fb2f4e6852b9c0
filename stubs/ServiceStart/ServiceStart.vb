' Stand-in for ServiceStart.exe, the product's program that the updater (003_Updater) starts from its
' own folder once it has swapped in the new ddns.exe. There is no Windows service controller here, so
' it starts that ddns.exe the way this machine runs services: under mono-service, in the background,
' with this folder as working directory and the lock file ddns.lock here (it then holds the service's
' process id). Then it ends.
Imports System.IO

Module ServiceStart

    Sub Main()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim service As New ProcessStartInfo("mono-service", String.Format("""-l:{0}"" ""-d:{1}"" ""{2}""",
            Path.Combine(folder, "ddns.lock"), folder, Path.Combine(folder, "ddns.exe")))
        service.UseShellExecute = False
        Process.Start(service)
    End Sub

End Module
