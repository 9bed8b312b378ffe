Imports System.Xml.Linq

''' <summary>
''' Opens a four-record CSV and saves it as delimited text, KML and a shapefile, then checks the
''' written text and bytes against the records. Where an export depends on saved options, the option
''' dialog is answered first.
''' </summary>
Public Class ExportTests
    Inherits ProgramTest

    ' Latitude and longitude as decimal degrees, degrees and decimal minutes, degrees minutes
    ' seconds, and a record with no fix. The first has an entrance angle of 0, the third no
    ' measured value.
    Private ReadOnly records As String = DataFile("records.csv",
        "1,3.1,0,0.2,0.31,0.316,2026-05-04 10:15:00,Sign A,21,40,45.1234N,122.6543W,5",
        "2,2.4,88.76,0.2,0.312,0.318,2026-05-04 10:20:00,Sign B,22,41,45 07.4040'N,122 39.2580'W,8",
        "3,,88.76,0.33,0.305,0.311,2026-05-04 10:25:00,Sign C,22,44,33 51' 54.0S,151 12' 36.0E,6",
        "4,2.9,88.76,0.2,0.3,0.31,2026-05-04 10:30:00,No Fix,22,44,0 00' 0.00N,0 00' 0.00E,0")

    Private Function Rows() As Object()()
        ' Each row of the selected tab's grid is returned as an array of its cell values, so whole
        ' grids can be compared.
        Return Run(Function() Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value).ToArray).ToArray)
    End Function

    ''' <summary>Opens the records through Open File, then saves them through Save File.</summary>
    Private Function Export(ByVal name As String, ByVal filter As Integer) As String
        Answer(Choose(records))
        Run(Sub() Forms.Form1.Button4.PerformClick())
        ' filter is the save dialog's type index: these tests use 1 for delimited text, 4 for KML
        ' and 5 for shapefile.
        Return Save_As(name, filter)
    End Function

    Private Function Save_As(ByVal name As String, ByVal filter As Integer) As String
        Dim saved = Path.Combine(Work, name)
        ' Deleting first stops a file left by an earlier run from passing the checks.
        File.Delete(saved)
        Answer(Choose(saved, filter))
        Run(Sub() Forms.Form1.Button5.PerformClick())
        Return saved
    End Function

    Private Sub Set_Kml_Options()
        Answer(Sub(f)
                   With Forms.KML_Options
                       .CheckBox1.Checked = True
                       .NumericUpDown1.Value = 2.5D
                       ' Index 7 is the eighth column, the one holding "Sign A", so the placemarks
                       ' are named from it. The saved TITLECOLUMN=7 and the "Comment" shown on
                       ' reopening both come from this index.
                       .ComboBox1.SelectedIndex = 7
                       Click(.OK_Button)
                   End With
               End Sub)
        Run(Sub() Forms.Form1.Button8.PerformClick())
    End Sub

    <Fact>
    Public Sub Text_Export_Uses_The_Csv_Delimiter_And_Opens_Again()
        ' The answers are used in click order: Open File takes the records first, then CSV Options
        ' switches to semicolon. The save below therefore uses the semicolon.
        Answer(Choose(records), Sub(f)
                                    Forms.CSV_Options.RadioButton3.Checked = True
                                    Click(Forms.CSV_Options.OK_Button)
                                End Sub)
        Run(Sub()
                Forms.Form1.Button4.PerformClick()
                Forms.Form1.Button9.PerformClick()
            End Sub)
        ' Saved over the file just opened, as the save dialog's replace question allows.
        Dim saved = records
        Answer(Choose(saved, 1))
        Run(Sub() Forms.Form1.Button5.PerformClick())
        Dim written = Rows()

        Dim lines = File.ReadAllLines(saved)
        Assert.Equal(String.Join(";", columnheaders), lines(0))
        ' lines(0) is the header, so lines(2) is record 2. The timestamp is compared through the
        ' grid value's ToString because its text depends on the culture.
        Assert.Equal("2;2.4;88.76;0.2;0.312;0.318;" & written(1)(6).ToString & ";Sign B;22;41;45 07.4040'N;122 39.2580'W;8", lines(2))

        Answer(Choose(saved))
        Run(Sub() Forms.Form1.Button4.PerformClick())
        ' Read back, the header line becomes an extra first row. Skipping it leaves exactly the
        ' rows that were saved.
        Assert.Equal(written, Rows.Skip(1))
    End Sub

    <Fact>
    Public Sub Kml_Export_Places_Each_Record_With_A_Fix()
        File.AppendAllLines(records, {"5,2.9"})             'a short line leaves the position unset
        Set_Kml_Options()
        Dim kml = XDocument.Load(Export("records.kml", 4))
        ' Only records 1 to 3 are counted: record 4 sits at 0,0 and the appended short record 5
        ' has no position.
        Assert.Equal("3 Records Written to " & Path.Combine(Work, "records.kml"), Messages.Last)

        Dim ns As XNamespace = "http://www.opengis.net/kml/2.2"
        Dim placemarks = kml.Descendants(ns + "Placemark").ToArray
        Assert.Equal({"Sign A", "Sign B", "Sign C"}, placemarks.Select(Function(p) p.Element(ns + "name").Value))
        ' With a threshold of 2.5, record 1's 3.1 is expected green, record 2's 2.4 red, and
        ' record 3, which has no measured value, yellow.
        Assert.Equal({"#Style-Green", "#Style-Red", "#Style-Yellow"}, placemarks.Select(Function(p) p.Element(ns + "styleUrl").Value))
        Assert.StartsWith("Record Number=1" & vbLf, placemarks(0).Element(ns + "description").Value.Trim)

        ' KML puts longitude first. Record 2 gives 45 + 7.404/60 = 45.1234 and 122 + 39.258/60 =
        ' 122.6543, matching record 1. Record 3 gives 33 + 51/60 + 54/3600 = 33.865 south and 151
        ' + 12/60 + 36/3600 = 151.21 east.
        Dim expected = {{-122.6543, 45.1234}, {-122.6543, 45.1234}, {151.21, -33.865}}
        For i = 0 To 2
            Dim point = placemarks(i).Descendants(ns + "Point").Single.Value.Trim.Split(","c)
            Assert.Equal(expected(i, 0), CDbl(point(0)), 3)
            Assert.Equal(expected(i, 1), CDbl(point(1)), 3)
            Assert.Equal(37, placemarks(i).Descendants(ns + "LineString").Single.Element(ns + "coordinates").Value.Trim.Split(vbLf).Length)
        Next
    End Sub

    <Fact>
    Public Sub Shapefile_Export_Writes_The_Points_And_Their_Fields()
        File.AppendAllLines(records, {"5,2.9"})             'a short line leaves the position unset
        Dim shp = File.ReadAllBytes(Export("records.shp", 5))
        Dim shx = File.ReadAllBytes(Path.Combine(Work, "records.shx"))
        Dim dbf = File.ReadAllBytes(Path.Combine(Work, "records.dbf"))
        Assert.StartsWith("GEOGCS[""GCS_WGS_1984""", File.ReadAllText(Path.Combine(Work, "records.prj")))

        ' Shapefile headers mix byte orders: file code, file length and record headers are
        ' big-endian, while version, shape type and coordinates are little-endian and read with
        ' BitConverter.
        Dim big_endian = Function(b() As Byte, at As Integer) CInt(b(at)) << 24 Or CInt(b(at + 1)) << 16 Or CInt(b(at + 2)) << 8 Or b(at + 3)
        For Each file In {shp, shx}
            Assert.Equal(9994, big_endian(file, 0))
            ' The file length is counted in 16-bit words, hence the byte length divided by 2.
            Assert.Equal(file.Length \ 2, big_endian(file, 24))
            Assert.Equal(1000, BitConverter.ToInt32(file, 28))
            Assert.Equal(1, BitConverter.ToInt32(file, 32))
            ' The bounding box runs Xmin, Ymin, Xmax, Ymax over the three written points: the west
            ' longitude, the south latitude, the east longitude and the north latitude.
            Assert.Equal({-122.6543, -33.865, 151.21, 45.1234}, Enumerable.Range(0, 4).Select(Function(k) Math.Round(BitConverter.ToDouble(file, 36 + 8 * k), 4)))
        Next
        ' A 100-byte header, then 28 bytes per point: an 8-byte record header, a 4-byte shape type
        ' and two 8-byte doubles. The index holds 8 bytes per record.
        Assert.Equal(100 + 3 * 28, shp.Length)
        Assert.Equal(100 + 3 * 8, shx.Length)
        ' For record k this reads the big-endian record number at 100 + 28k, the shape type at
        ' 108, x at 112 and y at 120.
        Dim points = Enumerable.Range(0, 3).Select(Function(k) {big_endian(shp, 100 + 28 * k), BitConverter.ToInt32(shp, 108 + 28 * k), Math.Round(BitConverter.ToDouble(shp, 112 + 28 * k), 3), Math.Round(BitConverter.ToDouble(shp, 120 + 28 * k), 3)})
        Assert.Equal({New Double() {1, 1, -122.654, 45.123}, New Double() {2, 1, -122.654, 45.123}, New Double() {3, 1, 151.21, -33.865}}, points)
        ' The first index entry gives its record's offset in words: 50 words is byte 100, straight
        ' after the header.
        Assert.Equal(50, big_endian(shx, 100))

        Assert.Equal(3, BitConverter.ToInt32(dbf, 4))
        ' The header length is 32 bytes, plus 32 per field descriptor for 13 fields, plus 1
        ' terminator byte: 449.
        Assert.Equal(32 + 13 * 32 + 1, BitConverter.ToInt16(dbf, 8))
        ' Each descriptor holds an 11-byte zero-padded name, its type letter at byte 11 and its
        ' length at byte 16.
        Dim fields = Enumerable.Range(0, 13).Select(Function(k) Text.Encoding.ASCII.GetString(dbf, 32 + 32 * k, 11).TrimEnd(ChrW(0)) & ":" & ChrW(dbf(43 + 32 * k)) & dbf(48 + 32 * k))
        Assert.Equal(Enumerable.Range(0, 13).Select(Function(k) dbf_field_name(k) & ":C" & dbf_field_length(k)), fields)
        ' Each record starts with a one-byte deletion flag, so the record is one byte longer than
        ' shapefile_record_length and the text below begins with a space.
        Dim first_record = Text.Encoding.ASCII.GetString(dbf, 32 + 13 * 32 + 1, shapefile_record_length + 1)
        Assert.Equal(" 1   3.1 0   0.2 0.31  0.316 ", first_record.Substring(0, 29))
        Assert.Contains("45.1234    -122.6543  5   ", first_record)
    End Sub

    <Fact>
    Public Sub Kml_Options_Are_Saved_And_Shown_Again()
        Set_Kml_Options()
        Assert.Equal("KML_GPS_ACCURACY=1" & vbCrLf & "Pass Threshold=2.5" & vbCrLf & "TITLECOLUMN=7" & vbCrLf, File.ReadAllText(app_data_files_location & "\kml_options.txt"))

        ' Restarting means the dialog must rebuild its state from kml_options.txt rather than from
        ' the earlier instance.
        Start_Program()
        Answer(Sub(f)
                   With Forms.KML_Options
                       Assert.True(.CheckBox1.Checked)
                       Assert.Equal(2.5D, .NumericUpDown1.Value)
                       Assert.Equal("Comment", .ComboBox1.Text)
                       Click(.Button2)
                   End With
               End Sub)
        Run(Sub() Forms.Form1.Button8.PerformClick())
    End Sub

    <Fact>
    Public Sub Log_Info_Shows_Conversion_Errors_Until_Cleared()
        Answer(Choose(records), Sub(f)
                                    ' Record 3 has an empty measured value, so opening the file
                                    ' logs that field under the file name and record number.
                                    Assert.Contains("records.csv Record 3,Measured Value", Forms.LogInfoDialog.RichTextBox1.Text)
                                    Forms.LogInfoDialog.Button1.PerformClick()
                                    Assert.Equal(" ", Forms.LogInfoDialog.RichTextBox1.Text)
                                    Click(Forms.LogInfoDialog.OK_Button)
                                End Sub)
        Run(Sub()
                Forms.Form1.Button4.PerformClick()
                Forms.Form1.Button6.PerformClick()
            End Sub)
        ' Clearing in the dialog also resets the shared log_info_string, not just the text box.
        Assert.Equal(" ", log_info_string)
    End Sub
End Class
