' Holds a display size as a width, height and label, and reads the list of available sizes from an
' XML file. EnumSizes turns each SIZE node into an instance, uses -1 for non-numeric dimensions
' and a generated "WxH" label for empty nodes, and logs errors through CFTools instead of
' throwing.
Imports centrafuse.Plugins

Namespace PPC
Public Class DisplaySizes

#Region " --- Members --- "

    Private iHeight As Integer
    Private iWidth As Integer
    Private sDescription As String

#End Region

#Region " --- Properties --- "

    Public Property Description() As String
        Get
            Return Me.sDescription
        End Get
        Set(ByVal Value As String)
            Me.sDescription = Value
        End Set
    End Property

    Public Property Height() As Integer
        Get
            Return Me.iHeight
        End Get
        Set(ByVal Value As Integer)
            Me.iHeight = Value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return Me.iWidth
        End Get
        Set(ByVal Value As Integer)
            Me.iWidth = Value
        End Set
    End Property

#End Region

#Region " --- Methods --- "

    ''' <summary>
    ''' Leaves both dimensions at 0 and Description at Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal Width As Integer, ByVal Height As Integer)
        Me.Width = Width
        Me.Height = Height
        ' The default label is the dimensions joined by "x", e.g. 240 and 320 give "240x320".
        Me.Description = Width & "x" & Height
    End Sub

    Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal Description As String)
        ' The chained constructor sets a generated label first, which the given Description then
        ' replaces.
        Me.New(width, height)
        Me.Description = Description
    End Sub

    Public Shared Function EnumSizes() As ArrayList
        Dim xmlSizes As New Xml.XmlDocument
        Dim alSizes As New ArrayList

        Try
            With xmlSizes
                ' The path is relative, so it resolves against the process's current directory.
                .Load("plugins/PPCEmulator/displaysizes.xml")
            End With

            For Each ndSize As Xml.XmlNode In xmlSizes.SelectNodes("/DISPLAYSIZES/SIZE")
                With ndSize
                    Dim rSize As New DisplaySizes

                    ' Only the first character is tested, so text such as "2a" passes and CInt
                    ' then throws, which ends the loop in the Catch.
                    If Char.IsNumber(CChar(.Attributes("WIDTH").InnerText)) Then
                        rSize.Width = CInt(.Attributes("WIDTH").InnerText)
                    Else
                        rSize.Width = -1
                    End If

                    If Char.IsNumber(CChar(.Attributes("HEIGHT").InnerText)) Then
                        rSize.Height = CInt(.Attributes("HEIGHT").InnerText)
                    Else
                        rSize.Height = -1
                    End If

                    If .InnerText.Trim.Length > 0 Then
                        rSize.Description = .InnerText.Trim
                    Else
                        rSize.Description = rSize.Width & "x" & rSize.Height
                    End If

                    ' A generated label such as "-1x-1" is longer than one character, so a node
                    ' with no text is kept even when both dimensions are invalid.
                    If (rSize.Width >= 0 And rSize.Height >= 0) Or rSize.Description.Length > 1 Then
                        alSizes.Add(rSize)
                    End If
                End With
            Next
        Catch ex As Exception
            CFTools.writeError(ex.Message, ex.StackTrace)
        End Try

        ' On an error, the sizes read before it are still returned.
        Return alSizes
    End Function

#End Region

End Class
End Namespace
