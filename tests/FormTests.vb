' Form1 as the program starts it; the flash and settings tests need the stand-in radio
' (stubs/with-radio sets RADIO_PORT and RADIO_LOG).
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FormTests

    ''' <summary>
    ''' Member reaches the form's and application's non-public instance members by reflection. It
    ''' passes method, field and property flags in one InvokeMember call, so the same helper can
    ''' call OnCreateMainForm and also read the cpu field or the MainForm property.
    ''' </summary>
    Private Shared Function Member(ByVal obj As Object, ByVal name As String, ParamArray args() As Object) As Object
        Return obj.GetType().InvokeMember(name, BindingFlags.NonPublic Or BindingFlags.Instance Or
            BindingFlags.InvokeMethod Or BindingFlags.GetField Or BindingFlags.GetProperty, Nothing, obj, args)
    End Function

    Private Shared Function RadioPort() As String
        Dim port As String = Environment.GetEnvironmentVariable("RADIO_PORT")
        ' The settings and flash tests stop here with a clear message when RADIO_PORT is unset or
        ' empty, rather than talking to no port.
        Assert.False(String.IsNullOrEmpty(port), "run the tests with stubs/with-radio")
        Return port
    End Function

    <Fact>
    Public Sub ProgramStartsForm1()
        Dim app As New Global.DJX11_Flash_win7.My.MyApplication
        Member(app, "OnCreateMainForm")
        Dim form As Form1 = Member(app, "MainForm")
        form.Show()
        Assert.Equal("DJX11Flashwin7", form.Text)
        ' Both lists are sorted first, so the combo box must hold exactly the system's port names,
        ' in any order.
        Assert.Equal(IO.Ports.SerialPort.GetPortNames().OrderBy(Function(p) p), form.cmbCom.Items.Cast(Of String)().OrderBy(Function(p) p))
        form.Close()
    End Sub

    <Fact>
    Public Sub BuiltInImageIsLoadedAtStart()
        Dim form As New Form1
        form.Show()
        Dim cpu As M16C = Member(form, "cpu")
        Assert.True(form.btnFlash.Enabled)
        Assert.True(cpu.MOT_LOADED)
        For Each line As String In arMOT.Where(Function(l) l.StartsWith("S2"))
            Dim adr As Integer = Convert.ToInt32(line.Substring(4, 6), 16)
            ' The count byte covers three address bytes and one checksum byte, so a record carries
            ' count - 4 data bytes. For "S214080000…", the count &H14 = 20 gives 16 bytes, ix 0 to
            ' 15, read from character 10 on.
            For ix As Integer = 0 To Convert.ToInt32(line.Substring(2, 2), 16) - 5
                Assert.Equal(Convert.ToByte(line.Substring(10 + ix * 2, 2), 16), cpu(adr + ix))
            Next
        Next
        form.Close()
    End Sub

    <Fact>
    Public Sub ChosenPortIsRemembered()
        Dim port As String = RadioPort()
        Dim form As New Form1
        form.Show()
        form.cmbCom.SelectedItem = port
        ' Calling OnDeactivate directly must store the pick in My.Settings.comm, which a new Form1
        ' then selects.
        Member(form, "OnDeactivate", EventArgs.Empty)
        form.Close()
        Assert.Equal(port, Global.DJX11_Flash_win7.My.Settings.comm)

        form = New Form1
        form.Show()
        Assert.Equal(port, form.cmbCom.SelectedItem)
        form.Close()
    End Sub

    <Fact>
    Public Sub FlashWritesBuiltInImageToRadio()
        Dim port As String = RadioPort()
        Dim log As String = Environment.GetEnvironmentVariable("RADIO_LOG")
        Dim form As New Form1
        form.Show()
        form.cmbCom.SelectedItem = port
        ' The log is counted first, so only lines written during this click are compared.
        Dim before As Integer = IO.File.ReadAllLines(log).Length

        form.btnFlash.PerformClick()

        Dim cpu As M16C = Member(form, "cpu")
        Dim expected As New List(Of String) From {"AL", "AL~WHO", "AL~FLASH", "BE"}
        For adr As Integer = &H80000 To &HFEC00 Step 1024
            If cpu.GetWriteCount(adr, adr) = 1 Then expected.Add(String.Format("PG {0:X6} {1}", adr, cpu.GetCS(adr, adr + 1023)))
        Next
        expected.Add("ED")
        ' The five fixed lines plus one PG line per written page. The record at &H9A3F8 runs past
        ' the &H9A400 boundary, so the image touches three pages.
        Assert.Equal(5 + 3, expected.Count)
        Assert.Equal(expected, IO.File.ReadAllLines(log).Skip(before))
        ' After the flash the form must be enabled again and the progress bar hidden.
        Assert.True(form.Enabled)
        Assert.False(form.pbar.Visible)

        ' A page that gets no answer fails the write.
        sio.COMM = "/dev/ttyUSB-none"
        Assert.False(cpu.FlashProgram(&H80000, form.txtFlash, form.pbar))
        form.Close()
    End Sub
End Class
