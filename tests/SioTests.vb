Public Class SioTests

    ' With no port picked, or one that is not there, the calls fail without throwing.
    <Fact>
    Public Sub UnavailablePortFailsQuietly()
        Dim buff(1031) As Byte, retBuff(3) As Byte
        For Each port As String In {Nothing, "/dev/ttyUSB-none"}
            sio.COMM = port
            Assert.Equal("", SioSendData("AL", 100))
            Assert.False(SioSendBinData(buff, retBuff, 1032, 4, 100))
            SioClose()
        Next
    End Sub
End Class
