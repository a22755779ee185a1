''' <summary>
''' Checks the plugin as the host loads and shows it. Each test starts the host through StartHost
''' with extra config fields, then reads the plugin's bounds and buttons, the emulator process and
''' the window embedded in its panel. Tests that need no running emulator point DEPATH at a missing
''' path and queue a No answer (a Cancel result) before showing the plugin. After each test, the
''' base class closes the plugin and waits for the emulator to stop.
''' </summary>
Public Class LoadTests
    Inherits PluginTest

    <Fact>
    Public Sub LoadingLaysOutTheWindowedButtonsAndThePanelFromTheSkin()
        StartHost()
        Assert.Equal("PPC Emulator", Plugin.CF_pluginDisplayName)
        ' The plugin is 60 pixels taller than its 800x480 panel. That strip below the panel holds
        ' the buttons, such as RESTART at y 485 with height 50.
        Assert.Equal(New Rectangle(0, 0, 800, 540), Plugin.Bounds)
        Assert.Equal(New Rectangle(0, 0, 800, 480), Panel.Bounds)
        Assert.Equal({"CLOSE", "CRADLE", "OSK", "RESTART", "SCREEN"}, Plugin.Controls.OfType(Of Button)().Select(Function(b) b.Name).OrderBy(Function(n) n))
        Assert.Equal(New Rectangle(160, 485, 155, 50), Plugin.Controls("RESTART").Bounds)
        Assert.Empty(Emulators())
    End Sub

    <Fact>
    Public Sub ShowingThePluginStartsTheEmulatorWithTheColdBootCommandLineAndEmbedsItsWindow()
        StartHost("DISPLAYSIZE=640x480", "NETWORK=02FC00000001", "SERIAL0=COM3")
        Plugin.CF_pluginShow()
        Dim window As Integer = EmbeddedWindow()
        Assert.Equal(Title, New CF_PPC_Emulator.API().GetWindowText(window))
        ' /proc cmdline separates arguments with NUL characters. Turning them into spaces lets one
        ' Contains check the whole argument sequence.
        Dim commandLine As String = IO.File.ReadAllText("/proc/" & Emulators().Single().Id & "/cmdline").Replace(ChrW(0), " ")
        ' DISPLAYSIZE 640x480 reaches the emulator as /video 640x480x16.
        Assert.Contains(" /video 640x480x16 /memsize 256 /vmname " & Title & " /sharedfolder " & IO.Path.GetFullPath("shared") & " /p 02FC00000001 /u0 COM3", commandLine)
        Assert.True(WaitFor(Function() Geometry(window) = "-3,-49,646,535"))
    End Sub
    <Fact>
    Public Sub TheScreenButtonSwitchesToTheFullScreenLayoutAndBack()
        StartHost("DEPATH=missing")
        Answer("No")
        Plugin.CF_pluginShow()
        Click("SCREEN")
        Assert.Equal(New Rectangle(0, 0, 800, 600), Plugin.Bounds)
        Assert.Equal(New Rectangle(0, 0, 720, 600), Panel.Bounds)
        Assert.Equal({"FULLCLOSE", "FULLCRADLE", "FULLOSK", "FULLRESTART", "FULLSCREEN"}, Plugin.Controls.OfType(Of Button)().Select(Function(b) b.Name).OrderBy(Function(n) n))
        Click("FULLSCREEN")
        Assert.Equal(New Rectangle(0, 0, 800, 540), Plugin.Bounds)
        Assert.Equal(New Rectangle(0, 0, 800, 480), Panel.Bounds)
        Assert.NotNull(Plugin.Controls("SCREEN"))
    End Sub

    <Fact>
    Public Sub TheCradleButtonTogglesTheCradledState()
        StartHost("DEPATH=missing")
        Answer("No")
        Plugin.CF_pluginShow()
        ' The cradled state has no public accessor, so the private field is read by reflection.
        Dim cradled As Reflection.FieldInfo = Plugin.GetType().GetField("PPC_isCradled", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Click("CRADLE")
        Assert.True(CBool(cradled.GetValue(Plugin)))
        Click("CRADLE")
        Assert.False(CBool(cradled.GetValue(Plugin)))
    End Sub
End Class
