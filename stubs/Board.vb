Imports Microsoft.Win32
Imports System.Runtime.InteropServices

''' <summary>
''' Stand-in for the Breeze board, a device: not its firmware, only its bootloader's side of the
''' serial protocol, so that the program's own serial code runs against it. It makes a
''' pseudo-terminal, registers it as an FTDI USB serial port in the registry (under Mono, the
''' folder that MONO_REGISTRY_PATH names), prints the port's path and answers as the bootloader.
''' Each block it accepts is one line of the record file (its argument): the address, then the
''' 64 bytes, in hex. Each &amp;HC1 handshake starts the record anew.
''' </summary>
Module Board
    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const FrameSize As Integer = 69 'three address bytes, &H40, 64 data bytes, checksum

    <DllImport("libc")> Private Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Function read(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc")> Private Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function tcflush(ByVal fd As Integer, ByVal queue As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function close(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Function write(ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    End Function

    Sub Main(ByVal args() As String)
        Dim record As String = args(0)
        ' The master stays open for the board's whole life, so the port can be opened again.
        Dim master As Integer = posix_openpt(O_RDWR Or O_NOCTTY)
        grantpt(master)
        unlockpt(master)
        Dim port As String = Marshal.PtrToStringAnsi(ptsname(master))
        IO.File.WriteAllText(record, "")
        Register(port)
        Console.WriteLine(port)

        Dim frame As New List(Of Byte)
        Dim buf(255) As Byte
        Dim opened As Boolean = False
        Do
            Dim n As Integer = read(master, buf, New IntPtr(buf.Length)).ToInt32
            If n <= 0 Then
                If opened Then
                    ' The program closed the port: as a cable's driver does, what it left unread
                    ' is dropped (TCIFLUSH), and so is a frame in progress.
                    Dim slave As Integer = open(port, O_RDWR Or O_NOCTTY)
                    tcflush(slave, 0)
                    close(slave)
                    frame.Clear()
                    opened = False
                End If
                Threading.Thread.Sleep(20)
                Continue Do
            End If
            opened = True
            For k As Integer = 0 To n - 1
                If frame.Count = 0 AndAlso buf(k) = &HC1 Then
                    IO.File.WriteAllText(record, "")
                    Send(master, &HC1, &H4B)
                Else
                    frame.Add(buf(k))
                    If frame.Count = FrameSize Then
                        Send(master, Block(frame.ToArray, record))
                        frame.Clear()
                    End If
                End If
            Next
        Loop
    End Sub

    ''' <summary>Checks a block and records it; returns "K" when it is accepted, "N" when not.</summary>
    Private Function Block(ByVal frame() As Byte, ByVal record As String) As Byte
        Dim sum As Integer = 0
        For Each b As Byte In frame
            sum += b
        Next
        If frame(3) <> &H40 OrElse sum Mod 256 <> 0 Then
            Return &H4E
        End If
        Dim address As Integer = frame(0) * &H10000 + frame(1) * &H100 + frame(2)
        IO.File.AppendAllText(record, address.ToString("X6") & ": " & BitConverter.ToString(frame, 4, 64).Replace("-", " ") & vbLf)
        Return &H4B
    End Function

    Private Sub Send(ByVal master As Integer, ByVal ParamArray bytes() As Byte)
        write(master, bytes, New IntPtr(bytes.Length))
    End Sub

    ''' <summary>Registers the port as Windows does for an FTDI cable that is plugged in.</summary>
    Private Sub Register(ByVal port As String)
        Dim instance As RegistryKey = Registry.LocalMachine.CreateSubKey("System\CurrentControlSet\Enum\FTDIBUS\VID_0403+PID_6001+BREEZE\0000")
        instance.SetValue("ClassGUID", "{4D36E978-E325-11CE-BFC1-08002BE10318}")
        instance.SetValue("DeviceDesc", "USB Serial Port")
        instance.SetValue("FriendlyName", "USB Serial Port (" & port & ")")
        instance.SetValue("HardwareID", New String() {"FTDIBUS\COMPORT&VID_0403&PID_6001", "FTDIBUS\COMPORT&VID_0403"}, RegistryValueKind.MultiString)
        Dim params As RegistryKey = instance.CreateSubKey("Device Parameters")
        params.SetValue("PortName", port)
        Dim serialComm As RegistryKey = Registry.LocalMachine.CreateSubKey("Hardware\DeviceMap\SerialComm")
        serialComm.SetValue("\Device\VCP0", port)
        For Each key As RegistryKey In {instance, params, serialComm}
            key.Flush()
        Next
    End Sub
End Module
