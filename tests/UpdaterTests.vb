Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>Runs stubs/UpdateServer, the update service's replacement, on a free port while the tests run.</summary>
Public Class UpdateServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test output folder is stubs/UpdateServer/www, whose files the server
    ''' serves and whose cms/Installwpf/SoftCRMSetup.msi line sets the offered version.
    ''' </summary>
    Public ReadOnly Folder As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../stubs/UpdateServer/www"))
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly _service As Process

    Public Sub New()
        ' The folder is quoted so a path with spaces stays one argument to the server.
        _service = Process.Start(New ProcessStartInfo("mono", String.Format("UpdateServer.exe {0} ""{1}""", Port, Folder)) With {
            .UseShellExecute = False, .WorkingDirectory = AppContext.BaseDirectory})
        ' The constructor polls for up to about 10 seconds (100 tries, 100 ms apart) until the
        ' server accepts a TCP connection, and returns without error even if it never does.
        For attempt = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Binding port 0 makes the system pick an unused loopback port; the probe is stopped so the
    ''' server can take it, or so nothing listens there.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _service.Kill()
    End Sub
End Class

''' <summary>Runs the built SoftCrmUpdater.exe under mono, as its users do, in a fresh working folder.</summary>
Public Class UpdaterTests
    Implements IClassFixture(Of UpdateServiceFixture)

    ''' <summary>
    ''' Backslashes are ordinary file-name characters on the Unix hosts these tests need
    ''' (/bin/sleep, chmod), so each data file becomes one file in _work whose name begins with this
    ''' text.
    ''' </summary>
    Private Const DataDir = "C:\ProgramData\SoftCRMaS\"
    Private ReadOnly _service As UpdateServiceFixture
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own empty random folder.
    ''' </summary>
    Private ReadOnly _work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    Private ReadOnly _updater As String = Path.Combine(AppContext.BaseDirectory, "SoftCrmUpdater.exe")

    Public Sub New(service As UpdateServiceFixture)
        _service = service
    End Sub

    Private Function Served(file As String) As String
        Return Path.Combine(_service.Folder, "cms", "Installwpf", file)
    End Function

    Private Sub Prepare(port As Integer, installedVersion As String)
        File.WriteAllText(Path.Combine(_work, DataDir & "SoftCRMData.ini"), "[SoftCRMaS]" & vbCrLf & "WebServiceServer=http://127.0.0.1:" & port & "/" & vbCrLf)
        ' Prepare writes one installed SoftCRM product in the
        ' ProductCode;ProductName;ProductVersion form the WindowsInstaller stub reads.
        File.WriteAllText(Path.Combine(_work, "products.txt"), "{6F1C1B5E-0D2A-4C1B-9E5A-50F7C0A1D2E3};SoftCRM;" & installedVersion & vbLf)
    End Sub

    Private Sub RunUpdater(Optional variable As String = Nothing, Optional value As String = Nothing)
        Dim start As New ProcessStartInfo("mono", """" & _updater & """") With {.UseShellExecute = False, .WorkingDirectory = _work}
        If variable IsNot Nothing Then start.EnvironmentVariables(variable) = value
        Using updater = Process.Start(start)
            Assert.True(updater.WaitForExit(60000), "the updater did not exit by itself")
            Assert.Equal(0, updater.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub UpdateClosesSoftCrmInstallsTheNewVersionAndStartsItAgain()
        Prepare(_service.Port, "1.0.0.0")
        ' A copy of sleep named SoftCRMAs and run for 60 seconds stands for a running SoftCRM,
        ' which the updater must end; the test allows it 5 seconds.
        File.Copy("/bin/sleep", Path.Combine(_work, "SoftCRMAs"))
        Process.Start("chmod", "+x """ & Path.Combine(_work, "SoftCRMAs") & """").WaitForExit()
        Dim softCrm = Process.Start(New ProcessStartInfo(Path.Combine(_work, "SoftCRMAs"), "60") With {.UseShellExecute = False})
        ' CreateDirectory returns ProgramFiles/SoftCRM, and Parent gives the ProgramFiles folder
        ' handed over as ProgramFiles(x86).
        Dim programFiles = Directory.CreateDirectory(Path.Combine(_work, "ProgramFiles", "SoftCRM")).Parent.FullName
        File.WriteAllText(Path.Combine(programFiles, "SoftCRM", "SoftCRMaS.exe"), "#!/bin/sh" & vbLf & "echo started > SoftCRM.started" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(programFiles, "SoftCRM", "SoftCRMaS.exe") & """").WaitForExit()

        RunUpdater("ProgramFiles(x86)", programFiles)

        Assert.True(softCrm.WaitForExit(5000), "SoftCRM was not closed")
        Assert.Equal(File.ReadAllBytes(Served("SoftCRMSetup.msi")), File.ReadAllBytes(Path.Combine(_work, DataDir & "SoftCRMSetup.msi")))
        ' products.txt can equal the package line only if InstallProduct replaced the prepared
        ' line, which it does only when both have the same ProductCode.
        Assert.Equal(File.ReadAllText(Served("SoftCRMSetup.msi")).Trim, File.ReadAllText(Path.Combine(_work, "products.txt")).Trim)
        Dim mark = Path.Combine(_work, "SoftCRM.started")
        ' The restarted script writes its mark in its working directory; it is awaited for up to 5
        ' seconds (50 × 100 ms).
        For attempt = 1 To 50
            If File.Exists(mark) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.True(File.Exists(mark), "SoftCRM was not started again")
    End Sub

    <Fact>
    Public Sub UpToDateDownloadsNothing()
        ' Giving the installed product the package's own version makes the server's installed <
        ' package test false, so it answers false.
        Prepare(_service.Port, File.ReadAllText(Served("SoftCRMSetup.msi")).Trim.Split(";"c)(2))

        RunUpdater()

        Assert.False(File.Exists(Path.Combine(_work, DataDir & "SoftCRMSetup.msi")))
    End Sub

    <Fact>
    Public Sub FirstRunWritesTheIniAndDownloadsBothImages()
        ' With no ini, the updater uses its default server; http_proxy sends those requests to the
        ' update server, which serves them by path from its folder.
        RunUpdater("http_proxy", "http://127.0.0.1:" & _service.Port & "/")

        Dim ini = File.ReadAllText(Path.Combine(_work, DataDir & "SoftCRMData.ini"))
        Assert.StartsWith("[SoftCRMaS]" & vbCrLf & "WebServiceServer=http://www.updates.example/" & vbCrLf, ini)
        Assert.Equal(File.ReadAllBytes(Served("main_bkg_1.png")), File.ReadAllBytes(Path.Combine(_work, DataDir & "main_bkg.png")))
        Assert.Equal(File.ReadAllBytes(Served("soft-crm-logo2.png")), File.ReadAllBytes(Path.Combine(_work, DataDir & "soft-crm-logo.png")))
    End Sub

    <Fact>
    Public Sub AnUnreachableServiceIsLogged()
        ' A port just freed by FreePort has nothing listening, so the connection is refused.
        Prepare(UpdateServiceFixture.FreePort(), "1.0.0.0")
        ' No separator comes between the product version and err_log.txt, so the log file's name
        ' begins with the version.
        Dim log = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "/SoftCRMaS/SoftCrmUpdater/" &
            FileVersionInfo.GetVersionInfo(_updater).ProductVersion & "err_log.txt"
        ' Only text appended after this length is checked, so entries from earlier runs cannot
        ' pass the test.
        Dim before = If(File.Exists(log), File.ReadAllText(log).Length, 0)

        RunUpdater()

        Assert.Contains("Connection refused", File.ReadAllText(log).Substring(before))
    End Sub

End Class
