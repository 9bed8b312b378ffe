''' <summary>
''' Drives the Com Port, CSV Options and About dialogs through Form1's buttons and checks what each
''' saves and shows. Each test queues answers with Answer for the dialogs a button will open, then
''' presses that button inside Run. The settings files under app_data_files_location carry a choice
''' from one dialog instance to the next, and the tests also read those files directly.
''' </summary>
Public Class DialogTests
    Inherits ProgramTest

    <Fact>
    Public Sub Com_Port_Saves_The_Checked_Port_And_Reads_It_Back()
        Dim settings = app_data_files_location & "\serial_port.txt"
        Answer(Sub(f)
                   ' OK with no port checked stays open and says why.
                   With Forms.Com_Port_Dialog
                       For i = 0 To .Com_Port_List.Items.Count - 1
                           .Com_Port_List.SetItemChecked(i, False)
                       Next
                       .OK_Button.PerformClick()
                       Assert.Equal("Serial Port Not Available", .Label2.Text)
                       ' A refused OK must write nothing, so a saved port can't be replaced by an
                       ' empty list.
                       Assert.False(File.Exists(settings))
                       ' The refused OK leaves the dialog open, so the next queued answer acts on
                       ' this same dialog.
                       Again(f)
                   End With
               End Sub,
               Sub(f)
                   With Forms.Com_Port_Dialog
                       ' IndexOf finds the port by name, so the test doesn't depend on the order
                       ' the ports are listed in.
                       .Com_Port_List.SetItemChecked(.Com_Port_List.Items.IndexOf("/dev/ttyUSB0"), True)
                       Click(.OK_Button)
                   End With
               End Sub)
        Run(Sub() Forms.Form1.Button7.PerformClick())
        ' OK joins the checked ports with commas, so with one port the file holds only its name.
        Assert.Equal("/dev/ttyUSB0", File.ReadAllText(settings))
        Assert.Equal("/dev/ttyUSB0", port2use)

        Run(Sub()
                ' port2use is set to another value first, so the assertion after the call shows
                ' that Read_Last_Serial_Port set it from the file and that the value isn't left
                ' over from earlier.
                port2use = "COM0"
                Read_Last_Serial_Port()
                Assert.Equal({"/dev/ttyUSB0"}, Forms.Com_Port_Dialog.Com_Port_List.CheckedItems.Cast(Of String).ToArray)
            End Sub)
        Assert.Equal("/dev/ttyUSB0", port2use)
    End Sub

    <Fact>
    Public Sub Csv_Options_Choose_How_A_File_Splits()
        ' One line uses semicolons and the other commas, so whichever delimiter is chosen splits
        ' exactly one of them.
        Dim mixed = DataFile("mixed.csv", "1;2;3", "4,5,6")
        Dim second_cells = Function() Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(1).Value).ToArray
        Answer(Sub(f)
                   Assert.True(Forms.CSV_Options.RadioButton1.Checked)
                   Forms.CSV_Options.RadioButton3.Checked = True
                   Click(Forms.CSV_Options.OK_Button)
               End Sub, Choose(mixed))
        Run(Sub()
                Forms.Form1.Button9.PerformClick()
                Forms.Form1.Button4.PerformClick()
                ' With semicolon, the first line gives 2 in the second column and the comma line
                ' doesn't split, which leaves that line's second cell Nothing.
                Assert.Equal({2.0, Nothing}, second_cells())
                ' Dropping the default instance makes the next access create a new form, so its
                ' Load has to restore the choice from the file and can't reuse radio state left in
                ' memory.
                Forms.CSV_Options = Nothing
            End Sub)
        Assert.Contains("REGIONAL_ENCODING=SEMICOLON", File.ReadAllText(app_data_files_location & "\csv_options.txt"))

        Answer(Sub(f)
                   Assert.True(Forms.CSV_Options.RadioButton3.Checked)
                   Forms.CSV_Options.RadioButton2.Checked = True
                   Click(Forms.CSV_Options.OK_Button)
               End Sub, Choose(mixed))
        Run(Sub()
                Forms.Form1.Button9.PerformClick()
                Forms.Form1.Button4.PerformClick()
                ' With comma the result swaps: the semicolon line stays whole and the comma line
                ' gives 5.
                Assert.Equal({Nothing, 5.0}, second_cells())
            End Sub)
    End Sub

    <Fact>
    Public Sub About_Shows_The_Version()
        Answer(Sub(f)
                   Assert.Equal("Version " & GetType(Form1).Assembly.GetName.Version.ToString, Forms.About_Dialog.Label2.Text)
                   Click(Forms.About_Dialog.OK_Button)
               End Sub)
        Run(Sub() Forms.Form1.Button10.PerformClick())
    End Sub
End Class
