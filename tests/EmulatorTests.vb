Imports System.IO

''' <summary>
''' Each test starts the host with KEY=value settings, then drives the plugin through its buttons,
''' its setup dialog and queued answers, and checks the emulator processes it starts.
''' </summary>
Public Class EmulatorTests
    Inherits PluginTest

    ''' <summary>
    ''' /proc/&lt;pid&gt;/cmdline ends every argument with a NUL byte, so "DeviceEmulator", "/s",
    ''' "x" become "DeviceEmulator /s x " with a trailing space, which is why the command-line
    ''' assertions end in a space.
    ''' </summary>
    Private Shared Function CommandLine(ByVal emulator As Process) As String
        Return File.ReadAllText("/proc/" & emulator.Id & "/cmdline").Replace(ChrW(0), " ")
    End Function

    Private Function ShowAndEmbed() As Integer
        Plugin.CF_pluginShow()
        Return EmbeddedWindow()
    End Function

    <Fact>
    Public Sub RunOnStartupStartsTheEmulatorAtOnceAndParksItsWindowOffScreen()
        StartHost("RUNONSTARTUP=True")
        ' The window sits at -806,-535 and is 800 by 480, so its right edge is at -6 and its
        ' bottom at -55, wholly above and left of the screen origin.
        Assert.True(WaitFor(Function() Geometry(New CF_PPC_Emulator.API().FindWindow(Nothing, Title)).StartsWith("-806,-535,800,480")))
        Assert.False(Plugin.Visible)
    End Sub

    <Fact>
    Public Sub EachMissingFileOrFolderAsksAndOffersTheSetupWhereItIsChosen()
        ' From the shipped settings, which name no emulator, cold-boot image or shared folder.
        StartHost("DEPATH=", "COLDBOOT=", "SHAREDFOLDER=")
        ' Each round splits into question key, setup row and name to choose: "MSG2 BUTTON2
        ' boot.bin" gives MSG2, BUTTON2 and boot.bin, and PPCEMULATOR/MSG2 must then have been
        ' asked.
        Dim rounds As String() = {"MSG1 BUTTON1 DeviceEmulator", "MSG2 BUTTON2 boot.bin", "MSG3 BUTTON3 shared"}
        For round As Integer = 0 To 2
            Dim field As String() = rounds(round).Split(" "c)
            Plugin.Visible = False
            Answer("Yes")
            Setup(Sub(form)
                      Press(form, "FORWARD")
                      ' The chooser lists the current folder, the run folder, with full paths as values.
                      Press(form, field(1), field(2))
                      Assert.Equal(Path.GetFullPath(field(2)), Shown(form, field(1)))
                      ' Overwrite; the next missing one's question is declined, and asked again next round.
                      Press(form, "OK", If(round < 2, {"Yes", "No"}, {"Yes"}))
                  End Sub, AddressOf Plugin.CF_pluginShow)
            Assert.True(Asked("PPCEMULATOR/" & field(0)))
        Next
        EmbeddedWindow()
    End Sub

    <Fact>
    Public Sub CloseWithSaveWritesTheStateAndTheNextStartRestoresIt()
        StartHost()
        ShowAndEmbed()
        Answer("Yes", "Yes")
        Click("CLOSE")
        Assert.True(Stopped())
        Assert.Contains("vmname=" & Title, File.ReadAllText(StateFile))
        Plugin.Visible = False
        Dim window As Integer = ShowAndEmbed()
        Assert.EndsWith("DeviceEmulator /nosecurityprompt /s " & Path.Combine(Application.StartupPath, StateFile) & " ", CommandLine(Emulators().Single()))
        Assert.Equal(Title, New CF_PPC_Emulator.API().GetWindowText(window))
        ' MSG5 is the question asked after an emulator exits by itself, as the test below shows; a
        ' close the plugin made must not raise it.
        Assert.False(Asked("PPCEMULATOR/MSG5"))
    End Sub

    <Fact>
    Public Sub CloseWithoutSaveKillsTheEmulator()
        StartHost()
        ShowAndEmbed()
        Answer("Yes", "No")
        Click("CLOSE")
        Assert.True(Stopped())
        Assert.False(File.Exists(StateFile))
        Assert.False(Asked("PPCEMULATOR/MSG5"))
        ' With no emulator set, as shipped, there is nothing to kill and closing goes through.
        Configure("DEPATH=")
        Plugin.CF_pluginUpdateLanguageSkin("English", "Onyx WS")
        Answer("Yes", "No")
        ' Nothing is asserted afterwards, so the test fails here only if the click throws.
        Click("CLOSE")
    End Sub

    <Fact>
    Public Sub RestartBringsANewEmulator()
        StartHost()
        ShowAndEmbed()
        Dim first As Integer = Emulators().Single().Id
        ' Restart with save; the "No" answers MSG5, should it be asked.
        Answer("Yes", "Yes", "No")
        Click("RESTART")
        ' A process id other than the first, followed by Single below, shows that the old emulator
        ' is gone and exactly one new one runs.
        Assert.True(WaitFor(Function() Emulators().Any(Function(p) p.Id <> first)))
        Dim restarted As Process = Emulators().Single()
        Assert.EndsWith("DeviceEmulator /nosecurityprompt /s " & Path.Combine(Application.StartupPath, StateFile) & " ", CommandLine(restarted))
        EmbeddedWindow()
        Assert.True(Asked("PPCEMULATOR/MSG6"))
        ' Past the save-state check thread's 5 s wait, the restarted emulator still runs.
        Assert.False(WaitFor(Function() Asked("PPCEMULATOR/MSG5"), 7))
        Assert.Equal(restarted.Id, Emulators().Single().Id)
    End Sub

    <Fact>
    Public Sub AnEmulatorThatExitsByItselfAsksToStartAgain()
        StartHost()
        ShowAndEmbed()
        Dim first As Process = Emulators().Single()
        Answer("Yes")
        ' The emulator is killed from outside, so the plugin sees an exit it did not ask for.
        first.Kill()
        Assert.True(WaitFor(Function() Emulators().Any(Function(p) p.Id <> first.Id)))
        EmbeddedWindow()
        Assert.True(Asked("PPCEMULATOR/MSG5"))
    End Sub

    <Fact>
    Public Sub TheKeyboardTypesTheEnteredTextIntoTheEmulator()
        StartHost()
        ShowAndEmbed()
        ' The first keyboard entry is answered No; only the second, "Hello 42", is expected in the
        ' state file, ended by a line feed.
        Answer("No")
        Click("OSK")
        Answer("Hello 42")
        Click("OSK")
        Answer("Yes", "Yes")
        Click("CLOSE")
        Assert.True(Stopped())
        Assert.Contains("typed=Hello 42" & vbLf, File.ReadAllText(StateFile))
    End Sub

    <Fact>
    Public Sub TheHostClosingSavesTheStateWhenSaveOnShutdownIsOn()
        StartHost("SAVEONSHUTDOWN=True")
        ShowAndEmbed()
        ' HostForm.OnFormClosing calls CF_pluginClose on each plugin, so this close must save the
        ' state with no answer queued.
        Host.Close()
        Assert.True(Stopped())
        Assert.True(File.Exists(StateFile))
    End Sub

    <Fact>
    Public Sub TheGpsCheckLaunchesOnNmeaDataAndAsksWhenThePortIsSilent()
        StartHost("SERIAL0=COM1", "SERIALCHECK0=True")
        ' The Rs232 stub opens port COM1 as the file COM1 in the current folder; socat creates
        ' that link, hence the wait for the file.
        Using receiver As Process = Process.Start("socat", "pty,link=COM1,raw,echo=0 ""EXEC:sleep 30""")
            Assert.True(WaitFor(Function() File.Exists("COM1")))
            Answer("No")
            Plugin.CF_pluginShow()
            Assert.True(WaitFor(Function() Asked("PPCEMULATOR/MSG4")))
            ' "sleep 30" writes nothing, so the port is silent and MSG4 is asked; the pause shows
            ' that declining it starts no emulator.
            Threading.Thread.Sleep(1500)
            Assert.Empty(Emulators())
            receiver.Kill()
        End Using
        ' "yes $GPGGA" writes $GPGGA lines without end, so the check sees data and the emulator
        ' starts with /u0 COM1.
        Using receiver As Process = Process.Start("socat", "pty,link=COM1,raw,echo=0 ""EXEC:yes $GPGGA""")
            Assert.True(WaitFor(Function() File.Exists("COM1")))
            Plugin.Visible = False
            Plugin.CF_pluginShow()
            Assert.True(WaitFor(Function() Emulators().Length = 1))
            Assert.Contains(" /u0 COM1", CommandLine(Emulators().Single()))
            EmbeddedWindow()
            receiver.Kill()
        End Using
    End Sub
End Class
