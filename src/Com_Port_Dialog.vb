Public Class Com_Port_Dialog
    ''' <summary>
    ''' Saves the checked ports as one comma-separated line, the form Read_Last_Serial_Port reads
    ''' back, and lets Read_Last_Serial_Port set port2use from it.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If Com_Port_List.CheckedItems.Count = 0 Then
            Label2.Text = "Serial Port Not Available"
            Exit Sub
        End If
        If My.Computer.FileSystem.DirectoryExists(app_data_files_location) = False Then
            My.Computer.FileSystem.CreateDirectory(app_data_files_location)
        End If

        My.Computer.FileSystem.WriteAllText(app_data_files_location & "\serial_port.txt", Join(Com_Port_List.CheckedItems.Cast(Of String).ToArray, ","), False)
        Read_Last_Serial_Port()

        DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
End Class
