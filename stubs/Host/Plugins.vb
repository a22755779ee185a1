' Stand-in for the car-PC front end's plugin API (namespace centrafuse.Plugins), written from what
' the plugin calls: only those members, doing their work on plain WinForms controls.
Imports System.IO
Imports System.Xml

Namespace centrafuse.Plugins

    Public Enum CF_Dialogs
        YESNO
        YES_NO
        INPUT
        Keyboard
        SelectFolder
    End Enum

    Public Class CFTools
        Public Shared Sub writeError(ByVal message As String, ByVal stackTrace As String)
            Console.Error.WriteLine("ERROR: " & message & Environment.NewLine & stackTrace)
        End Sub
    End Class

    Public Class CFControls
        Public Class skinListboxItem
            Public ReadOnly Text As String
            Public ReadOnly Value As String
            Public Sub New(ByVal text As String, ByVal value As String)
                Me.Text = text
                Me.Value = value
            End Sub
            Public Overrides Function ToString() As String
                Return Text
            End Function
        End Class
    End Class

    ''' <summary>Reads the fields of one XML file by XPath; a missing node reads as "".</summary>
    Public Class PluginXmlReader
        Private ReadOnly mDoc As New XmlDocument
        Public Sub New(ByVal path As String)
            mDoc.Load(path)
        End Sub
        Public Function readPluginField(ByVal xpath As String) As String
            Dim node As XmlNode = mDoc.SelectSingleNode(xpath)
            ' Plugins write their values HTML-encoded, so they are decoded here.
            If node Is Nothing Then Return ""
            Return Web.HttpUtility.HtmlDecode(node.InnerText)
        End Function
    End Class

    ''' <summary>The host's own language file, Language.xml beside the host program.</summary>
    Public Class LanguageReader
        Private Shared mReader As PluginXmlReader
        Public Shared Function getText(ByVal path As String) As String
            If mReader Is Nothing Then mReader = New PluginXmlReader(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Language.xml"))
            Return mReader.readPluginField("/" & path)
        End Function
    End Class

    ''' <summary>What plugin screens and setup dialogs share: their settings and the host's dialogs.</summary>
    Public Class CFBaseForm
        Inherits Form

        Public MainForm As Form
        Public pluginConfig As PluginXmlReader
        Public pluginLang As PluginXmlReader

        Public Sub CF_loadConfig(ByVal path As String)
            pluginConfig = New PluginXmlReader(path)
        End Sub

        Public Sub CF_loadLang(ByVal path As String)
            pluginLang = New PluginXmlReader(path)
        End Sub

        Public Function CF_systemDisplayDialog(ByVal dialog As CF_Dialogs, ByVal text As String) As DialogResult
            Return New CFDialog(dialog, text, "").Ask(Me)
        End Function

        Public Function CF_systemDisplayDialog(ByVal dialog As CF_Dialogs, ByVal text As String, ByRef value As String, ByRef title As String) As DialogResult
            Dim dlg As New CFDialog(dialog, text, value)
            CF_systemDisplayDialog = dlg.Ask(Me)
            value = dlg.Value
            title = dlg.ValueText
        End Function

        Public Function CF_systemDisplayDialog(ByVal dialog As CF_Dialogs, ByVal text As String, ByVal current As String, ByRef value As String, ByRef valueText As String) As DialogResult
            Dim dlg As New CFDialog(dialog, text, current)
            CF_systemDisplayDialog = dlg.Ask(Me)
            value = dlg.Value
            valueText = dlg.ValueText
        End Function

        ''' <summary>Chooses a file (files = True) or a folder, starting where current lies, or in the current folder when current is empty.</summary>
        Public Function CF_systemDisplayDialog(ByVal dialog As CF_Dialogs, ByVal text As String, ByVal current As String, ByRef value As String, ByRef valueText As String, ByVal files As Boolean, ByVal ParamArray options() As Boolean) As DialogResult
            Dim folder As String = If(String.IsNullOrEmpty(current), Directory.GetCurrentDirectory(), Path.GetDirectoryName(current.Replace("\", "/")))
            Return CF_systemDisplayDialog(dialog, text, folder, current, value, valueText, files, options)
        End Function

        ''' <summary>Chooses a file (files = True) or a folder inside the folder given.</summary>
        Public Function CF_systemDisplayDialog(ByVal dialog As CF_Dialogs, ByVal text As String, ByVal folder As String, ByVal current As String, ByRef value As String, ByRef valueText As String, ByVal files As Boolean, ByVal ParamArray options() As Boolean) As DialogResult
            Dim dlg As New CFDialog(dialog, text, current)
            folder = If(folder, "").Replace("\", "/")
            If Directory.Exists(folder) Then
                For Each entry As String In If(files, Directory.GetFiles(folder), Directory.GetDirectories(folder))
                    dlg.Items.Add(New CFControls.skinListboxItem(Path.GetFileName(entry), entry))
                Next
            End If
            CF_systemDisplayDialog = dlg.Ask(Me)
            value = dlg.Value
            valueText = dlg.ValueText
        End Function

        ''' <summary>Chooses one item of a list: value gets its value, valueText its text.</summary>
        Public Function CF_systemDisplayDialog(ByVal dialog As CF_Dialogs, ByVal text As String, ByVal listTitle As String, ByVal current As String, ByRef value As String, ByRef valueText As String, ByVal items() As CFControls.skinListboxItem) As DialogResult
            Dim dlg As New CFDialog(dialog, text & Environment.NewLine & listTitle, current)
            dlg.Items.AddRange(items.Where(Function(item) item IsNot Nothing).ToArray())
            dlg.ListOnly = True
            CF_systemDisplayDialog = dlg.Ask(Me)
            value = dlg.Value
            valueText = dlg.ValueText
        End Function
    End Class

    ''' <summary>
    ''' The one plain dialog form behind every CF_systemDisplayDialog: a question, a text box for
    ''' typed values and a list to choose from. A test may queue answers, which are then taken in
    ''' turn instead of showing the form; every question asked is kept in Asked.
    ''' </summary>
    Public Class CFDialog
        Inherits Form

        Public Shared ReadOnly Asked As New List(Of String)
        Private Shared ReadOnly mAnswers As New Queue(Of Tuple(Of DialogResult, String))

        Public Items As New List(Of CFControls.skinListboxItem)
        Public ListOnly As Boolean
        Public Value As String
        Public ValueText As String
        Private ReadOnly mKind As CF_Dialogs
        Private ReadOnly mText As String

        Public Sub New(ByVal kind As CF_Dialogs, ByVal text As String, ByVal current As String)
            mKind = kind
            mText = text
            Value = current
            ValueText = current
        End Sub

        ''' <summary>An answer for the next dialog: its result and what is typed or chosen.</summary>
        Public Shared Sub QueueAnswer(ByVal result As DialogResult, Optional ByVal typedOrChosen As String = Nothing)
            SyncLock mAnswers
                mAnswers.Enqueue(Tuple.Create(result, typedOrChosen))
            End SyncLock
        End Sub

        ''' <summary>Drops the answers that no dialog took.</summary>
        Public Shared Sub ClearAnswers()
            SyncLock mAnswers
                mAnswers.Clear()
            End SyncLock
        End Sub

        Public Function Ask(ByVal owner As Control) As DialogResult
            Dim answer As Tuple(Of DialogResult, String) = Nothing
            SyncLock mAnswers
                Asked.Add(mText)
                If mAnswers.Count > 0 Then answer = mAnswers.Dequeue()
            End SyncLock
            If answer IsNot Nothing Then
                If answer.Item1 = DialogResult.OK AndAlso answer.Item2 IsNot Nothing Then Accept(answer.Item2)
                Return answer.Item1
            End If
            If owner.InvokeRequired Then Return CType(owner.Invoke(New Func(Of Control, DialogResult)(AddressOf ShowOn), owner), DialogResult)
            Return ShowOn(owner)
        End Function

        ''' <summary>Takes a typed value, or the item whose text or value it names.</summary>
        Private Sub Accept(ByVal typedOrChosen As String)
            Dim item As CFControls.skinListboxItem = Items.FirstOrDefault(Function(i) i.Text = typedOrChosen OrElse i.Value = typedOrChosen)
            If item IsNot Nothing Then
                Value = item.Value
                ValueText = item.Text
            ElseIf Not ListOnly Then
                Value = typedOrChosen
                ValueText = typedOrChosen
            End If
        End Sub

        Private Function ShowOn(ByVal owner As Control) As DialogResult
            Dim yesNo As Boolean = mKind = CF_Dialogs.YESNO OrElse mKind = CF_Dialogs.YES_NO
            Text = mKind.ToString()
            ClientSize = New Size(420, If(yesNo, 120, 320))
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            Dim question As New Label With {.Text = mText, .Bounds = New Rectangle(10, 10, 400, 50)}
            Dim typed As New TextBox With {.Text = Value, .Bounds = New Rectangle(10, 65, 400, 25), .Visible = Not yesNo AndAlso Not ListOnly}
            Dim list As New ListBox With {.Bounds = New Rectangle(10, 95, 400, 180), .Visible = Items.Count > 0}
            list.Items.AddRange(Items.ToArray())
            list.SelectedItem = Items.FirstOrDefault(Function(i) i.Value = Value OrElse i.Text = Value)
            AddHandler list.SelectedIndexChanged, Sub() typed.Text = CType(list.SelectedItem, CFControls.skinListboxItem).Value
            Dim ok As New Button With {.Text = If(yesNo, "Yes", "OK"), .DialogResult = DialogResult.OK, .Bounds = New Rectangle(220, ClientSize.Height - 35, 90, 28)}
            Dim cancel As New Button With {.Text = If(yesNo, "No", "Cancel"), .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(320, ClientSize.Height - 35, 90, 28)}
            Controls.AddRange(New Control() {question, typed, list, ok, cancel})
            AcceptButton = ok
            CancelButton = cancel
            Dim result As DialogResult = ShowDialog(owner.TopLevelControl)
            If result = DialogResult.OK Then Accept(If(ListOnly, CType(list.SelectedItem, CFControls.skinListboxItem)?.Value, typed.Text))
            Return result
        End Function
    End Class

End Namespace
