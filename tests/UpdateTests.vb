Imports System.Net
Imports System.Net.Sockets

' The on-duty update check against the stand-in update server on a free loopback port.
Public Class UpdateTests
    Inherits HostTest

    ''' <summary>
    ''' Resolved while the current directory is the test's game folder, so the file is deleted with
    ''' it.
    ''' </summary>
    Private ReadOnly versionsFile As String = Path.GetFullPath("versions.txt")
    Private ReadOnly port As Integer = FreePort()
    Private server As HttpListener

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port; the probe releases it so the server can
    ''' bind it.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim free = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return free
    End Function

    ''' <summary>Serves the versions and starts the plug-in pointed at the server.</summary>
    Private Sub StartWith(ParamArray versions As String())
        File.WriteAllLines(versionsFile, versions)
        ' The plug-in's update_server setting points at this server.
        server = UpdateServer.Start(versionsFile, port)
        Start("language=en", "menu_hotkey=F7", "update_server=http://127.0.0.1:" & port)
    End Sub

    ''' <summary>
    ''' Normal duty output with no update notice and no error.
    ''' </summary>
    Private Sub ExpectDutyAsUsual()
        Expect("[notify] GarmeMexs loaded – press F7 to open the menu. F7")
        Expect("callouts registered successfully.")
        ExpectNone("Update available")
        ExpectNone("[error]")
    End Sub

    <Fact>
    Public Sub NewerVersionIsAnnouncedBeforeTheMenuNotice()
        ' Other programs' entries are ignored; only the GarmeMexs version is compared.
        StartWith("Other=3.0", "GarmeMexs=9.9.9.9")
        Run("duty on")
        Dim notice = Expect("[notify] GarmeMexs | Update available | New version: 9.9.9.9")
        Expect("[log] [GarmeMexs - Main] Update available: 9.9.9.9")
        Dim menuNotice = Expect("[notify] GarmeMexs loaded – press F7 to open the menu. F7")
        ' The update notice must come before the menu notice.
        Assert.True(Array.IndexOf(Lines(), notice) < Array.IndexOf(Lines(), menuNotice))
        Expect("callouts registered successfully.")
        server.Stop()
    End Sub

    <Fact>
    Public Sub OwnVersionIsNoUpdate()
        ' The plug-in's own version is not newer, so no update is announced.
        StartWith("GarmeMexs=" & Main.PVersion)
        Run("duty on")
        ExpectDutyAsUsual()
        server.Stop()
    End Sub

    <Fact>
    Public Sub UnlistedProgramOrStoppedServerIsNoUpdate()
        StartWith("Other=9.9.9.9")
        Run("duty on")
        ExpectDutyAsUsual()
        server.Stop()
        ' With the server stopped, the check fails silently and duty still registers callouts a
        ' second time.
        Run("duty off", "duty on")
        Assert.Equal(2, Lines().Count(Function(l) l.Contains("callouts registered successfully.")))
        ExpectNone("Update available")
    End Sub
End Class
