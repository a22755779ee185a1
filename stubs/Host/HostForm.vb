' Stand-in for the car-PC front end program: only the host's part. It loads each plugin class from
' plugins/*/*.dll in the current folder, places its screen in the window and calls it: show, hide,
' setup, a new language and skin, and close when the window closes.
Imports System.IO
Imports System.Reflection
Imports centrafuse.Plugins

Public Class HostForm
    Inherits Form

    Public ReadOnly Plugins As New List(Of CFPlugin)

    <STAThread>
    Public Shared Sub Main()
        Application.Run(New HostForm(True))
    End Sub

    Public Sub New(ByVal loadPlugins As Boolean)
        Text = "Host"
        ClientSize = New Size(800, 600)
        If Not loadPlugins Then Return
        For Each folder As String In Directory.GetDirectories("plugins")
            For Each file As String In Directory.GetFiles(folder, "*.dll")
                For Each type As Type In Assembly.LoadFrom(file).GetTypes()
                    If type.IsSubclassOf(GetType(CFPlugin)) Then AddPlugin(CType(Activator.CreateInstance(type), CFPlugin))
                Next
            Next
        Next
    End Sub

    ''' <summary>Joins a plugin: its screen goes into this window, then it is initialised.</summary>
    Public Sub AddPlugin(ByVal plugin As CFPlugin)
        plugin.MainForm = Me
        Controls.Add(plugin)
        plugin.CF_pluginInit()
        Plugins.Add(plugin)
        Dim top As Integer = 545 + (Plugins.Count - 1) * 30
        Dim language As New TextBox With {.Text = "English", .Bounds = New Rectangle(400, top, 90, 25)}
        Dim skin As New TextBox With {.Text = plugin.currentSkin, .Bounds = New Rectangle(495, top, 90, 25)}
        AddButton(plugin.CF_pluginDisplayName, 10, top, Sub()
                                                              plugin.CF_pluginShow()
                                                              plugin.BringToFront()
                                                          End Sub)
        AddButton("Hide", 140, top, Sub() plugin.Visible = False)
        AddButton("Setup", 270, top, Sub() plugin.CF_pluginShowSetup())
        Controls.AddRange(New Control() {language, skin})
        AddButton("Language/Skin", 590, top, Sub() plugin.CF_pluginUpdateLanguageSkin(language.Text, skin.Text))
    End Sub

    Private Sub AddButton(ByVal text As String, ByVal left As Integer, ByVal top As Integer, ByVal action As Action)
        Dim button As New Button With {.Text = text, .Bounds = New Rectangle(left, top, 125, 25)}
        AddHandler button.Click, Sub() action()
        Controls.Add(button)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        For Each plugin As CFPlugin In Plugins
            plugin.CF_pluginClose()
        Next
        MyBase.OnFormClosing(e)
    End Sub
End Class
