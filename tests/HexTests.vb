''' <summary>The Intel HEX checks and split that Firmware_Update offers as public calls.</summary>
Public Class HexTests
    Inherits ProgramTest

    ' Two program-memory records, one EEPROM record at 0xFE0000, one configuration record at
    ' 0x1F00000 and the end record.
    Private ReadOnly hex() As String = {":020000040000FA", ":10000000000102030405060708090A0B0C0D0E0F78", ":10001000101112131415161718191A1B1C1D1E1F68",
        ":0200000400FEFC", ":040000001122334452", ":0200000401F009", ":02000000AABB99", ":00000001FF"}

    Private Function Hex_File(ByVal name As String, ByVal lines As IEnumerable(Of String)) As String
        Dim file = Path.Combine(Work, name)
        ' The lines are joined with CRLF and end with a CRLF, so the last record is a complete
        ' line too.
        IO.File.WriteAllText(file, String.Join(vbCrLf, lines) & vbCrLf)
        Return file
    End Function

    <Fact>
    Public Sub Validate_Hex_File_Tells_What_Is_Wrong()
        Dim checks = {Hex_File("good.hex", hex),
                      Hex_File("checksum.hex", hex.Select(Function(l) l.Replace(":040000001122334452", ":040000001122334453"))),
                      Hex_File("garbage.hex", hex.Take(3).Concat({"garbage"}).Concat(hex.Skip(3))),
                      Hex_File("no-end.hex", hex.Take(7))}
        ' Expected codes: 1 for the good file, -3 for a checksum changed from 52 to 53, -4 for a
        ' line that isn't a record, and -5 when the end record is missing.
        Assert.Equal({1, -3, -4, -5}, Run(Function() checks.Select(Function(f) Forms.Firmware_Update.ValidateHEXFile(f)).ToArray))
    End Sub

    <Fact>
    Public Sub Import_Splits_Program_Memory_Eeprom_And_Configuration()
        Dim file = Hex_File("firmware.hex", hex)
        Run(Sub()
                With Forms.Firmware_Update
                    ' The output names are set before importing. The three files are then written
                    ' under app_data_files_location.
                    .PicBootS.ProgMemFile = "pm.txt"
                    .PicBootS.EEDataFile = "ee.txt"
                    .PicBootS.ConfigFile = "cfg.txt"
                    Assert.Equal(1, .ImportP24HEXFile(file))
                End With
            End Sub)
        Dim rows = IO.File.ReadAllLines(app_data_files_location & "\pm.txt")
        ' Program memory is written as 16 rows of 16 bytes. The two data records fill rows 0 and
        ' 1, and the other rows hold the repeated FF FF FF 00 fill.
        Assert.Equal(16, rows.Length)
        Assert.Equal("000000 00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F ", rows(0))
        Assert.Equal("000010 10 11 12 13 14 15 16 17 18 19 1A 1B 1C 1D 1E 1F ", rows(1))
        Assert.Equal("0000F0 " & String.Concat(Enumerable.Repeat("FF FF FF 00 ", 4)), rows(15))
        ' The extended address 00FE moves the next record to 0x00FE0000, so its four bytes land at
        ' FE0000.
        Assert.Equal({"FE0000 11 22 33 44 "}, IO.File.ReadAllLines(app_data_files_location & "\ee.txt"))
        ' The extended address 01F0 gives 0x01F00000, written here as 1F00000.
        Assert.Equal({"1F00000 AA BB "}, IO.File.ReadAllLines(app_data_files_location & "\cfg.txt"))
    End Sub
End Class
