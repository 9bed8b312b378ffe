' Stand-in for the hand-held instrument at the far end of Lordavio's serial cable. It is not the
' instrument's firmware: it keeps records in memory and answers the commands that Lordavio sends,
' over the pseudo-terminal that socat links to /dev/ttyUSB0, and reports on its standard output
' what it was sent. Usage: mono Instrument.exe <port> <data file>, one record a line, the twelve
' comma-separated fields that follow the record number in Lordavio's grid.
Imports System.IO.Ports

Module Instrument
    Private port As SerialPort
    Private memory As New List(Of String)

    Sub Main(ByVal args() As String)
        memory.AddRange(IO.File.ReadAllLines(args(1)).Where(Function(l) l.Trim <> ""))
        port = New SerialPort(args(0), 115200, Parity.None, 8, StopBits.One)
        port.Encoding = System.Text.Encoding.ASCII
        port.Open()
        Report("ready with " & memory.Count & " records on " & args(0))
        Do
            Dim command As String = ReadCommand()
            Report("command " & command)
            Select Case command
                Case "TRANSFER ALL"
                    For Each record As String In memory
                        Send(record & vbCrLf)
                    Next
                Case "Clear Memory"
                    memory.Clear()
                    Send("Memory Size: " & memory.Count & " Records" & vbCrLf)
                Case "SHOW VER"
                    Send("Instrument stand-in v1.0" & vbLf)
                Case "BEEP"
                    Send("BEEP" & vbLf)
                Case "FIRMWARE"
                    Send("FIRMWARE LOADER READY" & vbLf)
                Case "DISPLAY-CODE"
                    Send("DISPLAY-CODE MODE" & vbCrLf & "Waiting for display files" & vbCrLf)
                    ReceiveDisplayCode()
            End Select
        Loop
    End Sub

    Private Sub Report(ByVal text As String)
        Console.WriteLine(text)
        Console.Out.Flush()
    End Sub

    Private Sub Send(ByVal text As String)
        port.Write(text)
    End Sub

    Private Sub SendByte(ByVal value As Byte)
        port.Write(New Byte() {value}, 0, 1)
    End Sub

    ' A command ends in LF, with or without a CR before it.
    Private Function ReadCommand() As String
        Dim line As New System.Text.StringBuilder
        port.ReadTimeout = SerialPort.InfiniteTimeout
        Do
            Dim b As Integer = port.ReadByte()
            If b = 10 Then Return line.ToString.TrimEnd(ChrW(13))
            line.Append(ChrW(b))
        Loop
    End Function

    ' Takes files as 133-byte packets: 1, block, 255 - block, 128 data bytes, CRC high, CRC low.
    ' Byte 22 ends a file and byte 23 ends the session. While it waits for the first packet it
    ' sends byte 102 every half second. A file "instrument-noise" beside the port, holding N,
    ' stands for a noisy line: the first try of every Nth block of a file arrives damaged.
    Private Sub ReceiveDisplayCode()
        Dim files As New List(Of List(Of Byte))
        Dim current As New List(Of Byte)
        Dim block As Integer = 1
        Dim b As Integer
        Dim noise_file As String = IO.Path.Combine(IO.Path.GetDirectoryName(port.PortName), "instrument-noise")
        Dim noise As Integer = If(IO.File.Exists(noise_file), CInt(IO.File.ReadAllText(noise_file)), 0)
        Dim damaged As Integer = 0
        port.ReadTimeout = 500
        Do
            Try
                b = port.ReadByte()
                Exit Do
            Catch ex As TimeoutException
                SendByte(102)
            End Try
        Loop
        port.ReadTimeout = 5000
        Do
            Select Case b
                Case 1
                    Dim packet(131) As Byte
                    For i As Integer = 0 To 131
                        packet(i) = port.ReadByte()
                    Next
                    Dim data As Byte() = packet.Skip(2).Take(128).ToArray
                    If noise > 0 AndAlso block Mod noise = 0 AndAlso damaged <> block Then
                        damaged = block
                        data(0) = data(0) Xor 1
                    End If
                    If packet(0) = (block And 255) AndAlso packet(1) = 255 - packet(0) AndAlso packet(130) * 256 + packet(131) = Crc16(data) Then
                        current.AddRange(data)
                        block += 1
                        SendByte(6)
                    Else
                        Report("bad packet, block " & packet(0))
                        SendByte(21)
                        SendByte(0)
                    End If
                Case 22
                    ' The last packet of a file is padded with 255.
                    While current.Count > 0 AndAlso current(current.Count - 1) = 255
                        current.RemoveAt(current.Count - 1)
                    End While
                    Report("file " & files.Count & ": " & current.Count & " bytes, CRC " & Crc16(current.ToArray).ToString("X4"))
                    files.Add(current)
                    current = New List(Of Byte)
                    block = 1
                    damaged = 0
                    SendByte(6)
                    SendByte(6)
                Case 23
                    Report("display code received: " & files.Count & " files")
                    Exit Sub
            End Select
            b = port.ReadByte()
        Loop
    End Sub

    ' CRC-16 with polynomial 0x1021 and seed 0, most significant bit first.
    Private Function Crc16(ByVal data() As Byte) As Integer
        Dim crc As Integer = 0
        For Each value As Byte In data
            crc = crc Xor (CInt(value) << 8)
            For bit As Integer = 1 To 8
                If (crc And &H8000) <> 0 Then
                    crc = ((crc << 1) Xor &H1021) And &HFFFF
                Else
                    crc = (crc << 1) And &HFFFF
                End If
            Next
        Next
        Return crc
    End Function
End Module
