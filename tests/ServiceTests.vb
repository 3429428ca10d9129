Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess
Imports System.Text
Imports Xunit

Public Class ServiceTests
    Private ReadOnly bin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' A fresh temporary folder for each test instance, holding the Mono registry, the service
    ''' copy, the lock file and the release folder; the service test deletes it when it ends.
    ''' </summary>
    Private ReadOnly run As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Private ReadOnly service As String = Path.Combine(run, "service")
    ''' <summary>
    ''' The file the test reads and writes directly as the service's registry values under
    ''' MONO_REGISTRY_PATH.
    ''' </summary>
    Private ReadOnly valuesFile As String = Path.Combine(run, "registry", "LocalMachine", "software", "pcinforeporter", "values.xml")

    Private Function Mono(arguments As String) As Process
        ' The working directory is bin, so relative names such as PartialReceiver.exe resolve
        ' there.
        Dim info As New ProcessStartInfo("mono", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .WorkingDirectory = bin}
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(run, "registry")
        ' Mono's IO map makes file paths match regardless of case and separators.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    Private Sub SetValue(name As String, value As String)
        ' With no file yet, a bare values root is started.
        Dim values As XElement = If(File.Exists(valuesFile), XElement.Load(valuesFile), <values/>)
        ' Removing the old entry keeps each name to one element, which the Single in GetValue
        ' needs; GetValue throws when the name is absent.
        values.Elements().Where(Function(v) v.@name = name).Remove()
        values.Add(<value name=<%= name %> type="string"><%= value %></value>)
        Directory.CreateDirectory(Path.GetDirectoryName(valuesFile))
        values.Save(valuesFile)
    End Sub

    Private Function GetValue(name As String) As String
        Return XElement.Load(valuesFile).Elements().Single(Function(v) v.@name = name).Value
    End Function

    ' Starts the service as the start does, reads its output up to lastLine (PcInfoReporter's line unless given), then
    ' stops it with TERM once Mono, which writes its registry to disk some seconds after a change, has saved the serial.
    Private Function RunService(Optional lastLine As String = "PcInfoReporter.exe -r") As String
        Dim process As Process = Mono(String.Format("""{0}"" -l:""{1}"" ""{2}""", Path.Combine(service, "mono-service.exe"), Path.Combine(run, "lock"), Path.Combine(service, "PcInfoReporterUpdater.exe")))
        Dim output As New StringBuilder()
        Dim reading As Task = Task.Run(Sub()
                                           Dim line As String
                                           Do
                                               ' ReadLine gives Nothing at end of output, which
                                               ' also ends the loop, so a service that exits early
                                               ' does not hang the task.
                                               line = process.StandardOutput.ReadLine()
                                               output.AppendLine(line)
                                           Loop Until line Is Nothing OrElse line.StartsWith(lastLine)
                                       End Sub)
        ' End of output without lastLine, or 60 seconds passing, leaves reported False.
        Dim reported As Boolean = reading.Wait(60000) AndAlso output.ToString().Contains(lastLine)
        Threading.Thread.Sleep(5000)
        Diagnostics.Process.Start("kill", "-TERM " & process.Id).WaitForExit()
        Dim stopped As Boolean = process.WaitForExit(60000)
        ' A service still running after 60 seconds is killed so it does not outlive the test, and
        ' the assertion below then fails.
        If Not stopped Then process.Kill()
        Assert.True(reported AndAlso stopped, "no report, or no stop on TERM: " & output.ToString())
        Return output.ToString()
    End Function

    <Fact>
    Public Sub InstallerInstallsTheServiceThatRuns()
        Dim installer As ServiceInstaller = New MyProjectInstaller().Installers.OfType(Of ServiceInstaller)().Single()
        ' The installer must register the name the service class itself carries.
        Assert.Equal(New Global.PcInfoReporterUpdater.PcInfoReporterUpdater().ServiceName, installer.ServiceName)
        ' Installs and then uninstalls; each must finish within 60 seconds and write nothing to
        ' standard error.
        For Each argument As String In {"-i", "-u"}
            Dim process As Process = Mono("PcInfoReporterUpdater.exe " & argument)
            Assert.True(process.WaitForExit(60000))
            Assert.Equal("", process.StandardError.ReadToEnd())
        Next
    End Sub

    <Fact>
    Public Sub ServiceUpdatesRegistersItsSerialReportsAndStops()
        ' Port 0 lets the system pick a free loopback port, released again for PartialReceiver to
        ' bind.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Directory.CreateDirectory(Path.Combine(run, "release"))
        Directory.CreateDirectory(service)
        ' The release folder holds only PcInfoReporter.exe, so the served zip contains just that
        ' file.
        File.Copy(Path.Combine(bin, "PcInfoReporter.exe"), Path.Combine(run, "release", "PcInfoReporter.exe"))
        ' The service folder starts without PcInfoReporter.exe, so the first run has to fetch it.
        For Each name As String In {"PcInfoReporterUpdater.exe", "MSXML2.dll", "DotNetZip.dll"}
            File.Copy(Path.Combine(bin, name), Path.Combine(service, name))
        Next
        File.Copy("/usr/lib/mono/4.5/mono-service.exe", Path.Combine(service, "mono-service.exe"))
        SetValue("ip_server", "127.0.0.1:" & port)
        Dim server As Process = Mono(String.Format("PartialReceiver.exe {0} 2.0.0.0 ""{1}""", port, Path.Combine(run, "release")))
        Try
            ' Waiting for the listening line ensures the server accepts requests before the
            ' service starts.
            server.StandardOutput.ReadLine()
            Dim output As String = RunService()
            Assert.Contains("PcInfoReporter no esta actualizado.", output)
            Assert.True(File.Exists(Path.Combine(service, "PcInfoReporter.exe")))
            Assert.False(File.Exists(Path.Combine(service, "PcInfoReporter.zip")))
            Dim serial As String = GetValue("serial_pc")
            ' Serials from PartialReceiver are Guids in "N" format, 32 lowercase hex digits.
            Assert.Matches("^[0-9a-f]{32}$", serial)

            ' Storing the latest version makes get_version.php answer "no", and the serial must
            ' stay as it was.
            SetValue("version", "2.0.0.0")
            Assert.Contains("PcInfoReporter esta actualizado.", RunService())
            Assert.Equal(serial, GetValue("serial_pc"))

            ' PartialReceiver never issued this serial, so it answers with a new one instead of
            ' "false".
            SetValue("serial_pc", "not-issued")
            RunService()
            Assert.Matches("^[0-9a-f]{32}$", GetValue("serial_pc"))

            File.Delete(Path.Combine(service, "PcInfoReporter.exe"))
            ' Waits only for the up-to-date line, since no reporter line is expected here.
            RunService("PcInfoReporter esta actualizado.")
        Finally
            ' Runs even after a failed assertion, so the server and the temporary folder do not
            ' remain.
            server.Kill()
            Directory.Delete(run, True)
        End Try
    End Sub
End Class
