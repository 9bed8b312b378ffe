''' <summary>
''' Dialog that saves KML export options to kml_options.txt in app_data_files_location and restores
''' them when it opens. OK writes three lines (the GPS accuracy flag as 1 or 0, the pass threshold,
''' and the title column index), overwriting any earlier file; Cancel closes without writing. Load
''' reads them back by text search rather than by parsing lines, and falls back to defaults when the
''' file does not exist.
''' </summary>
Public Class KML_Options
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        ' The folder is created first so that the StreamWriter below can create the file on the
        ' first save.
        If My.Computer.FileSystem.DirectoryExists(app_data_files_location) = False Then
            My.Computer.FileSystem.CreateDirectory(app_data_files_location)
        End If

        Dim sw As IO.StreamWriter = New IO.StreamWriter(app_data_files_location & "\kml_options.txt")
        ' Lines end in CR LF on every system, since the readers split the values at vbNewLine.
        sw.NewLine = vbCrLf
        If CheckBox1.Checked = True Then
            sw.WriteLine("KML_GPS_ACCURACY=1")
        Else
            sw.WriteLine("KML_GPS_ACCURACY=0")
        End If
        sw.WriteLine("Pass Threshold=" & NumericUpDown1.Value.ToString)
        ' With nothing selected this writes TITLECOLUMN=-1, which the Load loop never matches, so
        ' the combo box keeps its designer default.
        sw.WriteLine("TITLECOLUMN=" & ComboBox1.SelectedIndex.ToString)
        sw.Close()

        Me.Close()
    End Sub


    Private Sub KML_Options_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim content$
        If My.Computer.FileSystem.FileExists((app_data_files_location & "\kml_options.txt")) = True Then
            content = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\kml_options.txt")
            If content.Contains("KML_GPS_ACCURACY=1") = True Then
                CheckBox1.Checked = True
            Else
                CheckBox1.Checked = False
            End If
            If content.Contains("Pass Threshold=") = True Then
                ' 15 is the length of "Pass Threshold=", and LastIndexOf makes the last occurrence
                ' win; for "Pass Threshold=50" CR LF "TITLECOLUMN=2" the substring is "50" CR LF
                ' "TITLECOLUMN=2", and splitting at vbNewLine leaves "50".
                Dim startpos As Integer = content.LastIndexOf("Pass Threshold=") + 15
                Dim thresholdstring As String = content.Substring(startpos)
                Dim ts() As String = Split(thresholdstring, vbNewLine)
                NumericUpDown1.Value = Convert.ToDecimal(ts(0))


            End If
            ' Contains matches prefixes, so a stored 12 matches both d=1 and d=12; the loop runs
            ' upward and the last match wins, which leaves 12 selected.
            For d As Integer = 0 To numberofdatacolumns
                If content.Contains("TITLECOLUMN=" & d.ToString) = True Then
                    ComboBox1.SelectedIndex = d
                End If
            Next
        Else
            ' Defaults used when no options file has been saved yet.
            CheckBox1.Checked = True
            ComboBox1.SelectedIndex = 0
        End If

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged

    End Sub
End Class
