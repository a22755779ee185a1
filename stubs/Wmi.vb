' Stand-in for the WMI classes of System.Management that NetworkAdapter calls (Mono's throw
' NotImplementedException): the one query the plugin makes, Win32_NetworkAdapterConfiguration,
' answered from System.Net.NetworkInformation.
Imports System.Net.NetworkInformation

Namespace Global.System.Management
    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component
        Private ReadOnly mQuery As String

        Public Sub New(ByVal query As String)
            mQuery = query
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            ' Unlike System.Management, which runs any WQL query, this stub answers only queries
            ' ending in FROM Win32_NetworkAdapterConfiguration, so a WHERE clause throws
            ' NotSupportedException.
            If Not mQuery.EndsWith("FROM Win32_NetworkAdapterConfiguration", StringComparison.OrdinalIgnoreCase) Then Throw New NotSupportedException(mQuery)
            Dim result As New ManagementObjectCollection
            For Each nic As NetworkInterface In NetworkInterface.GetAllNetworkInterfaces()
                If nic.NetworkInterfaceType = NetworkInterfaceType.Loopback Then Continue For
                Dim adapter As New ManagementObject
                adapter.Properties("Description") = nic.Description
                adapter.Properties("MacAddress") = String.Join(":", nic.GetPhysicalAddress().GetAddressBytes().Select(Function(b) b.ToString("X2")))
                adapter.Properties("IPEnabled") = nic.GetIPProperties().UnicastAddresses.Count > 0
                result.Add(adapter)
            Next
            Return result
        End Function
    End Class

    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        ' The answer is held in memory: there is nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObject
        Inherits ComponentModel.Component
        Friend ReadOnly Properties As New Dictionary(Of String, Object)

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return Properties(name)
            End Get
        End Property
    End Class
End Namespace
