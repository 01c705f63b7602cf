''' <summary>
''' Pins down M16C's loading of Motorola S-records and its page bookkeeping. SetMotData returns 0
''' for a stored S2 record and 1 for an empty line or one not starting with S. It returns 2 for S1
''' and S3 records, and 3 for S0, S9 and a malformed record. OpenBinFile stores only S2 data and
''' clears MOT_LOADED when a line lacks the leading S. GetCS sums bytes over an inclusive range, and
''' GetWriteCount counts the 1 KB pages that hold written data.
''' </summary>
Public Class M16CTests

    <Fact>
    Public Sub SetMotDataResults()
        Dim cpu As New M16C
        Assert.Equal(1, cpu.SetMotData("X214080000FF"))
        Assert.Equal(1, cpu.SetMotData(""))
        Assert.Equal(2, cpu.SetMotData("S1130100000102030405060708090A0B0C0D0E0F73"))
        Assert.Equal(2, cpu.SetMotData("S3150008100000112233445566778899AABBCCDDEEFFDA"))
        Assert.Equal(3, cpu.SetMotData("S00E0000706C616365686F6C6465726E"))
        Assert.Equal(3, cpu.SetMotData("S9030000FC"))
        Assert.Equal(3, cpu.SetMotData("SX"))
        ' Count 07 is three address bytes, three data bytes and the checksum, so C0 FF EE land at
        ' &HA1234 to &HA1236. &HA1237 is not written and reads &HFF.
        Assert.Equal(0, cpu.SetMotData("S2070A1234C0FFEEFB"))
        Assert.Equal(&HC0, cpu(&HA1234))
        Assert.Equal(&HFF, cpu(&HA1235))
        Assert.Equal(&HEE, cpu(&HA1236))
        Assert.Equal(&HFF, cpu(&HA1237))
    End Sub

    <Fact>
    Public Sub OpenBinFileLoadsS2RecordsOnly()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, {
            "S00E0000706C616365686F6C6465726E",
            "S1130100000102030405060708090A0B0C0D0E0F73",
            "S214080000000102030405060708090A0B0C0D0E0F6B",
            "S3150008100000112233445566778899AABBCCDDEEFFDA",
            "S804080000F3",
            "S9030000FC"}, Text.Encoding.GetEncoding("shift_jis"))
        Dim cpu As New M16C
        Assert.True(cpu.OpenBinFile(file))
        Assert.True(cpu.MOT_LOADED)
        Assert.Equal(0, cpu(&H80000))
        Assert.Equal(&HF, cpu(&H8000F))
        Assert.Equal(&HFF, cpu(&H80010))
        ' The S1 and S3 records would put 01 at &H101 and 11 at &H81001, so these values show both
        ' records were skipped.
        Assert.Equal(0, cpu(&H101))
        Assert.Equal(&HFF, cpu(&H81001))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub OpenBinFileRejectsLineWithoutS()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"S214080000000102030405060708090A0B0C0D0E0F6B", ":10000000"})
        Dim cpu As New M16C
        cpu.MOT_LOADED = True
        Assert.False(cpu.OpenBinFile(file))
        Assert.False(cpu.MOT_LOADED)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub RomChecksumAndWriteCount()
        Dim cpu As New M16C
        cpu(&H803FF) = 2
        cpu(&H80800) = 0
        cpu(&H80BFF) = 1
        Assert.Equal(2, cpu(&H803FF))
        ' Both ends of the range count.
        Assert.Equal(&HFF + 2, cpu.GetCS(&H803FE, &H803FF))
        ' &H803FF to &H80BFF is 2049 bytes: three set to 2, 0 and 1, and the other 2046 unwritten
        ' at 255.
        Assert.Equal(2 + 0 + 1 + 255 * 2046L, cpu.GetCS(&H803FF, &H80BFF))
        ' Pages &H80000 and &H80800 hold data, &H80400 and &H80C00 do not.
        Assert.Equal(2, cpu.GetWriteCount(&H80000, &H80C00))
        Assert.Equal(0, cpu.GetWriteCount(&H80400, &H80400))
    End Sub
End Class
