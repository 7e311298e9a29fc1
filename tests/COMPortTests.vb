Imports Microsoft.Win32

''' <summary>
''' Writes test ports into Registry.LocalMachine (under Mono, the folder that MONO_REGISTRY_PATH
''' names) and removes them afterwards.
''' </summary>
Public Class COMPortTests
    Implements IDisposable
    ''' <summary>
    ''' The test devices sit under a bus key of their own, so Dispose can remove them all with one
    ''' DeleteSubKeyTree and leave every other device untouched.
    ''' </summary>
    Private Const EnumKey As String = "System\CurrentControlSet\Enum\TESTBUS"
    Private Const SerialCommKey As String = "Hardware\DeviceMap\SerialComm"
    ''' <summary>
    ''' This class GUID is written for the ports meant to be listed. TESTCOM3 is given a different
    ''' GUID so that GetCOMPorts leaves it out.
    ''' </summary>
    Private Const PortsClass As String = "{4D36E978-E325-11CE-BFC1-08002BE10318}"
    Private Const HardwareID As String = "FTDIBUS\COMPORT&VID_0403&PID_8150"

    ''' <summary>
    ''' The constructor sets up four cases. TESTCOM1 is listed and present. TESTCOM2 is listed with
    ''' a lower-case GUID but is absent. TESTCOM3 belongs to another class. The NOPARAMS device has
    ''' no Device Parameters key and no FriendlyName.
    ''' </summary>
    Public Sub New()
        AddPort("PRESENT\0000", PortsClass, "TESTCOM1", True)
        AddPort("ABSENT\0000", LCase(PortsClass), "TESTCOM2", False)
        AddPort("MODEM\0000", "{4D36E96D-E325-11CE-BFC1-08002BE10318}", "TESTCOM3", True)
        ' This key gets a class, a description and a hardware ID but no PortName. The first test
        ' expects GetCOMPorts to skip it, so its description never appears.
        Dim noParams As RegistryKey = Registry.LocalMachine.CreateSubKey(EnumKey & "\NOPARAMS\0000")
        noParams.SetValue("ClassGUID", PortsClass)
        noParams.SetValue("DeviceDesc", "Desc TESTCOM4")
        noParams.SetValue("HardwareID", New String() {HardwareID}, RegistryValueKind.MultiString)
    End Sub

    Private Sub AddPort(ByVal path As String, ByVal classGUID As String, ByVal name As String, ByVal present As Boolean)
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(EnumKey & "\" & path)
        key.SetValue("ClassGUID", classGUID)
        key.SetValue("DeviceDesc", "Desc " & name)
        key.SetValue("FriendlyName", "Friendly " & name)
        key.SetValue("HardwareID", New String() {HardwareID, "FTDIBUS\COMPORT&VID_0403"}, RegistryValueKind.MultiString)
        key.CreateSubKey("Device Parameters").SetValue("PortName", name)
        If present Then
            ' Only present ports get a SerialComm value, named "\Device\Test" plus the port name.
            ' Dispose deletes exactly those two names, so any new present port needs a matching
            ' DeleteValue there.
            Registry.LocalMachine.CreateSubKey(SerialCommKey).SetValue("\Device\Test" & name, name)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(EnumKey)
        Dim serialComm As RegistryKey = Registry.LocalMachine.OpenSubKey(SerialCommKey, True)
        serialComm.DeleteValue("\Device\TestTESTCOM1")
        serialComm.DeleteValue("\Device\TestTESTCOM3")
    End Sub

    ''' <summary>
    ''' Filtering to TESTCOM names keeps real ports on the machine from changing the asserted
    ''' arrays.
    ''' </summary>
    Private Function Names(ByVal ports As IEnumerable(Of COMPort)) As String()
        Return ports.Select(Function(p) p.Name).Where(Function(n) n.StartsWith("TESTCOM")).ToArray()
    End Function

    <Fact>
    Public Sub GetCOMPortsListsPortsOfThePortsClassWithTheirDeviceParameters()
        Dim ports As Collections.ObjectModel.Collection(Of COMPort) = COMPort.GetCOMPorts()
        ' The names are sorted first, so the assertion does not depend on the order of registry
        ' enumeration.
        Assert.Equal({"TESTCOM1", "TESTCOM2"}, Names(ports).OrderBy(Function(n) n))
        Dim port As COMPort = ports.Single(Function(p) p.Name = "TESTCOM1")
        Assert.Equal("Desc TESTCOM1", port.DeviceDesc)
        Assert.Equal("Friendly TESTCOM1", port.FriendlyName)
        Assert.Equal(HardwareID, port.HardwareID)
        Assert.DoesNotContain(ports, Function(p) p.DeviceDesc = "Desc TESTCOM4")
    End Sub

    <Fact>
    Public Sub GetPresentCOMPortsKeepsOnlyThoseThatSerialCommNames()
        Assert.Equal({"TESTCOM1"}, Names(COMPort.GetPresentCOMPorts()))
    End Sub

    <Fact>
    Public Sub GetPresentCOMPortsByHardwareIDMatchesTheWholeFirstIDInAnyCase()
        ' A lower-cased query still finds TESTCOM1. The next two queries fail: one is the port's
        ' second ID, the other is a prefix of its first. So only the whole first ID matches.
        Assert.Equal({"TESTCOM1"}, Names(COMPort.GetPresentCOMPortsByHardwareID(LCase(HardwareID))))
        Assert.Empty(Names(COMPort.GetPresentCOMPortsByHardwareID("FTDIBUS\COMPORT&VID_0403")))
        Assert.Empty(Names(COMPort.GetPresentCOMPortsByHardwareID("FTDIBUS\COMPORT&VID_0403&PID_815")))
    End Sub
End Class
