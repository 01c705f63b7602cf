' The serial line to the radio: 115200 bit/s, 8 data bits, no parity, one stop bit,
' no handshake. Each call opens the port named by COMM if it is not open yet.
Module sio
    ' The port name that the user picked (Nothing when none is picked).
    Public COMM As String
    Private port As SerialPort

    Private Function SioOpen() As Boolean
        Try
            If port Is Nothing OrElse Not port.IsOpen Then
                port = New SerialPort(COMM, 115200, Parity.None, 8, StopBits.One)
                port.Handshake = Handshake.None
                port.NewLine = vbCrLf
                port.Open()
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Sends the command with CR LF and returns the reply line without its CR LF,
    ' or "" when the port can't be opened or no reply comes within timeout ms.
    Public Function SioSendData(ByVal command As String, ByVal timeout As Integer) As String
        If SioOpen() = False Then Return ""
        Try
            port.DiscardInBuffer()
            port.ReadTimeout = timeout
            port.Write(command & vbCrLf)
            Return port.ReadLine()
        Catch
            Return ""
        End Try
    End Function

    ' Writes sendSize bytes of sendBuff and reads exactly retSize bytes into retBuff;
    ' True when they all came within timeout ms.
    Public Function SioSendBinData(ByVal sendBuff() As Byte, ByVal retBuff() As Byte, ByVal sendSize As Integer, ByVal retSize As Integer, ByVal timeout As Integer) As Boolean
        If SioOpen() = False Then Return False
        Try
            Dim limit As Date = Now.AddMilliseconds(timeout)
            Dim got As Integer = 0
            port.DiscardInBuffer()
            port.Write(sendBuff, 0, sendSize)
            Do While got < retSize
                port.ReadTimeout = Math.Max(1, CInt((limit - Now).TotalMilliseconds))
                got += port.Read(retBuff, got, retSize - got)
            Loop
            Return True
        Catch
            Return False
        End Try
    End Function

    ' Closes the port if it is open.
    Public Sub SioClose()
        If port IsNot Nothing AndAlso port.IsOpen Then port.Close()
    End Sub
End Module
