''' <summary>
''' Shared global state for the program: the serial port and its name, the app data path, timeouts,
''' and per-column metadata arrays indexed 0 to numberofdatacolumns. Initialize_vars fills the
''' column arrays and derives shapefile_record_length from the dbf field lengths.
''' Read_Last_Serial_Port lists the current ports in Com_Port_Dialog and sets port2use from
''' serial_port.txt, and it must run before openserialport, which opens whatever port2use names.
''' </summary>
Module Module1
    Public log_info_string As String

#Region "Serial Port Globals"
    Public _serialPort As IO.Ports.SerialPort
    Public port2use As String
#End Region


    Public app_path As String
    Public shapefile_record_length As Integer 'sum of dbf_field_length


    Public datagridobject As Object 'changed from Public with theDataTable datatype 5/7/2013

    ''' <summary>
    ''' These indices sit among the literal indices 0 to 12 used in Initialize_vars, so changing
    ''' them would make two columns share a slot.
    ''' </summary>
    Public Const LATITUDE_COLUMN As Integer = 10
    Public Const LONGITUDE_COLUMN As Integer = 11

    Public app_data_files_location$ = "c:\Documents and Settings\All Users\Application Data\ElteFen\Lordavio"

    Public numberofdatacolumns As Integer = 12
    ''' <summary>
    ''' The bound is read once when the module initializes, giving 13 elements (0 to 12); changing
    ''' numberofdatacolumns afterwards does not resize these arrays.
    ''' </summary>
    Public columnheaders(numberofdatacolumns) As String
    Public columnnames(numberofdatacolumns) As String
    Public columntooltips(numberofdatacolumns) As String
    Public dbf_field_length(numberofdatacolumns) As Integer
    Public dbf_field_name(numberofdatacolumns) As String
    Public columnsorttype(numberofdatacolumns) As System.Type

    Public standard_timeout As Integer = 1000 'different wait timeouts depending on what is being done. Only one used now
    Public medium_timeout As Integer = 2000
    Public long_timeout As Integer = 10000
    Public Function openserialport() As Integer
        _serialPort = New IO.Ports.SerialPort
        _serialPort.Encoding = System.Text.Encoding.Default
        _serialPort.PortName = port2use
        _serialPort.BaudRate = 115200
        _serialPort.Parity = IO.Ports.Parity.None
        _serialPort.DataBits = 8
        _serialPort.StopBits = IO.Ports.StopBits.One
        _serialPort.Handshake = IO.Ports.Handshake.None
        _serialPort.WriteTimeout = 750
        _serialPort.ReadTimeout = standard_timeout
        ' ReadLine and WriteLine on the port use CR LF as the line terminator.
        _serialPort.NewLine = vbNewLine

        ' Returns 0 when the port opens; any failure shows a message and returns -1, and
        ' _serialPort still holds the unopened object.
        Try
            _serialPort.Open()
            Return 0
        Catch ex As Exception
            MsgBox("Serial Port Not Available")
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Reverses the caller's array in place and returns that same array. The For limit is evaluated
    ''' once from the starting highCtr, so decrementing highCtr inside the loop does not shorten it.
    ''' For length 4, highCtr=3 and ctr runs 0 to 1, swapping 0 with 3 and then 1 with 2. For length
    ''' 5, ctr runs 0 to 2 and the middle element swaps with itself.
    ''' </summary>
    Public Function ReverseBytes(ByVal inArray() As Byte) As Byte()
        Dim temp As Byte
        Dim highCtr As Integer = inArray.Length - 1

        For ctr As Integer = 0 To highCtr \ 2
            temp = inArray(ctr)
            inArray(ctr) = inArray(highCtr)
            inArray(highCtr) = temp
            highCtr -= 1
        Next
        Return inArray
    End Function
'/*-------------------------------------------------------*/
    Public Sub Initialize_vars()
        ' All six arrays must be filled before any code reads column metadata; each index
        ' describes the same column in every array.
        columnheaders(0) = "Record Number"
        columnheaders(1) = "Measured Value"
        columnheaders(2) = "Entrance Angle"
        columnheaders(3) = "Observation Angle"
        columnheaders(4) = "CIE1931 X"
        columnheaders(5) = "CIE1931 Y"
        columnheaders(6) = "Date-Time"
        columnheaders(7) = "Comment"
        columnheaders(8) = "Temperature"
        columnheaders(9) = "Humidity"
        columnheaders(LATITUDE_COLUMN) = "Latitude"
        columnheaders(LONGITUDE_COLUMN) = "Longitude"
        columnheaders(12) = "GPS Accuracy"

        columnnames(0) = "Rec_Num"
        columnnames(1) = "Meas_Val"
        columnnames(2) = "Ent_Ang"
        columnnames(3) = "Obs_Ang"
        columnnames(4) = "CIE_X"
        columnnames(5) = "CIE_Y"
        columnnames(6) = "Date_Time"
        columnnames(7) = "Comment"
        columnnames(8) = "Temperature"
        columnnames(9) = "Humidity"
        columnnames(LATITUDE_COLUMN) = "Latitude"
        columnnames(LONGITUDE_COLUMN) = "Longitude"
        columnnames(12) = "Accuracy"

        columntooltips(0) = "Record Number"
        columntooltips(1) = "Measured Value"
        columntooltips(2) = "Entrance Angle"
        columntooltips(3) = "Observation Angle"
        columntooltips(4) = "CIE1931 X"
        columntooltips(5) = "CIE1931 Y"
        columntooltips(6) = "Date-Time"
        columntooltips(7) = "Comment"
        columntooltips(8) = "Temperature"
        columntooltips(9) = "Humidity"
        columntooltips(LATITUDE_COLUMN) = "Latitude"
        columntooltips(LONGITUDE_COLUMN) = "Longitude"
        columntooltips(12) = "GPS Accuracy"

        columnsorttype(0) = GetType(Integer)
        columnsorttype(1) = GetType(Double)
        columnsorttype(2) = GetType(Double)
        columnsorttype(3) = GetType(Double)
        columnsorttype(4) = GetType(Double)
        columnsorttype(5) = GetType(Double)
        columnsorttype(6) = GetType(DateTime)
        columnsorttype(7) = GetType(String)
        columnsorttype(8) = GetType(Integer)
        columnsorttype(9) = GetType(Integer)
        columnsorttype(LATITUDE_COLUMN) = GetType(String)
        columnsorttype(LONGITUDE_COLUMN) = GetType(String)
        columnsorttype(12) = GetType(Integer)

        dbf_field_name(0) = "Rec_Num"
        dbf_field_name(1) = "Meas_Val"
        dbf_field_name(2) = "Ent_Ang"
        dbf_field_name(3) = "Obs_Ang"
        dbf_field_name(4) = "CIE_X"
        dbf_field_name(5) = "CIE_Y"
        dbf_field_name(6) = "Date_Time"
        dbf_field_name(7) = "Comment"
        dbf_field_name(8) = "Temperature"
        dbf_field_name(9) = "Humidity"
        dbf_field_name(LATITUDE_COLUMN) = "Latitude"
        dbf_field_name(LONGITUDE_COLUMN) = "Longitude"
        dbf_field_name(12) = "Accuracy"

        ' These widths total 112 bytes: 4+4+4+4+6+6+25+25+4+4+11+11+4.
        dbf_field_length(0) = 4
        dbf_field_length(1) = 4
        dbf_field_length(2) = 4
        dbf_field_length(3) = 4
        dbf_field_length(4) = 6
        dbf_field_length(5) = 6
        dbf_field_length(6) = 25
        dbf_field_length(7) = 25
        dbf_field_length(8) = 4
        dbf_field_length(9) = 4
        dbf_field_length(LATITUDE_COLUMN) = 11
        dbf_field_length(LONGITUDE_COLUMN) = 11
        dbf_field_length(12) = 4

        ' Resetting to zero first keeps repeated calls from accumulating; the loop sums every
        ' index from 0 to 12, giving 112.
        shapefile_record_length = 0
        For i As Integer = 0 To numberofdatacolumns
            shapefile_record_length += dbf_field_length(i)
        Next
    End Sub

    ''' <summary>
    ''' With no As clause the function returns Object, and it always returns 0; its result is the
    ''' side effect on port2use and on the dialog's list.
    ''' </summary>
    Public Function Read_Last_Serial_Port()

        Dim serial_port_file$ = app_data_files_location & "\serial_port.txt"
        Dim success As Boolean = False
        Com_Port_Dialog.Label2.Text = " "  'clear the port not available message

        'update the serial port ListCheckbox
        Dim allports = IO.Ports.SerialPort.GetPortNames

        'clear out listbox
        Com_Port_Dialog.Com_Port_List.Items.Clear()
        ' The list shows only the ports present at this moment, so a saved port that is now absent
        ' cannot be checked.
        For Each portname As String In allports
            Com_Port_Dialog.Com_Port_List.Items.Add(portname)
        Next

        ' Each comma-separated field that names a listed port gets checked, and port2use becomes
        ' the last such field; with "COM3,COM4" and both ports present, both are checked and
        ' port2use is COM4.
        If My.Computer.FileSystem.FileExists(serial_port_file) = True Then
            Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(serial_port_file)
                MyReader.TextFieldType = FileIO.FieldType.Delimited
                MyReader.SetDelimiters(",")
                Dim currentRow() As String
                Do While Not MyReader.EndOfData
                    Try
                        currentRow = MyReader.ReadFields()
                        For Each Item As String In currentRow

                            If Com_Port_Dialog.Com_Port_List.Items.Contains(Item) = True Then
                                Com_Port_Dialog.Com_Port_List.SetItemChecked(Com_Port_Dialog.Com_Port_List.Items.IndexOf(Item), True)
                                port2use = Item
                                success = True
                            End If
                        Next
                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                        ' A malformed line is reported and skipped, and reading continues with the
                        ' next line.
                        MsgBox("Line " & ex.Message & "is not valid and will be skipped.")
                    End Try
                Loop
            End Using
        End If

        If success = False Then
            ' Fallback when the file is missing or none of its fields names a current port.
            port2use = "COM0"
        End If
        Return 0
    End Function

End Module
