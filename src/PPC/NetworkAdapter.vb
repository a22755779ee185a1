' Lists the machine's IP-enabled network adapters through a WMI query of
' Win32_NetworkAdapterConfiguration, wrapping each as an NaObject holding its MAC address with
' colons removed and its description. The two lookup functions each rerun that query and match a
' caller's MAC string against the stripped form.
Option Explicit On
Option Strict On

Imports System
Imports System.Net.NetworkInformation
Imports System.Management

Namespace PPC
Public Class NetworkAdapter
    Class NaObject
        Private _mac As String
        Private _name As String
        Public Sub New()
        End Sub

        Public Sub New(ByVal Mac As String, ByVal Name As String)
            Me.Mac = Mac
            Me.Name = Name
        End Sub

        Public Property Mac() As String
            Get
                Return _mac
            End Get
            Set(ByVal Value As String)
                _mac = Value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property
    End Class

    Public Shared Function EnumNetworkAdapters() As ArrayList
        Dim ar As New ArrayList
        Using mos As New ManagementObjectSearcher("SELECT * FROM Win32_NetworkAdapterConfiguration")
            Using moc As ManagementObjectCollection = mos.Get()
                For Each mo As ManagementObject In moc
                    ' Each ManagementObject is disposed once its three properties have been read.
                    Using mo
                        If CType(mo("IPEnabled"), Boolean) Then
                            ' Stored MACs have no colons, so "00:11:22:AA:BB:CC" becomes
                            ' "001122AABBCC" and lookups must pass that form.
                            Dim nao As New NaObject(mo("MacAddress").ToString().Replace(":", ""), CType(mo("Description"), String))
                            ar.Add(nao)
                        End If
                    End Using
                Next
            End Using
        End Using
        Return ar
    End Function

    Public Shared Function GetAdapterName(ByVal Mac As String) As String
        ' Each call repeats the whole WMI query rather than caching adapters.
        For Each nic As NetworkAdapter.NaObject In EnumNetworkAdapters()
            If Mac = nic.Mac Then
                Return nic.Name
            End If
        Next
        ' Also returned when the adapter exists but is not IP-enabled, since the list skips it.
        Return "Disabled"
    End Function

    Public Shared Function IsNetworkAdapter(ByVal Mac As String) As Boolean
        For Each nic As NetworkAdapter.NaObject In EnumNetworkAdapters()
            If Mac = nic.Mac Then
                Return True
            End If
        Next
        Return False
    End Function
End Class
End Namespace
