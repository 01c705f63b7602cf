' Stand-in radio: plays the radio's flash loader on the far end of the serial link, as
' the radio itself is a device this machine lacks. It answers AL, AL~WHO and AL~FLASH,
' checks each 1,032-byte frame's checksum and answers BE, PG and ED, and prints one line
' for each command or frame it receives (a page write with its address and data sum).
Module Radio
    Const FRAME_SIZE As Integer = 1032

    Sub Main(ByVal args() As String)
        Dim port As New SerialPort(args(0), 115200, Parity.None, 8, StopBits.One)
        Dim line As String = ""
        port.Open()
        Console.WriteLine("radio: listening on " & args(0))
        Do
            Dim b As Integer = port.ReadByte()
            If b = &HFF AndAlso line = "" Then
                Dim frame(FRAME_SIZE - 1) As Byte
                Dim got As Integer = 1
                frame(0) = b
                Do While got < FRAME_SIZE
                    got += port.Read(frame, got, FRAME_SIZE - got)
                Loop
                ReceiveFrame(port, frame)
            ElseIf b = 10 Then
                ReceiveCommand(port, line.TrimEnd(vbCr))
                line = ""
            Else
                line &= Chr(b)
            End If
        Loop
    End Sub

    Sub ReceiveCommand(ByVal port As SerialPort, ByVal command As String)
        Console.WriteLine(command)
        Select Case command
            Case "AL" : port.Write("OK" & vbCrLf)
            Case "AL~WHO" : port.Write("DJ-X11" & vbCrLf)
            Case "AL~FLASH" : port.Write("CT" & vbCrLf)
        End Select
    End Sub

    ' The last byte is the low 8 bits of the sum of bytes 2 to FRAME_SIZE - 2.
    Sub ReceiveFrame(ByVal port As SerialPort, ByVal frame() As Byte)
        Dim command As String = Chr(frame(2)) & Chr(frame(3))
        Dim cs As Integer = 0, sum As Integer = 0, ix As Integer
        For ix = 2 To FRAME_SIZE - 2
            cs += frame(ix)
            If ix >= 7 Then sum += frame(ix)
        Next
        If (cs And &HFF) <> frame(FRAME_SIZE - 1) Then
            Console.WriteLine(command & " checksum error")
            Return
        End If
        If command = "PG" Then
            Console.WriteLine("PG {0:X6} {1}", frame(4) * 65536 + frame(5) * 256 + frame(6), sum)
        Else
            Console.WriteLine(command)
        End If
        If command = "BE" OrElse command = "PG" OrElse command = "ED" Then port.Write(command & vbCrLf)
    End Sub
End Module
