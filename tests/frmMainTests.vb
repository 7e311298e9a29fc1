''' <summary>
''' Drives frmMain as the program makes it, against the Breeze board stand-in that
''' stubs/with-board.sh starts (its port and record file come in BREEZE_BOARD_PORT and
''' BREEZE_BOARD_RECORD).
''' </summary>
Public Class frmMainTests
    Implements IDisposable
    ''' <summary>
    ''' Both variables come from with-board.sh. Without it they are Nothing and the board tests
    ''' cannot pass.
    ''' </summary>
    Private ReadOnly BoardPort As String = Environment.GetEnvironmentVariable("BREEZE_BOARD_PORT")
    Private ReadOnly BoardRecord As String = Environment.GetEnvironmentVariable("BREEZE_BOARD_RECORD")
    Private ReadOnly HexPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".hex")
    Private ReadOnly Form As New frmMain

    ''' <summary>
    ''' Showing the form and pumping messages lets its load handling fill the title and the port
    ''' list before any test reads them.
    ''' </summary>
    Public Sub New()
        ' Data in blocks 0 and 2 (&H80); block 1 (&H40) stays blank.
        IO.File.WriteAllLines(HexPath, {":080000000102030405060708D4", ":04008000A1A2A3A4F2", ":00000001FF"})
        Form.Show()
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        IO.File.Delete(HexPath)
    End Sub

    ''' <summary>
    ''' Only the form's direct child controls are searched by name.
    ''' </summary>
    Private Function Find(Of T As Control)(ByVal name As String) As T
        Return DirectCast(Form.Controls(name), T)
    End Function

    ''' <summary>
    ''' The path is set, Write is clicked, and the status label's text is returned as it stands once
    ''' PerformClick returns.
    ''' </summary>
    Private Function Write(ByVal path As String) As String
        Find(Of TextBox)("txtFile").Text = path
        Find(Of Button)("btnProgram").PerformClick()
        Return Find(Of Label)("lblStatus").Text
    End Function

    <Fact>
    Public Sub StartFillsTheTitleAndThePortListAndRefreshBuildsItAnew()
        Dim ports As ComboBox = Find(Of ComboBox)("cboPort")
        Assert.StartsWith("Breeze A Bootloader v", Form.Text)
        Assert.Equal("AutoDetect (" & BoardPort & ")", ports.Items(0))
        Assert.Contains(BoardPort, ports.Items.Cast(Of String)())
        ' The list is emptied first, so the later assertions prove that Refresh rebuilt it and
        ' selected the first item again.
        ports.Items.Clear()
        Find(Of Button)("btnRefreshPorts").PerformClick()
        Assert.Equal("AutoDetect (" & BoardPort & ")", ports.Items(0))
        Assert.Equal(0, ports.SelectedIndex)
    End Sub

    <Fact>
    Public Sub WriteSendsEachBlockThatIsNotBlank()
        Assert.Equal("Program Written Successfully", Write(HexPath))
        Dim blocks As String() = IO.File.ReadAllLines(BoardRecord)
        ' The file's data sits at &H00 and &H80, and the blank block &H40 is not sent. Block 0
        ' holds bytes the program supplies. The file's first eight bytes appear as the last eight
        ' of the &H7F00 block, which is sent last. Each handshake clears the record, so only this
        ' write shows.
        Assert.Equal({"000000", "000080", "007F00"}, blocks.Select(Function(b) b.Substring(0, 6)))
        Assert.StartsWith("000000: D3 8C 9B 8C A0 EF 3F F0 FF", blocks(0))
        Assert.StartsWith("000080: A1 A2 A3 A4 FF", blocks(1))
        Assert.EndsWith(" FF 01 02 03 04 05 06 07 08", blocks(2))
    End Sub

    <Fact>
    Public Sub ASecondClickCancelsTheWrite()
        Dim program As Button = Find(Of Button)("btnProgram")
        ' The queued click runs only when the message loop is pumped. It must land while the write
        ' is in progress, cancelling it and restoring the button's caption.
        Form.BeginInvoke(New MethodInvoker(AddressOf program.PerformClick))
        Assert.Equal("Download Aborted", Write(HexPath))
        Assert.Equal("&Write", program.Text)
    End Sub

    <Fact>
    Public Sub WriteReportsAMissingFileABadFileAndAPortThatCannotBeOpened()
        Assert.Equal("HEX file not found", Write(HexPath & ".missing"))
        ' A record without its leading colon is rejected as invalid structure.
        IO.File.WriteAllLines(HexPath, {"080000000102030405060708D4"})
        Assert.Equal("HEX file structure invalid.", Write(HexPath))
        ' A cut-off line fails inside the reader; the file must be closed so it can be fixed.
        IO.File.WriteAllLines(HexPath, {":0800"})
        ' The comparison is against a fresh exception's message, so it does not depend on the
        ' runtime's wording.
        Assert.Equal(New IndexOutOfRangeException().Message, Write(HexPath))
        IO.File.WriteAllLines(HexPath, {":00000001FF"})
        Dim ports As ComboBox = Find(Of ComboBox)("cboPort")
        ' Items.Add returns the new index, which is selected. After the failed open, the list no
        ' longer holds the path.
        ports.SelectedIndex = ports.Items.Add("/dev/no-such-port")
        Assert.Equal("Error opening COM port", Write(HexPath))
        Assert.DoesNotContain("/dev/no-such-port", ports.Items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub TheProgramStartedWithAHexFileWritesIt()
        IO.File.WriteAllLines(HexPath, {":02010000C0DE5F", ":00000001FF"})
        Dim expected As String() = {"000000", "000100"}
        ' The program runs under Mono with the hex path as its only argument. Both paths are
        ' quoted in case they contain spaces.
        Dim start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BreezeABootloader.exe") & """ """ & HexPath & """") With {.UseShellExecute = False}
        Using program As Process = Process.Start(start)
            Dim blocks As String() = {}
            ' The record is polled every 100 ms, up to 300 times (about 30 seconds), until it
            ' shows exactly the two blocks.
            For tries As Integer = 1 To 300
                Threading.Thread.Sleep(100)
                blocks = IO.File.ReadAllLines(BoardRecord).Select(Function(b) b.Substring(0, 6)).ToArray()
                If blocks.SequenceEqual(expected) Then Exit For
            Next
            ' A program still running is killed so it does not outlive the test and hold the
            ' board's port.
            If Not program.HasExited Then program.Kill()
            Assert.Equal(expected, blocks)
        End Using
    End Sub
End Class
