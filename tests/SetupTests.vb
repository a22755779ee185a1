Imports System.Net.NetworkInformation

Public Class SetupTests
    Inherits PluginTest

    <Fact>
    Public Sub EachPageShowsItsValuesFromTheConfig()
        ' FULLSCREEN is given in lower case, yet the first page still shows its radio button
        ' checked.
        StartHost("DISPLAYNAME=Pocket", "FULLSCREEN=true", "DISPLAYSIZE=320x240", "RUNONSTARTUP=False", "SERIAL1=COM2", "SERIALCHECK2=True")
        Dim pages As New List(Of String)
        Dim result As DialogResult = Setup(Sub(form)
                                               For page As Integer = 1 To 3
                                                   ' The same eight names are read on every page. Shown
                                                   ' gives a radio button's Checked as "True" or
                                                   ' "False" and any other control's text.
                                                   pages.Add(String.Join("|", {"TITLE", "PAGE", "LABEL1", "BUTTON1", "BUTTON2", "BUTTON4", "BUTTON5ON", "BUTTON7ON"}.Select(Function(n) Shown(form, n))))
                                                   Press(form, "FORWARD")
                                               Next
                                               Press(form, "CANCEL")
                                           End Sub)
        Assert.Equal(DialogResult.Cancel, result)
        Assert.Equal("PPC Emulator: display|Page 1/3|Display name|Pocket|Onyx WS||True|False", pages(0))
        Assert.Equal("PPC Emulator: emulator|Page 2/3|Emulator program|" & IO.Path.GetFullPath("DeviceEmulator") & "|" & IO.Path.GetFullPath("boot.bin") & "|320x240|False|False", pages(1))
        ' SERIAL1=COM2 appears on BUTTON2, while the other serial slots read Disabled.
        Assert.Equal("PPC Emulator: ports and network|Page 3/3|Serial port 0|Disabled|COM2|Disabled|False|True", pages(2))
    End Sub

    <Fact>
    Public Sub OkWritesTheConfigOnlyWhenTheOverwriteIsConfirmedAndThePluginReloads()
        StartHost()
        IO.File.Copy("plugins/PPCEmulator/languages/English.xml", "plugins/PPCEmulator/languages/Test.xml", True)
        Dim original As String = IO.File.ReadAllText(ConfigFile)
        ' The name entry is answered, but the overwrite question on OK gets No, so nothing is
        ' written and CANCEL then closes the setup.
        Assert.Equal(DialogResult.Cancel, Setup(Sub(form)
                                                    Press(form, "BUTTON1", "Declined")
                                                    Press(form, "OK", "No")
                                                    Press(form, "CANCEL")
                                                End Sub))
        ' Declining the overwrite leaves the file byte for byte as it was.
        Assert.Equal(original, IO.File.ReadAllText(ConfigFile))
        ' Yes queues an OK result with no text, which confirms the overwrite. The other answers
        ' fill the name and language dialogs.
        Assert.Equal(DialogResult.OK, Setup(Sub(form)
                                                Press(form, "BUTTON1", "Pocket & PC")
                                                Press(form, "BUTTON3", "Test.xml")
                                                Press(form, "BUTTON5ON")
                                                Press(form, "OK", "Yes")
                                            End Sub))
        ' InnerText already undoes XML escaping, so "&amp;" here means the plugin escaped the
        ' ampersand itself before writing. Its own reading turns it back into "&", as the display
        ' name after the reload shows.
        Assert.Equal("Pocket &amp; PC", ConfigValue("DISPLAYNAME"))
        Assert.Equal("True", ConfigValue("FULLSCREEN"))
        ' The chosen file "Test.xml" is stored without its extension.
        Assert.Equal("Test", ConfigValue("APPLANG"))
        IO.File.Delete("plugins/PPCEmulator/languages/Test.xml")
        Assert.Equal("Pocket & PC", Plugin.CF_pluginDisplayName)
        ' FULLSCREEN True gives the 800x600 layout once the plugin has reloaded.
        Assert.Equal(New Rectangle(0, 0, 800, 600), Plugin.Bounds)
    End Sub

    <Fact>
    Public Sub TheChosenDisplaySizeIsStoredAsWxHAndSizesAndCentresThePanel()
        StartHost("DISPLAYSIZE=320x240")
        ' The panel is centred across the 800 pixel width: (800 - 320) / 2 = 240.
        Assert.Equal(New Rectangle(240, 0, 320, 240), Panel.Bounds)
        Setup(Sub(form)
                  Press(form, "FORWARD")
                  Press(form, "BUTTON4", "640x480 VGA landscape")
                  Press(form, "OK", "Yes")
              End Sub)
        Assert.Equal("640x480", ConfigValue("DISPLAYSIZE"))
        ' The same centring applies for 640: (800 - 640) / 2 = 80.
        Assert.Equal(New Rectangle(80, 0, 640, 480), Panel.Bounds)
        Setup(Sub(form)
                  Press(form, "FORWARD")
                  Press(form, "BUTTON4", "Fit the skin")
                  Press(form, "OK", "Yes")
              End Sub)
        Assert.Equal("Fit the skin", ConfigValue("DISPLAYSIZE"))
        ' "Fit the skin" is stored by its description and makes the panel fill the whole 800x480
        ' area.
        Assert.Equal(New Rectangle(0, 0, 800, 480), Panel.Bounds)
    End Sub

    <Fact>
    Public Sub SerialPortsComeFromTheListAndAPortUsedByAnotherSlotIsStoredAsDisabled()
        StartHost("SERIAL0=COM1")
        Setup(Sub(form)
                  Press(form, "FORWARD")
                  Press(form, "FORWARD")
                  Press(form, "BUTTON2", "COM9")
                  ' COM12 is not among the COM1 to COM9 that the list offers without a SERIALCOMM
                  ' key, so the third slot ends up Disabled.
                  Press(form, "BUTTON3", "COM12")
                  ' COM9 is already held by the second slot, so the first slot is stored as
                  ' Disabled rather than COM9.
                  Press(form, "BUTTON1", "COM9")
                  Press(form, "OK", "Yes")
              End Sub)
        Assert.Equal({"Disabled", "COM9", "Disabled"}, {ConfigValue("SERIAL0"), ConfigValue("SERIAL1"), ConfigValue("SERIAL2")})
    End Sub

    <Fact>
    Public Sub TheNetworkListOffersTheAdaptersByNameAndStoresTheChosenMac()
        ' This is the same adapter choice as in LibraryTests, so the test needs such an interface
        ' to be present.
        Dim nic As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces().First(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso n.GetIPProperties().UnicastAddresses.Count > 0)
        ' This MAC matches no adapter, so the list first shows "Disabled".
        StartHost("NETWORK=00DEADBEEF00")
        Dim seen As New List(Of String)
        Setup(Sub(form)
                  Press(form, "FORWARD")
                  Press(form, "FORWARD")
                  seen.Add(Shown(form, "BUTTON4"))
                  Press(form, "BUTTON4", nic.Description)
                  Press(form, "OK", "Yes")
              End Sub)
        ' The adapter is chosen by its description but stored by its MAC without separators.
        Assert.Equal(nic.GetPhysicalAddress().ToString(), ConfigValue("NETWORK"))
        Setup(Sub(form)
                  Press(form, "FORWARD")
                  Press(form, "FORWARD")
                  ' On reopening, the saved MAC shows as the adapter's description. The Auto
                  ' Detect pick that follows is cancelled rather than confirmed.
                  seen.Add(Shown(form, "BUTTON4"))
                  Press(form, "BUTTON4", "Auto Detect")
                  Press(form, "CANCEL")
              End Sub)
        Assert.Equal({"Disabled", nic.Description}, seen)
    End Sub

    <Fact>
    Public Sub ANewLanguageOrSkinIsWrittenOnlyWhenItsFileOrFolderExists()
        StartHost()
        IO.File.Copy("plugins/PPCEmulator/languages/English.xml", "plugins/PPCEmulator/languages/Test.xml", True)
        IO.Directory.CreateDirectory("plugins/PPCEmulator/skins/Test")
        Try
            ' Neither a Missing language file nor a Missing skin folder exists, so the config
            ' keeps English and Onyx WS.
            Plugin.CF_pluginUpdateLanguageSkin("Missing", "Missing")
            Assert.Equal({"English", "Onyx WS"}, {ConfigValue("APPLANG"), ConfigValue("SKIN")})
            Plugin.CF_pluginUpdateLanguageSkin("Test", "Test")
            Assert.Equal({"Test", "Test"}, {ConfigValue("APPLANG"), ConfigValue("SKIN")})
        Finally
            ' Cleanup runs even when an assertion fails. Directory.Delete succeeds because the
            ' Test skin folder was left empty.
            IO.File.Delete("plugins/PPCEmulator/languages/Test.xml")
            IO.Directory.Delete("plugins/PPCEmulator/skins/Test")
        End Try
    End Sub
End Class
