' Main window of a data viewer. It loads delimited records from files on disk or from a device
' over a serial port, shows each load in its own tab as a read-only grid, and exports the shown
' grid as delimited text, KML placemarks, or a point shapefile with its .shx, .dbf and .prj
' companions. Opening a file, dropping files and downloading each call Create_New_Tab first, whose
' layout pass through arrange_windows points the shared datagridobject at the new tab's grid; only
' then is text handed to ParseHeaderandRecords, which fills that grid. Export in Button5_Click
' reads whatever grid datagridobject points at, which is the grid of the tab last laid out. The
' delimiter choice, KML options and last used folder are read from small text files under
' app_data_files_location each time they are needed. The tab strip is kept from staying empty:
' closing the last tab adds a placeholder tab, and the next Create_New_Tab removes it.
Imports System.IO

Public Class Form1

    Public isaltdown As Boolean
    Public secret_command(9) As Integer
    ''' <summary>
    ''' Besides its declaration, this field appears only in the message box shown when a KML export
    ''' fails.
    ''' </summary>
    Public secret_command_index As Integer

    Private Sub QuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QuitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Every resize reruns the layout, so the tab control and the grid in the selected tab
        ' follow the window size.
        arrange_windows()
    End Sub

    ''' <summary>
    ''' Sizes the button panel, the tab control, and the selected tab's grid and close button from
    ''' the current form size. It also has a side effect the rest of the form depends on: it stores
    ''' the selected tab's grid in datagridobject. Any code that fills or exports a grid must
    ''' therefore run after a layout pass on the intended tab.
    ''' </summary>
    Private Sub arrange_windows()
        Dim c As Control
        ' The panel stretches from its left edge to short of the picture box, with a fixed 32
        ' pixel allowance. For example, form width 1000, panel left 10 and picture box width 150
        ' give 1000 - 10 - 150 - 32 = 808.
        TableLayoutPanel1.Width = Me.Width - TableLayoutPanel1.Left - PictureBox1.Width - 32

        ' The tab control lines up with the first button's left margin and reaches the picture
        ' box's right edge. It sits 5 pixels under the panel and ends 10 pixels above the status
        ' label.
        TabControl1.Left = TableLayoutPanel1.Left + Download_Data_Button.Margin.Left
        TabControl1.Width = PictureBox1.Right - TabControl1.Left
        TabControl1.Top = TableLayoutPanel1.Bottom + 5
        TabControl1.Height = StatusLabel.Top - TabControl1.Top - 10

        ' The loop reads SelectedTab, so it is skipped when the tab control has no pages.
        If (TabControl1.TabCount > 0) Then
            For Each c In TabControl1.SelectedTab.Controls
                ' Controls are found by the names given in Create_New_Tab, so renaming them there
                ' breaks both the layout and the datagridobject hand-off. For example, a tab
                ' control 600 pixels high with the grid at top 0 gives a grid 575 pixels high.
                If (c.Name = "MainDataGrid") Then
                    datagridobject = c                       'store global copy so main path can write to it when converting a file
                    c.Height = TabControl1.Height - c.Top - 25
                    c.Width = TabControl1.Width - c.Left - 10
                End If
                ' The close button is pinned to the top of the page, 10 pixels in from the right
                ' edge, each time the layout runs.
                If (c.Name = "Close-da-tab") Then
                    c.Left = TabControl1.Width - c.Width - 10
                    c.Top = 0

                End If
            Next
        End If
    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Integer
        ' log_info_string starts as a single space; ParseHeaderandRecords appends one line to it
        ' for each field it fails to convert.
        log_info_string = " "

        ' GetCurrentDirectory returns the process's working directory, which need not be the
        ' folder the program file is in.
        app_path = IO.Directory.GetCurrentDirectory()
        Initialize_vars()              'read Data in let me know serial port # , windows size , and column labels
        Read_Last_Serial_Port()
        ' The column arrays used by the combo box loop below, and by every later Create_New_Tab,
        ' are read only after Initialize_vars and Read_Last_Serial_Port have run.
        arrange_windows()

        ' The form starts with only the placeholder tab, so there is always a page for
        ' arrange_windows and the drop target to work on.
        add_empty_tab()
        StatusLabel.Text = ""

        'set defaults kml options
        With KML_Options
            .ComboBox1.Items.Clear()
            ' The loop is inclusive, so numberofdatacolumns is the highest column index, not the
            ' count. The other column loops in this form follow the same rule.
            For i = 0 To numberofdatacolumns
                ' Item i is the header of column i, so a selected index in this list matches a
                ' grid column index.
                .ComboBox1.Items.Add(columnheaders(i))            'used for title column
            Next

        End With

    End Sub

    ''' <summary>
    ''' Builds a tab holding a read-only grid whose columns come from columnnames, columnheaders and
    ''' columntooltips. It then removes any placeholder tab, adds and selects the new page, and
    ''' gives it a close button. Callers rely on two things: the new tab ends up selected, and the
    ''' arrange_windows call at the end points datagridobject at the new grid before any rows are
    ''' added.
    ''' </summary>
    Private Sub Create_New_Tab()
        Dim MyTab1 As TabPage
        Dim MyDataGrid As DataGridView
        Dim MycloseButton As Button        'used for close file (close current tab)


        MyDataGrid = New DataGridView                 'dynamically create data grid in tab
        With MyDataGrid
            .Name = "MainDataGrid"
            .ReadOnly = True
            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            .AllowUserToResizeRows = False

            'make data grid fill his parent window
            .Height = TabControl1.Height - 40
            ' These sizes are provisional, because arrange_windows recomputes height and width
            ' from the grid's top and left once the grid is on the page. For example, a tab
            ' control 500 high gives height 460 and top 30. Width is set twice, and the second
            ' assignment, made after Left is 0, is the one that stays.
            .Top = TabControl1.Height - .Height - 10
            .Width = TabControl1.Width - 200
            .Left = 0
            .Width = TabControl1.Width - .Left - 10

            .RowHeadersVisible = False         'hide the 'number of row' column

            Dim b As Integer
            For b = 0 To numberofdatacolumns         'column name may differ from column header name
                ' Columns.Add takes the internal name first and the visible header second. Later
                ' code finds cells by index b, so columnnames, columnheaders, columntooltips and
                ' columnsorttype must all have entries up to numberofdatacolumns.
                .Columns.Add(columnnames(b), columnheaders(b))
                .Columns(b).ReadOnly = True
                .Columns(b).ToolTipText = columntooltips(b)
            Next

        End With
        'search all tabs to delete warning "no file loaded" tab
        For Each tab As TabPage In TabControl1.TabPages
            ' These two titles must stay identical to the ones add_empty_tab gives the
            ' placeholder, or the placeholder survives next to the data tabs.
            If (tab.Text = "Empty") Or (tab.Text = "vacio") Then
                tab.Dispose()
            End If
        Next

        ' The page starts titled File; Opendatafile and the download handler retitle it right
        ' after this method returns.
        MyTab1 = New TabPage(Text:="File")
        MyTab1.Controls.Add(MyDataGrid)
        TabControl1.TabPages.Add(MyTab1)
        ' Selecting the new last page raises SelectedIndexChanged, which also runs
        ' arrange_windows. It also makes SelectedTab the new page, which is where the close button
        ' below is added.
        TabControl1.SelectedIndex = TabControl1.TabCount - 1

        MycloseButton = New Button                 'dynamically create Close Button
        With MycloseButton
            .Name = "Close-da-tab"
            .Width = 30
            .Left = TabControl1.Width - .Width - 10
            .Top = 0
            .Text = "X"
            .Anchor = AnchorStyles.None
            .BackColor = Color.DarkGray
            .PerformClick()
            TabControl1.SelectedTab.BackColor = Color.LightGray
            TabControl1.SelectedTab.Controls.Add(MycloseButton)         'put it on the current tab
            ' The handler closes whichever tab is selected. The button can only be clicked while
            ' its own page is showing, so that is the button's own tab.
            AddHandler MycloseButton.Click, AddressOf Close_current_tab
        End With

        MyTab1.Refresh()
        ' This call stores the new grid in datagridobject. ParseHeaderandRecords writes through
        ' that reference, so the call must stay after the page is added and selected.
        arrange_windows()               'resize objects

    End Sub

    ''' <summary>
    ''' Adds a placeholder page with a drag-here hint and a background image. It is titled in
    ''' Spanish when the current culture's parent is the neutral es culture, otherwise in English.
    ''' It relies on the new page being the selected one, which holds at startup and after the last
    ''' tab is closed, when it is the only page.
    ''' </summary>
    Private Sub add_empty_tab()
        Dim TabLabel As Label
        ' A specific culture such as es-MX has es as its parent, so every regional Spanish variant
        ' gets Spanish text. If the current culture is the neutral es culture itself, its parent
        ' is the invariant culture, and English is used.
        If Globalization.CultureInfo.CurrentCulture.Parent.Name = "es" Then
            TabControl1.TabPages.Add("vacio")
        Else
            TabControl1.TabPages.Add("Empty")            ' or warning tab, but do not let tab list become empty
        End If

        TabLabel = New Label
        With TabLabel
            .Name = "dragfile"
            If Globalization.CultureInfo.CurrentCulture.Parent.Name = "es" Then
                .Text = "Arrastre archivos de datos Aquí"
            Else
                .Text = "Drag Data Files Here"
            End If
            .AutoSize = True
            .Font = New Font("Microsoft Sans Serif", 20)
            .ForeColor = Color.LightGray
            .Anchor = AnchorStyles.Left
            .Dock = DockStyle.Left
            TabControl1.SelectedTab.Controls.Add(TabLabel)
            TabControl1.SelectedTab.BackgroundImageLayout = ImageLayout.Zoom
        End With

        ' The relative path resolves against the working directory. If the image is missing or
        ' unreadable, the exception is swallowed and the page keeps the white background set
        ' below.
        Try
            TabControl1.SelectedTab.BackgroundImage = Image.FromFile("bin\ElteFen Logo Curves.jpg")
        Catch ex As Exception

        End Try

        TabControl1.SelectedTab.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Closes the selected tab and selects the tab that takes its place, or the new last tab. For
    ''' example, with tabs 0 to 3: closing tab 1 leaves three tabs, 1 &lt; 2 holds, and index 1 (the
    ''' former tab 2) is selected. Closing tab 3 leaves three tabs, 3 &lt; 2 fails, and index 2 is
    ''' selected.
    ''' </summary>
    Private Sub Close_current_tab(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim x As Integer
        x = TabControl1.SelectedIndex               'current tab index so we can figure out which one to select as current after this tab is deleted
        TabControl1.SelectedTab.Dispose()
        If x < TabControl1.TabCount - 1 Then        'if not at end of tab list select same index as current 
            TabControl1.SelectedIndex = x
        Else
            TabControl1.SelectedIndex = TabControl1.TabCount - 1        'select the last tab if we were at the last tab
        End If
        ' Disposing the only page leaves the count at 0, and the placeholder is put back so the
        ' strip does not stay empty.
        If TabControl1.TabCount = 0 Then
            add_empty_tab()
        End If
    End Sub

    ''' <summary>
    ''' Switching tabs reruns the layout, which also points datagridobject at the grid of the tab
    ''' now shown, so an export acts on the visible tab.
    ''' </summary>
    Private Sub TabControl1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabControl1.SelectedIndexChanged
        arrange_windows()
    End Sub

    ''' <summary>
    ''' Each dropped path is placed in OpenFileDialog1.FileName because Opendatafile reads its file
    ''' name from there. Every file gets its own new tab, opened in drop order.
    ''' </summary>
    Private Sub TabControl1_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TabControl1.DragDrop
        ' allows a user to drag multiple files to the program
        Dim files() As String
        Dim file As String
        If e.Data.GetDataPresent(DataFormats.FileDrop) = True Then
            files = e.Data.GetData(DataFormats.FileDrop)
            For Each file In files
                OpenFileDialog1.FileName = file
                Opendatafile()             'function reads file and puts into selected tab
            Next
        End If
    End Sub

    Private Sub TabControl1_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles TabControl1.DragEnter
        ' Only file drops show a drop cursor; any other data gets None, so no drop is accepted for
        ' it.
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.All
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Reads the file named in OpenFileDialog1.FileName into a new tab and saves the file's folder
    ''' to saved_files_location.txt for the next file dialogs. It joins the file's lines into one
    ''' string and passes it to ParseHeaderandRecords. Any exception is shown in a message box, and
    ''' the tab created first stays open either way.
    ''' </summary>
    Private Sub Opendatafile()
        Dim filestring As String
        Dim i As Integer
        Dim starloc As String, fileloc As String             'parsed file start location and filename
        Dim mysr As StreamReader
        Dim mydata As String
        Dim recordnum As Integer

        ' The tab is created before the file is checked, so a path that does not exist still
        ' leaves an empty tab titled after it.
        Create_New_Tab()                                        'open a new tab and call it "file"


        filestring = OpenFileDialog1.FileName
        'find out start location from file name and file name
        For i = filestring.Length - 1 To 1 Step -1
            If filestring(i) = IO.Path.DirectorySeparatorChar Then
                Exit For
            End If
        Next
        starloc = filestring.Substring(0, i)
        fileloc = filestring.Substring(i + 1, filestring.Length - i - 1)
        TabControl1.SelectedTab.Text = fileloc

        Try
            If My.Computer.FileSystem.DirectoryExists(app_data_files_location) = False Then
                My.Computer.FileSystem.CreateDirectory(app_data_files_location)      'create data dir if not present
            End If
            ' The file is overwritten with the folder only. Button4_Click and Button5_Click read
            ' it back as their dialog's starting directory.
            My.Computer.FileSystem.WriteAllText(app_data_files_location & "\saved_files_location.txt", starloc, False) 'save path so next dialog box starts there

            'read in file to mystring

            If My.Computer.FileSystem.FileExists(OpenFileDialog1.FileName) Then
                ' The StreamReader(path) constructor detects a byte order mark and otherwise reads
                ' the file as UTF-8.
                mysr = New StreamReader(OpenFileDialog1.FileName)
                mydata = ""                   'recordnum counts total records read in, and record num used for status label
                recordnum = 1
                Do While mysr.Peek() <> -1                                         'this loop reads in the file one line at the time
                    mydata = mydata + mysr.ReadLine()
                    ' The test runs on the whole text gathered so far, not just the new line. A
                    ' line containing User therefore discards everything read before it, so only
                    ' the lines after the last such line reach the parser. recordnum is not reset
                    ' when this happens.
                    If mydata.Contains("User") Then
                        mydata = ""
                    Else
                        ' Kept lines are joined with CRLF, which ParseHeaderandRecords reduces to
                        ' CR and splits on.
                        mydata = mydata & vbCrLf
                        StatusLabel.Text = "Reading Record " & recordnum.ToString
                        StatusLabel.Update()
                        recordnum = recordnum + 1
                    End If

                Loop
                mysr.Close()                  'release the file, so it can be saved over

                ' The rows go into datagridobject, which the Create_New_Tab call above pointed at
                ' this file's grid.
                ParseHeaderandRecords(mydata)                                           'parses filestring and extracts all fields

            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Exit Sub

    End Sub
    ''' <summary>
    ''' Splits the text into lines and fields, converts each field to its column's type, and adds
    ''' one row to datagridobject for every line whose first field is not empty; a header line is
    ''' treated like data. A field that fails to convert is logged in log_info_string and its cell
    ''' stays empty. Any other exception stops the remaining lines, with one log entry, and the rows
    ''' already added stay in the grid.
    ''' </summary>
    Private Sub ParseHeaderandRecords(ByVal all_data As String)          'takes .csv file and puts into data grid (tab)
        Dim delimiter As String              'either "," or ";" based on regional settings
        Dim lines As String()          'array of lines in file
        Dim columnindex As Integer
        Dim rowindex As Integer

        Dim i As Integer                            'column counter within one row
        Dim mysettingsfilestring As String          'default or comma 
        Dim records() As String                     'one row
        Dim record As String                             'one record (colum)

        columnindex = 0

        ' Delimiter rule: with no csv_options.txt, or with REGIONAL_ENCODING=DEFAULT, a culture
        ' whose decimal separator is a period gets a comma, and one using a decimal comma gets a
        ' semicolon, so that decimal commas do not split fields. REGIONAL_ENCODING=COMMA forces a
        ' comma, and any other content forces a semicolon. Button5_Click applies the same rule
        ' when exporting.
        If My.Computer.FileSystem.FileExists(app_data_files_location & "\csv_options.txt") Then
            mysettingsfilestring = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\csv_options.txt")
            If mysettingsfilestring.Contains("REGIONAL_ENCODING=DEFAULT") Then
                If System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "." Then
                    delimiter = ","
                Else
                    delimiter = ";"
                End If
            Else
                If mysettingsfilestring.Contains("REGIONAL_ENCODING=COMMA") Then   'options are default, comma or semicolon
                    delimiter = ","
                Else
                    delimiter = ";"
                End If
            End If
        Else
            If System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "." Then
                delimiter = ","
            Else
                delimiter = ";"
            End If
        End If

        Try

            'strip out linefeeds
            all_data = Replace(all_data, Chr(10), "")

            'now split file into lines
            lines = Split(all_data, Chr(13))      'splitting at carriage return
            ' Both callers end every line with CRLF. After the LF is removed and the text is split
            ' at CR, the split leaves one element per line plus an empty last element, which the
            ' length test below skips.
            For rowindex = LBound(lines) To UBound(lines)
                records = Split(lines(rowindex), delimiter)           'returns all records in a line
                ' Only the first field is tested. A blank line is skipped, and so is a line whose
                ' first field is empty, even if later fields hold data.
                If records(0).Length > 0 Then
                    'only perform this block when there is data in the row (ignore blank line like at eof)
                    columnindex = datagridobject.Rows.Add()
                    StatusLabel.Text = "Processing Record " & (columnindex + 1).ToString
                    StatusLabel.Update()
                    i = 0

                    For Each record In records
                        ' Fields past the last grid column are dropped; a line with fewer fields
                        ' leaves its trailing cells empty.
                        If i > numberofdatacolumns Then
                            Exit For
                        End If
                        Try
                            'this code assumes first line are actual column headers or at least the right number of header columns

                            datagridobject.Rows.Item(columnindex).Cells(i).Value = CTypeDynamic(record, columnsorttype(i))      '.value puts converted data into data grid
                        Catch ex As Exception
                            ' Each entry holds the tab title, the 1-based record number, the
                            ' column header and the exception message, ending with CR. For
                            ' example: log.csv Record 4,Depth, followed by the message.
                            log_info_string = log_info_string & TabControl1.SelectedTab.Text & " Record " & (columnindex + 1).ToString & "," & columnheaders(i) & ", " & ex.Message & vbCr
                            StatusLabel.Update()
                        End Try

                        i = i + 1                 'point to the next data column
                    Next
                End If

            Next
        Catch ex As Exception
                ' This catch is reached only by errors outside the per-field Try, such as
                ' datagridobject not being set. It ends all further parsing.
                log_info_string = log_info_string & ex.Message & vbCr
        End Try
        Exit Sub

    End Sub

    ''' <summary>
    ''' Converts coordinate text in one of three formats to decimal degrees, negated for S or W, and
    ''' returns it as a string from a function declared without a return type. Unrecognized
    ''' decimal-degree text returns the string -1, which the callers test for; malformed minute
    ''' formats throw from the indexing or from CDbl instead.
    ''' </summary>
    Private Function Convert_Data_2_Decimal(ByVal input_string As String)          'takes any format lat or lon in deg, min , and optionaly sec and return in decimal degrees
        Dim deg_min_string() As String                                              'add "-" prefix if it is a south latitude or west longitude
        Dim deg_min_sec_string() As String
        Dim dec_deg As Double
        ' After the leading spaces are trimmed, the triple-space and double-space replacements
        ' together turn any run of up to four spaces into one.
        input_string = LTrim(input_string)      'remove any leading spaces
        input_string = Replace(input_string, "   ", " ")           'put single space in between numbers
        input_string = Replace(input_string, "  ", " ")                      'generally there is only one space in between numbers.  This to be safe
        If input_string.Contains("'") Then
            'this format can be DDDWWW.WWWW'N   or DDD WW.WWWW 'N  or DDD WW WW.WWWW W
            'first replace ' with a space, N and W with space N or space W
            If input_string.Contains("'N") Or input_string.Contains("'S") Or input_string.Contains("'E") Or input_string.Contains("'W") Then
                input_string = Replace(input_string, "'", " ")             'DDD WW.WWWW N
                deg_min_string = Split(input_string, " ")
                If deg_min_string(2).Contains("S") Or deg_min_string(2).Contains("W") Then        'convert S and W to negative number
                    dec_deg = CDbl(deg_min_string(0)) + CDbl(deg_min_string(1)) / 60
                    input_string = "-" & dec_deg.ToString
                Else
                    dec_deg = CDbl(deg_min_string(0)) + CDbl(deg_min_string(1)) / 60
                    input_string = dec_deg.ToString
                End If

            Else
                ' Seconds format, with the letter separated from the apostrophe. For example, 45
                ' 30' 15.5S becomes 45 30 15.5 S and returns -(45 + 30/60 + 15.5/3600) =
                ' -45.5043055555556.
                input_string = Replace(input_string, "'", " ")
                input_string = Replace(input_string, "S", " S")           'DDD WW.WWWW N
                input_string = Replace(input_string, "N", " N")
                input_string = Replace(input_string, "W", " W")
                input_string = Replace(input_string, "E", " E")
                input_string = Replace(input_string, "  ", " ")
                deg_min_sec_string = Split(input_string, " ")             'DDD WW WW.WWWW N
                If deg_min_sec_string(3).Contains("S") Or deg_min_sec_string(3).Contains("W") Then        'convert S and W to negative number
                    dec_deg = CDbl(deg_min_sec_string(0)) + CDbl(deg_min_sec_string(1)) / 60 + CDbl(deg_min_sec_string(2)) / 3600
                    input_string = "-" & dec_deg.ToString
                Else
                    dec_deg = CDbl(deg_min_sec_string(0)) + CDbl(deg_min_sec_string(1)) / 60 + CDbl(deg_min_sec_string(2)) / 3600
                    input_string = dec_deg.ToString
                End If

            End If

        Else
            'this is the normal case N or S stings preceed by degree decimal followed by a space character
            input_string = Replace(input_string, "S", " S")           'DDD WW.WWWW N
            ' Decimal degrees, with the hemisphere letter attached to the number. For example,
            ' 45.5083N becomes 45.5083 N, splits into two parts and returns 45.5083, while 122.25W
            ' returns -122.25.
            input_string = Replace(input_string, "N", " N")
            input_string = Replace(input_string, "E", " E")
            input_string = Replace(input_string, "W", " W")
            Dim deg_dec_string() As String
            deg_dec_string = Split(input_string, " ")
            ' The split must give exactly two parts. Text with no hemisphere letter, such as a
            ' bare number, gives one part and returns -1.
            If deg_dec_string.Count = 2 Then
                If deg_dec_string(1).Contains("S") Or deg_dec_string(1).Contains("W") Then        'convert S and W to negative number
                    input_string = "-" & deg_dec_string(0)
                Else
                    input_string = deg_dec_string(0)
                End If
            Else
                'format not recognized
                input_string = "-1"
            End If
        End If
        Convert_Data_2_Decimal = input_string
    End Function

    Private Sub ConfigureToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub UpdateFirmwareToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Sends TRANSFER ALL to the device, collects each reply line prefixed with a running record
    ''' number, and after the reading loop parses everything at once into a new tab. If the port
    ''' cannot be opened, the form is closed before any tab is created. The port is closed whether
    ''' or not the transfer succeeded.
    ''' </summary>
    Private Sub Download_Data_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Download_Data_Button.Click
        Dim read_response As Boolean
        Dim recordnum As Integer
        Dim line As String                  'returned data read on line
        Dim all_data As String                  'all data downloaded includes the record number and reccord data seperated by commas and each record terminated with a line feed
        If openserialport() = -1 Then
            Me.Close()      'exit application
            Exit Sub
        End If

        Create_New_Tab()


        ' The new tab is retitled here in the same Spanish or English choice that add_empty_tab
        ' uses.
        If Globalization.CultureInfo.CurrentCulture.Parent.Name = "es" Then
            TabControl1.SelectedTab.Text = "Descargado archivos de datos"
        Else
            TabControl1.SelectedTab.Text = "Downloaded Data File"
        End If

        Try
            _serialPort.WriteLine("TRANSFER ALL")                    'writes a chr(13) after command
            line = ""
            all_data = ""

            read_response = True      'read and parse records untill there is a timeout exception 
            'read event can not be used since it parse a stream not zero terminated record 
            recordnum = 1
            While read_response = True
                Try
                    ' The code checks for no end marker. The loop ends on the first exception from
                    ' ReadTo, normally when the read timeout set on _serialPort runs out, so every
                    ' download waits one timeout after the last record. If the port has no read
                    ' timeout, ReadTo waits indefinitely.
                    line = _serialPort.ReadTo(vbCrLf)             'Data returns at one record at the time
                    ' Lines of two characters or fewer are dropped, so a reply such as OK adds no
                    ' record.
                    If line.Length > 2 Then
                        all_data = all_data & recordnum.ToString & "," & line
                        all_data = all_data & vbCrLf
                        If Globalization.CultureInfo.CurrentCulture.Parent.Name = "es" Then
                            StatusLabel.Text = "lectura Registro" & recordnum.ToString()
                        Else
                            StatusLabel.Text = "Reading Record " & recordnum.ToString()
                        End If

                        StatusLabel.Update()
                        recordnum = recordnum + 1

                    End If

                Catch ex As Exception
                    read_response = False
                End Try
            End While
            ' The parsing writes into datagridobject, which Create_New_Tab pointed at the
            ' downloaded tab's grid.
            ParseHeaderandRecords(all_data)                                           'parses all_data and extracts all fields with proper regional setting via function

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        ' Reached both after a normal download and after a caught exception, so the port is
        ' released before the status message is shown.
        If _serialPort.IsOpen = True Then
            _serialPort.Close()
        End If
        If Globalization.CultureInfo.CurrentCulture.Parent.Name = "es" Then
            StatusLabel.Text = "Terminado Datos Descarga"
        Else
            StatusLabel.Text = "Finished Downloading Data"
        End If

        StatusLabel.Update()
    End Sub

    Private Sub FirmwareUpdateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Firmware_Update.ShowDialog()
    End Sub
    ''' <summary>
    ''' Asks for confirmation, then sends Clear Memory to the device and shows its one-line reply in
    ''' the status label. Cancelling the dialog, or failing to open the port, sends nothing.
    ''' </summary>
    Private Sub Clear_File_Memory_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Clear_File_Memory_Button.Click
        Dim frep As DialogResult                            'verify clear file memory intent

        frep = Clear_Memory_Dialog.ShowDialog()
        If frep = Global.System.Windows.Forms.DialogResult.OK Then
            If openserialport() = -1 Then                         'calls message box if can not open com port
            Else
                Try
                    _serialPort.WriteLine("Clear Memory")
                    ' If no reply arrives before the port's read timeout, the exception is shown
                    ' in a message box and the status label keeps its old text.
                    StatusLabel.Text = _serialPort.ReadTo(vbCrLf)            'clear file memory should return one line with new file size

                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                If _serialPort.IsOpen = True Then
                    _serialPort.Close()
                End If
            End If
        End If
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Opens the same firmware dialog as FirmwareUpdateToolStripMenuItem_Click.
        Firmware_Update.ShowDialog()

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'open .csv or .txt fle and display on a data grid
        If My.Computer.FileSystem.FileExists(app_data_files_location & "\saved_files_location.txt") Then
            ' The folder saved by the last open or export becomes the dialog's starting directory;
            ' with no saved folder, the dialog starts at the C: drive root.
            OpenFileDialog1.InitialDirectory = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\saved_files_location.txt")      'start dialog box at previous location
        Else
            OpenFileDialog1.InitialDirectory = "c:\"
        End If
        OpenFileDialog1.Filter = "CSV Files (*.csv)|*.csv|Text Files (*.txt)|*.txt|All Files (*.*)|*.*"
        OpenFileDialog1.FileName = ""
        ' Cancel leaves everything unchanged. On OK, Opendatafile reads the chosen path from
        ' OpenFileDialog1.FileName.
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Opendatafile()                      'function reads file and puts into selected tab


        End If
    End Sub

    ''' <summary>
    ''' Exports the grid in datagridobject in the format given by the save dialog's filter index.
    ''' Indexes 1 to 3 write delimited text, 4 writes KML, and 5 writes a point shapefile set. The
    ''' KML settings are read first, whatever format is chosen, and the chosen folder is saved for
    ''' the next dialog.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        Dim kml As Boolean                            'true if a circle linestring is generated around each placemark
        Dim kml_threshold_value As Double               'values at or above the threshold are GREEN, below are RED, zero threshold shows all YELLOW
        Dim t As Integer                                'procesing different records
        Dim counter As Integer
        Dim radius_of_curvature As Double                   'for drawing circle around the GPS point
        Dim i As Integer

        Dim delimiter As String                             'either ";" or "," depending on reginal settings
        Dim s As String
        Dim mysettingsfilestring As String
        Dim mystream As StreamWriter = Nothing
        Dim mycolor As Integer
        Dim title_column As Integer
        Dim j As Integer                                        'row index for csv export
        Dim col As Integer                                      'column index
        Dim kml_latitude As Double              'nonzero when the checked field holds a usable value


        'load prior settings

        Try
            If My.Computer.FileSystem.FileExists(app_data_files_location & "\kml_options.txt") = True Then         'load settings
                mysettingsfilestring = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\kml_options.txt")
                ' Without KML_GPS_ACCURACY=1 in the file, no accuracy circle is drawn around the
                ' placemarks.
                If mysettingsfilestring.Contains("KML_GPS_ACCURACY=1") Then
                    kml = True
                Else
                    kml = False
                End If
                If mysettingsfilestring.Contains("Pass Threshold=") Then
                    Dim thresholdindex As Integer
                    Dim temps As String
                    Dim mystr2() As String
                    ' 15 is the length of Pass Threshold=, so temps starts at the value;
                    ' LastIndexOf makes the last occurrence count. For example, Pass
                    ' Threshold=12.5 followed by CRLF gives 12.5. A value that does not convert
                    ' throws to the outer Catch, so TITLECOLUMN is not read and title_column stays
                    ' 0.
                    thresholdindex = mysettingsfilestring.LastIndexOf("Pass Threshold=") + 15
                    temps = mysettingsfilestring.Substring(thresholdindex)
                    mystr2 = Split(temps, vbCrLf)
                    kml_threshold_value = Convert.ToDouble(mystr2(0))
                End If

                If mysettingsfilestring.Contains("TITLECOLUMN=") Then
                    ' InStr counts from 1 while Substring counts from 0. If TITLECOLUMN= starts at
                    ' 0-based position p, InStr returns p + 1, and Substring(p + 12) begins right
                    ' after the equals sign. Any text that CInt cannot convert leaves title_column
                    ' at 0.
                    i = InStr(mysettingsfilestring, "TITLECOLUMN=")
                    Try
                        title_column = CInt(mysettingsfilestring.Substring((i + 11)))
                        ' Only the upper bound is checked; a value above the last column falls
                        ' back to column 0.
                        If title_column > numberofdatacolumns Then
                            title_column = 0
                        End If
                    Catch x As Exception
                        title_column = 0
                    End Try
                End If
            Else
                ' With no settings file, the threshold also stays 0, so every placemark gets the
                ' yellow style.
                title_column = 0
                kml = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        If My.Computer.FileSystem.FileExists(app_data_files_location & "\saved_files_location.txt") Then
            SaveFileDialog1.InitialDirectory = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\saved_files_location.txt")      'start dialog box at previous location
        Else
            SaveFileDialog1.InitialDirectory = "c:\"
        End If
        SaveFileDialog1.Filter = "CSV Files (*.csv)|*.csv|Text Files (*.txt)|*.txt|All Files (*.*)|*.*|Google Earth Files (*.kml)|*.kml|Shapefile (*.shp)|*.shp"
        SaveFileDialog1.RestoreDirectory = False

        ' Cancel writes nothing and leaves the saved folder unchanged.
        If SaveFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then                   'want return value in case user pressed cancel button
            If My.Computer.FileSystem.DirectoryExists(app_data_files_location) = False Then
                My.Computer.FileSystem.CreateDirectory(app_data_files_location)      'create data dir if not present
            End If

            'find out start location from file name and file name
            s = SaveFileDialog1.FileName
            ' Same folder extraction as in Opendatafile. For example, D:\out\run.kml saves D:\out.
            For i = s.Length - 1 To 1 Step -1
                If s(i) = IO.Path.DirectorySeparatorChar Then
                    Exit For
                End If
            Next
            s = s.Substring(0, i)

            My.Computer.FileSystem.WriteAllText(app_data_files_location & "\saved_files_location.txt", s, False) 'save path so next dialog box starts there
            ' FilterIndex counts from 1 in the order of the filter string. CSV, Text and All Files
            ' all write delimited text, so a name ending in .kml chosen under All Files still gets
            ' text.
            If (SaveFileDialog1.FilterIndex = 1) Or (SaveFileDialog1.FilterIndex = 2) Or (SaveFileDialog1.FilterIndex = 3) Then

                ' Uses the same delimiter rule as ParseHeaderandRecords, so an exported file loads
                ' back with the same settings.
                If My.Computer.FileSystem.FileExists(app_data_files_location & "\csv_options.txt") Then
                    mysettingsfilestring = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\csv_options.txt")
                    If mysettingsfilestring.Contains("REGIONAL_ENCODING=DEFAULT") Then
                        If System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "." Then
                            delimiter = ","
                        Else
                            delimiter = ";"
                        End If
                    Else
                        If mysettingsfilestring.Contains("REGIONAL_ENCODING=COMMA") Then
                            delimiter = ","
                        Else
                            delimiter = ";"
                        End If
                    End If
                Else
                    If System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator = "." Then
                        delimiter = ","
                    Else
                        delimiter = ";"
                    End If
                End If

                Try
                    mystream = New StreamWriter(SaveFileDialog1.FileName, False)         'create or overwrite existing file
                    'now write our header
                    For i = 0 To datagridobject.columncount - 2
                        mystream.Write(columnheaders(i) & delimiter)
                    Next
                    mystream.WriteLine(columnheaders(datagridobject.columncount - 1))       'write last columns with only cr lf and not a comma
                    'takes all the values in the datagrid and writes them out in csv file
                    For j = 0 To datagridobject.rowcount - 1
                        For i = 0 To datagridobject.columncount - 2
                            mystream.Write(datagridobject.Rows.Item(j).cells(i).value & delimiter)
                        Next
                        mystream.WriteLine(datagridobject.Rows.Item(j).cells(datagridobject.columncount - 1).value)              'write last column without delimiter
                    Next
                    mystream.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
            ElseIf SaveFileDialog1.FilterIndex = 4 Then  ' then process KML file
                ' Writes three named styles, then one placemark for each row whose latitude is
                ' usable, skipping the rest.
                Try
                    mystream = New StreamWriter(SaveFileDialog1.FileName, False)        'create or overwrite existing file
                    ' Sets the line ending to CRLF for everything this writer produces.
                    mystream.NewLine = vbCr & vbLf
                    mystream.WriteLine(Chr(60) & Chr(63) & "xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & Chr(63) & Chr(62))
                    mystream.WriteLine("<kml xmlns=""http://www.opengis.net/kml/2.2"">")
                    mystream.WriteLine("<Document>")
                    mystream.WriteLine("  <Style id=" & Chr(34) & "Style-Yellow" & Chr(34) & ">")
                    mystream.WriteLine("    <LineStyle>")
                    mystream.WriteLine("      <color>4f00ffff</color>")
                    mystream.WriteLine("      <width>2</width>")
                    mystream.WriteLine("    </LineStyle>")
                    mystream.WriteLine("    <IconStyle>")
                    mystream.WriteLine("      <Icon>")
                    mystream.WriteLine("        <href>http://maps.google.com/mapfiles/kml/paddle/ylw-circle.png</href>")
                    mystream.WriteLine("      </Icon> ")
                    mystream.WriteLine("    </IconStyle>")
                    mystream.WriteLine("  </Style>")
                    mystream.WriteLine("  <Style id=" & Chr(34) & "Style-Green" & Chr(34) & ">")
                    mystream.WriteLine("    <LineStyle>")
                    mystream.WriteLine("      <color>4f00ff00</color>")
                    mystream.WriteLine("      <width>2</width>")
                    mystream.WriteLine("    </LineStyle>")
                    mystream.WriteLine("    <IconStyle>")
                    mystream.WriteLine("      <Icon>")
                    mystream.WriteLine("        <href>http://maps.google.com/mapfiles/kml/paddle/grn-circle.png</href>")
                    mystream.WriteLine("      </Icon> ")
                    mystream.WriteLine("    </IconStyle>")
                    mystream.WriteLine("  </Style>")
                    mystream.WriteLine("  <Style id=" & Chr(34) & "Style-Red" & Chr(34) & ">")
                    mystream.WriteLine("    <LineStyle>")
                    mystream.WriteLine("      <color>4f0000ff</color>")
                    mystream.WriteLine("      <width>2</width>")
                    mystream.WriteLine("    </LineStyle>")
                    mystream.WriteLine("    <IconStyle>")
                    mystream.WriteLine("      <Icon>")
                    mystream.WriteLine("        <href>http://maps.google.com/mapfiles/kml/paddle/red-circle.png</href>")
                    mystream.WriteLine("      </Icon> ")
                    mystream.WriteLine("    </IconStyle>")
                    mystream.WriteLine("  </Style>")
                    mystream.WriteLine("")
                    ' t counts placemarks written, not grid rows, so the status text, the error
                    ' message and the final count refer to exported placemarks.
                    t = 0                                                           'record number used for reporting status
                    For Each row As DataGridViewRow In datagridobject.rows
                        StatusLabel.Text = "Processing Record " & t.ToString()
                        StatusLabel.Update()
                        mycolor = 0
                        ' The latitude decides whether a row gets a placemark. An empty cell, a
                        ' numeric zero, or one of the two zero-position texts skips it. Any other
                        ' text that is not a number counts as present.
                        kml_latitude = 0                                        'skip record if field is not present or not a number
                        ' For example, a cell holding the number 0 is skipped, while text such as
                        ' 45.5083N fails CDbl, matches neither zero pattern, and gets a placemark.
                        If Not IsNothing(row.Cells(LATITUDE_COLUMN).Value) AndAlso row.Cells(LATITUDE_COLUMN).Value.ToString.Length > 0 Then                 'in case cell is empty
                            Try
                                kml_latitude = CDbl(row.Cells(LATITUDE_COLUMN).Value)
                            Catch ex As Exception
                                If row.Cells(LATITUDE_COLUMN).Value.ToString.Contains("0  0.0000'") Then
                                    kml_latitude = 0
                                ElseIf row.Cells(LATITUDE_COLUMN).Value.ToString.Contains("0 00' 0.00") Then
                                    kml_latitude = 0
                                Else
                                    kml_latitude = 1
                                End If
                            End Try
                        End If
                        If kml_latitude <> 0 Then
                            mystream.WriteLine("  <Placemark>")
                            Dim latitude_string As String
                            Dim longitude_string As String
                            latitude_string = " "            'latitude string 
                            longitude_string = " "            'longitude string
                            mycolor = 0
                            ' A placemark is written across several passes of this loop. Column 0
                            ' opens the name and description, columns 1 to 9 add description
                            ' lines, the latitude and longitude columns set the coordinate
                            ' strings, and column 12 closes the description and writes the style,
                            ' geometry and closing tag. The coordinates must therefore be
                            ' converted before column 12 is reached, and column 12 must exist for
                            ' the placemark to be closed.
                            For col = 0 To numberofdatacolumns
                                If col = 0 Then                'write the title of the placemark
                                    ' The title comes from the column chosen in the KML settings;
                                    ' an empty title cell gives the name 0.
                                    If Not IsNothing(row.Cells(title_column).Value) Then
                                        mystream.WriteLine("    <name>" & row.Cells(title_column).Value.ToString & "</name>")
                                    Else
                                        mystream.WriteLine("    <name>0</name>")
                                    End If

                                    'write description
                                    mystream.WriteLine("    <description>")
                                    ' The first description line is always column 0, written even
                                    ' when the cell is empty.
                                    mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                ElseIf col = 1 Then               'value compared with the threshold
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                            ' Threshold rule: with a threshold of 50, a value of
                                            ' 50 gets green and 49.9 gets red. A threshold of 0,
                                            ' or an empty column 1, leaves the style yellow.
                                            If kml_threshold_value = 0 Then            'a threshold value of zero cancels detection of out of spec
                                                mycolor = 0
                                            Else
                                                If row.Cells(col).Value >= kml_threshold_value Then
                                                    mycolor = 1
                                                Else
                                                    mycolor = 2
                                                End If
                                            End If
                                        End If
                                    End If
                                ElseIf col = 2 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                        End If
                                    End If
                                ElseIf col = 3 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                        End If
                                    End If
                                ElseIf col = 4 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                        End If
                                    End If
                                ElseIf col = 5 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                        End If
                                    End If
                                ElseIf col = 6 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value.ToString)
                                        End If
                                    End If
                                ElseIf col = 7 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value.ToString)
                                        End If
                                    End If
                                ElseIf col = 8 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value.ToString)
                                        End If
                                    End If
                                ElseIf col = 9 Then
                                    If Not IsNothing(row.Cells(col).Value) Then
                                        If row.Cells(col).Value.ToString <> "" Then
                                            mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value.ToString)
                                        End If
                                    End If
                                ElseIf col = LATITUDE_COLUMN Then                'latitude
                                    Try
                                        ' The latitude is only converted here; its description
                                        ' line is written later by the longitude branch. A value
                                        ' of -1 from the conversion is shown as an error and
                                        ' replaced with 0.0.
                                        latitude_string = row.Cells(col).Value
                                        latitude_string = Convert_Data_2_Decimal(latitude_string)
                                        If latitude_string = "-1" Then
                                            MsgBox("Error Processing Latitude on Record Number " & t.ToString)
                                            latitude_string = "0.0"
                                        End If
                                    Catch ex As Exception
                                        MsgBox("Error Reading Latitude on Record Number " & t.ToString & "  " & ex.Message)
                                    End Try
                                ElseIf col = LONGITUDE_COLUMN Then                'longitude
                                    Try
                                        longitude_string = row.Cells(col).Value
                                        longitude_string = Convert_Data_2_Decimal(longitude_string)
                                        If longitude_string = "-1" Then
                                            MsgBox("Error Processing Longitude on Record Number " & t.ToString)
                                            longitude_string = "0.0"
                                        End If
                                    Catch ex As Exception
                                        MsgBox("Error Reading Longitude on Record Number " & t.ToString & "  " & ex.Message)
                                    End Try
                                    ' The longitude line is written first, then the column just
                                    ' before it, so the description lists longitude before its
                                    ' left neighbour.
                                    mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value)
                                    mystream.WriteLine("     " & columnheaders(col - 1) & "=" & row.Cells(col - 1).Value)
                                ElseIf col = 12 Then                'GPS accuracy
                                    mystream.WriteLine("     " & columnheaders(col) & "=" & row.Cells(col).Value.ToString)
                                    ' For example, a column 12 value of 111325 gives radius_y =
                                    ' 1.0. At latitude 60, cos is 0.5, so the longitude radius is
                                    ' 2.0, which widens the circle east-west. latitude_string is a
                                    ' string and is converted to Double implicitly.
                                    radius_of_curvature = (row.Cells(col).Value / 111325) / Math.Cos(latitude_string * Math.PI / 180)
                                    Dim radius_y As Double                                                    'radius in the y (lattitude) direction

                                    radius_y = row.Cells(col).Value / 111325
                                    mystream.WriteLine("     </description>")
                                    ' mycolor, set by the column 1 branch of this same row,
                                    ' selects one of the three styles defined in the header.
                                    If mycolor = 1 Then
                                        mystream.WriteLine("     <styleUrl>#Style-Green</styleUrl>")
                                    ElseIf mycolor = 2 Then
                                        mystream.WriteLine("     <styleUrl>#Style-Red</styleUrl>")
                                    Else
                                        mystream.WriteLine("     <styleUrl>#Style-Yellow</styleUrl>")
                                    End If
                                    mystream.WriteLine("     <MultiGeometry>")
                                    mystream.WriteLine("       <Point>")
                                    ' KML coordinates are written as longitude, latitude,
                                    ' altitude, with altitude fixed at 0.
                                    mystream.WriteLine("         <coordinates>" & longitude_string & "," & latitude_string & ",0</coordinates>")
                                    mystream.WriteLine("       </Point>")
                                    If kml = True Then                              'should we generate a linestring?
                                        mystream.WriteLine("      <LineString>")
                                        mystream.WriteLine("        <extrude>1</extrude>")
                                        mystream.WriteLine("        <tessellate>1</tessellate>")
                                        mystream.WriteLine("        <coordinates>")

                                        ' Stepping 0 to 360 by 10 gives 37 points. The first and
                                        ' last coincide, which closes the ring. longitude_string and
                                        ' latitude_string are strings, but + with a Double makes VB
                                        ' add them numerically instead of concatenating.
                                        For counter = 0 To 360 Step 10                                                  'write circle about the origin (lon, lat)
                                            mystream.WriteLine("          " & (longitude_string + radius_of_curvature * Math.Cos(counter * Math.PI / 180)).ToString & "," & (latitude_string + radius_y * Math.Sin(counter * Math.PI / 180)).ToString & ",0")
                                        Next counter

                                        mystream.WriteLine("        </coordinates>")
                                        mystream.WriteLine("      </LineString>")

                                    End If
                                    mystream.WriteLine("    </MultiGeometry>")
                                    mystream.WriteLine("  </Placemark>")
                                End If
                            Next col
                            ' Counted only for rows that got a placemark.
                            t = t + 1
                        End If
                    Next row
                    mystream.WriteLine("</Document>")
                    mystream.WriteLine("</kml>")
                    mystream.Close()
                    MsgBox(t.ToString & " Records Written to " & SaveFileDialog1.FileName)
                    StatusLabel.Text = ""
                    StatusLabel.Update()
                Catch ex As Exception
                    ' On an exception the writer is closed, so the file written so far stays on
                    ' disk, cut off at the failing record.
                    MsgBox("Row=" & t & " Index=" & secret_command_index & " " & ex.Message)
                    If Not IsNothing(mystream) Then
                        mystream.Close()
                    End If
                End Try
            ElseIf SaveFileDialog1.FilterIndex = 5 Then  ' then process shape file;  currently writes a shape file only with point features.

                ' Builds the .shp, .shx and .dbf contents in memory as byte arrays that grow with
                ' each exported row. The record count, file lengths and bounding box are patched
                ' into the headers once every row is known, and then each file is written. Rows
                ' are chosen by the same latitude test as the KML export.
                Dim shape_file_length As Integer
                Dim shx_file_length As Integer
                Dim shape_file_bytes() As Byte
                Dim shx_file_bytes() As Byte
                Dim dbf_file_bytes() As Byte
                Dim shape_file_index As Long
                Dim shx_file_index As Long
                Dim dbf_file_index As Long
                Dim dbf_file_header_length As Integer
                Dim temp_bytes() As Byte
                Dim shpheader() As Byte                                      'shape file header
                Dim t2 As String
                Dim i2 As Integer
                Dim ylow, xlow, shp_latitude As Double
                Dim minx, maxx, miny, maxy As Double
                Dim md As Integer                                       'column index for each data field in dbf file 
                Dim recordnumber As Integer
                Dim shxproperfilename As String                                   'same name as shp file, different extension
                Dim dbfproperfilename As String                                     'same name as shp file, different extension

                ' One 32-byte descriptor per field plus the 32-byte main header. For example, if
                ' numberofdatacolumns were 12, there would be 13 fields and 13 * 32 + 32 = 448.
                ' New Byte(448) has 449 slots, leaving room for the terminator byte at index 448.
                dbf_file_header_length = ((numberofdatacolumns + 1) * 32) + 32                                   'dbf header: 32 bytes plus 32 bytes per field
                dbf_file_bytes = New Byte(dbf_file_header_length) {}
                dbf_file_index = 0

                'dbf version
                dbf_file_bytes(0) = 3
                'year since 1900
                dbf_file_bytes(1) = Year(Now) - 1900
                'month
                dbf_file_bytes(2) = Month(Now)
                'day 
                dbf_file_bytes(3) = DateAndTime.Day(Now)
                'next 4 bytes are the record count, written after all records are processed
                dbf_file_index = 8
                ' Offset 8 holds the header length as a 16-bit value, plus 1 for the terminator
                ' byte. Offset 10 holds the record length, plus 1 for the deletion flag that
                ' starts each record.
                temp_bytes = BitConverter.GetBytes(CShort(dbf_file_header_length + 1))
                For Each onebyte As Byte In temp_bytes
                    dbf_file_bytes(dbf_file_index) = onebyte
                    dbf_file_index += 1
                Next
                ' The record room added per row assumes shapefile_record_length equals the sum of
                ' dbf_field_length over all columns.
                temp_bytes = BitConverter.GetBytes(CShort(shapefile_record_length + 1))
                For Each onebyte As Byte In temp_bytes
                    dbf_file_bytes(dbf_file_index) = onebyte
                    dbf_file_index += 1
                Next

                'field descriptors
                dbf_file_index = 32

                ' Descriptor layout: 11 name bytes, then the type byte at offset 11. The +5 skips
                ' the type byte and four displacement bytes to land on the length byte at offset
                ' 16, and the +16 moves to the next descriptor 32 bytes after the start of this
                ' one.
                For md = 0 To numberofdatacolumns
                    For i2 = 1 To 11
                        ' Mid counts from 1. Names longer than 11 characters are cut, and shorter
                        ' ones are padded with zero bytes.
                        If (i2 <= dbf_field_name(md).Length) Then
                            dbf_file_bytes(dbf_file_index) = Asc(Mid(dbf_field_name(md), i2, 1))
                        Else
                            dbf_file_bytes(dbf_file_index) = 0
                        End If
                        dbf_file_index = dbf_file_index + 1
                    Next i2
                    dbf_file_bytes(dbf_file_index) = &H43                        'character field type
                    dbf_file_index = dbf_file_index + 5                             'skip displacement
                    dbf_file_bytes(dbf_file_index) = dbf_field_length(md)
                    dbf_file_index = dbf_file_index + 16
                Next md
                ' The terminator lands in the last slot of the header array, and dbf_file_index
                ' then points just past it, where the first record begins.
                dbf_file_bytes(dbf_file_index) = &HD
                dbf_file_index = dbf_file_index + 1                             'finished creating header
                ' Both files begin with the same 100-byte header layout, so the header bytes are
                ' written into both arrays at the same shape_file_index.
                shx_file_bytes = New Byte(99) {}
                shape_file_bytes = New Byte(99) {}
                shape_file_index = 0                      'index to shp file byte array
                shx_file_index = 0                        'index to shx file byte array

                'write shp and shx header
                shpheader = ReverseBytes(BitConverter.GetBytes(9994))
                For Each onebyte As Byte In shpheader
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                ' Five zero integers fill bytes 4 to 23.
                For i2 = 1 To 5
                    shpheader = ReverseBytes(BitConverter.GetBytes(0))
                    For Each onebyte As Byte In shpheader
                        shape_file_bytes(shape_file_index) = onebyte
                        shx_file_bytes(shape_file_index) = onebyte
                        shape_file_index = shape_file_index + 1
                    Next
                Next i2
                ' Bytes 24 to 27 hold the file length, which is patched in after all records are
                ' known.
                shape_file_index = shape_file_index + 4                               'skip file length
                shpheader = BitConverter.GetBytes(1000)                    'version
                For Each onebyte As Byte In shpheader
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                shpheader = BitConverter.GetBytes(1)                                           'shape type point
                For Each onebyte As Byte In shpheader
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next

                'records start at byte 100 in both shp and shx files
                shape_file_index = 100
                shx_file_index = 100

                recordnumber = 1                                                'row count

                ' The bounds start inverted so that the first point sets them. If no row is
                ' exported, these starting values are written into the header unchanged.
                minx = 360
                maxx = -360
                miny = 90
                maxy = -90

                For Each row As DataGridViewRow In datagridobject.rows
                    StatusLabel.Text = "Processing Record " & recordnumber.ToString
                    StatusLabel.Update()
                    shp_latitude = 0
                    ' Same usable-latitude test as the KML export. A row that fails it writes
                    ' nothing to any of the three files.
                    If Not IsNothing(row.Cells(LATITUDE_COLUMN).Value) AndAlso row.Cells(LATITUDE_COLUMN).Value.ToString.Length > 0 Then                 'in case cell is empty
                        Try
                            shp_latitude = CDbl(row.Cells(LATITUDE_COLUMN).Value)
                        Catch ex As Exception
                            If row.Cells(LATITUDE_COLUMN).Value.ToString.Contains("0  0.0000'") Then
                                shp_latitude = 0
                            ElseIf row.Cells(LATITUDE_COLUMN).Value.ToString.Contains("0 00' 0.00") Then
                                shp_latitude = 0
                            Else
                                shp_latitude = 1
                            End If
                        End Try
                    End If
                    If shp_latitude <> 0 Then

                        ' Room for one shp record (8-byte header, 4-byte shape type, two 8-byte
                        ' coordinates = 28 bytes), one 8-byte shx entry, and one dbf record of
                        ' shapefile_record_length + 1 bytes.
                        ReDim Preserve shape_file_bytes(shape_file_index + 27)                     'record header + shape type + lon lat
                        ReDim Preserve shx_file_bytes(shx_file_index + 7)
                        ReDim Preserve dbf_file_bytes(dbf_file_index + shapefile_record_length)    'add one line of data for each new record
                        dbf_file_bytes(dbf_file_index) = &H20           'record not deleted flag
                        dbf_file_index = dbf_file_index + 1

                        'write data into each dbf column
                        For col = 0 To numberofdatacolumns
                            ' The coordinate columns are stored as converted decimal text and the
                            ' other columns as their ToString text; an empty cell becomes an empty
                            ' string.
                            If col = LATITUDE_COLUMN Then
                                t2 = row.Cells(col).Value
                                t2 = Convert_Data_2_Decimal(t2)
                            ElseIf col = LONGITUDE_COLUMN Then
                                t2 = row.Cells(col).Value
                                t2 = Convert_Data_2_Decimal(t2)
                            Else
                                If Not IsNothing(row.Cells(col).Value) Then
                                    t2 = row.Cells(col).Value.ToString
                                Else
                                    t2 = ""
                                End If
                            End If
                            ' Values are cut or padded with spaces to the field length. For
                            ' example, 12.5 in an 8-byte field is stored as 12.5 followed by four
                            ' spaces.
                            For i2 = 1 To dbf_field_length(col)               'pad with spaces up to the field length
                                If i2 <= t2.Length Then
                                    dbf_file_bytes((dbf_file_index)) = Asc(Mid(t2, i2, 1))
                                Else
                                    dbf_file_bytes((dbf_file_index)) = &H20
                                End If
                                dbf_file_index = dbf_file_index + 1
                            Next i2
                        Next col

                        'shx record offset
                        temp_bytes = (ReverseBytes(BitConverter.GetBytes(50 + ((recordnumber - 1) * 14))))
                        For Each onebyte As Byte In temp_bytes
                            shx_file_bytes(shx_file_index) = onebyte
                            shx_file_index = shx_file_index + 1
                        Next
                        temp_bytes = ReverseBytes(BitConverter.GetBytes(recordnumber))              'record number
                        For Each onebyte As Byte In temp_bytes
                            shape_file_bytes(shape_file_index) = onebyte
                            shape_file_index = shape_file_index + 1
                        Next
                        ' Ten words are 20 bytes: the 4-byte shape type plus two 8-byte
                        ' coordinates. The same value also fills the second half of the shx entry.
                        temp_bytes = ReverseBytes(BitConverter.GetBytes(10))                                        'content length
                        For Each onebyte As Byte In temp_bytes
                            shape_file_bytes(shape_file_index) = onebyte
                            shx_file_bytes(shx_file_index) = onebyte
                            shx_file_index = shx_file_index + 1
                            shape_file_index = shape_file_index + 1
                        Next

                        temp_bytes = BitConverter.GetBytes(1)                                                       'shape type write point
                        For Each onebyte As Byte In temp_bytes
                            shape_file_bytes(shape_file_index) = onebyte
                            shape_file_index = shape_file_index + 1
                        Next

                        ' The string returned by the conversion is converted to Double implicitly,
                        ' so unrecognized decimal-degree text gives a coordinate of -1, and that
                        ' value also enters the bounding box.
                        xlow = Convert_Data_2_Decimal(row.Cells(LONGITUDE_COLUMN).Value)
                        If minx > xlow Then
                            minx = xlow
                        End If
                        If maxx < xlow Then
                            maxx = xlow
                        End If
                        temp_bytes = BitConverter.GetBytes(xlow)
                        For Each onebyte As Byte In temp_bytes
                            shape_file_bytes(shape_file_index) = onebyte
                            shape_file_index = shape_file_index + 1
                        Next

                        ylow = Convert_Data_2_Decimal(row.Cells(LATITUDE_COLUMN).Value)
                        If miny > ylow Then
                            miny = ylow
                        End If
                        If maxy < ylow Then
                            maxy = ylow
                        End If
                        temp_bytes = BitConverter.GetBytes(ylow)
                        For Each onebyte As Byte In temp_bytes
                            shape_file_bytes(shape_file_index) = onebyte
                            shape_file_index = shape_file_index + 1
                        Next

                        recordnumber = recordnumber + 1                                                        'go to next line
                    End If
                Next row



                ' recordnumber is 1 larger than actual record count

                shape_file_length = CInt((shape_file_index + 1) / 2)     'file length in 16 bit words
                ' Each shx entry is 8 bytes, so N records give 50 + 4N words. recordnumber is one
                ' past the count, hence the - 1.
                shx_file_length = CInt((100 + (recordnumber - 1) * 8) / 2)
                ' The record count goes into dbf offset 4, the slot left open when the header was
                ' built.
                dbf_file_index = 4
                temp_bytes = BitConverter.GetBytes(recordnumber - 1)              'dbf record count
                For Each onebyte As Byte In temp_bytes
                    dbf_file_bytes(dbf_file_index) = onebyte
                    dbf_file_index = dbf_file_index + 1
                Next
                shape_file_index = 24
                temp_bytes = ReverseBytes(BitConverter.GetBytes(shape_file_length))
                For Each onebyte As Byte In temp_bytes
                    shape_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                ' shape_file_index is reused as the shx position, since the file length sits at
                ' byte 24 in both headers.
                shape_file_index = 24
                temp_bytes = ReverseBytes(BitConverter.GetBytes(shx_file_length))
                For Each onebyte As Byte In temp_bytes
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                ' The bounding box fills bytes 36 to 67 in the order minimum x, minimum y, maximum
                ' x, maximum y. The remaining header bytes up to 99 stay zero.
                shape_file_index = 36
                temp_bytes = BitConverter.GetBytes(minx)
                For Each onebyte As Byte In temp_bytes
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                temp_bytes = BitConverter.GetBytes(miny)
                For Each onebyte As Byte In temp_bytes
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                temp_bytes = BitConverter.GetBytes(maxx)
                For Each onebyte As Byte In temp_bytes
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next
                temp_bytes = BitConverter.GetBytes(maxy)
                For Each onebyte As Byte In temp_bytes
                    shape_file_bytes(shape_file_index) = onebyte
                    shx_file_bytes(shape_file_index) = onebyte
                    shape_file_index = shape_file_index + 1
                Next

                'write .shp file; .shx, .dbf and .prj files are named after the file selected in the save file dialog box
                Try
                    StatusLabel.Text = "Saving .shp file"
                    StatusLabel.Update()

                    ' Each file is written in its own Try, so a failure on one file still lets the
                    ' others be written.
                    My.Computer.FileSystem.WriteAllBytes(SaveFileDialog1.FileName, shape_file_bytes, False)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

                'write shx file
                shxproperfilename = Replace(SaveFileDialog1.FileName, ".shp", ".shx")
                Try
                    StatusLabel.Text = "Saving .shx file"
                    StatusLabel.Update()

                    My.Computer.FileSystem.WriteAllBytes(shxproperfilename, shx_file_bytes, False)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try


                'Write .dbf file
                dbfproperfilename = Replace(SaveFileDialog1.FileName, ".shp", ".dbf")
                Try
                    StatusLabel.Text = "Saving .dbf file"
                    StatusLabel.Update()
                    My.Computer.FileSystem.WriteAllBytes(dbfproperfilename, dbf_file_bytes, False)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                'write projection wgs 84

                Dim proj_prj_filename As String
                proj_prj_filename = Replace(SaveFileDialog1.FileName, ".shp", ".prj")

                Try
                    StatusLabel.Text = "Saving .prj file"
                    StatusLabel.Update()
                    Dim projsw As StreamWriter
                    projsw = New StreamWriter(proj_prj_filename, False)
                    projsw.WriteLine("GEOGCS[" & Chr(34) & "GCS_WGS_1984" & Chr(34) & ",DATUM[" & Chr(34) & "D_WGS_1984" & Chr(34) & ",SPHEROID[" & Chr(34) & "WGS_84" & Chr(34) & ",6378137,298.257223563]],PRIMEM[" & Chr(34) & "Greenwich" & Chr(34) & ",0.0],UNIT[" & Chr(34) & "Degree" & Chr(34) & ",0.0174532925199433]]")
                    projsw.Close()
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try

                StatusLabel.Text = ""

                ' recordnumber is one past the number of exported rows, so this reports the count
                ' actually written.
                MsgBox((recordnumber - 1).ToString & " Records Written to " & SaveFileDialog1.FileName)
            End If

        End If
    End Sub


    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        LogInfoDialog.ShowDialog()
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        ' CenterParent places the dialog over the window that owns it, so it opens centred on this
        ' form rather than at a default screen position.
        Com_Port_Dialog.StartPosition = FormStartPosition.CenterParent
        Com_Port_Dialog.ShowDialog()
    End Sub


    Private Sub Button8_Click(sender As System.Object, e As System.EventArgs) Handles Button8.Click
        KML_Options.StartPosition = FormStartPosition.CenterParent
        KML_Options.ShowDialog()
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        CSV_Options.StartPosition = FormStartPosition.CenterParent
        CSV_Options.ShowDialog()

    End Sub

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        About_Dialog.StartPosition = FormStartPosition.CenterParent
        About_Dialog.ShowDialog()
    End Sub
End Class
