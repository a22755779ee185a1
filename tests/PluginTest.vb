' What the tests share: the run folder as the host sees it, the host with the plugin joined, and
' the dialogs' answers queued in advance.
Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public MustInherit Class PluginTest
    Implements IDisposable

    Protected Const Title As String = "PPC_WINDOWNAME_684613987"
    Protected Shared ReadOnly RunFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Protected Const ConfigFile As String = "plugins/PPCEmulator/config.xml"
    Protected Const StateFile As String = "plugins/PPCEmulator/saved_state.dess"
    Protected Host As HostForm
    Protected Plugin As CFPlugin
    Private ReadOnly mConfig As String

    Protected Sub New()
        Directory.SetCurrentDirectory(RunFolder)
        ' The plugin as the host loads it, for the tests that call its classes.
        Reflection.Assembly.LoadFrom("plugins/PPCEmulator/CFPPCEmulator.dll")
        ' The plugin keeps its state under Application.StartupPath, which under vstest is the test
        ' host's folder: its plugins folder is made a link to the run folder's.
        Dim link As String = Path.Combine(Application.StartupPath, "plugins")
        Process.Start("ln", "-sfn """ & Path.GetFullPath("plugins") & """ """ & link & """").WaitForExit()
        mConfig = File.ReadAllText(ConfigFile)
        File.Copy("../src/" & ConfigFile, ConfigFile, True)
        Directory.CreateDirectory("shared")
        File.WriteAllText("boot.bin", "image")
        Cleanup()
    End Sub

    Private Sub Cleanup()
        For Each emulator As Process In Emulators()
            emulator.Kill()
            emulator.WaitForExit(5000)
        Next
        File.Delete(StateFile)
        CFDialog.Asked.Clear()
        CFDialog.ClearAnswers()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Plugin IsNot Nothing Then
            ' Closed as the host closes it, so the emulator's exit asks nothing.
            Plugin.CF_pluginClose()
            Stopped()
            Host.Dispose()
        End If
        Cleanup()
        File.WriteAllText(ConfigFile, mConfig)
    End Sub

    ''' <summary>Sets config.xml fields, given as "NAME=value".</summary>
    Protected Shared Sub Configure(ParamArray fields() As String)
        Dim doc As New Xml.XmlDocument
        doc.Load(ConfigFile)
        For Each field As String In fields
            Dim parts() As String = field.Split({"="c}, 2)
            doc.SelectSingleNode("/APPCONFIG/" & parts(0)).InnerText = parts(1)
        Next
        doc.Save(ConfigFile)
    End Sub

    Protected Shared Function ConfigValue(ByVal name As String) As String
        Dim doc As New Xml.XmlDocument
        doc.Load(ConfigFile)
        Return doc.SelectSingleNode("/APPCONFIG/" & name).InnerText
    End Function

    ''' <summary>Starts the host with the emulator stand-in set up, plus the fields given.</summary>
    Protected Sub StartHost(ParamArray fields() As String)
        Configure({"DEPATH=" & Path.GetFullPath("DeviceEmulator"), "COLDBOOT=" & Path.GetFullPath("boot.bin"), "SHAREDFOLDER=" & Path.GetFullPath("shared"), "SAVEONSHUTDOWN=False"}.Concat(fields).ToArray())
        Host = New HostForm(True)
        Host.Show()
        Plugin = Host.Plugins.Single()
    End Sub

    Protected Shared Sub Answer(ParamArray answers() As String)
        For Each text As String In answers
            CFDialog.QueueAnswer(If(text = "No", DialogResult.Cancel, DialogResult.OK), If(text = "Yes", Nothing, text))
        Next
    End Sub

    Protected Shared Function Asked(ByVal message As String) As Boolean
        Dim doc As New Xml.XmlDocument
        doc.Load("plugins/PPCEmulator/languages/English.xml")
        Dim text As String = doc.SelectSingleNode("/APPLANG/" & message).InnerText
        SyncLock CFDialog.Asked
            Return CFDialog.Asked.Any(Function(q) q.StartsWith(text.Split("%"c)(0)))
        End SyncLock
    End Function

    Protected Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do Until condition()
            If Date.Now > deadline Then Return False
            Application.DoEvents()
            Thread.Sleep(50)
        Loop
        Return True
    End Function

    Protected Shared Function Emulators() As Process()
        Return Process.GetProcessesByName("DeviceEmulator")
    End Function

    ''' <summary>The emulator window once it stands in the plugin's panel.</summary>
    Protected Function EmbeddedWindow() As Integer
        Dim window As Integer
        Assert.True(WaitFor(Function()
                                window = New CF_PPC_Emulator.API().GetChildrenOfParent(Panel.Handle.ToInt32).Cast(Of Integer).FirstOrDefault()
                                Return window <> 0
                            End Function), "no emulator window in the panel")
        Return window
    End Function

    ''' <summary>"x,y,width,height" of an X window within its parent.</summary>
    Protected Shared Function Geometry(ByVal window As Integer) As String
        ' xwininfo asks for a click when given no window.
        If window = 0 Then Return ""
        Dim xwininfo As Process = Process.Start(New ProcessStartInfo("xwininfo", "-id " & window) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim lines As String() = xwininfo.StandardOutput.ReadToEnd().Split(ChrW(10))
        Return String.Join(",", lines.Where(Function(l) l.Contains("Relative upper-left") OrElse l.Contains("Width:") OrElse l.Contains("Height:")).Select(Function(l) l.Split(":"c)(1).Trim()))
    End Function

    ''' <summary>Opens the setup as the host does (or by open) and runs steps on it once it shows.</summary>
    Protected Function Setup(ByVal steps As Action(Of CFSetup), Optional ByVal open As Action = Nothing) As DialogResult
        Dim failure As Exception = Nothing
        Dim shown As CFSetup = Nothing
        Dim timer As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   shown = Application.OpenForms.OfType(Of CFSetup)().FirstOrDefault(Function(f) f.Visible)
                                   If shown Is Nothing Then Return
                                   timer.Stop()
                                   Try
                                       steps(shown)
                                   Catch ex As Exception
                                       failure = ex
                                       shown.DialogResult = DialogResult.Abort
                                   End Try
                               End Sub
        timer.Start()
        If open Is Nothing Then Plugin.CF_pluginShowSetup() Else open()
        timer.Dispose()
        If failure IsNot Nothing Then Throw New Exception("setup steps failed", failure)
        Return shown.DialogResult
    End Function

    ''' <summary>Clicks the setup control named; answers are the dialogs it opens.</summary>
    Protected Shared Sub Press(ByVal form As Control, ByVal name As String, ParamArray answers() As String)
        Answer(answers)
        Dim control As Control = form.Controls.Find(name, True).Single()
        If TypeOf control Is RadioButton Then CType(control, RadioButton).PerformClick() Else CType(control, Button).PerformClick()
    End Sub

    Protected Shared Function Shown(ByVal form As Control, ByVal name As String) As String
        Dim control As Control = form.Controls.Find(name, True).Single()
        If TypeOf control Is RadioButton Then Return CType(control, RadioButton).Checked.ToString()
        Return control.Text
    End Function

    ''' <summary>Waits until the emulator has exited and the plugin has seen it go.</summary>
    Protected Function Stopped() As Boolean
        Return WaitFor(Function() Emulators().Length = 0 AndAlso Not CType(Plugin, CF_PPC_Emulator.PPCEmulator.PPCEmulator).PpcIsRunning)
    End Function

    Protected Sub Click(ByVal button As String)
        CType(Plugin.Controls(button), Button).PerformClick()
    End Sub

    Protected ReadOnly Property Panel As Panel
        Get
            Return Plugin.Controls.OfType(Of Panel)().Single()
        End Get
    End Property
End Class
