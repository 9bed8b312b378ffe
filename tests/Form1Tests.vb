''' <summary>
''' Checks Form1's start screen and how opened or dropped CSV files become tabs holding a typed
''' grid. Files are written with DataFile and arrive through queued Open File answers or a simulated
''' drag-drop. Each file tab holds a MainDataGrid and a Close-da-tab button, and a placeholder tab
''' shows while no file is open. A cell that doesn't convert to its column's type is left empty and
''' logged in log_info_string.
''' </summary>
Public Class Form1Tests
    Inherits ProgramTest

    Private Const Records As String = "1,3.1,88.76,0.2,0.3101,0.3162,2026-05-04 10:15:00,Sign A,21,40,45.1234N,122.6543W,5"

    <Fact>
    Public Sub Start_Shows_The_Empty_Tab_And_Ten_Buttons()
        Run(Sub()
                With Forms.Form1
                    Assert.Equal("Empty", .TabControl1.SelectedTab.Text)
                    Assert.Equal("Drag Data Files Here", .TabControl1.SelectedTab.Controls("dragfile").Text)
                    Assert.Equal({"Download Data", "Com Port", "Open File", "Save File", "KML Options", "CSV Options", "Clear Memory", "Log Info", "Firmware Update", "About"},
                                 .TableLayoutPanel1.Controls.Cast(Of Control).Where(Function(c) c.Visible).Select(Function(c) c.Text).ToArray)
                End With
            End Sub)
    End Sub

    <Fact>
    Public Sub Open_File_Gives_A_Tab_Of_Typed_Cells_And_Logs_What_Does_Not_Convert()
        ' Record 2's humidity field holds "humid". It can't become a number, so that cell stays
        ' empty and the log names the file, the record and the column.
        Dim file = DataFile("survey.csv", Records, "2,2.4,88.76,0.2,0.312,0.318,2026-05-04 10:20:00,Sign B,22,humid,45.2N,122.7W,8")
        Answer(Choose(file))
        Run(Sub() Forms.Form1.Button4.PerformClick())
        Run(Sub()
                Dim grid = Me.Grid
                Assert.Equal("survey.csv", Forms.Form1.TabControl1.SelectedTab.Text)
                Assert.Equal(2, grid.Rows.Count)
                Assert.Equal(3.1, grid.Rows(0).Cells(1).Value)
                ' The timestamp text is converted, so the cell holds a DateTime rather than a
                ' string.
                Assert.Equal(New DateTime(2026, 5, 4, 10, 15, 0), grid.Rows(0).Cells(6).Value)
                Assert.Equal(40, grid.Rows(0).Cells(9).Value)
                Assert.Null(grid.Rows(1).Cells(9).Value)
                Assert.Contains("survey.csv Record 2,Humidity", log_info_string)
            End Sub)
    End Sub

    <Fact>
    Public Sub Dropping_Two_Files_On_The_Tabs_Opens_One_Tab_Each()
        Dim files = {DataFile("a.csv", Records), DataFile("b.csv", Records, Records)}
        Run(Sub()
                Dim drop As New DragEventArgs(New DataObject(DataFormats.FileDrop, files), 0, 0, 0, DragDropEffects.All, DragDropEffects.All)
                ' OnDragDrop is protected, so reflection raises it on the tab control with both
                ' paths as a FileDrop, the way a real drop would arrive.
                GetType(Control).GetMethod("OnDragDrop", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Forms.Form1.TabControl1, {drop})
                Dim tabs = Forms.Form1.TabControl1.TabPages.Cast(Of TabPage)
                Assert.Equal({"a.csv", "b.csv"}, tabs.Select(Function(t) t.Text).ToArray)
                ' One row per record line: one in a.csv and two in b.csv.
                Assert.Equal({1, 2}, tabs.Select(Function(t) CType(t.Controls("MainDataGrid"), DataGridView).Rows.Count).ToArray)
            End Sub)
    End Sub

    <Fact>
    Public Sub Closing_The_Last_Tab_Brings_The_Placeholder_Back()
        Dim file = DataFile("one.csv", Records)
        ' Each Open File click takes one queued answer, so opening the same file twice gives two
        ' tabs.
        Answer(Choose(file), Choose(file))
        Run(Sub()
                Forms.Form1.Button4.PerformClick()
                Forms.Form1.Button4.PerformClick()
                With Forms.Form1.TabControl1
                    Assert.Equal(2, .TabCount)
                    ' The close button acts on the selected tab. The first press leaves one file
                    ' tab, and the second brings the placeholder back as the only tab.
                    CType(.SelectedTab.Controls("Close-da-tab"), Button).PerformClick()
                    Assert.Equal({"one.csv"}, .TabPages.Cast(Of TabPage).Select(Function(t) t.Text).ToArray)
                    CType(.SelectedTab.Controls("Close-da-tab"), Button).PerformClick()
                    Assert.Equal("Empty", .SelectedTab.Text)
                    Assert.Equal(1, .TabCount)
                End With
            End Sub)
    End Sub

    <Fact>
    Public Sub Under_A_Spanish_Culture_The_Placeholder_Goes_When_A_File_Opens()
        ' Semicolons match the Spanish list separator, which the default delimiter follows when no
        ' CSV option is saved.
        Dim file = DataFile("uno.csv", Records.Replace(",", ";"))
        Answer(Choose(file))
        Run(Sub()
                Dim culture = Threading.Thread.CurrentThread.CurrentCulture
                Try
                    Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("es-ES")
                    ' The culture is set before Form1 is recreated, so its Load builds the
                    ' placeholder under Spanish settings.
                    Forms.Form1 = Nothing
                    Forms.Form1.Show()
                    Assert.Equal("vacio", Forms.Form1.TabControl1.SelectedTab.Text)
                    Forms.Form1.Button4.PerformClick()
                    Assert.Equal({"uno.csv"}, Forms.Form1.TabControl1.TabPages.Cast(Of TabPage).Select(Function(t) t.Text).ToArray)
                Finally
                    ' Restoring the culture in Finally keeps later tests on their own culture even
                    ' if an assertion fails.
                    Threading.Thread.CurrentThread.CurrentCulture = culture
                End Try
            End Sub)
    End Sub
End Class
