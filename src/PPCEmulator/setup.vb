' A three-page settings screen for the emulator plugin, built on the host's setup form. The
' constructor loads the plugin's config and language files through the host, and also loads the
' same config file into a separate XmlDocument. Pages show values read from pluginConfig, but
' every edit is written only into that XmlDocument, which reaches disk only when OK is confirmed.
' currentpage decides which setting each of the eight label and button slots stands for on every
' handler. Back and forward change the page and call loadSetupPage, and setupSection must run once
' after construction to build and show page 1.
Imports centrafuse.Plugins
Imports System.IO
Imports CF_PPC_Emulator.PPC

Namespace PPCEmulator
Public Class setup
    Inherits CFSetup

    ''' <summary>
    ''' In-memory copy of config.xml that collects every change made on any page. It is written back
    ''' to the same file only in the OK handler, so Cancel leaves the file untouched.
    ''' </summary>
    Private configxml As New System.Xml.XmlDocument
    ''' <summary>
    ''' 1-based page number. The back and forward handlers keep it between 1 and totalpages, and
    ''' each button handler branches on it.
    ''' </summary>
    Private currentpage As Integer
    ''' <summary>
    ''' Bounds the forward handler and supplies the denominator of the "n/3" page caption.
    ''' </summary>
    Private totalpages As Integer = 3

    ''' <summary>
    ''' Order matters here: CF_loadConfig must run before CF_loadLang, because the language file
    ''' name is built from the config's APPLANG field. For example, an APPLANG of "English" loads
    ''' plugins/PPCEmulator/languages/English.xml. The relative paths resolve against the process's
    ''' current directory.
    ''' </summary>
    Public Sub New()
        currentpage = 1

        CF_loadConfig("plugins/PPCEmulator/config.xml")
        CF_loadLang("plugins/PPCEmulator/languages/" & pluginConfig.readPluginField("/APPCONFIG/APPLANG") & ".xml")
        ' Loads a second, editable copy of the same file into configxml, apart from what
        ' CF_loadConfig reads into pluginConfig.
        configxml.Load("plugins/PPCEmulator/config.xml")
    End Sub

    ''' <summary>
    ''' Redraws the whole screen for currentpage. It sets the slot flags, refills labels and buttons
    ''' through readConfig, and then sets the title and page caption.
    ''' </summary>
    Private Sub loadSetupPage()
        ' The flag is True for each slot the current page fills and False for the rest. Page 1
        ' uses slots 1–3 and 5, page 2 uses 1–6, and page 3 uses 1–7. Slot 8 is False on every
        ' page.
        Select Case currentpage
            Case 1
                CF_setupButtons(1, True)
                CF_setupButtons(2, True)
                CF_setupButtons(3, True)
                CF_setupButtons(4, False)
                CF_setupButtons(5, True)
                CF_setupButtons(6, False)
                CF_setupButtons(7, False)
                CF_setupButtons(8, False)
            Case 2
                CF_setupButtons(1, True)
                CF_setupButtons(2, True)
                CF_setupButtons(3, True)
                CF_setupButtons(4, True)
                CF_setupButtons(5, True)
                CF_setupButtons(6, True)
                CF_setupButtons(7, False)
                CF_setupButtons(8, False)
            Case 3
                CF_setupButtons(1, True)
                CF_setupButtons(2, True)
                CF_setupButtons(3, True)
                CF_setupButtons(4, True)
                CF_setupButtons(5, True)
                CF_setupButtons(6, True)
                CF_setupButtons(7, True)
                CF_setupButtons(8, False)
        End Select

        readConfig()
        ' The title key is built from the page number, so page 2 reads /APPLANG/SETUP/HEADER_PAGE2
        ' from the plugin's language file.
        CF_updateText("TITLE", pluginLang.readPluginField("/APPLANG/SETUP/HEADER_PAGE" & currentpage))
        ' The word for "page" comes from the host's generic language text rather than the
        ' plugin's, giving for example "Page 2/3".
        CF_updateText("PAGE", LanguageReader.getText("APPLANG/GENERIC/PAGE") & " " & currentpage & "/" & totalpages)
        Invalidate()
    End Sub
    ''' <summary>
    ''' Fills the labels and buttons for currentpage. Labels come from the plugin language file and
    ''' button values come from pluginConfig, not from configxml. Each toggle is turned on when its
    ''' field, upper-cased, equals "TRUE", so "true" and "True" both count as on. Any other text,
    ''' including an empty field, shows the OFF state. An exception from any read stops the rest of
    ''' the page from being filled and is only logged.
    ''' </summary>
    Sub readConfig()
        Try
            Select Case currentpage
                Case 1
                    CF_updateText("LABEL1", pluginLang.readPluginField("/APPLANG/SETUP/LABEL1"))
                    CF_updateText("LABEL2", pluginLang.readPluginField("/APPLANG/SETUP/LABEL2"))
                    CF_updateText("LABEL3", pluginLang.readPluginField("/APPLANG/SETUP/LABEL3"))
                    ' Slots this page does not use are blanked, so text left over from another
                    ' page does not stay visible.
                    CF_updateText("LABEL4", "")
                    CF_updateText("LABEL5", pluginLang.readPluginField("/APPLANG/SETUP/LABEL5"))
                    CF_updateText("LABEL6", "")
                    CF_updateText("LABEL7", "")
                    CF_updateText("LABEL8", "")

                    CF_updateButtonText("BUTTON1", pluginConfig.readPluginField("/APPCONFIG/DISPLAYNAME"))
                    CF_updateButtonText("BUTTON2", pluginConfig.readPluginField("/APPCONFIG/SKIN"))
                    CF_updateButtonText("BUTTON3", pluginConfig.readPluginField("/APPCONFIG/APPLANG"))
                    CF_updateButtonText("BUTTON4", "")
                    If pluginConfig.readPluginField("/APPCONFIG/FULLSCREEN").ToUpper() = "TRUE" Then
                        CF_setButtonOn("BUTTON5ON")
                    Else
                        CF_setButtonOn("BUTTON5OFF")
                    End If
                Case 2
                    ' The label keys are not in slot order; each key is tied to the slot it is
                    ' written to, not to its number.
                    CF_updateText("LABEL1", pluginLang.readPluginField("/APPLANG/SETUP/LABEL12"))
                    CF_updateText("LABEL2", pluginLang.readPluginField("/APPLANG/SETUP/LABEL13"))
                    CF_updateText("LABEL3", pluginLang.readPluginField("/APPLANG/SETUP/LABEL14"))
                    CF_updateText("LABEL4", pluginLang.readPluginField("/APPLANG/SETUP/LABEL17"))
                    CF_updateText("LABEL5", pluginLang.readPluginField("/APPLANG/SETUP/LABEL16"))
                    CF_updateText("LABEL6", pluginLang.readPluginField("/APPLANG/SETUP/LABEL15"))
                    CF_updateText("LABEL7", "")
                    CF_updateText("LABEL8", "")

                    CF_updateButtonText("BUTTON1", pluginConfig.readPluginField("/APPCONFIG/DEPATH"))
                    CF_updateButtonText("BUTTON2", pluginConfig.readPluginField("/APPCONFIG/COLDBOOT"))
                    CF_updateButtonText("BUTTON3", pluginConfig.readPluginField("/APPCONFIG/SHAREDFOLDER"))
                    CF_updateButtonText("BUTTON4", pluginConfig.readPluginField("/APPCONFIG/DISPLAYSIZE"))
                    If pluginConfig.readPluginField("/APPCONFIG/RUNONSTARTUP").ToUpper() = "TRUE" Then
                        CF_setButtonOn("BUTTON5ON")
                    Else
                        CF_setButtonOn("BUTTON5OFF")
                    End If
                    If pluginConfig.readPluginField("/APPCONFIG/SAVEONSHUTDOWN").ToUpper() = "TRUE" Then
                        CF_setButtonOn("BUTTON6ON")
                    Else
                        CF_setButtonOn("BUTTON6OFF")
                    End If
                Case 3
                    CF_updateText("LABEL1", pluginLang.readPluginField("/APPLANG/SETUP/LABEL6"))
                    CF_updateText("LABEL2", pluginLang.readPluginField("/APPLANG/SETUP/LABEL7"))
                    CF_updateText("LABEL3", pluginLang.readPluginField("/APPLANG/SETUP/LABEL8"))
                    CF_updateText("LABEL4", pluginLang.readPluginField("/APPLANG/SETUP/LABEL4"))
                    CF_updateText("LABEL5", pluginLang.readPluginField("/APPLANG/SETUP/LABEL9"))
                    CF_updateText("LABEL6", pluginLang.readPluginField("/APPLANG/SETUP/LABEL10"))
                    CF_updateText("LABEL7", pluginLang.readPluginField("/APPLANG/SETUP/LABEL11"))
                    CF_updateText("LABEL8", "")

                    CF_updateButtonText("BUTTON1", pluginConfig.readPluginField("/APPCONFIG/SERIAL0"))
                    CF_updateButtonText("BUTTON2", pluginConfig.readPluginField("/APPCONFIG/SERIAL1"))
                    CF_updateButtonText("BUTTON3", pluginConfig.readPluginField("/APPCONFIG/SERIAL2"))
                    ' The config holds the value chosen in the network list, which is the
                    ' adapter's Mac for a real adapter. GetAdapterName turns that stored value
                    ' back into a display name.
                    CF_updateButtonText("BUTTON4", NetworkAdapter.GetAdapterName(pluginConfig.readPluginField("/APPCONFIG/NETWORK")))
                    If pluginConfig.readPluginField("/APPCONFIG/SERIALCHECK0").ToUpper() = "TRUE" Then
                        CF_setButtonOn("BUTTON5ON")
                    Else
                        CF_setButtonOn("BUTTON5OFF")
                    End If
                    If pluginConfig.readPluginField("/APPCONFIG/SERIALCHECK1").ToUpper() = "TRUE" Then
                        CF_setButtonOn("BUTTON6ON")
                    Else
                        CF_setButtonOn("BUTTON6OFF")
                    End If
                    If pluginConfig.readPluginField("/APPCONFIG/SERIALCHECK2").ToUpper() = "TRUE" Then
                        CF_setButtonOn("BUTTON7ON")
                    Else
                        CF_setButtonOn("BUTTON7OFF")
                    End If
            End Select
        Catch ex As Exception
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' In a single-line If, both statements after Then are conditional. On page 1 nothing happens;
    ''' otherwise the page goes back by one and is redrawn.
    ''' </summary>
    Private Sub section1_CFSetup_back(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_back
        If currentpage - 1 > 0 Then currentpage -= 1 : loadSetupPage()
    End Sub
    ''' <summary>
    ''' Slot 1 edits DISPLAYNAME on page 1, DEPATH on page 2 and SERIAL0 on page 3. The button shows
    ''' the new value right away, while only configxml is changed.
    ''' </summary>
    Private Sub section1_CFSetup_button1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button1
        Try
            Dim strMsg As String
            Dim newVal, newValList As String
            If currentpage = 1 Then
                ' The keyboard dialog opens with the current button text and returns the typed
                ' text in newVal. Nothing changes unless the result is OK.
                If CF_systemDisplayDialog(CF_Dialogs.Keyboard, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON1TEXT"), CF_getButtonText("BUTTON1"), newVal, strMsg) = Windows.Forms.DialogResult.OK Then
                    CF_updateButtonText("BUTTON1", newVal)
                    ' The stored text is HTML-encoded first, so "A&B" becomes "A&amp;B" in the
                    ' node text.
                    configxml.SelectSingleNode("/APPCONFIG/DISPLAYNAME").InnerText = System.Web.HttpUtility.HtmlEncode(newVal)
                End If
            ElseIf currentpage = 2 Then
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON8TEXT"), CF_getButtonText("BUTTON1"), newValList, strMsg, True, True, True, True) = Windows.Forms.DialogResult.OK Then
                    CF_updateButtonText("BUTTON1", newValList)
                    configxml.SelectSingleNode("/APPCONFIG/DEPATH").InnerText = System.Web.HttpUtility.HtmlEncode(newValList)
                End If
            ElseIf currentpage = 3 Then
                Dim strValue As String
                Dim comports As ArrayList = SerialPort.EnumComPorts
                ' The list shown to the user starts with a "Disabled" entry, followed by one entry
                ' per enumerated port, each using the port name as both text and value. For
                ' example, ports COM1 and COM3 give Disabled, COM1, COM3.
                Dim comportsList As CFControls.skinListboxItem() = New CFControls.skinListboxItem(comports.Count + 1) {}
                comportsList(0) = New CFControls.skinListboxItem("Disabled", "Disabled")
                Dim i As Integer = 1
                For Each port As String In comports
                    comportsList(i) = New CFControls.skinListboxItem(port, port)
                    i += 1
                Next
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON5TEXT"), pluginLang.readPluginField("/APPLANG/SETUP/COMPORTS"), CF_getButtonText("BUTTON1"), strValue, strMsg, comportsList) = Windows.Forms.DialogResult.OK Then
                    ' A port already shown on one of the other two serial buttons cannot be taken
                    ' twice. The comparison ignores case and checks button text, not the saved
                    ' config. For example, if slot 2 shows COM3 and COM3 is picked here, this slot
                    ' becomes "Disabled" and SERIAL0 stores "Disabled".
                    If strValue.ToUpper <> "DISABLED" And (CF_getButtonText("BUTTON2").ToUpper = strValue.ToUpper Or CF_getButtonText("BUTTON3").ToUpper = strValue.ToUpper) Then strValue = "Disabled"
                    CF_updateButtonText("BUTTON1", strValue)
                    configxml.SelectSingleNode("/APPCONFIG/SERIAL0").InnerText = System.Web.HttpUtility.HtmlEncode(strValue)
                End If
            End If
        Catch ex As Exception
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Slot 2 edits SKIN on page 1, COLDBOOT on page 2 and SERIAL1 on page 3. It follows the same
    ''' pattern as slot 1.
    ''' </summary>
    Private Sub section1_CFSetup_button2(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button2
        Try
            Dim strMsg As String
            Dim newVal, newValList As String
            If currentpage = 1 Then 'SKIN BOX
                ' The picker starts in the skins folder under the application's startup path and
                ' returns a full path in newVal.
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON2TEXT"), Application.StartupPath & "\\plugins\\PPCEmulator\\skins", CF_getButtonText("BUTTON2"), newVal, strMsg, False, False, False, False) = Windows.Forms.DialogResult.OK Then
                    ' Only the last backslash-separated segment is kept, with any extension
                    ' removed. For example, "...\skins\Blue" is stored as "Blue".
                    Dim strname As String() = newVal.Split("\"c)
                    newVal = Path.GetFileNameWithoutExtension(strname(strname.Length - 1))
                    CF_updateButtonText("BUTTON2", newVal)
                    configxml.SelectSingleNode("/APPCONFIG/SKIN").InnerText = System.Web.HttpUtility.HtmlEncode(newVal)
                End If
            ElseIf currentpage = 2 Then
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON9TEXT"), CF_getButtonText("BUTTON2"), newValList, strMsg, True, True, True, True) = Windows.Forms.DialogResult.OK Then
                    CF_updateButtonText("BUTTON2", newValList)
                    configxml.SelectSingleNode("/APPCONFIG/COLDBOOT").InnerText = System.Web.HttpUtility.HtmlEncode(newValList)
                End If
            ElseIf currentpage = 3 Then
                Dim strValue As String
                Dim comports As ArrayList = SerialPort.EnumComPorts
                Dim comportsList As CFControls.skinListboxItem() = New CFControls.skinListboxItem(comports.Count + 1) {}
                comportsList(0) = New CFControls.skinListboxItem("Disabled", "Disabled")
                Dim i As Integer = 1
                For Each port As String In comports
                    comportsList(i) = New CFControls.skinListboxItem(port, port)
                    i += 1
                Next
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON6TEXT"), pluginLang.readPluginField("/APPLANG/SETUP/COMPORTS"), CF_getButtonText("BUTTON2"), strValue, strMsg, comportsList) = Windows.Forms.DialogResult.OK Then
                    ' Same conflict rule as slot 1, checked here against slots 1 and 3.
                    If strValue.ToUpper <> "DISABLED" And (CF_getButtonText("BUTTON1").ToUpper = strValue.ToUpper Or CF_getButtonText("BUTTON3").ToUpper = strValue.ToUpper) Then strValue = "Disabled"
                    CF_updateButtonText("BUTTON2", strValue)
                    configxml.SelectSingleNode("/APPCONFIG/SERIAL1").InnerText = System.Web.HttpUtility.HtmlEncode(strValue)
                End If
            End If
        Catch ex As Exception
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Slot 3 edits APPLANG on page 1, SHAREDFOLDER on page 2 and SERIAL2 on page 3.
    ''' </summary>
    Private Sub section1_CFSetup_button3(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button3
        Try
            Dim strMsg As String
            Dim newVal, newValList As String
            If currentpage = 1 Then 'LANGUAGE BOX
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON3TEXT"), Application.StartupPath & "\\plugins\\PPCEmulator\\languages", CF_getButtonText("BUTTON3"), newVal, strMsg, True, False, False, False) = Windows.Forms.DialogResult.OK Then
                    ' "...\languages\English.xml" reduces to "English". This is the bare name the
                    ' constructor appends ".xml" to when it loads the language file.
                    Dim strname As String() = newVal.Split("\"c)
                    newVal = Path.GetFileNameWithoutExtension(strname(strname.Length - 1))
                    CF_updateButtonText("BUTTON3", newVal)
                    configxml.SelectSingleNode("/APPCONFIG/APPLANG").InnerText = System.Web.HttpUtility.HtmlEncode(newVal)
                End If
            ElseIf currentpage = 2 Then
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON10TEXT"), CF_getButtonText("BUTTON3"), newValList, strMsg, False, True, True, True) = Windows.Forms.DialogResult.OK Then
                    CF_updateButtonText("BUTTON3", newValList)
                    configxml.SelectSingleNode("/APPCONFIG/SHAREDFOLDER").InnerText = System.Web.HttpUtility.HtmlEncode(newValList)
                End If
            ElseIf currentpage = 3 Then
                Dim strValue As String
                Dim comports As ArrayList = SerialPort.EnumComPorts
                Dim comportsList As CFControls.skinListboxItem() = New CFControls.skinListboxItem(comports.Count + 1) {}
                comportsList(0) = New CFControls.skinListboxItem("Disabled", "Disabled")
                Dim i As Integer = 1
                For Each port As String In comports
                    comportsList(i) = New CFControls.skinListboxItem(port, port)
                    i += 1
                Next
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON7TEXT"), pluginLang.readPluginField("/APPLANG/SETUP/COMPORTS"), CF_getButtonText("BUTTON3"), strValue, strMsg, comportsList) = Windows.Forms.DialogResult.OK Then
                    ' Same conflict rule, checked against slots 1 and 2, so the three serial slots
                    ' never end up showing the same port through these handlers.
                    If strValue.ToUpper <> "DISABLED" And (CF_getButtonText("BUTTON1").ToUpper = strValue.ToUpper Or CF_getButtonText("BUTTON2").ToUpper = strValue.ToUpper) Then strValue = "Disabled"
                    CF_updateButtonText("BUTTON3", strValue)
                    configxml.SelectSingleNode("/APPCONFIG/SERIAL2").InnerText = System.Web.HttpUtility.HtmlEncode(strValue)
                End If
            End If
        Catch ex As Exception
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Slot 4 is used only on pages 2 and 3; on page 1 a press does nothing.
    ''' </summary>
    Private Sub section1_CFSetup_button4(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button4
        Try
            Dim strValue As String
            Dim strMsg As String
            If currentpage = 2 Then
                Dim sizes As ArrayList = DisplaySizes.EnumSizes
                Dim sizesList As CFControls.skinListboxItem() = New CFControls.skinListboxItem(sizes.Count) {}
                Dim i As Integer = 0
                ' Each entry shows its Description. Its value is "WidthxHeight" when Width is at
                ' least 0 and Height is positive, for example 800 and 480 give "800x480".
                ' Otherwise the Description itself is the value.
                For Each s As DisplaySizes In sizes
                    If s.Width >= 0 And s.Height > 0 Then
                        sizesList(i) = New CFControls.skinListboxItem(s.Description, s.Width & "x" & s.Height)
                    Else
                        sizesList(i) = New CFControls.skinListboxItem(s.Description, s.Description)
                    End If
                    i += 1
                Next
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON11TEXT"), pluginLang.readPluginField("/APPLANG/SETUP/DISPLAYSIZE"), CF_getButtonText("BUTTON4"), strValue, strMsg, sizesList) = Windows.Forms.DialogResult.OK Then
                    ' The button text is taken from strMsg while the config gets strValue, so the
                    ' shown and the stored forms of the choice can differ.
                    CF_updateButtonText("BUTTON4", strMsg)
                    configxml.SelectSingleNode("/APPCONFIG/DISPLAYSIZE").InnerText = System.Web.HttpUtility.HtmlEncode(strValue)
                End If
            ElseIf currentpage = 3 Then
                Dim adapters As ArrayList = NetworkAdapter.EnumNetworkAdapters
                ' The network list holds "Disabled", then "Auto Detect" with an empty value, then
                ' one entry per adapter with the adapter name as text and its Mac as value,
                ' starting at index 2.
                Dim adaptersList As CFControls.skinListboxItem() = New CFControls.skinListboxItem(adapters.Count + 2) {}
                adaptersList(0) = New CFControls.skinListboxItem("Disabled", "Disabled")
                adaptersList(1) = New CFControls.skinListboxItem("Auto Detect", "")
                Dim i As Integer = 2
                For Each adapter As NetworkAdapter.NaObject In adapters
                    adaptersList(i) = New CFControls.skinListboxItem(adapter.Name, adapter.Mac)
                    i += 1
                Next
                If CF_systemDisplayDialog(CF_Dialogs.SelectFolder, pluginLang.readPluginField("/APPLANG/SETUP/BUTTON4TEXT"), pluginLang.readPluginField("/APPLANG/SETUP/NETWORKADAPTERS"), CF_getButtonText("BUTTON4"), strValue, strMsg, adaptersList) = Windows.Forms.DialogResult.OK Then
                    CF_updateButtonText("BUTTON4", strMsg)
                    ' The stored value is what readConfig later passes to
                    ' NetworkAdapter.GetAdapterName to rebuild the button text.
                    configxml.SelectSingleNode("/APPCONFIG/NETWORK").InnerText = System.Web.HttpUtility.HtmlEncode(strValue)
                End If
            End If
        Catch ex As Exception
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' The toggle handlers write the literal strings "True" and "False". These match the
    ''' case-insensitive "TRUE" test in readConfig, so a saved state shows the same way when read
    ''' back. Slot 5 maps to FULLSCREEN, RUNONSTARTUP or SERIALCHECK0 depending on the page.
    ''' </summary>
    Private Sub section1_CFSetup_button5off(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button5off
        If currentpage = 1 Then
            configxml.SelectSingleNode("/APPCONFIG/FULLSCREEN").InnerText = "False"
        ElseIf currentpage = 2 Then
            configxml.SelectSingleNode("/APPCONFIG/RUNONSTARTUP").InnerText = "False"
        ElseIf currentpage = 3 Then
            configxml.SelectSingleNode("/APPCONFIG/SERIALCHECK0").InnerText = "False"
        End If
    End Sub
    Private Sub section1_CFSetup_button5on(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button5on
        If currentpage = 1 Then
            configxml.SelectSingleNode("/APPCONFIG/FULLSCREEN").InnerText = "True"
        ElseIf currentpage = 2 Then
            configxml.SelectSingleNode("/APPCONFIG/RUNONSTARTUP").InnerText = "True"
        ElseIf currentpage = 3 Then
            configxml.SelectSingleNode("/APPCONFIG/SERIALCHECK0").InnerText = "True"
        End If
    End Sub
    ''' <summary>
    ''' Slot 6 is only filled on pages 2 and 3, where it maps to SAVEONSHUTDOWN and SERIALCHECK1. A
    ''' press on page 1 changes nothing.
    ''' </summary>
    Private Sub section1_CFSetup_button6off(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button6off
        If currentpage = 2 Then
            configxml.SelectSingleNode("/APPCONFIG/SAVEONSHUTDOWN").InnerText = "False"
        ElseIf currentpage = 3 Then
            configxml.SelectSingleNode("/APPCONFIG/SERIALCHECK1").InnerText = "False"
        End If
    End Sub
    Private Sub section1_CFSetup_button6on(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button6on
        If currentpage = 2 Then
            configxml.SelectSingleNode("/APPCONFIG/SAVEONSHUTDOWN").InnerText = "True"
        ElseIf currentpage = 3 Then
            configxml.SelectSingleNode("/APPCONFIG/SERIALCHECK1").InnerText = "True"
        End If
    End Sub
    ''' <summary>
    ''' Slot 7 exists only on page 3, where it drives SERIALCHECK2.
    ''' </summary>
    Private Sub section1_CFSetup_button7off(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button7off
        If currentpage = 3 Then
            configxml.SelectSingleNode("/APPCONFIG/SERIALCHECK2").InnerText = "False"
        End If
    End Sub
    Private Sub section1_CFSetup_button7on(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button7on
        If currentpage = 3 Then
            configxml.SelectSingleNode("/APPCONFIG/SERIALCHECK2").InnerText = "True"
        End If
    End Sub
    Private Sub section1_CFSetup_button8off(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button8off
    End Sub
    Private Sub section1_CFSetup_button8on(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_button8on
    End Sub
    ''' <summary>
    ''' Leaves configxml unsaved, so every change made on any page is dropped from the file.
    ''' </summary>
    Private Sub section1_CFSetup_cancel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_cancel
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub section1_CFSetup_forward(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_forward
        ' The forward step stops at totalpages. On page 3 the press is ignored; otherwise the page
        ' advances and is redrawn.
        If currentpage + 1 <= totalpages Then currentpage += 1 : loadSetupPage()
    End Sub
    ''' <summary>
    ''' Asks the user to confirm the overwrite first. Only an OK answer writes the whole configxml
    ''' document, including edits from every page, back to config.xml and sets DialogResult. A
    ''' declined prompt leaves the screen open with edits still pending.
    ''' </summary>
    Private Sub section1_CFSetup_ok(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.CFSetup_ok
        Try
            If CF_systemDisplayDialog(CF_Dialogs.YES_NO, pluginLang.readPluginField("/APPLANG/SETUP/OVERWRITETEXT")) = Windows.Forms.DialogResult.OK Then
                configxml.Save("plugins/PPCEmulator/config.xml")
                DialogResult = Windows.Forms.DialogResult.OK
            End If
        Catch ex As Exception
            ' A failed save is only logged, and DialogResult is left unchanged.
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Must be called after the constructor, because loadSetupPage reads the language data loaded
    ''' there. buildSetup runs first so the slots exist before page 1 fills them. The OK and Cancel
    ''' captions come from the host's generic language text.
    ''' </summary>
    Public Sub setupSection()
        buildSetup()
        loadSetupPage()
        CF_updateButtonText("OK", LanguageReader.getText("APPLANG/BUTTONS/SAVE"))
        CF_updateButtonText("CANCEL", LanguageReader.getText("APPLANG/BUTTONS/CANCEL"))
    End Sub

End Class
End Namespace
