''' <summary>
''' Loads a PIC18 Intel HEX file into four byte arrays: program code, EEPROM data, configuration
''' fuses and user ID. Each property returns its array itself, so callers can change its bytes. The
''' constructor sizes each array, fills it with &amp;HFF as blank, and then calls ReadHexFile18F.
''' That method reads the file line by line, turns each data record's address into a full linear
''' address, and has ReadHexDataLine copy the bytes into the array that address falls in.
''' </summary>
Public Class HexFile18F
    'Hex Record Types
    Private Const cData_Rec As String = "00"
    Private Const cEOF_Rec As String = "01"
    Private Const cLinear_Rec As String = "04"

    'Memory Arrays/properties
    Private _Code() As Byte
    Public ReadOnly Property Code() As Byte()
        Get
            Return _Code
        End Get
    End Property

    ''' <summary>
    ''' Sum of the record lengths placed in code memory, so a byte covered by two records is counted
    ''' twice.
    ''' </summary>
    Private _UsedCode As UInt32 = 0
    Public ReadOnly Property UsedCode() As UInt32
        Get
            Return _UsedCode
        End Get
    End Property

    Private _EEPROM_Data() As Byte
    Public ReadOnly Property EEPROM_Data() As Byte()
        Get
            Return _EEPROM_Data
        End Get
    End Property

    Private _Used_EEPROM_Data As UInt32 = 0
    Public ReadOnly Property Used_EEPROM_Data() As UInt32
        Get
            Return _Used_EEPROM_Data
        End Get
    End Property

    Private _ConfigFuses() As Byte

    Public ReadOnly Property ConfigFuses() As Byte()
        Get
            Return _ConfigFuses
        End Get
    End Property

    Private _UserID() As Byte
    Public ReadOnly Property UserID() As Byte()
        Get
            Return _UserID
        End Get
    End Property

    ''' <summary>
    ''' Each size must be at least 1, because subtracting 1 from a zero UInt32 overflows.
    ''' </summary>
    Public Sub New(ByVal Path As String, ByVal CodeSize As UInt32, ByVal DataSize As UInt32, _
                   Optional ByVal ConfigSize As UInt32 = 14, Optional ByVal UserSize As UInt32 = 8)

        'initializes arrays
        ReDim _Code(CodeSize - 1)
        ReDim _EEPROM_Data(DataSize - 1)
        ReDim _ConfigFuses(ConfigSize - 1)
        ReDim _UserID(UserSize - 1)

        'Turns all of the array values to 255
        Dim i As UInt32
        For i = 0 To UBound(_Code)
            _Code(i) = &HFF
        Next i

        For i = 0 To UBound(_EEPROM_Data)
            _EEPROM_Data(i) = &HFF
        Next i

        For i = 0 To UBound(_ConfigFuses)
            _ConfigFuses(i) = &HFF
        Next i

        For i = 0 To UBound(_UserID)
            _UserID(i) = &HFF
        Next i

        ' Parsing runs after the fill, so any byte the file does not mention stays &HFF.
        ReadHexFile18F(Path)

    End Sub

    ''' <summary>
    ''' Reads the byte count from characters 1–2, then decodes that many hex pairs starting at
    ''' character 9, after the colon, count, address and type, into DestArray from Offset. For
    ''' example, ":10..." writes Offset through Offset+15. A record running past the array's end
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Private Function ReadHexDataLine(ByVal SourceLine As String, ByVal DestArray As Byte(), ByVal Offset As UInt32) As UInt16
        Dim RecordLength As UInt16 = Convert.ToUInt16(SourceLine(1) & SourceLine(2), 16)
        Dim idx, CharNum As UInt16

        For idx = 0 To RecordLength - 1
            CharNum = idx * 2
            DestArray(Offset + idx) = Convert.ToByte(SourceLine(CharNum + 9) & SourceLine(CharNum + 10), 16)
        Next

        Return (RecordLength)

    End Function

    Private Sub ReadHexFile18F(ByVal Path As String)
        Using StrReader As New System.IO.StreamReader(Path)
            Dim RawLine As String
            Dim LineType As String
            Dim LinearAddress As UInt32
            Dim Offset As UInt16
            Dim LinearOffset As UInt16 = 0

            Do Until StrReader.EndOfStream 'Or EOF marker
                RawLine = StrReader.ReadLine
                ' An empty line before the end-of-file record throws, and the constructor passes
                ' the exception on to its caller.
                If Len(RawLine) = 0 Then
                    StrReader.Close()
                    Throw New Exception("HEX file structure invalid (zero-length line).")
                End If

                'Read Header
                If RawLine(0) = ":" Then
                    'Get Record Type
                    LineType = RawLine(7) & RawLine(8)

                    If LineType = cData_Rec Then

                        'Get the starting address
                        Offset = Convert.ToUInt16(RawLine(3) & RawLine(4) & RawLine(5) & RawLine(6), 16)
                        ' Example: LinearOffset &H30 with Offset &H0002 gives &H300002, which
                        ' falls in the configuration range.
                        LinearAddress = Offset + LinearOffset * &H10000

                        'Deal with blank address spaces between memory arrays
                        If LinearAddress < &H200000 Then    'program flash
                            _UsedCode += ReadHexDataLine(RawLine, _Code, LinearAddress)
                        ElseIf LinearAddress < &H300000 Then '(User ID locations start at &H200000 in old PIC18s (for example 18F4525).
                            ' Non-code regions are indexed by the 16-bit Offset alone, so &H300002
                            ' lands in _ConfigFuses(2).
                            ReadHexDataLine(RawLine, _UserID, Offset)
                        ElseIf LinearAddress < &H400000 Then
                            ReadHexDataLine(RawLine, _ConfigFuses, Offset)
                        ElseIf LinearAddress < &HF00000 Then
                            'do nothing
                        Else
                            _Used_EEPROM_Data += ReadHexDataLine(RawLine, _EEPROM_Data, Offset)
                        End If

                    ElseIf LineType = cLinear_Rec Then
                        ' Only the low byte of the four-digit extended address, characters 11–12,
                        ' is kept.
                        LinearOffset = Convert.ToUInt16(RawLine(11) & RawLine(12), 16)
                    ElseIf LineType = cEOF_Rec Then
                        ' Parsing stops at the end-of-file record even if lines follow, and record
                        ' types other than the three constants are skipped.
                        Exit Do
                    End If
                Else
                    StrReader.Close()
                    Throw New Exception("HEX file structure invalid.")
                End If
            Loop
            StrReader.Close()
        End Using
    End Sub

End Class
