' Embeds an external emulator process inside a panel of a host plugin form: it checks the
' configured paths, builds the command line, launches the process, finds its window by a fixed
' name, and reparents and sizes that window into the panel. Settings flow from config.xml through
' loadSettings into the PPC_SET_ fields, which PPC_STARTUP and PPC_LAUNCH read. When serial checks
' are enabled, the launch waits for SerialDataCheck results that arrive through
' PPC_DATACHECK_COMPLETE. The window handle, process object and flags such as PPC_canExit and
' PPC_doRestart are shared by the button handlers, the shutdown check thread and the process exit
' handler. The exit handler uses these flags to choose between a silent stop, a restart and a
' prompt.
Imports CF_PPC_Emulator.PPC.SerialPort
Imports System.Threading

Namespace PPCEmulator
Public Class PPCEmulator
    Inherits centrafuse.Plugins.CFPlugin

#Region "Variables"

    ''' <summary>
    ''' Created in CF_pluginInit. Declared WithEvents so its WindowFound event reaches
    ''' API_WindowFound after PPC_LAUNCH starts a window search.
    ''' </summary>
    Private WithEvents API As API
    ''' <summary>
    ''' Set by each constructor call, so GetInstance returns the most recently constructed plugin.
    ''' </summary>
    Private Shared _instance As PPCEmulator
    Private WithEvents mPanel As Panel
    ''' <summary>
    ''' Holds the launched emulator process; it is Nothing when none is running. Its Exited and
    ''' Disposed events both route to procDE_Disposed, which sets it back to Nothing.
    ''' </summary>
    Private WithEvents procDE As Process
    Private isFullscreen As Boolean = False
    Private isVisible As Boolean = False
    Private isPanelSet As Boolean = False
    ''' <summary>
    ''' Set to True before any intended shutdown, so the exit handler does not ask to restart;
    ''' PPC_STARTUP sets it back to False.
    ''' </summary>
    Private PPC_canExit As Boolean
    ''' <summary>
    ''' Cleared when the user declines a failed serial check; PPC_DATACHECK_COMPLETE only launches
    ''' while it is True.
    ''' </summary>
    Private PPC_doLaunch As Boolean
    ''' <summary>
    ''' Set only by PPC_RESTART, so that the exit handler starts the emulator again after the
    ''' shutdown finishes.
    ''' </summary>
    Private PPC_doRestart As Boolean
    ''' <summary>
    ''' Handle of the emulator window, or 0 when it is unknown or the process has exited; messages
    ''' are only posted when it is positive.
    ''' </summary>
    Private PPC_HWND As Integer
    ''' <summary>
    ''' Snapshot of PPC_HWND taken at a save-state shutdown; the check thread compares against it to
    ''' detect that the window went away.
    ''' </summary>
    Private PPC_HWND2 As Integer
    Private PPC_isCradled As Boolean
    ''' <summary>
    ''' True once the window has been reparented into mPanel, which keeps VisibleChanged from
    ''' reparenting it again.
    ''' </summary>
    Private PPC_isEmbedded As Boolean
    Private PPC_sArguments As String
    Private PPC_SET_CHECK0 As Boolean
    Private PPC_SET_CHECK1 As Boolean
    Private PPC_SET_CHECK2 As Boolean
    Private PPC_SET_COLDBOOT As String
    Private PPC_SET_DEPATH As String
    Private PPC_SET_HEIGHT As Integer
    Private PPC_SET_NETWORK As String
    Private PPC_SET_SAVEFILE As String
    Private PPC_SET_SERIAL0 As String
    Private PPC_SET_SERIAL1 As String
    Private PPC_SET_SERIAL2 As String
    Private PPC_SET_SHAREDFOLDER As String
    Private PPC_SET_WIDTH As Integer
    ''' <summary>
    ''' Passed to the emulator as /vmname and then used as the window title to search for, so both
    ''' uses must stay identical.
    ''' </summary>
    Private PPC_WINDOWNAME As String = "PPC_WINDOWNAME_684613987"

#End Region

#Region "Constructor"

    Public Sub New()

        MyBase.New()
        ' The plugin does not ask the host to pause audio when shown.
        Me.CF_pluginPauseAudioFlag = False
        Me.CF_pluginName = "PPCEMULATOR"
        Me.CF_pluginIsGUI = True
        _instance = Me

    End Sub

#End Region

#Region "API Events"

    Private Sub API_WindowFound(ByVal hwnd As Integer) Handles API.WindowFound

        ' After a one-second pause the found window is moved without resizing to minus (width+6,
        ' height+55), e.g. (-486, -327) for a 480x272 display. PPC_isEmbedded is cleared and the
        ' visibility handler then decides whether to reparent the window now.
        Thread.Sleep(1000)
        API.SetWindowPos(hwnd, API._HWND.HWND_NOTOPMOST, - (PPC_SET_WIDTH + 6), - (PPC_SET_HEIGHT + 55), 0, 0, API._SWP.SWP_NOSIZE)
        PPC_HWND = hwnd
        PPC_isEmbedded = False
        PPCEmulator_VisibleChanged(Me, New EventArgs())

    End Sub

#End Region

#Region "Button Functions"

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        ' The first dialog confirms closing and the second chooses the mode: OK saves state before
        ' exit, and any other answer kills the processes.
        If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG7")) = DialogResult.OK Then
            If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG8")) = DialogResult.OK Then
                PPC_SHUTDOWN(True)
            Else
                PPC_SHUTDOWN(False)
            End If
        End If

    End Sub

    Private Sub btnCradle_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try
            ' Toggles the flag through PPC_CRADLE, which only records the state.
            PPC_CRADLE(Not PPC_isCradled)
        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Sub

    Private Sub btnOSK_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try
            Dim sTitle As String
            Dim sValue As String
            ' Text entered in the input dialog is posted to the emulator window one character at a
            ' time; a cancelled dialog sends nothing.
            If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.INPUT, pluginLang.readPluginField("/APPLANG/WEB/ENTERTEXT"), sValue, sTitle) = DialogResult.OK Then
                PPC_SENDKEYS(sValue)
            End If
        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Sub

    Private Sub btnRestart_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG6")) = DialogResult.OK Then
            ' The save-state question is only asked when a process is held; with none,
            ' PPC_RESTART(False) goes straight to startup.
            If Not procDE Is Nothing Then
                If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG8")) = DialogResult.OK Then
                    PPC_RESTART(True)
                Else
                    PPC_RESTART(False)
                End If
            Else
                PPC_RESTART(False)
            End If
        End If

    End Sub

    Private Sub btnScreen_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Try
            ' Rebuilds the buttons and bounds for the opposite layout.
            SetFullScreen(Not isFullscreen)
        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "Form Functions"

    Public Overrides Sub CF_localskinsetup()

        Try
            ' The skin must be loaded before SetFullScreen, which reads button images and bounds
            ' from the skin reader.
            Me.CF_initSkin("plugins/PPCEmulator/skins/" & Me.currentSkin & "/skin.xml")
            SetFullScreen(isFullscreen)
        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Sub

    Public Overrides Sub CF_pluginClose()

        ' The SAVEONSHUTDOWN setting is compared without regard to case; any value other than
        ' "true" kills the emulator without saving.
        If pluginConfig.readPluginField("/APPCONFIG/SAVEONSHUTDOWN").ToUpper = "TRUE" Then
            PPC_SHUTDOWN(True)
        Else
            PPC_SHUTDOWN(False)
        End If

    End Sub

    Public Overrides Sub CF_pluginInit()

        Try

            ' The API object and the panel must exist before loadSettings, because the skin setup
            ' sets mPanel bounds and the size logic reads them.
            API = New API(True)
            mPanel = New Panel
            Me.Controls.Add(mPanel)

            loadSettings()
            ResumeLayout(False)

            ' The emulator starts with the plugin only when RUNONSTARTUP reads "true" in any case;
            ' otherwise it starts the first time the form becomes visible.
            If pluginConfig.readPluginField("/APPCONFIG/RUNONSTARTUP").ToUpper = "TRUE" Then
                PPC_STARTUP()
            End If

        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Sub

    Public Overrides Sub CF_pluginShow()

        Me.Visible = True

    End Sub

    Public Overrides Function CF_pluginShowSetup() As System.Windows.Forms.DialogResult

        ' Stays Cancel if the setup form throws, so callers treat a failure like a cancelled
        ' dialog.
        Dim dlgReturn As DialogResult = DialogResult.Cancel

        Try

            Dim frmSetup As New setup
            frmSetup.MainForm = MainForm
            frmSetup.setupSection()
            dlgReturn = frmSetup.ShowDialog

            ' Settings are reloaded only when the user accepts, which also reapplies skin, panel
            ' size and paths for the next startup.
            If dlgReturn = DialogResult.OK Then
                loadSettings()
            End If

            frmSetup.Close()
            frmSetup.Dispose()

        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

        Return dlgReturn

    End Function

    Public Overrides Sub CF_pluginUpdateLanguageSkin(ByVal language As String, ByVal skin As String)

        Const sConfig As String = "plugins/PPCEmulator/config.xml"

        ' The language is written only when a matching language file exists, and the skin only
        ' when its folder exists, so an unknown name leaves the stored value as it was. Each write
        ' reloads and saves the file on its own, and loadSettings then applies the result.
        If IO.File.Exists("plugins/PPCEmulator/languages/" & language & ".xml") Then
            Dim configdoc As New Xml.XmlDocument
            configdoc.Load(sConfig)
            configdoc.SelectSingleNode("/APPCONFIG/APPLANG").InnerText = Web.HttpUtility.HtmlEncode(language)
            configdoc.Save(sConfig)
        End If

        If IO.Directory.Exists("plugins/PPCEmulator/skins/" & skin) Then
            Dim configdoc As New Xml.XmlDocument
            configdoc.Load(sConfig)
            configdoc.SelectSingleNode("/APPCONFIG/SKIN").InnerText = Web.HttpUtility.HtmlEncode(skin)
            configdoc.Save(sConfig)
        End If

        loadSettings()

    End Sub

    Private Sub CheckPanelBounds()

        ' Runs at most once per loadSettings pass: isPanelSet stays True until loadSettings clears
        ' it, so a later call keeps the current size.
        If Not isPanelSet Then

            Dim sDisplaySize As String = pluginConfig.readPluginField("/APPCONFIG/DISPLAYSIZE").Trim
            ' The split is on lowercase x only. "480x272" gives two parts, while "480X272", an
            ' empty value or a single number gives another count and leaves the skin bounds. A
            ' non-numeric part makes CInt throw, which reaches the catch in loadSettings.
            Dim sParts() As String = sDisplaySize.Split(New Char() {"x"c})

            If sParts.Length = 2 Then

                Dim iWidth As Integer = CInt(sParts(0))
                Dim iHeight As Integer = CInt(sParts(1))
                ' Centers the new width in the panel's current width and keeps the top. For a
                ' panel 801 wide and a display width of 480, (801-480)/2 = 160.5, which CInt
                ' rounds to the even value 160.
                Dim pntPanelLocation As New Point(CInt((mPanel.Width - iWidth) / 2), mPanel.Location.Y)

                mPanel.Location = pntPanelLocation
                ' Changing the size raises SizeChanged, which moves the emulator window to match.
                mPanel.Width = iWidth
                mPanel.Height = iHeight
                ' The DISPLAYSIZE values replace the even-rounded skin sizes and are used as given
                ' for the /video argument.
                PPC_SET_WIDTH = iWidth
                PPC_SET_HEIGHT = iHeight
                isPanelSet = True

            End If

        End If

    End Sub

#End Region

#Region "Load Settings"

    Public Sub loadSettings()

        ' The config must be loaded first, because every later readPluginField call reads from it.
        Me.CF_loadConfig("plugins/PPCEmulator/config.xml")
        Me.currentSkin = pluginConfig.readPluginField("/APPCONFIG/SKIN")

        If Not IO.Directory.Exists("plugins/PPCEmulator/skins/" & Me.currentSkin) Then
            ' Falls back to a fixed skin folder name when the configured skin folder is missing.
            Me.currentSkin = "Onyx WS"
        End If

        Me.CF_loadLang("plugins/PPCEmulator/languages/" & pluginConfig.readPluginField("/APPCONFIG/APPLANG") & ".xml")
        Me.CF_pluginDisplayName = pluginConfig.readPluginField("/APPCONFIG/DISPLAYNAME")
        Try
            ' Any value that is not true or false, including a missing one, falls back to the
            ' windowed layout.
            isFullscreen = Boolean.Parse(pluginConfig.readPluginField("/APPCONFIG/FULLSCREEN"))
        Catch ex As Exception
            isFullscreen = False
        End Try
        ' The panel takes its skin bounds again before DISPLAYSIZE is applied to it.
        isPanelSet = False
        CF_localskinsetup()

        Try
            PPC_SET_DEPATH = pluginConfig.readPluginField("/APPCONFIG/DEPATH").Trim
            PPC_SET_COLDBOOT = pluginConfig.readPluginField("/APPCONFIG/COLDBOOT").Trim
            PPC_SET_SHAREDFOLDER = pluginConfig.readPluginField("/APPCONFIG/SHAREDFOLDER").Trim
            ' The save file always sits under the application's startup folder; its existence
            ' decides between resuming and a cold boot in PPC_STARTUP.
            PPC_SET_SAVEFILE = Application.StartupPath & "\plugins\PPCEmulator\saved_state.dess"
            PPC_SET_NETWORK = pluginConfig.readPluginField("/APPCONFIG/NETWORK").Trim
            PPC_SET_SERIAL0 = pluginConfig.readPluginField("/APPCONFIG/SERIAL0").Trim
            PPC_SET_SERIAL1 = pluginConfig.readPluginField("/APPCONFIG/SERIAL1").Trim
            PPC_SET_SERIAL2 = pluginConfig.readPluginField("/APPCONFIG/SERIAL2").Trim
            ' Boolean.Parse throws on anything but true or false. The catch then skips the size
            ' setup below, leaving the previous width and height and the skin panel bounds.
            PPC_SET_CHECK0 = Boolean.Parse(pluginConfig.readPluginField("/APPCONFIG/SERIALCHECK0").Trim)
            PPC_SET_CHECK1 = Boolean.Parse(pluginConfig.readPluginField("/APPCONFIG/SERIALCHECK1").Trim)
            PPC_SET_CHECK2 = Boolean.Parse(pluginConfig.readPluginField("/APPCONFIG/SERIALCHECK2").Trim)
            If Not isPanelSet Then
                ' Without DISPLAYSIZE the emulator size comes from the skin panel, passed through
                ' MakeEvenNumber; CheckPanelBounds may then override both values.
                PPC_SET_WIDTH = PPC.Functions.MakeEvenNumber(mPanel.Width)
                PPC_SET_HEIGHT = PPC.Functions.MakeEvenNumber(mPanel.Height)
            End If
            CheckPanelBounds()
        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Sub

#End Region

#Region "Panel Events"

    Private Sub mPanel_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mPanel.SizeChanged

        ' Any size change of the panel resizes the embedded window, whether it comes from
        ' DISPLAYSIZE or from a skin change.
        PPC_UPDATEWINDOW()

    End Sub

#End Region

#Region "Emulator Functions"

    Public Sub PPC_CRADLE(ByVal Cradle As Boolean)

        ' Only stores the requested state; PPC_STARTUP and the exit handler reset it to False.
        If Not PPC_isCradled = Cradle Then
            PPC_isCradled = Cradle
        End If

    End Sub

    Private Sub PPC_DATACHECK_COMPLETE(ByVal Result As String, ByVal Port As String)
        ' Result is compared without regard to case. On a failed check with the form visible, the
        ' user decides whether the launch goes ahead. On a failed check while hidden, the method
        ' returns and this result triggers no launch.
        If Not Result.ToUpper = "TRUE" Then
            If isVisible Then
                If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG4").Replace("%COMPORT%", Port)) <> DialogResult.OK Then
                    PPC_doLaunch = False
                End If
            Else
                Return
            End If
        End If
        ' Every finished check comes through here, and the launch happens only once the shared
        ' ready test passes and no earlier answer has cancelled it.
        If PPC.SerialPort.SerialDataCheck.AllInstancesReady And PPC_doLaunch Then PPC_LAUNCH()
    End Sub

    Private Sub PPC_LAUNCH()

        procDE = New Process
        procDE.StartInfo.FileName = PPC_SET_DEPATH
        procDE.StartInfo.Arguments = PPC_sArguments
        ' Needed for the Exited event, which drives the restart, prompt and cleanup logic in
        ' procDE_Disposed.
        procDE.EnableRaisingEvents = True
        procDE.Start()

        ' The priority can only be set after Start, once the process exists.
        procDE.PriorityClass = ProcessPriorityClass.BelowNormal
        ' The search raises WindowFound with the handle, which continues the setup in
        ' API_WindowFound.
        API.SearchWindow(Nothing, PPC_WINDOWNAME, ThreadPriority.BelowNormal)
    End Sub

    Private Sub PPC_RESTART(ByVal SaveState As Boolean)
        If Not procDE Is Nothing Then
            ' The restart is carried by the flag: the shutdown ends the process, and the exit
            ' handler sees PPC_doRestart and calls PPC_STARTUP.
            PPC_doRestart = True
            PPC_SHUTDOWN(SaveState)
        Else
            PPC_STARTUP()
        End If
    End Sub

    Private Sub PPC_SENDKEYS(ByVal Keys As String)

        ' Each character goes to the emulator window as WM_CHAR; with no window known nothing is sent.
        If PPC_HWND > 0 Then
            For Each c As Char In Keys
                API.PostMessage(PPC_HWND, API._WM.WM_CHAR, AscW(c), 0)
            Next
        End If

    End Sub

    Private Sub PPC_SHUTDOWN(ByVal SaveState As Boolean)

        If SaveState Then
            ' A save-state shutdown needs a known window. With PPC_HWND at 0, neither the command
            ' is posted nor the check thread started, and the process keeps running.
            If PPC_HWND > 0 Then
                PPC_canExit = True
                PPC_HWND2 = PPC_HWND
                ' Posts command 40001 to the window; the check thread then repeats it and kills
                ' the process if the window does not go away in time.
                API.PostMessage(PPC_HWND, API._WM.WM_COMMAND, 40001, 0)
                Dim CheckThread As New Threading.Thread(AddressOf PPC_SHUTDOWNCHECKTHREAD)
                CheckThread.Priority = ThreadPriority.BelowNormal
                CheckThread.Start()
            End If
        Else
            PPC_canExit = True
            ' Kills every process whose name matches the configured executable file name without
            ' extension. Errors from each kill are ignored so the rest are still tried.
            For Each aProcess As Process In Process.GetProcessesByName(PPC.Functions.GetFilenameNoExt(PPC_SET_DEPATH))
                Try
                    aProcess.Kill()
                Catch

                End Try
            Next
        End If

    End Sub

    Private Sub PPC_SHUTDOWNCHECKTHREAD()

        Dim CheckCount As Integer = 0
        ' Each pass waits 5 s and re-posts the command, for at most 6 passes (30 s). The loop ends
        ' early, before and after each wait, once PPC_HWND is no longer the window being shut down
        ' (the exit handler sets it to 0, a restart finds a new one) or procDE is Nothing, or when
        ' the process stops responding, which forces CheckCount past 6.
        While PPC_HWND2 = PPC_HWND And CheckCount < 6 And Not procDE Is Nothing
            Threading.Thread.Sleep(5000)
            If PPC_HWND2 <> PPC_HWND Then Exit While
            API.PostMessage(PPC_HWND, API._WM.WM_COMMAND, 40001, 0)
            If Not procDE Is Nothing Then
                ' The exit handler may clear and dispose procDE at any moment; a process that can
                ' no longer be read has exited, and the loop ends once that handler has run.
                Try
                    If Not procDE.Responding Then CheckCount = 6
                Catch
                End Try
            End If
            CheckCount += 1
        End While

        ' Reached by six passes without the window changing, or by an unresponsive process
        ' (CheckCount 6 plus 1 = 7). A window that went away first leaves CheckCount below 6, and
        ' nothing is killed.
        If CheckCount >= 6 Then
            For Each aProcess As Process In Process.GetProcessesByName(PPC.Functions.GetFilenameNoExt(PPC_SET_DEPATH))
                Try
                    aProcess.Kill()
                Catch

                End Try
            Next
        End If

    End Sub

    Private Sub PPC_STARTUP()

        ' Per-run flags are reset first so a previous shutdown or restart does not carry into this
        ' launch.
        PPC_isEmbedded = False
        PPC_canExit = False
        PPC_doRestart = False
        PPC_isCradled = False
        Dim isEmulatorRunning As Boolean = False

        ' Each missing path stops the startup. When visible, the user may open setup, and an
        ' accepted setup retries the startup from the top; when hidden, it returns without a
        ' message.
        If Not IO.File.Exists(PPC_SET_DEPATH) Then
            If isVisible Then
                If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG1")) = DialogResult.OK Then
                    If CF_pluginShowSetup() = DialogResult.OK Then
                        PPC_STARTUP()
                    End If
                End If
            End If
            Exit Sub
        End If

        If Not IO.File.Exists(PPC_SET_COLDBOOT) Then
            If isVisible Then
                If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG2")) = DialogResult.OK Then
                    If CF_pluginShowSetup() = DialogResult.OK Then
                        PPC_STARTUP()
                    End If
                End If
            End If
            Exit Sub
        End If

        If Not IO.Directory.Exists(PPC_SET_SHAREDFOLDER) Then
            If isVisible Then
                If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG3")) = DialogResult.OK Then
                    If CF_pluginShowSetup() = DialogResult.OK Then
                        PPC_STARTUP()
                    End If
                End If
            End If
            Exit Sub
        End If

        ' A window with the fixed name means an emulator from this plugin is already running.
        ' Processes with the executable's name are killed only when no such window exists, and the
        ' one-second pause follows those kills.
        Dim hwndPPC As Integer = API.FindWindow(Nothing, PPC_WINDOWNAME)
        If hwndPPC > 0 Then isEmulatorRunning = True
        Dim allPPC As Process() = Process.GetProcessesByName(PPC.Functions.GetFilenameNoExt(PPC_SET_DEPATH))
        If allPPC.Length > 0 And Not isEmulatorRunning Then
            For Each aProcess As Process In allPPC
                Try
                    aProcess.Kill()
                Catch

                End Try
            Next
            Threading.Thread.Sleep(1000)
        End If
        ' With a saved state present, only the resume arguments are passed. Otherwise the
        ' cold-boot image, size, memory, name, shared folder and any enabled network and serial
        ' options are added, e.g. 480x272 gives "/video 480x272x16".
        PPC_sArguments = "/nosecurityprompt /s """ & PPC_SET_SAVEFILE & """"
        If Not IO.File.Exists(PPC_SET_SAVEFILE) Then
            PPC_sArguments = """" & PPC_SET_COLDBOOT & """ " & PPC_sArguments & " /video " & PPC_SET_WIDTH & "x" & PPC_SET_HEIGHT & "x16 /memsize 256 /vmname """ & PPC_WINDOWNAME & """ /sharedfolder """ & PPC_SET_SHAREDFOLDER & """"
            ' A port or network value of DISABLED, in any case, leaves its option out; any other
            ' text is passed to the emulator as written.
            If PPC_SET_NETWORK.ToUpper <> "DISABLED" Then PPC_sArguments = PPC_sArguments & " /p " & PPC_SET_NETWORK
            If Not PPC_SET_SERIAL0.ToUpper = "DISABLED" Then PPC_sArguments = PPC_sArguments & " /u0 " & PPC_SET_SERIAL0
            If Not PPC_SET_SERIAL1.ToUpper = "DISABLED" Then PPC_sArguments = PPC_sArguments & " /u1 " & PPC_SET_SERIAL1
            If Not PPC_SET_SERIAL2.ToUpper = "DISABLED" Then PPC_sArguments = PPC_sArguments & " /u2 " & PPC_SET_SERIAL2
        End If

        PPC_doLaunch = True
        ' The serial check applies to a port only when the port is enabled and its check flag is
        ' True. With no such port, the launch happens at once; otherwise each checked port starts
        ' its own check and the launch waits for PPC_DATACHECK_COMPLETE.
        If (Not PPC_SET_SERIAL0.ToUpper = "DISABLED" And PPC_SET_CHECK0) Or (Not PPC_SET_SERIAL1.ToUpper = "DISABLED" And PPC_SET_CHECK1) Or (Not PPC_SET_SERIAL2.ToUpper = "DISABLED" And PPC_SET_CHECK2) Then
            If Not PPC_SET_SERIAL0.ToUpper = "DISABLED" And PPC_SET_CHECK0 Then
                Dim CheckPort0 As New SerialDataCheck(PPC_SET_SERIAL0)
                AddHandler CheckPort0.DataCheckComplete, AddressOf PPC_DATACHECK_COMPLETE
                CheckPort0.StartDataCheck()
            End If
            If Not PPC_SET_SERIAL1.ToUpper = "DISABLED" And PPC_SET_CHECK1 Then
                Dim CheckPort1 As New SerialDataCheck(PPC_SET_SERIAL1)
                AddHandler CheckPort1.DataCheckComplete, AddressOf PPC_DATACHECK_COMPLETE
                CheckPort1.StartDataCheck()
            End If
            If Not PPC_SET_SERIAL2.ToUpper = "DISABLED" And PPC_SET_CHECK2 Then
                Dim CheckPort2 As New SerialDataCheck(PPC_SET_SERIAL2)
                AddHandler CheckPort2.DataCheckComplete, AddressOf PPC_DATACHECK_COMPLETE
                CheckPort2.StartDataCheck()
            End If
        Else
            PPC_LAUNCH()
        End If

    End Sub

    Public Sub PPC_UPDATEWINDOW()

        If PPC_HWND > 0 Then
            ' Me.Width - (Me.Width - mPanel.Width) reduces to mPanel.Width, so the window is
            ' placed at (-3, -49) inside the panel and sized panel width + 6 by panel height + 55,
            ' e.g. 486x327 for a 480x272 panel.
            API.MoveWindow(PPC_HWND, - 3, - 49, Me.Width - (Me.Width - mPanel.Width) + 6, Me.Height - (Me.Height - mPanel.Height) + 55, True)
        End If

    End Sub

    Private Sub PPCEmulator_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.VisibleChanged

        ' Showing the form either starts the emulator or embeds a window that is already running.
        ' Hiding only updates isVisible, which the startup and serial checks use to decide whether
        ' dialogs may be shown.
        isVisible = Me.Visible
        If isVisible Then
            If Not PpcIsRunning Then
                PPC_STARTUP()
            ElseIf Not PPC_isEmbedded Then
                ' After reparenting, the children of the form are scanned for a window whose title
                ' matches the name, ignoring case, and PPC_HWND takes the last match found. The
                ' later move and message posts then target that window.
                API.SetParent(PPC_HWND, mPanel.Handle.ToInt32)
                For Each hwndChild As Integer In API.GetChildrenOfParent(Me.Handle.ToInt32)
                    If API.GetWindowText(hwndChild).ToLower = PPC_WINDOWNAME.ToLower Then PPC_HWND = hwndChild
                Next
                PPC_UPDATEWINDOW()
                PPC_isEmbedded = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Both disposal and exit land here. Setting procDE to Nothing also detaches its WithEvents
    ''' handlers, so disposing the exited process afterwards does not land here again.
    ''' </summary>
    Private Sub procDE_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles procDE.Disposed, procDE.Exited

        ' The handle and process are cleared before any prompt, so PpcIsRunning is False and
        ' PPC_STARTUP can run again from here.
        PPC_HWND = 0
        procDE = Nothing
        CType(sender, Process).Dispose()
        PPC_isEmbedded = False
        PPC_isCradled = False
        ' Without PPC_canExit the exit was not requested, and the user is asked whether to start
        ' again. With it set, a restart only follows when PPC_doRestart is True, after a
        ' one-second pause.
        If Not PPC_canExit Then
            If CF_systemDisplayDialog(centrafuse.Plugins.CF_Dialogs.YESNO, pluginLang.readPluginField("/APPLANG/PPCEMULATOR/MSG5")) = DialogResult.OK Then PPC_STARTUP()
        Else
            If PPC_doRestart Then
                Thread.Sleep(1000)
                PPC_STARTUP()
            End If
        End If

    End Sub

    Private Function SetFullScreen(ByVal Fullscreen As Boolean) As Object

        ' The returned object carries no data; callers ignore it.
        SetFullScreen = New Object

        Try
            ' Clears the existing controls so a layout switch does not leave the other layout's
            ' buttons behind.
            Me.CF_clearControls()
            If Fullscreen Then
                Me.CF_loadImages("plugins/PPCEmulator/skins/" & Me.currentSkin & "/ppcfullscreen_off.png", "plugins/PPCEmulator/skins/" & Me.currentSkin & "/ppcfullscreen_down.png")
                Me.CF_createButton("FULLCLOSE", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/CLOSE"), New System.Windows.Forms.MouseEventHandler(AddressOf btnClose_Click))
                Me.CF_createButton("FULLRESTART", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/RESTART"), New System.Windows.Forms.MouseEventHandler(AddressOf btnRestart_Click))
                Me.CF_createButton("FULLCRADLE", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/CRADLE"), New System.Windows.Forms.MouseEventHandler(AddressOf btnCradle_Click))
                Me.CF_createButton("FULLOSK", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/OSK"), New System.Windows.Forms.MouseEventHandler(AddressOf btnOSK_Click))
                Me.CF_createButton("FULLSCREEN", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/SCREEN"), New System.Windows.Forms.MouseEventHandler(AddressOf btnScreen_Click))

                ' Every skin field is parsed with Int32.Parse. A missing or non-numeric field
                ' throws into the catch, which leaves the layout partly rebuilt and isFullscreen
                ' unchanged.
                Me.Bounds = Me.CF_createRect(Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLX")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLY")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLWIDTH")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLHEIGHT")))
                ' The panel only takes skin bounds while isPanelSet is False, so a size applied
                ' from DISPLAYSIZE survives layout switches.
                If Not isPanelSet Then mPanel.Bounds = Me.CF_createRect(Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLAPPX")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLAPPY")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLAPPWIDTH")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/FULLAPPHEIGHT")))
            Else
                Me.CF_loadImages("plugins/PPCEmulator/skins/" & Me.currentSkin & "/ppc_off.png", "plugins/PPCEmulator/skins/" & Me.currentSkin & "/ppc_down.png")
                Me.CF_createButton("CLOSE", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/CLOSE"), New System.Windows.Forms.MouseEventHandler(AddressOf btnClose_Click))
                Me.CF_createButton("RESTART", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/RESTART"), New System.Windows.Forms.MouseEventHandler(AddressOf btnRestart_Click))
                Me.CF_createButton("CRADLE", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/CRADLE"), New System.Windows.Forms.MouseEventHandler(AddressOf btnCradle_Click))
                Me.CF_createButton("OSK", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/OSK"), New System.Windows.Forms.MouseEventHandler(AddressOf btnOSK_Click))
                Me.CF_createButton("SCREEN", pluginLang.readPluginField("/APPLANG/PPCEMULATOR/SCREEN"), New System.Windows.Forms.MouseEventHandler(AddressOf btnScreen_Click))

                Me.Bounds = Me.CF_createRect(Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/X")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/Y")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/WIDTH")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/HEIGHT")))
                If Not isPanelSet Then mPanel.Bounds = Me.CF_createRect(Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/APPX")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/APPY")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/APPWIDTH")), Int32.Parse(pluginSkinReader.readPluginField("/SKIN/PPCEMULATOR/APPHEIGHT")))
                isFullscreen = False
            End If
            Me.Invalidate()
            ' Records the layout just built, so the screen button toggles from it and
            ' CF_localskinsetup rebuilds the same one.
            isFullscreen = Fullscreen
        Catch ex As Exception
            centrafuse.Plugins.CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

    End Function

    Public ReadOnly Property PpcIsRunning As Boolean
        Get
            ' True from PPC_LAUNCH until the exit handler clears procDE; it does not reflect
            ' whether the window has been found.
            Return procDE IsNot Nothing
        End Get
    End Property

#End Region

#Region "Properties"

    Public Shared ReadOnly Property GetInstance As PPCEmulator
        Get
            ' Nothing until a plugin instance has been constructed.
            Return _instance
        End Get
    End Property

#End Region

End Class
End Namespace
