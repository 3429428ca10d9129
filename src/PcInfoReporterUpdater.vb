Imports MSXML2
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Ionic.Zip
''' <summary>
''' Registers the service with the installer: it runs under the LocalSystem account, starts
''' automatically, and uses the same service name the service class sets in its constructor, so
''' install and runtime refer to one service.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class MyProjectInstaller
    Inherits System.Configuration.Install.Installer

    Private serviceInstaller As ServiceProcess.ServiceInstaller
    Private processInstaller As ServiceProcess.ServiceProcessInstaller

    Public Sub New()
        MyBase.New()

        processInstaller = New ServiceProcess.ServiceProcessInstaller()
        serviceInstaller = New ServiceProcess.ServiceInstaller()

        'Here you can set properties
        processInstaller.Account = ServiceProcess.ServiceAccount.LocalSystem
        serviceInstaller.StartType = ServiceProcess.ServiceStartMode.Automatic
        serviceInstaller.ServiceName = "PcInfoReporter"

        ' ManagedInstallerClass, called from Main for -i and -u, finds this class through its
        ' RunInstaller attribute and runs both installers added here.
        Me.Installers.Add(serviceInstaller)
        Me.Installers.Add(processInstaller)

    End Sub

End Class

''' <summary>
''' A Windows service whose work runs on a background thread in three stages. First it asks the
''' server whether a newer version exists and unpacks it next to the executable. Then it gets or
''' refreshes a serial number kept in the registry. Finally it launches PcInfoReporter.exe with -r
''' in a timed loop.
''' </summary>
Public Class PcInfoReporterUpdater
    Inherits ServiceProcess.ServiceBase

    ''' <summary>
    ''' Minutes to sleep between reporter runs; set to 30 just before the loop starts.
    ''' </summary>
    Private waitMin As Integer
    Private serviceThread As Thread
    ''' <summary>
    ''' False only while the reporter child process runs, and OnStop polls it. It starts True so a
    ''' stop before the first run does not wait.
    ''' </summary>
    Private serviceCanStop As Boolean = True

    Public Sub New()
        Me.ServiceName = "PcInfoReporter"
        Me.CanPauseAndContinue = True
        Me.AutoLog = False
    End Sub

    ''' <summary>
    ''' Each stage has its own Try, so a failed update or serial request still reaches the reporting
    ''' loop. Only missing server configuration ends the thread early.
    ''' </summary>
    Public Sub startService()
        Dim serverPath As String = "pcinfo-dev/PartialReceiver"
        Dim http As XMLHTTP
        Dim params As String
        Dim proc As Process
        Dim ipServer As String
        Dim version As String

        Try
            ' If the pcinforeporter key or its ip_server value is missing, the call chain throws
            ' and the sub returns without doing anything. The version falls back to the assembly
            ' version when the registry has none.
            Dim softwareKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE")
            ipServer = softwareKey.OpenSubKey("pcinforeporter").GetValue("ip_server").ToString()
            version = CStr(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\pcinforeporter", "version", My.Application.Info.Version.ToString()))
        Catch ex As Exception
            Exit Sub
        End Try

        Try
            http = New XMLHTTP
            params = "version=" & version
            ' The third argument False makes the request synchronous, so status and responseText
            ' are ready when send returns.
            http.open("POST", "http://" & ipServer & "/" & serverPath & "/get_version.php", False)
            http.setRequestHeader("Content-type", "application/x-www-form-urlencoded")
            http.setRequestHeader("Content-length", CStr(Len(params)))
            http.setRequestHeader("Connection", "close")
            http.send(params)
            If http.status <> 200 Then
                Throw New Exception()
            End If
            ' A reply of "no" means up to date; any other body is used as the download URL of a
            ' zip.
            If http.responseText = "no" Then
                Console.WriteLine("PcInfoReporter esta actualizado.")
            Else
                Dim zipPath As String = Application.StartupPath & "\PcInfoReporter.zip"
                Dim extractPath As String = Application.StartupPath
                Console.WriteLine("PcInfoReporter no esta actualizado.")
                ' Removes a zip left over from an earlier run, because DownloadFile by default
                ' refuses to overwrite an existing file.
                If File.Exists(zipPath) Then
                    File.Delete(zipPath)
                End If
                My.Computer.Network.DownloadFile(http.responseText, zipPath)
                Using zip As ZipFile = ZipFile.Read(zipPath)
                    For Each entry As ZipEntry In zip
                        ' Entries overwrite files in the startup folder, including the
                        ' PcInfoReporter.exe launched below, so an update applies from the first
                        ' run.
                        entry.Extract(extractPath, ExtractExistingFileAction.OverwriteSilently)
                    Next
                End Using
                File.Delete(zipPath)
            End If
        Catch ex As Exception
        End Try

        Try
            Dim serial As Object = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\pcinforeporter", "serial_pc", Nothing)
            ' With no stored serial, the server is asked for a new one and whatever body comes
            ' back is stored.
            If serial Is Nothing Then
                http = New XMLHTTP
                params = "get_serial=true"
                http.open("POST", "http://" & ipServer & "/" & serverPath & "/change_serial.php", False)
                http.setRequestHeader("Content-type", "application/x-www-form-urlencoded")
                http.setRequestHeader("Content-length", CStr(Len(params)))
                http.setRequestHeader("Connection", "close")
                http.send(params)
                My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\pcinforeporter", "serial_pc", http.responseText)
            Else
                http = New XMLHTTP
                params = "serial=" & serial & "&change_serial=true"
                http.open("POST", "http://" & ipServer & "/" & serverPath & "/change_serial.php", False)
                http.setRequestHeader("Content-type", "application/x-www-form-urlencoded")
                http.setRequestHeader("Content-length", CStr(Len(params)))
                http.setRequestHeader("Connection", "close")
                http.send(params)
                If http.status <> 200 Then
                    Throw New Exception()
                End If
                ' A reply of "false" keeps the current serial; any other reply replaces it.
                If http.responseText <> "false" Then
                    My.Computer.Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\pcinforeporter", "serial_pc", http.responseText)
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            waitMin = 30
            Do
                serviceCanStop = False
                proc = New Process()
                Dim startInfo As New ProcessStartInfo(Application.StartupPath & "\PcInfoReporter.exe")
                startInfo.Arguments = "-r"
                proc.StartInfo = startInfo
                proc.Start()
                ' The next run starts waitMin minutes after this one ends. For example, a 5-minute
                ' run gives a 35-minute cycle.
                proc.WaitForExit()
                proc.Dispose()
                serviceCanStop = True
                ' 30 * 1000 * 60 = 1,800,000 milliseconds.
                Thread.Sleep(waitMin * 1000 * 60)
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moving the work to its own thread lets OnStart return promptly to the service control
    ''' manager.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        serviceThread = New Thread(AddressOf startService)
        serviceThread.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' Checks once per second while a reporter run is in progress, and stops waiting if the
        ' thread has already ended.
        Do While Not serviceCanStop AndAlso serviceThread.IsAlive
            Thread.Sleep(1000)
        Loop
        serviceThread.Abort()
    End Sub

    ''' <summary>
    ''' Runs as a service when started without arguments. -i first uninstalls any earlier
    ''' registration, ignoring failure, and then installs; -u only uninstalls. Errors print their
    ''' message and set the exit code to 1.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main(ByVal cmdArgs() As String)
        Try
            If cmdArgs.Length > 0 Then
                Select Case cmdArgs(0)
                    Case "-i"
                        Try
                            System.Configuration.Install.ManagedInstallerClass.InstallHelper(Split("/u," & Reflection.Assembly.GetExecutingAssembly().Location, ","))
                        Catch ex As Exception
                        End Try
                        System.Configuration.Install.ManagedInstallerClass.InstallHelper(Split("/i," & Reflection.Assembly.GetExecutingAssembly().Location, ","))
                    Case "-u"
                        System.Configuration.Install.ManagedInstallerClass.InstallHelper(Split("/u," & Reflection.Assembly.GetExecutingAssembly().Location, ","))
                End Select
            Else
                ServiceProcess.ServiceBase.Run(New PcInfoReporterUpdater())
            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Environment.ExitCode = 1
        End Try
    End Sub

End Class
