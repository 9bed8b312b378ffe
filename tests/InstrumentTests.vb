''' <summary>
''' Download Data and Clear Memory against the instrument stand-in that run.sh starts at the far
''' end of /dev/ttyUSB0, loaded with stubs/Instrument/sample_records.csv.
''' </summary>
<TestCaseOrderer("Lordavio.Tests.WrittenOrder", "Lordavio.Tests")>
Public Class InstrumentTests
    Inherits ProgramTest

    ''' <summary>What the instrument stand-in has logged: the commands it was sent and the files it received.</summary>
    Private Function Instrument_Log() As String()
        ' The log is read again on every call, so a count taken before an action shows what that
        ' action added.
        Return File.ReadAllLines(Path.Combine(Work, "instrument.log"))
    End Function

    Private Function Sent() As String()
        ' Only lines starting "command " are commands; file and session lines are left out.
        Return Instrument_Log.Where(Function(l) l.StartsWith("command ")).ToArray
    End Function

    Private Function Downloaded() As DataGridView
        ' Download Data opens a tab titled "Downloaded Data File", and the grid returned is the
        ' one on that tab.
        Forms.Form1.Download_Data_Button.PerformClick()
        Assert.Equal("Downloaded Data File", Forms.Form1.TabControl1.SelectedTab.Text)
        Return Grid()
    End Function

    <Fact>
    Public Sub Download_Data_Opens_The_Records_Numbered_From_One()
        ' The port is set directly rather than through the Com Port dialog.
        port2use = "/dev/ttyUSB0"
        Run(Sub()
                Dim grid = Downloaded()
                ' The instrument sends the fields without a record number, so the numbers 1 to 3
                ' are added on download.
                Assert.Equal({1, 2, 3}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value).ToArray)
                Assert.Equal(3.1, grid.Rows(0).Cells(1).Value)
                Assert.Equal("Sign C", grid.Rows(2).Cells(7).Value)
                Assert.Equal("122 39' 15.5W", grid.Rows(2).Cells(11).Value)
                Assert.Null(grid.Rows(2).Cells(9).Value)
                Assert.Contains("Downloaded Data File Record 3,Humidity", log_info_string)
            End Sub)
        ' TRANSFER ALL makes the instrument send every stored record, one CRLF-ended line each.
        Assert.Equal("command TRANSFER ALL", Sent.Last)
    End Sub

    <Fact>
    Public Sub Clear_Memory_Refused_Sends_Nothing()
        ' Taken before either attempt, so the final comparison covers both the refused dialog and
        ' the missing port.
        Dim before = Sent.Length
        port2use = "/dev/ttyUSB0"
        Answer(Sub(f) Click(Forms.Clear_Memory_Dialog.Cancel_Button))
        Run(Sub() Forms.Form1.Clear_File_Memory_Button.PerformClick())

        ' With a port that doesn't exist, a confirmed clear must show only "Serial Port Not
        ' Available" and send nothing.
        port2use = "/dev/ttyNONE"
        Answer(Sub(f) Click(Forms.Clear_Memory_Dialog.OK_Button))
        Run(Sub() Forms.Form1.Clear_File_Memory_Button.PerformClick())
        Assert.Equal({"Serial Port Not Available"}, Messages)
        Assert.Equal(before, Sent.Length)
    End Sub

    <Fact>
    Public Sub Clear_Memory_Confirmed_Empties_The_Instrument()
        port2use = "/dev/ttyUSB0"
        Answer(Sub(f) Click(Forms.Clear_Memory_Dialog.OK_Button))
        Run(Sub()
                Forms.Form1.Clear_File_Memory_Button.PerformClick()
                ' After clearing, the instrument replies with a record count of zero, and the
                ' status label shows that reply.
                Assert.Equal("Memory Size: 0 Records", Forms.Form1.StatusLabel.Text)
                Assert.Equal(0, Downloaded.Rows.Count)
            End Sub)
        ' The last two commands must be the clear followed by the download that checked the
        ' instrument was empty.
        Assert.Equal({"command Clear Memory", "command TRANSFER ALL"}, Sent.Skip(Sent.Length - 2))
    End Sub

    ''' <summary>Starts the Firmware Update dialog from Form1, selects the zip and presses Update.</summary>
    Private Function Update_Firmware(ByVal zip As String) As String
        port2use = "/dev/ttyUSB0"
        ' The empty handler answers the first dialog without acting on it; Choose(zip) then
        ' answers the file choice.
        Answer(Sub(f)
               End Sub, Choose(zip))
        ' Begin starts the click without waiting for it to finish. Wait(shown) at the end waits
        ' for it once Button1 has been pressed.
        Dim shown = Begin(Sub() Forms.Form1.Button3.PerformClick())
        Run(Sub() Forms.Firmware_Update.Button3.PerformClick())
        Run(Sub() Forms.Firmware_Update.Button2.PerformClick(), 120)
        ' The progress text is read before Button1 is pressed.
        Dim text As String = Run(Function() Forms.Firmware_Update.RichTextBox1.Text)
        Run(Sub() Forms.Firmware_Update.Button1.PerformClick())
        Wait(shown)
        Return text
    End Function

    <Fact>
    Public Sub Firmware_Update_Sends_Each_Display_File_And_Runs_The_Loader()
        Dim zip = Path.Combine(Top, "stubs/Instrument/sample_firmware.zip")
        Dim before = Instrument_Log.Length
        Dim text = Update_Firmware(zip)

        Assert.Contains("Old Firmware=Instrument stand-in v1.0", text)
        Assert.Matches("Updating 2 Files, 494 bytes\nSending File 0 - 300 bytes \.\.\.\nSending File 1 - 100 bytes \.\n\nFinished Updating Display Code", text)
        Assert.Contains("Upgrading From Instrument stand-in v1.0", text)
        Assert.EndsWith("Finished.", text)
        Assert.StartsWith("Firmware update complete.", Messages.Last)

        Dim pdb() As Byte
        Using archive = IO.Compression.ZipFile.OpenRead(zip), stream As New MemoryStream
            archive.GetEntry("sample_firmware.pdb").Open().CopyTo(stream)
            pdb = stream.ToArray
        End Using
        ' The expected files are the 300 bytes from offset 94 and every byte from 394 on, the two
        ' sizes the progress text reports.
        Dim pieces = {pdb.Skip(94).Take(300).ToArray, pdb.Skip(394).ToArray}
        ' The program's own calcrc has to agree with the CRC the instrument reports for what it
        ' received, which shows each file arrived intact.
        Dim expected = pieces.Select(Function(p, i) String.Format("file {0}: {1} bytes, CRC {2:X4}", i, p.Length, Run(Function() Forms.Firmware_Update.calcrc(p, p.Length)))).ToList
        expected.Add("display code received: 2 files")
        ' Any "bad packet" line would also pass this filter and break the equality, so a clean
        ' line must need no retries.
        Dim received = Instrument_Log.Skip(before).Where(Function(l) Not l.StartsWith("command ")).ToArray
        Assert.Equal(expected, received)
    End Sub

    ''' <summary>Writes name.zip in the working folder, holding the display file name.pdb.</summary>
    Private Function Firmware_Zip(ByVal name As String, ByVal pdb() As Byte) As String
        Dim zip = Path.Combine(Work, name & ".zip")
        File.Delete(zip)
        ' Both Usings are disposed before returning, which finishes the archive before the update
        ' reads it.
        Using archive = IO.Compression.ZipFile.Open(zip, IO.Compression.ZipArchiveMode.Create), entry = archive.CreateEntry(name & ".pdb").Open()
            entry.Write(pdb, 0, pdb.Length)
        End Using
        Return zip
    End Function

    <Fact>
    Public Sub Firmware_Update_Sends_Again_Each_Packet_That_A_Noisy_Line_Damaged()
        ' One display file of 1300 bytes, eleven packets, starting after its one table entry.
        Dim pdb(78 + 8 + 1300 - 1) As Byte
        pdb(77) = 1
        pdb(81) = 86
        For i = 86 To pdb.Length - 1
            ' Mod 251 keeps every byte below 255, so the instrument's trimming of 255 padding
            ' after the last packet can't remove real data.
            pdb(i) = i Mod 251
        Next
        Dim noise = Path.Combine(Work, "instrument-noise")
        ' With N = 1, block Mod 1 is 0 for every block, so the first try of each of the eleven
        ' packets is damaged and has to be sent again.
        File.WriteAllText(noise, "1")
        Dim before = Instrument_Log.Length
        Try
            Update_Firmware(Firmware_Zip("noisy", pdb))
        Finally
            ' Deleting in Finally stops later tests from running on a noisy line even when the
            ' update fails.
            File.Delete(noise)
        End Try
        Dim data = pdb.Skip(86).ToArray
        ' A single file line with all 1300 bytes and a matching CRC shows that every damaged
        ' packet was sent again and kept only once.
        Assert.Equal({String.Format("file 0: 1300 bytes, CRC {0:X4}", Run(Function() Forms.Firmware_Update.calcrc(data, data.Length)))},
                     Instrument_Log.Skip(before).Where(Function(l) l.StartsWith("file ")))
    End Sub

    <Fact>
    Public Sub Firmware_Update_Refuses_A_Display_File_Shorter_Than_Its_Table()
        Dim pdb(79) As Byte
        pdb(77) = 50
        Update_Firmware(Firmware_Zip("bad", pdb))
        Assert.Contains("Invalid display file: bad.pdb", Messages)
        ' _serialPort is a private static field, so it is read through reflection to check that
        ' the refused file left the port closed.
        Dim port As IO.Ports.SerialPort = GetType(Firmware_Update).GetField("_serialPort", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Assert.False(port.IsOpen)
    End Sub
End Class
