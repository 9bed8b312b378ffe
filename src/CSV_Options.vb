''' <summary>
''' Chooses how delimited files split: comma, semicolon, or the regional default. On load it reads
''' csv_options.txt under app_data_files_location and checks the matching radio button. OK creates
''' the folder if needed and writes one REGIONAL_ENCODING line to that file. Cancel closes without
''' writing, so the earlier choice stands.
''' </summary>
Public Class CSV_Options
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes the REGIONAL_ENCODING value that ParseHeaderandRecords and Button5_Click read.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        DialogResult = Windows.Forms.DialogResult.OK
        If My.Computer.FileSystem.DirectoryExists(app_data_files_location) = False Then
            My.Computer.FileSystem.CreateDirectory(app_data_files_location)
        End If

        ' A StreamWriter opened without append replaces the file, so the single line written below
        ' is the only setting left in it.
        Dim sw As IO.StreamWriter = New IO.StreamWriter(app_data_files_location & "\csv_options.txt")
        If RadioButton2.Checked = True Then
            sw.WriteLine("REGIONAL_ENCODING=COMMA")
        ElseIf RadioButton3.Checked = True Then
            sw.WriteLine("REGIONAL_ENCODING=SEMICOLON")
        Else
            sw.WriteLine("REGIONAL_ENCODING=DEFAULT")
        End If
        sw.Close()

        Me.Close()
    End Sub

    Private Sub CSV_Options_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim content$ = ""
        If My.Computer.FileSystem.FileExists(app_data_files_location & "\csv_options.txt") = True Then
            content = My.Computer.FileSystem.ReadAllText(app_data_files_location & "\csv_options.txt")
        End If
        ' With no saved file, the delimiter follows the regional settings.
        RadioButton2.Checked = content.Contains("REGIONAL_ENCODING=COMMA")
        RadioButton3.Checked = content.Contains("REGIONAL_ENCODING=SEMICOLON")
        ' Default is checked whenever neither marker is found, including a missing file or an
        ' unrecognised value, so one choice is always selected.
        RadioButton1.Checked = Not (RadioButton2.Checked Or RadioButton3.Checked)
    End Sub
End Class
