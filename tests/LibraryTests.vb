Imports CF_PPC_Emulator.PPC
Imports Microsoft.Win32
Imports System.Net.NetworkInformation

Public Class LibraryTests
    Inherits PluginTest

    <Fact>
    Public Sub FunctionsStripTheLastExtensionAndRoundToEvenSizesWithinTheirBounds()
        ' Only the folder and the last extension are dropped, so "/x/a.tar.gz" keeps "a.tar".
        Assert.Equal("a.tar", Functions.GetFilenameNoExt("/x/a.tar.gz"))
        ' 10 is raised to the lower bound 64 and 801 is lowered to 800. Between those bounds, 65
        ' moves down to 64 while 67 moves up to 68.
        Assert.Equal({64, 64, 68, 800}, {Functions.MakeEvenNumber(10), Functions.MakeEvenNumber(65), Functions.MakeEvenNumber(67), Functions.MakeEvenNumber(801)})
        Assert.True(Functions.IsEvenNumber(4) And Not Functions.IsEvenNumber(5))
        ' 44 comes back as 40.
        Assert.Equal(40, Functions.MakeTenNumber(44))
    End Sub

    <Fact>
    Public Sub DisplaySizesAreReadWithTheirSizesOrMinusOneForAnEntryWithout()
        ' EnumSizes returns an untyped collection, hence the Cast. Entry 0 is "Fit the skin",
        ' which carries -1 for both sides instead of a size.
        Dim sizes As List(Of DisplaySizes) = DisplaySizes.EnumSizes().Cast(Of DisplaySizes)().ToList()
        Assert.Equal(6, sizes.Count)
        Assert.Equal({-1, -1}, {sizes(0).Width, sizes(0).Height})
        Assert.Equal("Fit the skin", sizes(0).Description)
        Assert.Equal({640, 480}, {sizes(4).Width, sizes(4).Height})
    End Sub

    <Fact>
    Public Sub NetworkAdaptersAreFoundByTheirMacWithoutColons()
        ' First throws if the machine has no non-loopback interface with a unicast address, so
        ' this test needs one to be present.
        Dim nic As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces().First(Function(n) n.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso n.GetIPProperties().UnicastAddresses.Count > 0)
        ' PhysicalAddress.ToString yields the hex digits without separators, which is the form the
        ' adapter list is matched on.
        Dim mac As String = nic.GetPhysicalAddress().ToString()
        Assert.Contains(NetworkAdapter.EnumNetworkAdapters().Cast(Of NetworkAdapter.NaObject)(), Function(a) a.Mac = mac AndAlso a.Name = nic.Description)
        Assert.True(NetworkAdapter.IsNetworkAdapter(mac))
        Assert.False(NetworkAdapter.IsNetworkAdapter("00DEADBEEF00"))
        ' An empty MAC names no adapter and reads as "Disabled".
        Assert.Equal("Disabled", NetworkAdapter.GetAdapterName(""))
    End Sub

    <Fact>
    Public Sub ComPortsComeFromTheRegistryOrElseCom1ToCom9()
        ' Without the SERIALCOMM key, the list falls back to COM1 through COM9 in order.
        Assert.Equal(Enumerable.Range(1, 9).Select(Function(i) "COM" & i), SerialPort.EnumComPorts().Cast(Of String)())
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            key.SetValue("\Device\Serial0", "COM4")
        End Using
        Try
            Assert.Equal({"COM4"}, SerialPort.EnumComPorts().Cast(Of String)())
        Finally
            ' The key is removed in Finally, so the next run again starts from the fallback list.
            Registry.LocalMachine.DeleteSubKeyTree("HARDWARE\DEVICEMAP\SERIALCOMM")
        End Try
    End Sub
End Class
