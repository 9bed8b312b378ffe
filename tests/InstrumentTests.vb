''' <summary>
''' Download Data and Clear Memory against the instrument stand-in that run.sh starts at the far
''' end of /dev/ttyUSB0, loaded with stubs/Instrument/sample_records.csv.
''' </summary>
<TestCaseOrderer("Lordavio.Tests.WrittenOrder", "Lordavio.Tests")>
Public Class InstrumentTests
    Inherits ProgramTest

    Private Function Sent() As String()
        Return File.ReadAllLines(Path.Combine(Work, "instrument.log")).Where(Function(l) l.StartsWith("command ")).ToArray
    End Function

    Private Function Downloaded() As DataGridView
        Forms.Form1.Download_Data_Button.PerformClick()
        Assert.Equal("Downloaded Data File", Forms.Form1.TabControl1.SelectedTab.Text)
        Return Forms.Form1.TabControl1.SelectedTab.Controls("MainDataGrid")
    End Function

    <Fact>
    Public Sub Download_Data_Opens_The_Records_Numbered_From_One()
        port2use = "/dev/ttyUSB0"
        Run(Sub()
                Dim grid = Downloaded()
                Assert.Equal({1, 2, 3}, grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value).ToArray)
                Assert.Equal(3.1, grid.Rows(0).Cells(1).Value)
                Assert.Equal("Sign C", grid.Rows(2).Cells(7).Value)
                Assert.Equal("122 39' 15.5W", grid.Rows(2).Cells(11).Value)
                Assert.Null(grid.Rows(2).Cells(9).Value)
                Assert.Contains("Downloaded Data File Record 3,Humidity", log_info_string)
            End Sub)
        Assert.Equal("command TRANSFER ALL", Sent.Last)
    End Sub

    <Fact>
    Public Sub Clear_Memory_Refused_Sends_Nothing()
        Dim before = Sent.Length
        port2use = "/dev/ttyUSB0"
        Answer(Sub(f) Click(Forms.Clear_Memory_Dialog.Cancel_Button))
        Run(Sub() Forms.Form1.Clear_File_Memory_Button.PerformClick())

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
                Assert.Equal("Memory Size: 0 Records", Forms.Form1.StatusLabel.Text)
                Assert.Equal(0, Downloaded.Rows.Count)
            End Sub)
        Assert.Equal({"command Clear Memory", "command TRANSFER ALL"}, Sent.Skip(Sent.Length - 2))
    End Sub
End Class
