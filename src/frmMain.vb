Imports System.IO.Ports

Public Class frmMain
    'Memory layout of the PIC
    Private Const cBootloaderSize As Integer = 200
    Private Const cCodeMemorySize As Integer = &H8000
    Private Const cEEPROMMemorySize As Integer = &HFF
    Private blnDownloading As Boolean = False
    Private blnCancelDownload As Boolean = False

    Private Sub frmMain_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        'sets the window title to include the version number
        Me.Text = Me.Text & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

        'Populates the serial port selection combo box
        GetComPorts()

        'Handles the command line, so that you can start a program by double-clicking on the file or droping it into the application
        Dim CommandLine() As String = System.Environment.GetCommandLineArgs
        Dim i As Integer
        ' Element 0 is the executable path; only the first argument ending in .hex, in any letter
        ' case, is used.
        For i = 0 To UBound(CommandLine)
            'Only looks for names ending in .hex
            If LCase(CommandLine(i)) Like "*.hex" Then
                'This should redirect it towards the existing code in btnBrowse_Click
                txtFile.Text = CommandLine(i)
                ' Lets the form show the file name before Program blocks the UI thread.
                Application.DoEvents()
                'This should redirect it towards the existing code in btnProgram_Click
                btnProgram_Click(Nothing, Nothing)
                Exit For
            End If
        Next i
    End Sub

    Private Function AutoDetectComPort() As String
        'Tries to find Breeze boards
        Dim ports As Collections.ObjectModel.Collection(Of COMPort)

        'There is probably a better way of doing this, but this works for now.
        '6015 is for old Breeze board versions, 6001 is for new ones. 8150 is for the Breeze Board USB Programmer cable
        ports = COMPort.GetPresentCOMPortsByHardwareID("FTDIBUS\COMPORT&VID_0403&PID_8150")
        ' The USB IDs are tried in this order and the first with any port wins; among several
        ' ports only the first is used, and "" means none matched.
        If ports.Count = 0 Then
            ports = COMPort.GetPresentCOMPortsByHardwareID("FTDIBUS\COMPORT&VID_0403&PID_6001")
        End If
        If ports.Count = 0 Then
            ports = COMPort.GetPresentCOMPortsByHardwareID("FTDIBUS\COMPORT&VID_0403&PID_6015")
        End If

        If ports.Count = 0 Then
            Return ""
        Else
            Return ports(0).Name
        End If
    End Function

    Private Sub GetComPorts()
        Dim ports As Collections.ObjectModel.Collection(Of COMPort)
        Dim port As COMPort
        Dim strPort As String = AutoDetectComPort()
        cboPort.Items.Clear()
        ' Entry 0 is always the AutoDetect choice and Tag holds its detected port name or "",
        ' which Program reads when index 0 is selected.
        If strPort = "" Then
            cboPort.Items.Add("AutoDetect")
            cboPort.Tag = ""
        Else
            cboPort.Items.Add("AutoDetect (" & strPort & ")")
            cboPort.Tag = strPort
        End If
        ports = COMPort.GetPresentCOMPorts()
        For Each port In ports
            cboPort.Items.Add(port.Name)
        Next port
        cboPort.SelectedIndex = 0
    End Sub

    Private Sub btnProgram_Click(sender As System.Object, e As System.EventArgs) Handles btnProgram.Click
        'Stops another iteration of this function from being called
        If blnDownloading = False Then
            ' The flag stops a second download from starting while Program is still pumping
            ' events.
            blnDownloading = True
            blnCancelDownload = False

            btnProgram.Text = "&Cancel"
            txtFile.Enabled = False
            btnBrowse.Enabled = False
            cboPort.Enabled = False
            btnRefreshPorts.Enabled = False

            Program()

            btnProgram.Text = "&Write"
            txtFile.Enabled = True
            btnBrowse.Enabled = True
            cboPort.Enabled = True
            btnRefreshPorts.Enabled = True
            blnDownloading = False
        Else
            ' Program runs on the UI thread and its DoEvents calls let this second click through;
            ' it only raises the flag, which Program checks between blocks.
            blnCancelDownload = True
        End If
    End Sub

    Private Function Program_WriteByte(ByVal port As SerialPort, ByVal writeByte As Byte) As Byte
        'since the System.IO.Ports.SerialPort.Write requires a string, Array, or Char, we need to store it in a byte array first
        Dim buffer() As Byte
        ReDim buffer(0)
        buffer(0) = writeByte
        port.Write(buffer, 0, 1)
        ' Returns the byte sent so callers can add it to the block checksum.
        Return (writeByte)
    End Function

    Private Sub Program()
        pbr.Value = 0

        If Not System.IO.File.Exists(txtFile.Text) Then
            lblStatus.Text = "HEX file not found"
            Exit Sub
        End If

        lblStatus.Text = "Reading HEX File"
        Application.DoEvents()

        'Being Download
        Dim hexFileObj As HexFile18F

        Try
            ' A missing file, a bad line or a code address at or beyond &H8000 throws here, and
            ' the message becomes the status.
            hexFileObj = New HexFile18F(txtFile.Text, cCodeMemorySize, cEEPROMMemorySize)
        Catch ex As Exception
            lblStatus.Text = ex.Message
            Exit Sub
        End Try

        'bootloader entry point
        Dim BootloaderVector As UInt16 = cCodeMemorySize - cBootloaderSize

        'copies the start of the firmware into the bootloader section,
        'since the jump instruction overwrites it
        Dim i As UInt32
        For i = 0 To 7
            ' Copy the first eight bytes to BootloaderVector (&H8000 - 200 = &H7F38) before the
            ' jump overwrites them; doing these two steps the other way round would save the jump
            ' instead of the firmware's own start.
            hexFileObj.Code(BootloaderVector + i) = hexFileObj.Code(i)
        Next i

        'overwrites the start of the firmware with the jump instruction
        hexFileObj.Code(0) = &HD3
        hexFileObj.Code(1) = &H8C
        hexFileObj.Code(2) = &H9B
        hexFileObj.Code(3) = &H8C
        hexFileObj.Code(4) = &HA0
        hexFileObj.Code(5) = &HEF
        hexFileObj.Code(6) = &H3F
        hexFileObj.Code(7) = &HF0

        lblStatus.Text = "Establishing communication"
        Application.DoEvents()

        Dim strPort As String
        If cboPort.SelectedIndex <> 0 Then
            strPort = cboPort.SelectedItem
        Else
            ' An empty Tag means nothing was detected when the list was built, so the scan is
            ' repeated; if it still finds nothing, the empty name makes opening the port fail into
            ' the error branch below.
            If cboPort.Tag = "" Then
                GetComPorts()
            End If
            strPort = cboPort.Tag
        End If

        Dim port As SerialPort
        Try
            port = New SerialPort(strPort)
            port.BaudRate = 115200
            port.Open()
        Catch excpt As Exception
            lblStatus.Text = "Error opening COM port"
            ' Rescans so the list matches the ports present after a failed open.
            GetComPorts()
            Exit Sub
        End Try

        'Bootloads the device
        Dim b1, b2 As Byte
        Const REPORT_SIZE As Integer = 64
        Dim ClearByteCheck As Boolean
        Dim code() As Byte
        Dim ChkSum As UInt16

        Try
            'changes timeout
            port.ReadTimeout = 500
            'Disables flow control. The bootloader on the chip requires it disabled
            port.Handshake = Handshake.None
            'Disables communication with the bootloader if necessary.
            '(the bootloader on the chip needs it low to start since a reset will start the program)
            port.DtrEnable = False
            'Waits a bit
            Threading.Thread.Sleep(20)
            'This gives the reset signal, which activates the bootloader on the chip
            port.DtrEnable = True
            Threading.Thread.Sleep(20)
            port.DtrEnable = False

            lblStatus.Text = "Press Reset on the Breeze Board"
            ReDim code(REPORT_SIZE * 2 - 1)

            'Attempts to connect to the bootloader, causes it to send back what it is supposed to be
            Do
                ' Sends &HC1 every 100 ms until any byte comes back; there is no time limit, so
                ' only a reply or a Cancel click ends this loop.
                Program_WriteByte(port, &HC1)
                Threading.Thread.Sleep(100)
                Application.DoEvents()
                If blnCancelDownload Then
                    lblStatus.Text = "Download Aborted"
                    port.Close()
                    Exit Sub
                End If
            Loop Until port.BytesToRead > 0

            'The first byte is something, and the next two will be the bootloader info (if they exist).
            'The purpose of this Try is to make it not give an error when it gets bad data.
            b1 = port.ReadByte
            Try
                b2 = port.ReadByte
            Catch ex As Exception
                b2 = 0
            End Try

            'If this is not the bootloader, then don't waste the user's time.
            If b2 <> &H4B Then 'ascii "K"
                lblStatus.Text = "Invalid response from Breeze Board"
                MsgBox("Try holding down the reset button on the Breeze Board, clicking ""Write"", and then releasing the reset button.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Information)
                port.Close()
                Exit Sub
            End If

            lblStatus.Text = "Writing Program to Breeze Board"
            ' UsedCode counts every code data byte in the file, while the bar moves for each byte
            ' sent, &HFF padding included, so it is capped below and filled at the end.
            pbr.Maximum = hexFileObj.UsedCode
            Application.DoEvents()

            'Only downloads the memory that is actually used:
            '  a block of REPORT_SIZE bytes that are all &HFF (blank) is skipped.
            '  It runs up to the end of the bytes copied into the bootloader section.
            i = 0
            ' Blocks start at 0, 64, 128 and so on; the last starts at &H7F00 and covers up to
            ' &H7F3F, which takes in the copied bytes at &H7F38 to &H7F3F, so i stops at &H7F40
            ' and never reads past the code array.
            Do Until (i >= (BootloaderVector + 8))
                ClearByteCheck = False

                ' A block whose 64 bytes are all &HFF is not sent at all and no reply is awaited
                ' for it, since the parser fills unset memory with &HFF.
                For x As UInt16 = 0 To REPORT_SIZE - 1
                    If hexFileObj.Code(i + x) <> &HFF Then
                        ClearByteCheck = True
                        Exit For
                    End If
                Next
                If ClearByteCheck Then
                    ' Each block is sent as three address bytes from high to low, the &H40 write
                    ' command, 64 data bytes and one checksum byte.
                    ChkSum = 0
                    'write Address
                    ChkSum += Program_WriteByte(port, (i >> 16 And &HFF))
                    ChkSum += Program_WriteByte(port, (i >> 8 And &HFF))
                    ChkSum += Program_WriteByte(port, (i And &HFF))

                    'Write memory write instruction
                    ChkSum += Program_WriteByte(port, (&H40))

                    'Write Data Field
                    For x As UInt16 = 0 To REPORT_SIZE - 1
                        If (i + x) = 6904 Then
                            Beep()
                        End If
                        ChkSum += Program_WriteByte(port, hexFileObj.Code(i + x))
                        If pbr.Value < pbr.Maximum Then
                            pbr.Value += 1
                        End If
                    Next

                    'Correct wraparound
                    ChkSum = (&H100 - (ChkSum And &HFF))
                    If ChkSum = 256 Then
                        ChkSum = 0
                    End If

                    'Write Checksum
                    ChkSum += Program_WriteByte(port, ChkSum)

                    'read response
                    Try
                        b2 = port.ReadByte
                    Catch ex As Exception
                        b2 = 0
                    End Try

                    ' Each block must be answered with &H4B within the 500 ms read timeout; a
                    ' timeout reads as 0 and stops the download, reporting the block's start
                    ' address.
                    If b2 <> &H4B Then
                        lblStatus.Text = "Download failed at code address " & Hex(i)
                        pbr.Value = 0
                        port.Close()
                        Exit Sub
                    End If
                End If

                i += REPORT_SIZE

                Application.DoEvents()
                If blnCancelDownload Then
                    lblStatus.Text = "Download Aborted"
                    pbr.Value = 0
                    port.Close()
                    Exit Sub
                End If
            Loop

            'fills the bar because it doesn't fill on its own.
            pbr.Value = pbr.Maximum

            lblStatus.Text = "Programming EEPROM Memory"
            Application.DoEvents()

            'closes the COM port
            port.Close()

            lblStatus.Text = "Program Written Successfully"
            Application.DoEvents()

        Catch ex As Exception
            lblStatus.Text = "Error: " & ex.Message
            port.Close()
            Application.DoEvents()
        End Try
    End Sub

    Private Sub btnBrowse_Click(sender As System.Object, e As System.EventArgs) Handles btnBrowse.Click
        Dim ofd As New OpenFileDialog

        ofd.Filter = "HEX Files|*.hex"

        If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            txtFile.Text = ofd.FileName
        End If
    End Sub

    Private Sub btnRefreshPorts_Click(sender As System.Object, e As System.EventArgs) Handles btnRefreshPorts.Click
        GetComPorts()
    End Sub

End Class
