<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class HexFile18FTests
    ''' <summary>
    ''' The lines are written to a temporary file and parsed with a code size of &amp;H8000 and a
    ''' blank value of &amp;HFF. The Finally block deletes the file even when parsing throws.
    ''' </summary>
    Private Function Read(ByVal ParamArray lines() As String) As HexFile18F
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(path, lines)
        Try
            Return New HexFile18F(path, &H8000, &HFF)
        Finally
            IO.File.Delete(path)
        End Try
    End Function

    <Fact>
    Public Sub CodeBytesLandAtTheirAddressesAndAreCounted()
        ' The first record puts 4 bytes at &H0010. Its checksum is &H100 minus the low byte of the
        ' other bytes' sum: 04+10+01+02+03+04 is &H1E, giving &HE2. UsedCode counts 4+2 = 6 bytes.
        Dim hex As HexFile18F = Read(":0400100001020304E2", ":02002000AABB79", ":00000001FF")
        Assert.Equal(New Byte() {&HFF, 1, 2, 3, 4, &HFF}, hex.Code.Skip(&HF).Take(6).ToArray())
        Assert.Equal(New Byte() {&HAA, &HBB, &HFF}, hex.Code.Skip(&H20).Take(3).ToArray())
        Assert.Equal(6UI, hex.UsedCode)
        Assert.Equal(0UI, hex.Used_EEPROM_Data)
    End Sub

    <Fact>
    Public Sub ExtendedLinearAddressSendsDataToUserIDConfigAndEEPROM()
        ' Type-04 records set the upper 16 address bits. &H0020, &H0030 and &H00F0 send the data
        ' that follows to &H200000, &H300000 and &HF00000. That is why the config record's offset
        ' 4 lands after Skip(3) at index 4.
        Dim hex As HexFile18F = Read(":020000040020DA", ":02000000556643", ":020000040030CA", ":020004001234B4",
                                     ":0200000400F00A", ":03000000A1A2A317", ":00000001FF")
        Assert.Equal(New Byte() {&H55, &H66, &HFF}, hex.UserID.Take(3).ToArray())
        Assert.Equal(New Byte() {&HFF, &H12, &H34, &HFF}, hex.ConfigFuses.Skip(3).Take(4).ToArray())
        Assert.Equal(New Byte() {&HA1, &HA2, &HA3, &HFF}, hex.EEPROM_Data.Take(4).ToArray())
        Assert.Equal(3UI, hex.Used_EEPROM_Data)
        Assert.Equal(0UI, hex.UsedCode)
        Assert.All(hex.Code, Sub(b) Assert.Equal(&HFF, b))
    End Sub

    <Fact>
    Public Sub LinesAfterTheEndOfFileRecordAreNotRead()
        ' The data record and the garbage line after the end-of-file record would throw or fill
        ' byte 0 if read.
        Dim hex As HexFile18F = Read(":00000001FF", ":010000007788", "not a record")
        Assert.Equal(&HFF, hex.Code(0))
    End Sub

    <Fact>
    Public Sub MalformedLinesRaiseTheirMessages()
        Assert.Equal("HEX file structure invalid (zero-length line).", Assert.ThrowsAny(Of Exception)(Function() Read(":02002000AABB79", "", ":00000001FF")).Message)
        Assert.Equal("HEX file structure invalid.", Assert.ThrowsAny(Of Exception)(Function() Read("02002000AABB79", ":00000001FF")).Message)
    End Sub

    <Fact>
    Public Sub CodeAddressPastTheCodeSizeThrows()
        ' Address &H8000 is one past the last index of an &H8000-byte code array.
        Assert.Throws(Of IndexOutOfRangeException)(Function() Read(":01800000007F", ":00000001FF"))
    End Sub
End Class
