' Stand-in for the car-PC front end's plugin base classes (namespace centrafuse.Plugins): a plugin
' screen is a form the host places inside its window; a setup dialog has eight rows of labels,
' text buttons (1-4) and on/off toggles (5-8), page arrows, OK and Cancel.
Namespace centrafuse.Plugins

    Public Class CFPlugin
        Inherits CFBaseForm

        Public CF_pluginName As String
        Public CF_pluginDisplayName As String
        Public CF_pluginIsGUI As Boolean
        Public CF_pluginPauseAudioFlag As Boolean
        Public currentSkin As String
        Public pluginSkinReader As PluginXmlReader
        Private ReadOnly mButtons As New List(Of Control)
        Private mImageOff As Image
        Private mImageDown As Image

        Public Sub New()
            TopLevel = False
            FormBorderStyle = FormBorderStyle.None
        End Sub

        Public Overridable Sub CF_pluginInit()
        End Sub

        Public Overridable Sub CF_pluginShow()
            Visible = True
        End Sub

        Public Overridable Function CF_pluginShowSetup() As DialogResult
            Return DialogResult.Cancel
        End Function

        Public Overridable Sub CF_pluginUpdateLanguageSkin(ByVal language As String, ByVal skin As String)
        End Sub

        Public Overridable Sub CF_localskinsetup()
        End Sub

        Public Overridable Sub CF_pluginClose()
        End Sub

        Public Sub CF_initSkin(ByVal path As String)
            pluginSkinReader = New PluginXmlReader(path)
        End Sub

        ''' <summary>The skin's images for buttons up and pressed; the first is also the background.</summary>
        Public Sub CF_loadImages(ByVal offImage As String, ByVal downImage As String)
            mImageOff = Image.FromFile(offImage)
            mImageDown = Image.FromFile(downImage)
            BackgroundImage = mImageOff
        End Sub

        Public Function CF_createRect(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) As Rectangle
            Return New Rectangle(x, y, width, height)
        End Function

        ''' <summary>
        ''' Places the skin's button /SKIN/(plugin)/BUTTONS/(name) with its X, Y, WIDTH and HEIGHT,
        ''' drawn from the skin's images, and calls handler when it is clicked.
        ''' </summary>
        Public Sub CF_createButton(ByVal name As String, ByVal text As String, ByVal handler As MouseEventHandler)
            Dim place As String = "/SKIN/" & CF_pluginName & "/BUTTONS/" & name & "/@"
            Dim bounds As Rectangle = CF_createRect(Integer.Parse(pluginSkinReader.readPluginField(place & "X")), Integer.Parse(pluginSkinReader.readPluginField(place & "Y")), Integer.Parse(pluginSkinReader.readPluginField(place & "WIDTH")), Integer.Parse(pluginSkinReader.readPluginField(place & "HEIGHT")))
            Dim button As New Button With {.Name = name, .Text = text, .Bounds = bounds, .FlatStyle = FlatStyle.Flat, .BackgroundImage = Crop(mImageOff, bounds)}
            AddHandler button.MouseDown, Sub() button.BackgroundImage = Crop(mImageDown, bounds)
            AddHandler button.MouseUp, Sub() button.BackgroundImage = Crop(mImageOff, bounds)
            AddHandler button.Click, Sub() handler(button, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
            mButtons.Add(button)
            Controls.Add(button)
            button.BringToFront()
        End Sub

        Private Shared Function Crop(ByVal source As Image, ByVal bounds As Rectangle) As Image
            If source Is Nothing Then Return Nothing
            Dim part As New Bitmap(bounds.Width, bounds.Height)
            Using g As Graphics = Graphics.FromImage(part)
                g.DrawImage(source, New Rectangle(Point.Empty, bounds.Size), bounds, GraphicsUnit.Pixel)
            End Using
            Return part
        End Function

        ''' <summary>Removes the buttons made by CF_createButton; the plugin's own controls stay.</summary>
        Public Sub CF_clearControls()
            For Each button As Control In mButtons
                Controls.Remove(button)
                button.Dispose()
            Next
            mButtons.Clear()
        End Sub
    End Class

    Public Class CFSetup
        Inherits CFBaseForm

        Public Event CFSetup_back(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_forward(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_ok(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_cancel(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button1(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button2(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button3(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button4(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button5on(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button5off(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button6on(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button6off(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button7on(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button7off(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button8on(ByVal sender As Object, ByVal e As EventArgs)
        Public Event CFSetup_button8off(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>Lays out the rows; each control is named as the plugin names it.</summary>
        Public Sub buildSetup()
            Text = "Setup"
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(640, 420)
            Controls.Add(New Label With {.Name = "TITLE", .Bounds = New Rectangle(10, 5, 620, 25), .Font = New Font(Font, FontStyle.Bold)})
            For row As Integer = 1 To 8
                Dim top As Integer = 35 + (row - 1) * 40
                Controls.Add(New Label With {.Name = "LABEL" & row, .Bounds = New Rectangle(10, top, 250, 30)})
                If row <= 4 Then
                    AddButton(New Button With {.Name = "BUTTON" & row, .Bounds = New Rectangle(270, top, 360, 30)}, Me)
                Else
                    ' Each on/off pair sits in its own panel, so choosing one clears the other.
                    Dim pair As New Panel With {.Name = "BUTTON" & row, .Bounds = New Rectangle(270, top, 180, 30)}
                    AddButton(New RadioButton With {.Name = "BUTTON" & row & "ON", .Text = "On", .Appearance = Appearance.Button, .Bounds = New Rectangle(0, 0, 85, 30)}, pair)
                    AddButton(New RadioButton With {.Name = "BUTTON" & row & "OFF", .Text = "Off", .Appearance = Appearance.Button, .Bounds = New Rectangle(90, 0, 85, 30)}, pair)
                    Controls.Add(pair)
                End If
            Next
            AddButton(New Button With {.Name = "BACK", .Text = "<", .Bounds = New Rectangle(10, 380, 50, 30)}, Me)
            Controls.Add(New Label With {.Name = "PAGE", .Bounds = New Rectangle(70, 385, 100, 25)})
            AddButton(New Button With {.Name = "FORWARD", .Text = ">", .Bounds = New Rectangle(170, 380, 50, 30)}, Me)
            AddButton(New Button With {.Name = "OK", .Bounds = New Rectangle(430, 380, 95, 30)}, Me)
            AddButton(New Button With {.Name = "CANCEL", .Bounds = New Rectangle(535, 380, 95, 30)}, Me)
        End Sub

        Private Sub AddButton(ByVal button As ButtonBase, ByVal parent As Control)
            parent.Controls.Add(button)
            AddHandler button.Click, AddressOf Button_Click
        End Sub

        Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs)
            Select Case CType(sender, Control).Name
                Case "BACK" : RaiseEvent CFSetup_back(Me, e)
                Case "FORWARD" : RaiseEvent CFSetup_forward(Me, e)
                Case "OK" : RaiseEvent CFSetup_ok(Me, e)
                Case "CANCEL" : RaiseEvent CFSetup_cancel(Me, e)
                Case "BUTTON1" : RaiseEvent CFSetup_button1(Me, e)
                Case "BUTTON2" : RaiseEvent CFSetup_button2(Me, e)
                Case "BUTTON3" : RaiseEvent CFSetup_button3(Me, e)
                Case "BUTTON4" : RaiseEvent CFSetup_button4(Me, e)
                Case "BUTTON5ON" : RaiseEvent CFSetup_button5on(Me, e)
                Case "BUTTON5OFF" : RaiseEvent CFSetup_button5off(Me, e)
                Case "BUTTON6ON" : RaiseEvent CFSetup_button6on(Me, e)
                Case "BUTTON6OFF" : RaiseEvent CFSetup_button6off(Me, e)
                Case "BUTTON7ON" : RaiseEvent CFSetup_button7on(Me, e)
                Case "BUTTON7OFF" : RaiseEvent CFSetup_button7off(Me, e)
                Case "BUTTON8ON" : RaiseEvent CFSetup_button8on(Me, e)
                Case "BUTTON8OFF" : RaiseEvent CFSetup_button8off(Me, e)
            End Select
        End Sub

        Private Function Find(ByVal name As String) As Control
            Return Controls.Find(name, True)(0)
        End Function

        ''' <summary>Shows row number's buttons, or hides them.</summary>
        Public Sub CF_setupButtons(ByVal number As Integer, ByVal enabled As Boolean)
            Find("BUTTON" & number).Visible = enabled
        End Sub

        Public Sub CF_updateText(ByVal name As String, ByVal text As String)
            Find(name).Text = text
        End Sub

        Public Sub CF_updateButtonText(ByVal name As String, ByVal text As String)
            Find(name).Text = text
        End Sub

        Public Function CF_getButtonText(ByVal name As String) As String
            Return Find(name).Text
        End Function

        ''' <summary>Shows the toggle named (BUTTON5ON, BUTTON5OFF, ...) as chosen.</summary>
        Public Sub CF_setButtonOn(ByVal name As String)
            CType(Find(name), RadioButton).Checked = True
        End Sub
    End Class

End Namespace
