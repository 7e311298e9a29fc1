Imports Microsoft.Win32

''' <summary>
''' Represents a COM port.
''' </summary>
Public Class COMPort
    ''' <summary>
    ''' Get the name of the COM port (string)
    ''' </summary>
    Public ReadOnly Property Name() As String
        Get
            Return _Name
        End Get
    End Property
    Private _Name As String
    ''' <summary>
    ''' Get the DeviceDesc for the port (string)
    ''' </summary>
    Public ReadOnly Property DeviceDesc() As String
        Get
            Return _DeviceDesc
        End Get
    End Property
    Private _DeviceDesc As String
    ''' <summary>
    ''' Get the FriendlyName for the port (string)
    ''' </summary>
    Public ReadOnly Property FriendlyName() As String
        Get
            Return _FriendlyName
        End Get
    End Property
    Private _FriendlyName As String
    ''' <summary>
    ''' Get the HardwareID of the port (string)
    ''' </summary>
    Public ReadOnly Property HardwareID() As String
        Get
            Return _HardwareID
        End Get
    End Property
    Private _HardwareID As String

    ''' <summary>
    ''' Creates a new COMPort.
    ''' </summary>
    ''' <param name="nName">The name for the COM port, e.g. COM1.</param>
    ''' <param name="nDeviceDesc">The Device Description</param>
    ''' <param name="nFriendlyName">The Friendly Name</param>
    ''' <param name="nHardwareID">The Hardware ID</param>
    Public Sub New(ByVal nName As String, ByVal nDeviceDesc As String, ByVal nFriendlyName As String, ByVal nHardwareID As String)
        Me._Name = nName
        Me._DeviceDesc = nDeviceDesc
        Me._FriendlyName = nFriendlyName
        Me._HardwareID = nHardwareID
    End Sub

    ''' <summary>
    ''' Registry values that are absent come back as Nothing; they are turned into an empty string
    ''' so the COMPort properties hold text rather than Nothing.
    ''' </summary>
    Private Shared Function NullToString(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        Else
            Return CStr(value)
        End If
    End Function

    ''' <summary>
    ''' Gets a list of all COM ports on the system.
    ''' </summary>
    ''' <returns>Returns a Collection of type COMPort</returns>
    Public Shared Function GetCOMPorts() As System.Collections.ObjectModel.Collection(Of COMPort)
        Dim RV As New System.Collections.ObjectModel.Collection(Of COMPort)

        ' Enum is walked three levels deep (enumerator, device, instance), and only instance keys
        ' carry ClassGUID. This lists every port ever installed, including ones not plugged in
        ' now.
        Dim RegEnum As RegistryKey = Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Enum")

        'Top level
        For Each k1 As String In RegEnum.GetSubKeyNames
            Dim EnumLvl1 As RegistryKey = RegEnum.OpenSubKey(k1)

            '2nd Level, names of devices 
            For Each k2 As String In EnumLvl1.GetSubKeyNames

                Dim DevLvl2 As RegistryKey = EnumLvl1.OpenSubKey(k2)
                '3rd Level; Device manufacturers/etc
                For Each k3 As String In DevLvl2.GetSubKeyNames
                    Dim DevLvl3 As RegistryKey = DevLvl2.OpenSubKey(k3)
                    Dim ClassGUID = DevLvl3.GetValue("ClassGUID")
                    If Not ClassGUID Is Nothing Then
                        ' LCase lets the stored GUID match in any letter case.
                        If LCase(ClassGUID) = "{4d36e978-e325-11ce-bfc1-08002be10318}" Then 'This is "ClassGUID" for com ports
                            Try
                                Using DParam As RegistryKey = DevLvl3.OpenSubKey("Device Parameters")
                                    ' HardwareID is a multi-string value, so only its first entry is
                                    ' kept. A missing "Device Parameters" key or HardwareID value
                                    ' throws here, and that port is left out.
                                    RV.Add(New COMPort(NullToString(DParam.GetValue("PortName")), NullToString(DevLvl3.GetValue("DeviceDesc")), NullToString(DevLvl3.GetValue("FriendlyName")), NullToString(DevLvl3.GetValue("HardwareID")(0))))
                                End Using

                            Catch ex As Exception
                                'This happens if the port isn't registered in this registry for some reason. Ignore it.
                            End Try
                        End If
                    End If
                    DevLvl3.Close()
                Next
                DevLvl2.Close()
            Next
            EnumLvl1.Close()
        Next
        RegEnum.Close()
        Return RV
    End Function

    ''' <summary>
    ''' Returns a list of all COM ports present on the system, as a collection of type COMPort.
    ''' </summary>
    ''' <returns>Returns the collection of COM ports, type COMPort</returns>
    Public Shared Function GetPresentCOMPorts() As System.Collections.ObjectModel.Collection(Of COMPort)
        Dim RV As New System.Collections.ObjectModel.Collection(Of COMPort)
        Dim AllCOMPorts As System.Collections.ObjectModel.Collection(Of COMPort)
        AllCOMPorts = GetCOMPorts()

        ' SerialComm lists only ports whose device is active now, each value holding a port name
        ' such as COM3. If the key is absent the result is empty.
        Dim HWComms As RegistryKey = Registry.LocalMachine.OpenSubKey("Hardware\DeviceMap\SerialComm")
        If Not HWComms Is Nothing Then
            For Each ValName As String In HWComms.GetValueNames
                Dim Port As String = HWComms.GetValue(ValName)
                'Find
                For Each Com As COMPort In AllCOMPorts
                    ' Only the first entry with a given name is taken, and results follow the
                    ' order of the SerialComm values.
                    If Com.Name = Port Then
                        RV.Add(Com)
                        Exit For
                    End If
                Next
            Next
            HWComms.Close()
        End If
        Return RV
    End Function

    ''' <summary>
    ''' Returns a list of all present COM ports with a HardwareID that matches the specified string (case-insensitive).
    ''' </summary>
    ''' <param name="HID_Match">String that the HardwareID must match.</param>
    ''' <returns>Returns the collection of COM ports, type COMPort</returns>
    Public Shared Function GetPresentCOMPortsByHardwareID(ByVal HID_Match As String) As System.Collections.ObjectModel.Collection(Of COMPort)
        Dim RV As New System.Collections.ObjectModel.Collection(Of COMPort)

        Dim PresentPorts As System.Collections.ObjectModel.Collection(Of COMPort)
        PresentPorts = GetPresentCOMPorts()

        For Each COM As COMPort In PresentPorts
            ' The whole first HardwareID must equal HID_Match, ignoring case; a partial match is
            ' not enough.
            If UCase(COM.HardwareID) = UCase(HID_Match) Then
                RV.Add(COM)
            End If
        Next
        Return RV
    End Function
End Class
