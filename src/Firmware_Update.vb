' Drives a two-stage field update over a serial port and wraps a PIC bootloader DLL. Button3 picks
' a zip and enables Button2, and Button2 runs the update. Button2 unzips the package into
' app_data_files_location and streams the files inside the .pdb to the device in 133-byte
' CRC-checked packets. It then reopens the port, sends text commands and runs an external flashing
' tool on the .bin. The bootloader helpers share PicBootS, whose PortHandle must come from OpenPIC
' first. ImportP24HEXFile writes text row files, WriteRangeDevMem sends those rows through
' WritePIC and checks each block with VerifyWrite, and progress and errors go to RichTextBox1 and
' an error-log file.
Imports System.Text
Imports System.IO
Imports System.IO.Ports
Imports System.Threading


Public Class Firmware_Update


    ''' <summary>
    ''' Bootloader session settings: the DLL port handle plus device geometry, file names and
    ''' special addresses read by the erase, write and verify routines in this class.
    ''' </summary>
    Public Structure PICBOOT
        ''' <summary>
        ''' Handle returned by OpenPIC; every PICBOOT.dll call below passes it, so it must be set
        ''' before any of them runs.
        ''' </summary>
        Dim PortHandle As Integer
        Dim BitRate As Integer
        Dim CommPort As String
        Dim CommTimeOut As Integer

        Dim MaxPacketSize As Int16
        Dim MaxRetry As Int16
        Dim DeviceMode As Byte
        Dim DeviceType As Byte
        Dim DeviceName As String
        Dim DeviceCode As String
        Dim DeviceWrtBlock As Int16
        Dim DeviceRdBlock As Int16
        Dim DeviceErsBlock As Int16
        Dim DevBytesPerAddr As Byte
        Dim ResetVector As String
        Dim DebugLevel As Integer
        Dim InFileName As String
        Dim OutFileName As String
        Dim ProgMemFile As String
        Dim EEDataFile As String
        Dim ConfigFile As String
        Dim EditorFile As String
        Dim ErrorLogFile As String
        Dim AESEnable As Boolean
        Dim ProgMemAddrH As Integer
        Dim ProgMemAddrL As Integer
        Dim EEDataAddrH As Integer
        Dim EEDataAddrL As Integer
        Dim ConfigAddrH As Integer
        Dim ConfigAddrL As Integer
        Dim BootLoadAddrH As Integer
        Dim BootLoadAddrL As Integer
        Dim UserResetVector As Integer
        Dim BootDelayAddr As Integer
    End Structure

    ''' <summary>
    ''' Parameter block passed to ReadPIC and WritePIC. VB structures use sequential layout, so the
    ''' order and types of these fields are what the DLL receives; changing them changes the layout
    ''' it reads.
    ''' </summary>
    Public Structure PIC
        Dim BootCmd As Byte

        Dim BootDatLen As Int16
        Dim BootAddr As Integer
        Dim BytesPerBlock As Int16
        Dim BytesPerAddr As Byte
        Dim MaxRetrys As Int16
        Dim DeviceType As Int16
    End Structure

    ''' <summary>
    ''' One parsed HEX data record: absolute byte address, byte count, and the data as hex text with
    ''' two characters per byte.
    ''' </summary>
    Structure HEXDATA
        Dim address As Integer
        Dim datLen As Int16
        Dim data As String
    End Structure

    Public PicBootS As PICBOOT
    Public bpic As PIC
    ''' <summary>
    ''' ANSI form of the Windows INI reader; a ByVal String passed to a Declare function is
    ''' marshalled so the API can write into it, which is how GetSetting gets its value back.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' PICBOOT.dll is loaded from a path relative to the working directory. Callers pass the first
    ''' element of a byte array ByRef, so the DLL reads or fills the buffer starting there.
    ''' </summary>
    Public Declare Function SendPacket Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByRef PacketData As Byte, ByVal NumOfBytes As Int16) As Int16
    Public Declare Function GetPacket Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByVal PacketData As Byte, ByVal NumOfBytesLim As Int16) As Int16
    Public Declare Function OpenPIC Lib "bin\PICBOOT.dll" (ByVal ComPort As String, ByVal BitRate As Integer, ByVal ReadTimeOut As Integer) As Integer
    Public Declare Function ClosePIC Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer) As Int16
    Public Declare Function SendGetPacket Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByRef PacketData As Byte, ByVal NumOfBytes As Int16, ByVal NumOfBytesLim As Int16, ByVal NumOfRetrys As Int16) As Int16
    Public Declare Function ReadPIC Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByRef LPpic As PIC, ByRef MemData As Byte) As Int16
    Public Declare Function WritePIC Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByRef LPpic As PIC, ByRef MemData As Byte) As Int16
    Public Declare Function VerifyPIC Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByVal LPpic As PIC, ByVal MemData As Byte) As Int16
    Public Declare Function ErasePIC Lib "bin\PICBOOT.dll" (ByVal hComPort As Integer, ByVal PICAddr As Integer, ByVal nBlock As Byte, ByVal nRetry As Byte) As Int16
    Public MyFlag As Byte
    Public DataPacket(256) As Byte
    Public TimeOutFlag As Byte
    ''' <summary>
    ''' Set to 1 at the start of the erase and write loops, which check it at the top of each pass
    ''' and stop with -100 when they find 0.
    ''' </summary>
    Public AbortFlag As Byte
    Public pdb_filename As String
    Public bin_filename As String
    ''' <summary>
    ''' Shared, so every instance of this form uses one port object; Button2 replaces it for each
    ''' session, and GetSetting's error path also closes it.
    ''' </summary>
    Private Shared _serialPort As SerialPort
    Public Const LOWER_BYTE_MASK As Integer = &HFF
    Public Const LOWER_WORD_MASK As Integer = &HFFFF
    ''' <summary>
    ''' Keeps 25 address bits; UPPER_ADDRESS_MASK then picks bits 16 to 24 of that range.
    ''' </summary>
    Public Const FULL_ADDRESS_MASK As Integer = &H1FFFFFF
    Public Const UPPER_BYTE_MASK As Integer = &HFF0000
    ''' <summary>
    ''' Row and line masks clear the low 8 and low 4 bits: 0x012345 gives row start 0x012300 and
    ''' line start 0x012340.
    ''' </summary>
    Public Const ROW_START_MASK As Integer = &HFFFF00
    Public Const HEX_LINE_MASK As Integer = &HFFFFF0
    Public Const UPPER_ADDRESS_MASK As Integer = &H1FF0000

    ''' <summary>
    ''' Folder and file name of the chosen zip, split by Button2; the folder is saved so Button3 can
    ''' reopen the dialog there.
    ''' </summary>
    Public firmware_files_location, zip_filename As String


    Private Sub OpenFirmwareUpdateFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' 16-bit CRC over the first count bytes, using polynomial 0x1021, a zero start value and
    ''' most-significant bit first. Button2 puts it in each display-code packet.
    ''' </summary>
    Public Function calcrc(ByVal data() As Byte, ByVal count As Integer) As Integer


        Dim crc As Integer
        Dim tmp As Integer
        Dim short_c As Integer

        crc = 0
        For Index = 0 To count - 1
            short_c = data(Index)

            ' tmp is never masked inside the loop, so bits above 16 pile up. Left shifts only move
            ' bits upward and 0x1021 fits in 16 bits, so those extra bits never change the low 16
            ' bits.
            tmp = crc Xor (short_c << 8)
            For j As Integer = 0 To 7 'j<8;++j
                If (tmp And &H8000) <> 0 Then
                    ' One input byte 0x01 gives tmp 0x0100; after seven plain shifts it is 0x8000,
                    ' and the eighth step gives 0x10000 Xor 0x1021 = 0x11021.
                    tmp = (tmp << 1) Xor &H1021 '0x1021 = 0001 0000 0010 0001  (0, 5, 12)
                Else
                    tmp = tmp << 1

                End If
            Next
            crc = tmp

        Next


        ' The final mask removes the carried upper bits: for the one-byte 0x01 example the result
        ' is 0x1021.
        Return crc And LOWER_WORD_MASK


    End Function


    ' ****************************************************************************
    ' * Function:        short GotoRunMode(void)
    ' * PreCondition:    Communcation port must be open
    ' * Overview:        This function tell the PIC Microcontroller to jump to the
    ' *                  application code.
    ' *****************************************************************************
    Public Function GotoRunMode() As Int16
        ' Sends the two-byte packet {0, 0}; SendPacket's return value is not checked, so the
        ' function returns 1 whatever happens on the port.
        Dim DataArray(10) As Byte


        DataArray(0) = 0
        DataArray(1) = 0
        SendPacket(PicBootS.PortHandle, DataArray(0), 2)

        Return 1

    End Function
    ''' <summary>
    ''' Erases device memory from AddrL through AddrH in batches of at most 255 erase blocks. It
    ''' returns 1 when done, ErasePIC's negative code on the first failure, or -100 when AbortFlag
    ''' is found at 0.
    ''' </summary>
    Public Function EraseRangeDevMem(ByVal AddrL As Integer, ByVal AddrH As Integer) As Int16
        Dim blocksToErase As Byte
        Dim result As Int16
        AbortFlag = 1
        Dim Addr = AddrL
        RichTextBox1.Text += "Erasing..." & vbLf
        While Addr <= AddrH
            If AbortFlag = 0 Then
                Return -100

            End If
            ' Blocks needed for the rest of the range, rounded up and capped at the Byte limit.
            ' With Addr 0, AddrH 0x3FF, 2 bytes per address and a 1024-byte erase block: 0x400 * 2
            ' / 1024 = 2 blocks.
            blocksToErase = Math.Min(Math.Ceiling(((AddrH - Addr + 1) * PicBootS.DevBytesPerAddr) / PicBootS.DeviceErsBlock), 255)
            If blocksToErase > 255 Then
                blocksToErase = 255
            End If

            result = ErasePIC(PicBootS.PortHandle, Addr, blocksToErase, 5)


            If result < 0 Then
                Return result
            Else
                ' Moves past the erased blocks in device address units. In the example, (1024 / 2)
                ' * 2 = 0x400, which is beyond AddrH, so the loop ends. Addr only moves if
                ' DeviceErsBlock is nonzero.
                Addr += (PicBootS.DeviceErsBlock / PicBootS.DevBytesPerAddr) * blocksToErase
            End If
            ' Logs the next address to erase, not the one just erased.
            RichTextBox1.Text += "Erasing: " & Hex(Addr) & vbLf
        End While

        Return 1

    End Function

    ''' <summary>
    ''' Reads 4 bytes at address &amp;HFF0000 with read command 1 and returns the first two as a
    ''' little-endian number in decimal text, or "0" when ReadPIC returns zero or less.
    ''' </summary>
    Public Function ReadDeviceID() As String

        Dim ReadCfgMemArray(20) As Byte
        ReadCfgMemArray(0) = 0
        ReadCfgMemArray(1) = 0

        Dim PicReadCfg As PIC

        PicReadCfg.BootAddr = &HFF0000
        PicReadCfg.BootCmd = 1
        PicReadCfg.BytesPerBlock = 4
        PicReadCfg.BytesPerAddr = 2
        PicReadCfg.BootDatLen = 4
        PicReadCfg.MaxRetrys = PicBootS.MaxRetry


        Dim result As Int16
        ' ReadPIC gets a local PIC block, so PicBootS and the form's bpic field are not changed.
        result = ReadPIC(PicBootS.PortHandle, PicReadCfg, ReadCfgMemArray(0))
        If result <= 0 Then
            Return "0"
        End If


        Dim returnDevID As String
        ' The Integer result is turned into decimal text: bytes 0x34, 0x12 give 0x1234, returned
        ' as "4660".
        returnDevID = ReadCfgMemArray(1) * 256 + ReadCfgMemArray(0)
        Return returnDevID


    End Function


    ''' <summary>
    ''' Sends the two-byte request {0, 2} and builds the version from the reply. It returns "0" when
    ''' SendGetPacket gives zero or less.
    ''' </summary>
    Public Function ReadVersion() As String

        'Send Bootloader Command

        Dim str As String
        Dim ReceiveData(10) As Byte

        'Send Packet Format:
        'Byte 0 - Command
        'Bytes 1 to N - Additional Bytes for Command
        'Load Send Packet

        ReceiveData(0) = 0
        ReceiveData(1) = 2


        Dim result As Int16
        ' The same 11-byte buffer holds the 2 bytes sent and up to 10 bytes received, with one
        ' retry.
        result = SendGetPacket(PicBootS.PortHandle, ReceiveData(0), 2, 10, 1)
        If result <= 0 Then
            Return 0
        End If
        ' Reply byte 3 is the major number and byte 2 the minor: 1 and 5 give "v1.5".
        str = "v" & ReceiveData(3) & "." & ReceiveData(2)

        Return str

    End Function

    ''' <summary>
    ''' Reads one value from bin\INIT.INI, relative to the working directory, and returns the text
    ''' before the null terminator the API writes.
    ''' </summary>
    Public Function GetSetting(ByVal INISection As String, ByVal INIKey As String) As String

        Dim Item As String

        'clear the string and reserve extra space for the value to be read from the ini file
        Item = "                                                      "

        Try
            ' nSize of 20 limits the value to 19 characters plus the terminator. A missing key
            ' copies the empty default, so the null sits at position 1 and the result is "".
            GetPrivateProfileString(INISection, INIKey, "", Item, 20, "bin\INIT.INI")
            ' If no null character is found, InStr gives 0 and Mid gets length -1. That throws,
            ' and the catch returns " ".
            GetSetting = Mid(Item, 1, InStr(1, Item, vbNullChar) - 1)

        Catch ex As Exception
            MsgBox(ex.Message)
            GetSetting = " "
            If _serialPort.IsOpen Then
                _serialPort.Close()
            End If
        End Try


    End Function

    ''' <summary>
    ''' Hex text of MyInteger padded with leading zeros to MyWidth characters: Dec2Hex(255, 4) gives
    ''' "00FF". Text longer than MyWidth is cut to MyWidth characters starting at position Len -
    ''' MyWidth.
    ''' </summary>
    Public Function Dec2Hex(ByVal MyInteger, ByVal MyWidth) As String
        Dim HexStr As String, Width As Integer, DecValue As Integer

        Width = MyWidth
        DecValue = MyInteger
        HexStr = Hex(DecValue)

        If Len(HexStr) > Width Then
            Dec2Hex = Mid(HexStr, Len(HexStr) - Width, Width)
            Exit Function
        Else
            Do Until Len(HexStr) = Width
                HexStr = "0" & HexStr
            Loop
            Dec2Hex = HexStr
            Exit Function
        End If
    End Function
    ''' <summary>
    ''' Splits an Intel HEX file into three text files: program memory as 256-byte rows, and records
    ''' whose upper address is 254-255 or 496 as one line each. Returns -1 when validation or the
    ''' import fails, otherwise 1.
    ''' </summary>
    Public Function ImportP24HEXFile(ByVal InHEXFile As String) As Int16


        Dim PM_data(255) As Byte
        Dim NewRow(16) As Byte
        Dim extAddress As Integer
        Dim dataByte As String
        Dim tempaddress As Integer
        Dim tempaddress2 As Integer
        Dim DataEndRow As Byte
        Dim Row As String
        Dim BufferFree As Boolean
        Dim RowFraction As Int16
        Dim HexLines() As String
        Dim CurHexData() As HEXDATA
        Dim ToLine As Integer
        Dim HexDatLen As Int16
        Dim DatLen As Byte
        Dim RecordType As Byte '//Address or EOF Record
        Dim Index As Int16
        Dim i As Int16
        Dim result As Int16

        ' The file must pass ValidateHEXFile before any output file is created; on success result
        ' holds its 1, which is also the final return value.
        result = ValidateHEXFile(InHEXFile)
        If result < 0 Then
            MsgBox("Invalid HEX File = " & result)
            result = -1
            Return result
        End If

        Dim ProgMemWriter As System.IO.StreamWriter = Nothing
        Dim EEDataWriter As System.IO.StreamWriter = Nothing
        Dim ConfigWriter As System.IO.StreamWriter = Nothing

        Try

            ' All three output files go into app_data_files_location and are overwritten each
            ' time, as ASCII text.
            ProgMemWriter = My.Computer.FileSystem.OpenTextFileWriter((app_data_files_location & "\" & PicBootS.ProgMemFile), False, System.Text.Encoding.ASCII)
            EEDataWriter = My.Computer.FileSystem.OpenTextFileWriter((app_data_files_location & "\" & PicBootS.EEDataFile), False, System.Text.Encoding.ASCII)
            ConfigWriter = My.Computer.FileSystem.OpenTextFileWriter((app_data_files_location & "\" & PicBootS.ConfigFile), False, System.Text.Encoding.ASCII)

            Dim Filedata As String
            Filedata = My.Computer.FileSystem.ReadAllText(InHEXFile)
            'remove last crlf and break into lines
            HexLines = Split(Strings.Left(Filedata, Len(Filedata) - 2), vbCrLf)

            ' One slot per line is enough, because there cannot be more data records than lines;
            ' the array is trimmed after parsing.
            ReDim CurHexData(UBound(HexLines))


            HexDatLen = 0
            For Index = 0 To UBound(HexLines)
                DatLen = Val("&H" & Mid(HexLines(Index), 2, 2))
                ' The trailing "&" makes Val read the four hex digits as a Long, so offsets 0x8000
                ' to 0xFFFF stay positive instead of turning negative.
                ToLine = Val("&H" & Mid(HexLines(Index), 4, 4) & "&") And LOWER_WORD_MASK
                RecordType = Val("&H" & Mid(HexLines(Index), 8, 2))

                Select Case RecordType
                    Case &H1 'RECORD_EOF
                        ' Parsing stops at the end-of-file record, and record types other than 0,
                        ' 1 and 4 are skipped.
                        Exit For
                    Case &H4 'RECORD_ADDRESS
                        ' Type 4 records set the upper 16 address bits for every data record that
                        ' follows.
                        extAddress = Val("&H" & Mid(HexLines(Index), 10, 4) & "&") And LOWER_WORD_MASK
                    Case &H0 'RECORD_DATA
                        ' Absolute address = upper bits * 0x10000 + offset: upper 0x0001 and
                        ' offset 0x0200 give 0x10200.
                        CurHexData(HexDatLen).address = (extAddress * &H10000) + (ToLine And LOWER_WORD_MASK)
                        CurHexData(HexDatLen).data = Mid(HexLines(Index), 10, DatLen * 2)
                        CurHexData(HexDatLen).datLen = DatLen
                        HexDatLen += 1

                End Select
            Next

            ' With no data records this trims to an empty array, and the sort below then throws,
            ' so such a file ends in the catch with -1.
            ReDim Preserve CurHexData(HexDatLen - 1)

            ' Records must be in address order so that each 256-byte row buffer is filled and
            ' flushed once, moving forward.
            QuickSortHex(CurHexData, LBound(CurHexData), UBound(CurHexData))


            'Initialize Array to Set Unimplemnted Bits (0xFF)
            For Index = 0 To LOWER_BYTE_MASK
                ' The row buffer starts with three 0xFF bytes and one 0x00 byte in each group of
                ' four. Only the first three bytes of a group decide whether the row holds data.
                If ((Index + 1) Mod 4) = 0 Then
                    PM_data(Index) = &H0
                Else
                    PM_data(Index) = LOWER_BYTE_MASK
                End If
            Next

            Dim PMIndex As Int16
            PMIndex = 0
            ' tempaddress2 is the start of the 256-byte row being built. BufferFree stays True
            ' until a counted byte other than 0xFF is stored, and only then is the row written.
            tempaddress2 = CurHexData(0).address And ROW_START_MASK
            BufferFree = True
            While PMIndex < HexDatLen
                ' Bits 16 to 24 of the address select the destination. Program rows take 0 to 253,
                ' the EE data file takes 254 and 255, and the config file takes 496. Records with
                ' any other value are dropped.
                extAddress = (CurHexData(PMIndex).address And UPPER_ADDRESS_MASK) / &H10000


                Select Case extAddress
                    Case 0 To 253
                        ' The record starts more than 255 bytes past the row start, so the row is
                        ' finished. Example: row 0x000100 and a record at 0x000210 give 0x110,
                        ' which triggers the flush.
                        If CurHexData(PMIndex).address - tempaddress2 > LOWER_BYTE_MASK Then
                            'Write Out Buffer
                            tempaddress = tempaddress2
                            RowFraction = 0
                            Row = " "
                            If BufferFree = False Then
                                While RowFraction < LOWER_BYTE_MASK + 1
                                    If ((RowFraction) Mod 16) = 0 Then
                                        ' Each output line is a 6-digit hex address followed by 16
                                        ' two-digit bytes, each with a trailing space, so a row
                                        ' gives 16 lines.
                                        Row = Dec2Hex(tempaddress, 6) & " "
                                    End If
                                    Row = Row & Dec2Hex(PM_data(RowFraction), 2) & " "


                                    tempaddress += 1
                                    RowFraction += 1

                                    ' A line is written after every 16th byte and the next pass
                                    ' starts a new line with the next address.
                                    If (RowFraction Mod 16) = 0 And RowFraction <> 0 Then
                                        ProgMemWriter.WriteLine(Row)
                                    End If
                                End While
                                BufferFree = True
                            End If

                            ' The new row begins at the row that holds the current record.
                            tempaddress2 = CurHexData(PMIndex).address And ROW_START_MASK
                            'Reset Buffer
                            For Index = 0 To LOWER_BYTE_MASK
                                If (Index + 1) Mod 4 = 0 Then
                                    PM_data(Index) = &H0
                                Else
                                    PM_data(Index) = LOWER_BYTE_MASK
                                End If

                            Next

                            ' Bytes that the previous record carried past the end of its row are
                            ' placed at the start of the fresh buffer. Any counted one that is not
                            ' 0xFF marks the row as holding data.
                            For i = 0 To DataEndRow - 1
                                PM_data(i) = NewRow(i)
                                If ((i + 1) Mod 4) <> 0 Then 'ignore every 4th byte
                                    If NewRow(i) <> LOWER_BYTE_MASK Then
                                        BufferFree = False
                                    End If
                                End If

                            Next
                            DataEndRow = 0
                        End If
                        ' The record runs past the end of the current row: only the part that fits
                        ' is stored now, and the rest is kept in NewRow for the next row.
                        If ((CurHexData(PMIndex).address + CurHexData(PMIndex).datLen) - tempaddress2) > LOWER_BYTE_MASK Then
                            ' Overflow count = offset in row + length - 256. A 16-byte record at
                            ' row offset 0xF8 gives 0xF8 + 16 - 256 = 8 bytes carried, and datLen
                            ' drops to 8.
                            DataEndRow = ((LOWER_BYTE_MASK And CurHexData(PMIndex).address) + CurHexData(PMIndex).datLen) - LOWER_BYTE_MASK - 1
                            CurHexData(PMIndex).datLen -= DataEndRow


                            ' After datLen is reduced, the carried bytes start at hex character
                            ' datLen*2+1; in the example byte 8 of the record is at character 17.
                            For i = 0 To DataEndRow - 1
                                NewRow(i) = Val("&H" & Mid(CurHexData(PMIndex).data, (2 * i) + 1 + (CurHexData(PMIndex).datLen * 2), 2))
                            Next
                        End If

                        Dim tempdat As Int16
                        ' Bytes go into the buffer at their offset within the row, which is the
                        ' low 8 bits of the address.
                        tempdat = CurHexData(PMIndex).address And LOWER_BYTE_MASK
                        For i = 0 To CurHexData(PMIndex).datLen - 1
                            PM_data(tempdat) = Val("&H" & Mid(CurHexData(PMIndex).data, (2 * i) + 1, 2))
                            tempdat += 1


                            ' The skip test counts from the start of the record, so it matches the
                            ' buffer's groups of four when records start on a multiple of 4.
                            If (i + 1) Mod 4 <> 0 Then
                                If Val("&H" & Mid(CurHexData(PMIndex).data, i * 2 + 1, 2)) <> &HFF Then
                                    BufferFree = False
                                End If
                            End If

                        Next
                    ' EE data records are copied one line per record: a record at 0xFE0000 with
                    ' data "AABB" becomes "FE0000 AA BB ".
                    Case 254 To 255
                        Row = Dec2Hex(CurHexData(PMIndex).address, 6) & " "
                        i = 1

                        dataByte = Mid(CurHexData(PMIndex).data, i, 2)
                        While dataByte <> ""
                            Row = Row & dataByte & " "
                            dataByte = Mid(CurHexData(PMIndex).data, (i * 2) + 1, 2)
                            i += 1
                        End While

                        EEDataWriter.WriteLine(Row)

                    ' These addresses need 7 hex digits, such as 1F00000, so config lines carry a
                    ' 7-digit address and WriteRangeDevMem reads them with a different column
                    ' layout.
                    Case 496
                        Row = Dec2Hex(CurHexData(PMIndex).address, 7) & " "
                        i = 1

                        dataByte = Mid(CurHexData(PMIndex).data, i, 2)
                        While dataByte <> ""
                            Row = Row & dataByte & " "
                            dataByte = Mid(CurHexData(PMIndex).data, (i * 2) + 1, 2)
                            i += 1
                        End While

                        ConfigWriter.WriteLine(Row)
                End Select

                PMIndex += 1

            End While



            'Writes out last remaining datat in buffer
            tempaddress = tempaddress2
            RowFraction = 0
            Row = " "
            ' The last row is still in the buffer when the loop ends and is written only if it
            ' holds data.
            If BufferFree = False Then
                While RowFraction < LOWER_BYTE_MASK + 1
                    If ((RowFraction) Mod 16) = 0 Then
                        Row = Dec2Hex(tempaddress, 6) & " "
                    End If
                    Row = Row & Dec2Hex(PM_data(RowFraction), 2) & " "

                    tempaddress += 1
                    RowFraction += 1

                    If (RowFraction Mod 16) = 0 And RowFraction <> 0 Then
                        ProgMemWriter.WriteLine(Row)
                    End If
                End While
            End If

            ProgMemWriter.Close()
            EEDataWriter.Close()
            ConfigWriter.Close()


        Catch ex As Exception
            ' On any error the writers opened so far are closed, -1 is returned and the form is
            ' closed.
            MsgBox("Error Reading Hex File")
            If Not IsNothing(ProgMemWriter) Then ProgMemWriter.Close()
            If Not IsNothing(EEDataWriter) Then EEDataWriter.Close()
            If Not IsNothing(ConfigWriter) Then ConfigWriter.Close()
            result = -1
            Me.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Checks each record line up to the end-of-file record. Return codes: 1 valid, -1 empty file,
    ''' -3 checksum error, -4 a line that is neither a record nor blank, -5 no end-of-file record,
    ''' -6 an exception.
    ''' </summary>
    Public Function ValidateHEXFile(ByVal InHEXFile As String) As Int32
        Dim i As Int16
        Dim CheckSumCalc As Int16
        Dim fileValidated As Int32
        Dim Data As String
        Dim CheckBytes As Int16
        Dim FromLine As Int32
        Dim RecordType As Int16

        fileValidated = 0

        Try
            Dim InReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(InHEXFile)

            ' An empty file is rejected before the loop.
            If InReader.EndOfStream Then
                fileValidated = -1
                InReader.Close()
                Exit Try
            End If

            While (Not InReader.EndOfStream)
                Data = InReader.ReadLine
                RecordType = 0

                ' An empty line is treated as a space so it falls into the blank-line case and is
                ' skipped.
                If Mid(Data, 1, 1) = "" Then
                    i = Asc(" ")
                Else
                    i = Asc(Mid(Data, 1, 1)) ': 58
                End If


                Select Case i
                    Case &H3A   '3A = ':'

                        ' RecordType is reset for every line, so only a real type 01 record ends
                        ' the loop.
                        RecordType = Val("&H" & Mid(Data, 8, 2))
                        CheckBytes = Val("&H" & Mid(Data, 2, 2))
                        FromLine = Val("&H" & Mid(Data, 4, 4)) And LOWER_WORD_MASK


                        CheckSumCalc = 0
                        ' Adds the byte count, two address bytes, type, data bytes and checksum,
                        ' which is CheckBytes + 5 bytes from character 2. Example ":00000001FF"
                        ' gives 00+00+00+01+FF = 0x100.
                        For ByteIndex As Integer = 0 To CheckBytes + 4
                            CheckSumCalc = CheckSumCalc + Val("&H" & Mid(Data, (2 * (ByteIndex) + 2), 2))
                        Next
                        ' A valid record sums to a multiple of 256; in the example the low byte of
                        ' 0x100 is 0, so the record passes.
                        If (CheckSumCalc And LOWER_BYTE_MASK) <> 0 Then
                            fileValidated = -3
                            InReader.Close()
                            GoTo ExitLoop
                        End If


                    ' Blank or whitespace-led lines are allowed between records.
                    Case Asc(" "), Asc(vbTab), Asc(vbCr), Asc(vbLf)
                        'Do nothing


                    Case Else
                        'Garbage line of data in file
                        fileValidated = -4
                        InReader.Close()
                        Exit Try

                End Select

                ' Lines after the end-of-file record are never read.
                If RecordType = &H1 Then '01 = End of file record
                    Exit While
                End If

                ' The file ran out before any end-of-file record was seen.
                If InReader.EndOfStream Then
                    fileValidated = -5
                    InReader.Close()
                    Exit Try

                End If
            End While

            ' fileValidated is never set to -2, so reaching this point always gives 1; the
            ' checksum failure jumps past this to the label.
            If fileValidated <> -2 Then
                fileValidated = 1
            End If

            InReader.Close()
        Catch ex As Exception
            MsgBox(ex.Message)
            fileValidated = -6
        End Try
ExitLoop:

        Return fileValidated

    End Function
    ''' <summary>
    ''' Sends a row file from app_data_files_location to the device with WritePIC and checks each
    ''' block with VerifyWrite. It returns 1 on success, the first write or non-mismatch verify
    ''' error at once, -100 on abort, or -101 if any block failed verification.
    ''' </summary>
    Public Function WriteRangeDevMem(ByVal BlockSize As Integer, ByVal BytsPerAddr As Byte, ByVal BCom As Byte, ByVal InFile As String) As Int16
        'file format groups of 16 bytes per line for now index moves 16 at a time
        'PIC24: 16 bytes 8 words, 2 words each (Higher, Lower each are 16 bit) per set of 4 address per pic 

        Dim bpic As PIC

        Dim InReader As System.IO.StreamReader

        Dim Data As String
        Dim result, result2 As Int16
        Dim datAddr As Int16
        Dim NumBytes As Int16
        Dim TotalBytesToDevice As Int16

        ' Holds the bytes for one WritePIC call; the local bpic above hides the form's bpic field,
        ' so that field is not changed here.
        Dim outList(256) As Byte
        Dim dataByte As String

        Dim WritePIC_OK = True

        TotalBytesToDevice = 0

        InReader = My.Computer.FileSystem.OpenTextFileReader(app_data_files_location & "\" & InFile)
        ' Must be 1 before the loop; when it is found at 0, a verify failure already recorded as
        ' -101 is kept, otherwise -100 is returned.
        AbortFlag = 1

        result = 1


        While (Not InReader.EndOfStream)

            'Tell USB port to read in code block from PC, disregard line number
            Data = InReader.ReadLine

            ' AbortFlag is checked after a line has been read, so that line is not sent.
            If AbortFlag = 0 Then
                If result = -101 Then
                    Exit While
                End If
                result = -100
                Exit While

            End If


            bpic.BootCmd = BCom
            bpic.BytesPerAddr = BytsPerAddr
            bpic.BytesPerBlock = BlockSize
            bpic.MaxRetrys = PicBootS.MaxRetry
            bpic.DeviceType = PicBootS.DeviceType


            ' Command 5 reads 6-digit-address lines, with bytes starting at character 8 and taking
            ' 3 characters each, the layout of the EE data rows. Each line is sent as its own
            ' block.
            If BCom = 5 Then
                ' The file holds byte addresses; dividing by bytes per address gives the device
                ' address: "000800" with 2 bytes per address gives 0x400.
                bpic.BootAddr = (Val("&H" & Mid(Data, 1, 6) & "&") And FULL_ADDRESS_MASK) \ BytsPerAddr
                datAddr = 0
                NumBytes = 0
                dataByte = Mid(Data, (datAddr * 3) + 7 + 1, 2)
                While dataByte <> ""
                    If PicBootS.AESEnable Then
                        outList(NumBytes) = Val("&H" & dataByte)
                        NumBytes += 1
                    Else
                        ' Without AES, bytes at positions 2 and 3 of each group of four are
                        ' dropped, so a 16-byte line sends 8 bytes (0, 1, 4, 5, ...). With AES
                        ' every byte is sent.
                        If (((datAddr + 2) Mod 4) = 0) Or (((datAddr + 1) Mod 4) = 0) Then
                        Else
                            outList(NumBytes) = Val("&H" & dataByte)
                            NumBytes += 1
                        End If
                    End If


                    datAddr += 1

                    dataByte = Mid(Data, (datAddr * 3) + 7 + 1, 2)
                End While
                bpic.BootDatLen = NumBytes
            ElseIf BCom = 7 Then 'found CODE_FLASH
                ' Command 7 reads 7-digit-address lines with bytes from character 9, the config
                ' row layout, and sends each line as one block.
                bpic.BootAddr = (Val("&H" & Mid(Data, 1, 7) & "&") And FULL_ADDRESS_MASK) \ BytsPerAddr
                datAddr = 0
                NumBytes = 0
                dataByte = Mid(Data, (datAddr * 3) + 9, 2)
                While dataByte <> ""
                    If PicBootS.AESEnable Then
                        outList(NumBytes) = Val("&H" & dataByte)
                        NumBytes += 1
                    Else
                        ' Without AES only the first byte of every four is kept, so a 16-byte line
                        ' sends 4 bytes.
                        If ((datAddr + 3) Mod 4 = 0) Or ((datAddr + 2) Mod 4 = 0) Or ((datAddr + 1) Mod 4) = 0 Then
                            'ignore every 4th byte
                        Else
                            outList(NumBytes) = Val("&H" & dataByte)
                            NumBytes += 1
                        End If
                    End If
                    datAddr += 1

                    dataByte = Mid(Data, (datAddr * 3) + 9, 2)
                End While
                bpic.BootDatLen = NumBytes
            Else
                ' Any other command collects 16 bytes per line into one buffer. The address and
                ' the BlockSize length come from the first line of each block.
                If TotalBytesToDevice = 0 Then
                    bpic.BootDatLen = BlockSize
                    bpic.BootAddr = (Val("&H" & Mid(Data, 1, 6) & "&") And FULL_ADDRESS_MASK) / BytsPerAddr
                End If

                For datAddr = 0 To 15
                    outList(TotalBytesToDevice) = Val("&H" & Mid(Data, (datAddr * 3) + 7 + 1, 2))
                    TotalBytesToDevice += 1
                Next
            End If

            ' Command 2 writes only once BlockSize bytes have been gathered, so with BlockSize 64
            ' every fourth line triggers a write; every other command writes after each line.
            If ((BCom <> 2) Or ((TotalBytesToDevice Mod bpic.BootDatLen) = 0)) Then

                result = WritePIC(PicBootS.PortHandle, bpic, outList(0))

                If result < 0 Then
                    InReader.Close()
                    Return result
                End If

                ' VerifyWrite reads back the block just written using the read command that is one
                ' lower.
                result2 = VerifyWrite(bpic, outList)
                If result2 < 0 Then
                    ' -12 means the data differed. It is recorded and writing goes on with the
                    ' next block, while any other verify error ends the function.
                    If result2 = -12 Then
                        WritePIC_OK = False
                        result = -101
                    Else
                        InReader.Close()
                        Return result2
                    End If
                Else
                    result = 1
                End If


                ' Resets the buffer fill for the next block; commands 5 and 7 never advance it.
                TotalBytesToDevice = 0

                RichTextBox1.Text += "Writing: " & Hex(bpic.BootAddr) & vbLf
                RichTextBox1.SelectionStart = RichTextBox1.Text.Length
                RichTextBox1.ScrollToCaret()
                RichTextBox1.Update()
            End If

        End While
        'close file and exit
        InReader.Close()
        ' A single failed verification makes the whole call return -101, even if later blocks
        ' verified.
        If WritePIC_OK = False Then
            Return -101
        Else
            Return result
        End If

    End Function

    ''' <summary>
    ''' Reads back the block described by picV and compares it with outArray. It returns -12 if any
    ''' mismatch was logged, ReadPIC's negative code if the read failed, otherwise ReadPIC's result.
    ''' </summary>
    Public Function VerifyWrite(ByVal picV As PIC, ByVal outArray() As Byte) As Int16
        Dim result As Int16
        Dim DataArray(256) As Byte 'of byte
        Dim VerifyAbort As Boolean
        Dim PicAddr As Int32
        Dim i As Int32
        Dim VerifyWriteWriter As StreamWriter

        ' The log is overwritten on every call, so it holds only the mismatches of the most recent
        ' block.
        VerifyWriteWriter = My.Computer.FileSystem.OpenTextFileWriter((app_data_files_location & "\" & PicBootS.ErrorLogFile), False, System.Text.Encoding.ASCII)

        'I assumed in PICBOOT_READ Cmd = 1 less than PICBOOT_WRITE command for it to work is hex file
        picV.BootCmd = picV.BootCmd - 1

        ' picV is a ByVal copy, so lowering BootCmd and changing BytesPerBlock here do not affect
        ' the caller's block.
        If picV.BootCmd = 1 Then
            picV.BytesPerBlock = PicBootS.DeviceRdBlock
        End If

        ' A positive return is used as the number of bytes to compare in the loop below.
        result = ReadPIC(PicBootS.PortHandle, picV, DataArray(0))

        PicAddr = picV.BootAddr 'address skips by 2
        If result < 0 Then
            VerifyWriteWriter.Close()
            Return result
        Else
            ' VerifyAbort stays True while no mismatch has been logged; any logged mismatch sets
            ' it False.
            VerifyAbort = True



            i = 0


            While (i < result)
                ' Read command 1 compares 4 bytes per step while PicAddr moves by 2. Each mismatch
                ' is printed as a little-endian 32-bit value, so bytes 11 22 33 00 show as
                ' 0x332211.
                If (picV.BootCmd = 1) Then
                    If (DataArray(i) <> outArray(i)) Or _
                    (DataArray(i + 1) <> outArray(i + 1)) Or _
                    (DataArray(i + 2) <> outArray(i + 2)) Or _
                    (DataArray(i + 3) <> outArray(i + 3)) Then

                        ' With AES, mismatches at addresses 0, 2, 4 and 6 are not logged. The same
                        ' goes for the reset-vector and boot-delay words and the three words after
                        ' their 16-byte line start, for example 0x1234 and 0x1232, 0x1234, 0x1236
                        ' under line start 0x1230.
                        If PicBootS.AESEnable Then
                            Select Case PicAddr
                                Case 0 'Group 0
                                    'data match, address set from output
                                Case 2, 4, 6
                                    'Group 2
                                Case PicBootS.UserResetVector, (PicBootS.UserResetVector And HEX_LINE_MASK) + 2, (PicBootS.UserResetVector And HEX_LINE_MASK) + 4, (PicBootS.UserResetVector And HEX_LINE_MASK) + 6
                                    'Group 6
                                Case PicBootS.BootDelayAddr, (PicBootS.BootDelayAddr And HEX_LINE_MASK) + 2, (PicBootS.BootDelayAddr And HEX_LINE_MASK) + 4, (PicBootS.BootDelayAddr And HEX_LINE_MASK) + 6
                                    'Group 9
                                Case Is < PicBootS.BootLoadAddrL, Is > PicBootS.BootLoadAddrH
                                    'Verify failures inside the bootloader range are ignored

                                    VerifyWriteWriter.WriteLine("Verify Error at 0x" & Hex(PicAddr) & " should be: 0x" & _
                                    Hex(outArray(i + 3) * &H1000000L + outArray(i + 2) * &H10000 + outArray(i + 1) * &H100 + outArray(i)) & _
                                    " but read: 0x" & _
                                    Hex(DataArray(i + 3) * &H1000000L + DataArray(i + 2) * &H10000 + DataArray(i + 1) * &H100 + DataArray(i)))
                                    VerifyAbort = False

                            End Select
                        Else
                            ' Without AES only addresses 0, 2, UserResetVector and BootDelayAddr
                            ' are exempt; every other mismatch is logged.
                            Select Case PicAddr
                                Case 0 'Group 0
                                    'data match, address set from output
                                Case 2, PicBootS.UserResetVector
                                    'Group 2
                                Case PicBootS.BootDelayAddr
                                    'Group 9
                                Case Else
                                    VerifyWriteWriter.WriteLine("Verify Error at 0x" & Hex(PicAddr) & " should be: 0x" & _
                                    Hex(outArray(i + 3) * &H1000000L + outArray(i + 2) * &H10000 + outArray(i + 1) * &H100 + outArray(i)) & _
                                    " but read: 0x" & _
                                    Hex(DataArray(i + 3) * &H1000000L + DataArray(i + 2) * &H10000 + DataArray(i + 1) * &H100 + DataArray(i)))
                                    VerifyAbort = False
                            End Select

                        End If

                    End If
                    i = i + 4

                ElseIf picV.BootCmd = 4 Then

                    ' Read command 4 compares 4 bytes per step with AES and 2 bytes per step
                    ' without it.
                    If PicBootS.AESEnable Then
                        If (DataArray(i) <> outArray(i)) Or _
                        (DataArray(i + 1) <> outArray(i + 1)) Or _
                        (DataArray(i + 2) <> outArray(i + 2)) Or _
                        (DataArray(i + 3) <> outArray(i + 3)) Then
                            VerifyWriteWriter.WriteLine("Verify Error at 0x" & Hex(PicAddr) & " should be: 0x" & _
                            Hex(outArray(i + 3) * &H1000000L + outArray(i + 2) * &H10000 + outArray(i + 1) * &H100 + outArray(i)) & _
                            " but read: 0x" & _
                            Hex(DataArray(i + 3) * &H1000000L + DataArray(i + 2) * &H10000 + DataArray(i + 1) * &H100 + DataArray(i)))
                            VerifyAbort = False

                        End If
                        i = i + 4

                    Else
                        If (DataArray(i) <> outArray(i)) Or _
                        (DataArray(i + 1) <> outArray(i + 1)) Then
                            VerifyWriteWriter.WriteLine("Verify Error at 0x" & Hex(PicAddr) & " should be: 0x" & _
                            Hex(outArray(i + 1) * &H100 + outArray(i)) & _
                            " but read: 0x" & _
                            Hex(DataArray(i + 1) * &H100 + DataArray(i)))
                            VerifyAbort = False

                        End If
                        i = i + 2

                    End If
                Else
                    ' Any other command compares nothing and only steps through the data.
                    i = i + 1

                End If

                ' The address moves by 2 per step whatever the number of bytes compared.
                PicAddr = PicAddr + 2

            End While

        End If

        VerifyWriteWriter.Close()

        ' A logged mismatch overrides the read result.
        If VerifyAbort = False Then
            Return -12
        Else

            Return result
        End If

    End Function

    ''' <summary>
    ''' Sorts HEXDATA records by address between inLow and inHi inclusive. The array is a reference,
    ''' so the caller's array is sorted in place.
    ''' </summary>
    Public Sub QuickSortHex(ByVal hexArray As HEXDATA(), ByVal inLow As Long, ByVal inHi As Long)
        'sort from lowest address to highest address:
        Dim tmp As HEXDATA
        Dim pivot As String
        Dim i, j As Integer

        i = inLow
        j = inHi

        ' pivot is a String, and each comparison with an Integer address turns it back into a
        ' number, so the order is numeric.
        pivot = hexArray((inLow + inHi) \ 2).address

        While i <= j

            ' The scans stop at the range bounds, and i and j cross after the last swap, which
            ' splits the range for the two recursive calls.
            While (hexArray(i).address < pivot) And (i < inHi)
                i = i + 1
            End While

            While (pivot < hexArray(j).address) And (j > inLow)
                j = j - 1
            End While

            If i <= j Then
                tmp = hexArray(i)
                hexArray(i) = hexArray(j)
                hexArray(j) = tmp

                i = i + 1
                j = j - 1
            End If

        End While

        ' Records with equal addresses can end up in any order.
        If inLow < j Then QuickSortHex(hexArray, inLow, j)
        If i < inHi Then QuickSortHex(hexArray, i, inHi)

    End Sub

    ''' <summary>
    ''' Starts each showing of the form with an empty log.
    ''' </summary>
    Private Sub Firmware_Update_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        RichTextBox1.Clear()
    End Sub

    ''' <summary>
    ''' Runs the whole update: it checks and unzips the chosen package, sends the display-code files
    ''' over a first serial session, then asks for the trigger, opens a second session and hands the
    ''' .bin to the external flashing tool. An exception in either stage shows the message, closes
    ''' the port and leaves the handler.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim portnum_str As String
        Dim UserResp As DialogResult
        Dim str As String
        Dim FileName As String


        Try

            ' Opens the latency instructions; a failure only shows the message and the update
            ' continues.
            Process.Start("bin\Latency Instructions.pdf")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' Cancel stops the update before any file or port is touched.
        UserResp = MsgBox("Make sure the com port latency is set to 2ms! If it isn't, press cancel.", MsgBoxStyle.OkCancel)
        If UserResp = DialogResult.Cancel Then
            Exit Sub
        End If



        FileName = OpenFileDialog2_Firmware.FileName

        ' The check is case-sensitive, so a name ending in ".ZIP" is rejected.
        If Not FileName.EndsWith(".zip") Then
            MsgBox("Invalid File Name")
            Exit Sub
        End If

        Dim sl As Integer
        sl = FileName.Length - 1
        ' Finds the last path separator: "C:\fw\pack.zip" stops at index 5, giving folder "C:\fw"
        ' and name "pack.zip".
        While (sl >= 1)
            If FileName(sl) = IO.Path.DirectorySeparatorChar Then Exit While
            sl = sl - 1

        End While

        firmware_files_location = FileName.Substring(0, sl)
        zip_filename = FileName.Substring(sl + 1, FileName.Length - sl - 1)


        ' The package must contain files named like the zip: "pack.zip" gives "pack.pdb" and
        ' "pack.bin".
        pdb_filename = Replace(zip_filename, ".zip", ".pdb")
        bin_filename = Replace(zip_filename, ".zip", ".bin")

        If My.Computer.FileSystem.DirectoryExists(app_data_files_location) = False Then
            My.Computer.FileSystem.CreateDirectory(app_data_files_location)
        End If

        ' Saved so Button3 opens its dialog in the same folder next time.
        My.Computer.FileSystem.WriteAllText(app_data_files_location & "\firmware_files_location.txt", firmware_files_location, False)

        ' Extracts with overwrite (-o) into app_data_files_location, where the .pdb and .bin are
        ' read from.
        Shell("bin\unzip.exe -o " & Chr(34) & OpenFileDialog2_Firmware.FileName & Chr(34) & " -d " & Chr(34) & app_data_files_location & Chr(34))
        ' The flashing tool takes only the port number: "COM3" gives "3".
        portnum_str = Replace(port2use, "COM", "")


        ' 115200 baud, 8 data bits, no parity, one stop bit and no handshake; NewLine set to LF is
        ' what WriteLine adds and ReadLine waits for.
        _serialPort = New SerialPort

        _serialPort.Encoding = System.Text.Encoding.Default
        _serialPort.PortName = port2use
        _serialPort.BaudRate = 115200
        _serialPort.Parity = Parity.None
        _serialPort.DataBits = 8
        _serialPort.StopBits = StopBits.One
        _serialPort.Handshake = Handshake.None
        _serialPort.WriteTimeout = 500
        _serialPort.ReadTimeout = 1000
        _serialPort.NewLine = vbLf


        Try
            _serialPort.Open()
            ' The first line read after SHOW VER is logged as the current firmware.
            _serialPort.WriteLine("SHOW VER")
            Thread.Sleep(200)
            str = _serialPort.ReadLine()

            RichTextBox1.Text += "Old Firmware=" & str & vbLf


            ' After DISPLAY-CODE the device output is collected by fixed waits rather than by
            ' reading lines.
            _serialPort.WriteLine("DISPLAY-CODE")
            Thread.Sleep(5000)
            str = _serialPort.ReadExisting()
            RichTextBox1.Text += str
            RichTextBox1.Update()


            Thread.Sleep(1000)
            str = _serialPort.ReadExisting()
            RichTextBox1.Text += str
            RichTextBox1.Update()

            RichTextBox1.Text += ("" & vbLf & vbLf & "Uploading New Display-Code" & vbLf & vbLf)
            RichTextBox1.Update()
            Thread.Sleep(1000)


            Dim pdb_bytes() As Byte = My.Computer.FileSystem.ReadAllBytes(app_data_files_location & "\" & pdb_filename)

            ' Bytes 76 and 77 hold the file count, so anything shorter than 78 bytes is rejected.
            If pdb_bytes.Length < 78 Then
                Throw New InvalidDataException("Invalid display file: " & pdb_filename)
            End If

            ' The count is big-endian: bytes 0x00, 0x03 give 3 files, whose table then needs 78 +
            ' 3*8 = 102 bytes.
            Dim No_of_files As Integer = pdb_bytes(77) + 256 * pdb_bytes(76)

            ' Zero files or a table running past the end of the data is rejected before any packet
            ' is sent.
            If No_of_files < 1 OrElse 78 + (No_of_files * 8) > pdb_bytes.Length Then
                Throw New InvalidDataException("Invalid display file: " & pdb_filename)
            End If

            RichTextBox1.Text = RichTextBox1.Text & "Updating " & No_of_files.ToString & " Files, " & pdb_bytes.Length.ToString & " bytes" & vbLf
            RichTextBox1.Update()


            ' Arrays are declared by upper bound, so each has one spare entry.
            Dim file_data_start(No_of_files) As Integer
            Dim file_lengths(No_of_files) As Integer

            For i = 0 To No_of_files - 1

                ' The first 4 bytes of each 8-byte table entry are the file's start offset in the
                ' .pdb, big-endian.
                file_data_start(i) = &H1000000 * pdb_bytes(78 + (i * 8)) + &H10000 * pdb_bytes(79 + (i * 8)) + &H100 * pdb_bytes(80 + (i * 8)) + pdb_bytes(81 + (i * 8))

                ' Start offsets may not decrease or pass the end of the data, so every computed
                ' length is zero or more.
                If file_data_start(i) < 0 OrElse file_data_start(i) > pdb_bytes.Length OrElse (i > 0 AndAlso file_data_start(i) < file_data_start(i - 1)) Then
                    Throw New InvalidDataException("Invalid display file: " & pdb_filename)
                End If

                If i > 0 Then
                    ' Each length is the gap to the next start: starts 0x100 and 0x180 give 0x80
                    ' for the first file.
                    file_lengths(i - 1) = file_data_start(i) - file_data_start(i - 1)
                End If

            Next

            ' The last file runs to the end of the data: with 0x200 bytes in all and start 0x180,
            ' its length is 0x80.
            file_lengths(No_of_files - 1) = (pdb_bytes.Length) - file_data_start(No_of_files - 1)


            Dim sendArray(128) As Byte
            ' Packet layout: byte 0 is 1, bytes 1 and 2 are the block number and 255 minus it,
            ' bytes 3 to 130 are data, and 131 and 132 are the CRC high and low bytes.
            Dim packet(133) As Byte
            packet(0) = 1
            Dim Confirm_counter As Integer = 0


            ' Stale input is discarded so the wait below sees only new bytes.
            _serialPort.ReadExisting()

            ' Waits for a byte of 102 for up to 10 bytes and then goes on either way. A read that
            ' passes the 1000 ms timeout throws, which ends the update in the catch block.
            For i = 1 To 10
                Dim byte_received As Byte = _serialPort.ReadByte

                If byte_received = 102 Then
                    Exit For
                End If

            Next


            For k = 0 To No_of_files - 1

                RichTextBox1.Text = RichTextBox1.Text & "Sending File " & k & " - " & file_lengths(k) & " bytes "
                RichTextBox1.SelectionStart = RichTextBox1.Text.Length
                RichTextBox1.ScrollToCaret()
                RichTextBox1.Update()

                ' 128-byte packets rounded up: a 300-byte file takes 3 packets.
                Dim packets_in_file As Integer = Math.Ceiling(file_lengths(k) / 128)

                Confirm_counter = 0

                For j = 0 To packets_in_file - 1

                    ' Block numbers start at 1 for each file and keep only the low byte, so block
                    ' 256 is sent as 0.
                    Dim b As Byte() = BitConverter.GetBytes(j + 1)

                    packet(1) = b(0)

                    packet(2) = 255 - packet(1)

                    For i = 0 To 127

                        ' Past the end of the file the packet is padded with 0xFF: in the 300-byte
                        ' example the third packet holds 44 data bytes and 84 padding bytes.
                        If ((j * 128) + i) >= file_lengths(k) Then 'This stops us from doin array out of bounds stuff                    
                            sendArray(i) = 255
                        Else

                            sendArray(i) = pdb_bytes(file_data_start(k) + (j * 128) + i)
                        End If

                        packet(i + 3) = sendArray(i)
                    Next

                    ' The CRC covers only the 128 data bytes, padding included.
                    Dim crc_b As Byte() = BitConverter.GetBytes(calcrc(sendArray, 128))

                    ' BitConverter gives the low byte first on Windows, so a CRC of 0x1021 is sent
                    ' as 0x10 then 0x21.
                    packet(131) = crc_b(1)
                    packet(132) = crc_b(0)

                    _serialPort.Write(packet, 0, 133)


                    RichTextBox1.Text &= "." 'Shows writing progress
                    RichTextBox1.Update()

                    ' One reply byte per packet; any value other than 21 moves on to the next
                    ' packet.
                    Dim confirmation As Byte = _serialPort.ReadByte

                    ' A reply of 21 resends the same packet by stepping j back before Next, and
                    ' one further byte is read and dropped. Confirm_counter counts the replies of
                    ' 21 to one packet, so ten in a row end the packet loop for that file.
                    If confirmation = 21 Then
                        _serialPort.ReadByte()
                        Confirm_counter += 1

                        If Confirm_counter = 10 Then
                            Exit For
                        Else
                            j -= 1
                        End If
                    Else
                        ' Any other reply clears the count, so the limit of ten applies to one
                        ' packet at a time.
                        Confirm_counter = 0
                    End If

                Next

                ' Byte 22 is sent after each file's packets; a reply of 21 steps k back, so every
                ' packet of that file is sent again.
                Dim txedata(1) As Byte
                txedata(0) = 22
                _serialPort.Write(txedata, 0, 1)
                Dim Receive As Byte = _serialPort.ReadByte
                If (Receive = 21) Then
                    k -= 1 'Keeps trying if null data rx'd
                End If

                ' One more reply byte follows and is dropped.
                _serialPort.ReadByte()

                RichTextBox1.Text &= vbLf

            Next

            ' Byte 23 is sent once after all files, followed by a 2-second wait.
            Dim txdata(1) As Byte
            txdata(0) = 23
            _serialPort.Write(txdata, 0, 1)
            Thread.Sleep(2000)

            RichTextBox1.Text &= vbLf
            RichTextBox1.Text &= "Finished Updating Display Code" & vbLf & vbLf

            RichTextBox1.SelectionStart = RichTextBox1.Text.Length
            RichTextBox1.ScrollToCaret()
            RichTextBox1.Update()


        Catch ex As Exception
            MsgBox(ex.Message)
            If _serialPort.IsOpen Then
                _serialPort.Close()
            End If
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try
        ' The display-code session must close before the second session opens the same port.
        If _serialPort.IsOpen Then

            _serialPort.Close()
            Thread.Sleep(2000)

        End If

        Thread.Sleep(2000)

        ' The firmware stage begins only after the user confirms the device state shown in this
        ' prompt.
        MsgBox("Please Pull the Trigger Button.  LED's should stop blinking.  Then click OK")

        RichTextBox1.Text &= "Now Updating CPU Firmware"
        RichTextBox1.SelectionStart = RichTextBox1.Text.Length
        RichTextBox1.ScrollToCaret()
        RichTextBox1.Update()

        Try
            ' A new port object with the same line settings but a 500 ms read timeout, so an
            ' unanswered command throws sooner.
            _serialPort = New SerialPort

            _serialPort.Encoding = System.Text.Encoding.Default
            _serialPort.PortName = port2use
            _serialPort.BaudRate = 115200
            _serialPort.Parity = Parity.None
            _serialPort.DataBits = 8
            _serialPort.StopBits = StopBits.One
            _serialPort.Handshake = Handshake.None
            _serialPort.WriteTimeout = 500
            _serialPort.ReadTimeout = 500
            _serialPort.NewLine = vbLf
            Me.Cursor = Cursors.WaitCursor

            _serialPort.Open()
            ' Each command here reads one reply line before the next is sent, and a missing reply
            ' throws into the catch.
            _serialPort.WriteLine("SHOW VER")
            Thread.Sleep(200)

            str = _serialPort.ReadLine()
            RichTextBox1.Text += "Upgrading From " & str & vbLf
            RichTextBox1.Update()


            Thread.Sleep(1000)
            _serialPort.WriteLine("BEEP")
            Thread.Sleep(500)

            str = _serialPort.ReadLine()
            RichTextBox1.Text += str

            _serialPort.WriteLine("BEEP")
            Thread.Sleep(500)
            str = _serialPort.ReadLine()
            RichTextBox1.Text += str

            ' After FIRMWARE and its reply line, the port is closed so the external tool can open
            ' it; Windows lets only one process hold a COM port.
            _serialPort.WriteLine("FIRMWARE")
            str = _serialPort.ReadLine()
            RichTextBox1.Text += str
            RichTextBox1.Update()

            Thread.Sleep(1000)

            RichTextBox1.Text += ("Uploading New Firmware" & vbLf)
            RichTextBox1.SelectionStart = RichTextBox1.Text.Length
            RichTextBox1.ScrollToCaret()
            RichTextBox1.Update()

            Thread.Sleep(1000)

            _serialPort.Close()

            ' Shell waits until the command window closes, and "& pause" keeps it open until a key
            ' is pressed, so the form stays blocked until then.
            Shell("CMD.EXE /C BIN\CLRFU.EXE " & Chr(34) & app_data_files_location & "\" & bin_filename & Chr(34) & " -v -s " & portnum_str & ":115200 -cl BIN\COLDLOAD.BIN -pb BIN\pilot.bin -fi BIN\flash.ini -vp+ -usb+ & pause", AppWinStyle.NormalFocus, True)


            RichTextBox1.Text += vbLf & "Finished."
            RichTextBox1.SelectionStart = RichTextBox1.Text.Length
            RichTextBox1.ScrollToCaret()
            RichTextBox1.Update()

            MsgBox("Firmware update complete.  Power off the 932, wait 5 seconds, and power back on.")


        Catch ex As Exception
            MsgBox(ex.Message)
            If _serialPort.IsOpen Then
                _serialPort.Close()
            End If
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try
        ' Restored here on success; both catch blocks restore it before leaving.
        Me.Cursor = Cursors.Default



    End Sub

    ''' <summary>
    ''' Lets the user pick the update zip; Button2 is enabled only when a file is chosen, so a
    ''' cancelled dialog also disables a previous choice.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Dim UserResp As DialogResult


        ' Starts in the folder saved by the last update, or at the C: root if none was saved.
        If My.Computer.FileSystem.FileExists(app_data_files_location & "\firmware_files_location.txt") = True Then
            OpenFileDialog2_Firmware.InitialDirectory = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\firmware_files_location.txt")
        Else
            OpenFileDialog2_Firmware.InitialDirectory = "c:\"
        End If


        OpenFileDialog2_Firmware.Filter = "Zip Files (*.zip)|*.zip"
        OpenFileDialog2_Firmware.FileName = ""

        UserResp = OpenFileDialog2_Firmware.ShowDialog()
        If UserResp = DialogResult.OK Then
            RichTextBox1.Text += OpenFileDialog2_Firmware.FileName & vbCr

            ' Button2 later reads OpenFileDialog2_Firmware.FileName directly, so the choice made
            ' here is the package it installs.
            Button2.Enabled = True
        Else

            Button2.Enabled = False
        End If

    End Sub
End Class
