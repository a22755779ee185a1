Option Explicit On
Option Strict On

Imports System.IO

Namespace PPC
Public Class Functions
    Public Shared Function GetFilenameNoExt(ByVal Filepath As String) As String
        ' Only the last extension is stripped: "a.tar.gz" gives "a.tar".
        ' An empty path, as for an emulator not yet set, gives an empty name.
        If Filepath = "" Then Return ""
        Dim tfile As New FileInfo(Filepath)
        Return tfile.Name.Substring(0, tfile.Name.Length - tfile.Extension.Length)
    End Function

    Public Shared Function IsEvenNumber(ByVal num As Double) As Boolean
        Return (num / 2 = Math.Round(num / 2))
    End Function

    Public Shared Function MakeEvenNumber(ByVal num As Double) As Integer
        If num > 800 Then Return 800
        If num < 64 Then Return 64
        ' Halves round to even: 65 gives 64, 67 gives 68, after clamping to 64..800.
        Return CType((Math.Round(num / 2) * 2), Integer)
    End Function

    Public Shared Function MakeTenNumber(ByVal num As Double) As Integer
        Return CType((Math.Round(num / 10) * 10), Integer)
    End Function
End Class
End Namespace
