' Lists serial port names and checks ports for incoming text that begins with "$GPG". EnumComPorts
' reads port names from the registry's SERIALCOMM map, and falls back to COM1 through COM9 when it
' reads none. Each SerialDataCheck adds itself to a shared list when constructed. StartDataCheck
' opens the port and hands reading to a background thread, which marks the instance ready and
' raises DataCheckComplete. AllInstancesReady reports whether every check constructed so far has
' finished.
#Region "Using directives"
Imports System
Imports Microsoft.Win32
Imports System.Collections
#End Region

Namespace PPC
Public Class SerialPort
    Public Shared Function EnumComPorts() As ArrayList
        Dim lKey As Microsoft.Win32.RegistryKey = Nothing  '注册表对象
        Dim comList As New ArrayList                       '串口名称数组

        ' Any failure here, including a missing key, leaves comList empty and so triggers the
        ' fallback below.
        Try
            lKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM", False)
            For Each sName As String In lKey.GetValueNames()
                ' The value data, not the value names, hold the port names.
                comList.Add(lKey.GetValue(sName))
            Next
        Catch ex As Exception
        Finally
            Try
                lKey.Close()
            Catch ex As Exception
            End Try
        End Try

        If (comList.Count <= 0) Then
            For i As Integer = 1 To 9
                comList.Add("COM" & i)
            Next
        End If

        Return comList
    End Function
    Public Class SerialDataCheck
        ''' <summary>
        ''' This list is shared by all instances and never emptied.
        ''' </summary>
        Private Shared _instances As ArrayList
        Private bReady As Boolean
        Private msPort As String
        Private rs As Rs232
        Public Event DataCheckComplete(ByVal Result As String, ByVal Port As String)
        Public Sub New(ByVal port As String)
            Me.msPort = port
            If (_instances Is Nothing) Then _instances = New ArrayList()
            _instances.Add(Me)
        End Sub
        Public Shared Function AllInstancesReady() As Boolean
            Dim AllReady As Boolean = True
            For Each serialDataCheckInstance As SerialDataCheck In _instances
                AllReady = AllReady And serialDataCheckInstance.isReady()
            Next
            Return (AllReady)
        End Function
        Public Function isReady() As Boolean
            Return (bReady)
        End Function
        Private Sub RsCheckDataThread()
            Try
                Do
                    rs.Read(12)
                Loop While (Not rs.InputStreamString.StartsWith("$GPG"))
                bReady = True
                RaiseEvent DataCheckComplete("TRUE", msPort)
            Catch ex As Exception
                ' Ready means finished, so a failure sets it too, with the exception message in
                ' place of "TRUE".
                bReady = True
                RaiseEvent DataCheckComplete(ex.Message, msPort)
            Finally
                Try
                    rs.Close()
                Catch
                End Try
            End Try
        End Sub
        Public Sub StartDataCheck()
            Try
                rs = New Rs232()
                ' "com3" becomes "COM3", then "3", then 3; a name that leaves no digits makes CInt
                ' throw, which the catch below reports.
                rs.Port = CInt(msPort.ToUpper().Replace("COM", ""))
                rs.BaudRate = 4800
                rs.DataBit = 8
                rs.Parity = Rs232.DataParity.Parity_None
                rs.StopBit = Rs232.DataStopBit.StopBit_2
                rs.Timeout = 500
                rs.Open()
                Dim t As New System.Threading.Thread(AddressOf Me.RsCheckDataThread)
                t.IsBackground = True
                t.Start()
            Catch ex As Exception
                bReady = True
                RaiseEvent DataCheckComplete(ex.Message, msPort)
            End Try
        End Sub
    End Class
End Class

End Namespace
