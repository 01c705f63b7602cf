Imports System.Text
Imports System.Threading
Public Class Form1
    ''' <summary>
    ''' The single M16C instance whose ROM image is filled from arMOT at load time and later read
    ''' page by page when flashing.
    ''' </summary>
    Dim cpu As M16C = New M16C

    'フォームのロード時
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = Me.GetType.Assembly.GetName().Name

        'シリアルコンボボックスの設定
        For Each pn As String In My.Computer.Ports.SerialPortNames
            cmbCom.Items.Add(pn)
        Next

        cmbCom.SelectedItem = My.Settings.comm
        ' Copies the restored port into sio.COMM; cmbCom_SelectedIndexChanged keeps it current
        ' after that.
        sio.COMM = cmbCom.SelectedItem

        'MOTの読み込み
        Dim i As Long
        ' Feeds each S-Record line to SetMotData and stops only on return code 1 (a line not
        ' starting with "S"); codes 2 and 3 skip the line and continue.
        For i = 0 To arMOT.Length - 1
            If cpu.SetMotData(arMOT(i)) = 1 Then Exit For
        Next
        ' i equals arMOT.Length only when the loop ran to the end without Exit For, so flashing is
        ' enabled only if every line was accepted; an empty arMOT also gives i = 0 = Length.
        If i = arMOT.Length Then
            cpu.MOT_LOADED = True
            btnFlash.Enabled = True
        End If
    End Sub

    '設定の保存
    Private Sub Form1_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        My.Settings.comm = cmbCom.SelectedItem
    End Sub

    '通信コントロールの有効化/無効化
    Private Sub SetControl(val As Boolean)
        ' Disables the whole form, not only the port controls, so no second click can start while
        ' a flash sequence runs.
        Me.Enabled = val
    End Sub

    '"フラッシュ"ボタンがクリックされた場合
    Private Sub btnFlash_Click(sender As Object, e As EventArgs) Handles btnFlash.Click

        'コントロールを無効にする
        SetControl(False)

        ' The Do...Loop serves as a breakable block: any failed step does Exit Do and falls
        ' through to the error box, while success jumps past it with GoTo; the steps must run in
        ' this order (text handshake, flash mode, erase, program, end).
        Do
        'MCUとの接続
        If SioSendData("AL", 500) <> "OK" Then Exit Do
        If SioSendData("AL~WHO", 500) <> "DJ-X11" Then Exit Do
        If cpu.FlashConnect() = False Then Exit Do

        '全消去
        txtFlash.Text = "Erase"
        ' 512 meets every size threshold in SetFlashModeEraseCommand, so all block entries are
        ' sent.
        If cpu.FlashErase(512) = False Then Exit Do

        'データ書き込み
        pbar.Value = 0
        pbar.Visible = True
        ' &H80000 equals ADR_TOP, so programming starts at the first byte of the upper half of the
        ' ROM image.
        If cpu.FlashProgram(&H80000, txtFlash, pbar) = False Then Exit Do

        '切断
        If cpu.FlashDisconnect() = False Then Exit Do

        '終了
        GoTo FLASH_END
        Loop
        'エラー処理
        MsgBox("ERROR")

' Reached after both success and error, so the port is always closed and the form re-enabled.
FLASH_END:
        'シリアルポートを解放
        SioClose()

        'プログレスバーを非表示
        pbar.Visible = False
        'コントロールを有効に
        SetControl(True)
    End Sub

    'シリアルコンボボックスの変更
    Private Sub cmbCom_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCom.SelectedIndexChanged
        'MCUとの通信ポート設定を記録
        sio.COMM = cmbCom.SelectedItem
    End Sub
End Class

Public Class M16C
    ''' <summary>
    ''' 512 * 1024 = &amp;H80000; everything from here to the end of the 1 MB image is the area that
    ''' InitROM blanks and FlashProgram sends.
    ''' </summary>
    Const ADR_TOP As Long = (512 * 1024)
    ''' <summary>
    ''' One packet is 1032 bytes: two start bytes, two command bytes, payload, and a final checksum
    ''' byte at index 1031.
    ''' </summary>
    Const CMD_SIZE As Integer = 1024 + 8
    Private intRom() As Byte

    Property MOT_LOADED As Boolean = False

    Sub New()
        ' Valid indices are 0 to 1048575; any S-Record address at or above 1024 * 1024 throws on
        ' write.
        ReDim intRom(0 To (1024 * 1024) - 1)
        InitROM()
    End Sub

    'プロパティ-ROMデータ取得/設定
    Default Property ROM(ByVal ix As Long) As Byte
        Get
            Return intRom(ix)
        End Get
        Set(ByVal value As Byte)
            intRom(ix) = value
        End Set
    End Property

    'ROMエリアの初期化
    Public Sub InitROM()
        Dim ix As Long

        ' Only the upper half is set to &HFF; the lower half keeps whatever it held (zeros right
        ' after ReDim).
        For ix = ADR_TOP To (1024 * 1024) - 1
            intRom(ix) = &HFF
        Next
        MOT_LOADED = False
    End Sub

    'チェックサムの取得
    Public Function GetCS(ByVal adrStart As Long, ByVal adrEnd As Long) As Long
        Dim cs As Long = 0
        Dim a As Long

        ' Both ends are inclusive and the sum is not truncated, e.g. 1024 bytes of &HFF give
        ' 261120.
        For a = adrStart To adrEnd
            cs = cs + intRom(a)
        Next
        Return cs

    End Function

    'Flash書き込み回数の取得
    Public Function GetWriteCount(ByVal adrStart As Long, ByVal adrEnd As Long) As Long
        Dim cnt As Long = 0, a As Long
        Dim ix As Integer

        ' Counts 1024-byte pages that contain any non-&HFF byte, the same pages
        ' SetFlashWriteCommand reports as having data; each page reads a to a+1023, which can go
        ' past adrEnd.
        For a = adrStart To adrEnd Step 1024
            For ix = 0 To 1023
                If intRom(a + ix) <> &HFF Then
                    cnt = cnt + 1
                    Exit For
                End If
            Next
        Next
        Return cnt
    End Function

    'Flashモードへ接続
    Public Function FlashConnect() As Boolean
        Dim result As Boolean = False


        ' Succeeds only on the exact reply "CT"; the port is closed after either outcome.
        If SioSendData("AL~FLASH", 500) = "CT" Then result = True

        SioClose()

        Return result

    End Function

    Public Function FlashErase(ByVal intRomSize As Integer) As Boolean
        Dim buff(0 To CMD_SIZE - 1) As Byte
        Dim retBuff(0 To 3) As Byte
        Dim result As Boolean = False

        SetFlashModeEraseCommand(buff, intRomSize)

        ' Erase waits up to 10000, ten times the limit used for program and end packets.
        If SioSendBinData(buff, retBuff, CMD_SIZE, 4, 10000) = True Then
            ' The four reply bytes must repeat the command bytes buff(2) and buff(3), followed by
            ' CR LF.
            If retBuff(0) = &H42 And retBuff(1) = &H45 And retBuff(2) = &HD And retBuff(3) = &HA Then result = True
        End If

        SioClose()

        Return result
    End Function

    Public Function FlashProgram(ByVal lngStartAdr As Long, ByVal txt As TextBox, ByVal pbar As ProgressBar) As Boolean
        Dim buff(0 To CMD_SIZE - 1) As Byte
        Dim retBuff(0 To 3) As Byte
        Dim ix As Long
        Dim result As Boolean = True
        pbar.Value = 0
        ' Scaled to the number of non-blank pages plus one, since only those pages advance the
        ' bar.
        pbar.Maximum = GetWriteCount(lngStartAdr, (ADR_TOP + (1024 * 507))) + 1

        ' The last page starts at &H80000 + 507 * 1024 = &HFEC00, so 508 pages are checked and the
        ' image above &HFEFFF is never sent.
        For ix = lngStartAdr To (ADR_TOP + (1024 * 507)) Step 1024
            ' Pages that are all &HFF return False and are skipped: no packet, no progress step,
            ' no pause.
            If SetFlashWriteCommand(buff, ix) = True Then
                txt.Text = Hex(ix)

                If SioSendBinData(buff, retBuff, CMD_SIZE, 4, 1000) = True Then
                    ' The reply must repeat the write command bytes plus CR LF; a mismatch or a
                    ' failed send stops at that page with result False.
                    If retBuff(0) = &H50 And retBuff(1) = &H47 And retBuff(2) = &HD And retBuff(3) = &HA Then
                    Else
                        result = False
                        Exit For
                    End If
                Else
                    result = False
                    Exit For
                End If
                ' These two lines together advance the bar by exactly one per sent page.
                pbar.Value += 2
                pbar.Value -= 1
                ' A 20 ms pause after every sent page; it runs on the UI thread, so the form does
                ' not repaint meanwhile.
                Thread.Sleep(20)
            End If
        Next
        pbar.Maximum = Math.Max(GetWriteCount(lngStartAdr, (ADR_TOP + (1024 * 507))) - 1, 0)

        SioClose()
        Return result

    End Function

    Public Function FlashDisconnect() As Boolean
        Dim buff(0 To CMD_SIZE - 1) As Byte
        Dim retBuff(0 To 3) As Byte
        Dim result As Boolean = False

        SetFlashModeEndCommand(buff)

        If SioSendBinData(buff, retBuff, CMD_SIZE, 4, 1000) = True Then
            If retBuff(0) = &H45 And retBuff(1) = &H44 And retBuff(2) = &HD And retBuff(3) = &HA Then result = True
        End If

        SioClose()
        Return result

    End Function

    ''' <summary>
    ''' Entry count depends on intRomSize: 512 gives 2+2+2+1 size-dependent entries plus the 5 fixed
    ''' ones, 12 entries ending at index 52; 128 gives 6; below 128 only the 5 fixed ones.
    ''' </summary>
    Private Sub SetFlashModeEraseCommand(ByRef buff() As Byte, ByVal intRomSize As Integer)
        Dim ix As Integer
        Dim cs As Integer


        buff(0) = &HFF
        buff(1) = &HFE
        buff(2) = &H42      'B
        buff(3) = &H45      'E

        ix = 4

        'ブロック消去
        If intRomSize >= 512 Then
            '64KB x 8
            buff(ix + 0) = &H0   '0x00
            buff(ix + 1) = &H8   '0x08
            buff(ix + 2) = &HFF  '0xFF
            buff(ix + 3) = &HFE  '0xFE
            ix += 4
            buff(ix + 0) = &H0   '0x00
            buff(ix + 1) = &H9   '0X09
            buff(ix + 2) = &HFF  '0XFF
            buff(ix + 3) = &HFE  '0XFE
            ix += 4

        End If

        If intRomSize >= 384 Then
            '32KB x 8
            buff(ix + 0) = &H0   '0x00
            buff(ix + 1) = &HA   '0XA
            buff(ix + 2) = &HFF  '0XFF
            buff(ix + 3) = &HFE  '0XFE
            ix += 4
            buff(ix + 0) = &H0   '0x00
            buff(ix + 1) = &HB   '0XB
            buff(ix + 2) = &HFF  '0XFF
            buff(ix + 3) = &HFE  '0XFE
            ix += 4
        End If

        If intRomSize >= 256 Then
            '16KB x 8
            buff(ix + 0) = &H0   '0x00
            buff(ix + 1) = &HC   '0xC
            buff(ix + 2) = &HFF  '0xFF
            buff(ix + 3) = &HFE  '0xFE
            ix += 4
            buff(ix + 0) = &H0   '0X00
            buff(ix + 1) = &HD   '0XD
            buff(ix + 2) = &HFF  '0XFF
            buff(ix + 3) = &HFE  '0XFE
            ix += 4
        End If
        If intRomSize >= 128 Then
            '8KB x 8
            buff(ix + 0) = &H0   '0x00
            buff(ix + 1) = &HE   '0xE
            buff(ix + 2) = &HFF  '0xFF
            buff(ix + 3) = &HFE  '0xFE
            ix += 4
        End If

        buff(ix + 0) = &H0   '0x00
        buff(ix + 1) = &HF   '0xF
        buff(ix + 2) = &H7F  '0x7F
        buff(ix + 3) = &HFE  '0xFE
        ix += 4
        buff(ix + 0) = &H0   '0x00
        buff(ix + 1) = &HF   '0xF
        buff(ix + 2) = &H9F  '0X9F
        buff(ix + 3) = &HFE  '0XFE
        ix += 4
        buff(ix + 0) = &H0   '0x00
        buff(ix + 1) = &HF   '0xF
        buff(ix + 2) = &HBF  '0XBF
        buff(ix + 3) = &HFE  '0XFE
        ix += 4
        buff(ix + 0) = &H0   '0x00
        buff(ix + 1) = &HF   '0xF
        buff(ix + 2) = &HDF  '0XDF
        buff(ix + 3) = &HFE  '0XFE
        ix += 4
        buff(ix + 0) = &H0   '0x00
        buff(ix + 1) = &HF   '0xF
        buff(ix + 2) = &HEF  '0xEF
        buff(ix + 3) = &HFE  '0xFE
        ix += 4

        ' Reuses the current ix, so padding starts right after the last entry and stops before the
        ' checksum byte.
        For ix = ix To CMD_SIZE - 1 - 1
            buff(ix) = &HFF
        Next

        cs = 0
        ' The checksum covers bytes 2 to 1030, skipping the two start bytes, and keeps only the
        ' low 8 bits, e.g. a sum of &H1A3F gives &H3F.
        For ix = 2 To CMD_SIZE - 1 - 1
            cs = cs + buff(ix)
        Next
        buff(CMD_SIZE - 1) = cs And &HFF

    End Sub

    'プログラムデータのFlash書き込みコマンドデータの生成
    '戻り値：True:書き込みデータあり/ False:書き込みデータなし
    Private Function SetFlashWriteCommand(ByRef buff() As Byte, ByVal adr As Long) As Boolean
        Dim ix As Integer
        Dim cs As Integer
        Dim w As String
        Dim buffFlag As Boolean

        buff(0) = &HFF  '0xFF
        buff(1) = &HFE  '0XFE
        buff(2) = &H50  '0X50
        buff(3) = &H47  '0X47

        ix = 4
        w = Hex(adr)
        ' Pads the hex address to six digits, e.g. &H80400 becomes "080400", which buff(4..6)
        ' splits into &H08, &H04, &H00.
        Do While (Len(w) < 6) : w = "0" & w : Loop
        buff(4) = Val("&H" & Mid(w, 1, 2) & "&")
        buff(5) = Val("&H" & Mid(w, 3, 2) & "&")
        buff(6) = Val("&H" & Mid(w, 5, 2) & "&")

        buffFlag = False
        ' Copies the 1024 image bytes of this page into indices 7 to &H406; adr is ByVal, so
        ' advancing it does not touch the caller's loop value.
        For ix = 7 To &H406
            buff(ix) = intRom(adr)
            If buff(ix) <> &HFF Then buffFlag = True
            adr += 1
        Next

        ' The checksum is computed only for a page with data; for a blank page the caller does not
        ' send the buffer.
        If buffFlag = True Then
            'チェックサムの再計算
            cs = 0
            For ix = 2 To &H406
                cs = cs + buff(ix)
            Next
            buff(&H407) = cs And &HFF
        End If

        Return buffFlag

    End Function


    ''' <summary>
    ''' All payload bytes are &amp;HFF, so the checksum is always the same: &amp;H45 + &amp;H44 +
    ''' 1027 * &amp;HFF = 262022, low byte &amp;H86.
    ''' </summary>
    Private Sub SetFlashModeEndCommand(ByRef buff() As Byte)
        Dim ix As Integer
        Dim cs As Integer

        buff(0) = &HFF  'I~ Command start
        buff(1) = &HFE  'I~ Command start
        buff(2) = &H45  '(E)
        buff(3) = &H44  '(D)

        For ix = 4 To &H406
            buff(ix) = &HFF
        Next

        cs = 0
        For ix = 2 To CMD_SIZE - 1 - 1
            cs = cs + buff(ix)
        Next
        buff(CMD_SIZE - 1) = cs And &HFF
    End Sub

    'Motorola S-Record ファイルの読み込み
    Public Function OpenBinFile(ByVal strFile As String) As Boolean
        Dim sjis As System.Text.Encoding = System.Text.Encoding.GetEncoding("shift_jis")
        Dim ix As Long
        Dim buff() As String

        ' Clearing first also sets MOT_LOADED to False, so it stays False unless every line is
        ' accepted.
        InitROM()

        Try
            ' Lines are read as Shift_JIS; a read error or a write outside the image lands in
            ' Catch, shows the error text and returns False.
            buff = System.IO.File.ReadAllLines(strFile, sjis)
            For ix = 0 To buff.Length - 1
                ' Returns False on the first line that does not start with "S"; bytes already
                ' written stay in the image.
                If SetMotData(buff(ix)) = 1 Then
                    Return False
                End If
            Next

        Catch
            System.Windows.Forms.MessageBox.Show(Err.Description, "ERROR")
            Return False
        End Try

        MOT_LOADED = True
        Return True

    End Function

    'ROMイメージへのMotorola S-Recordのセット
    '   状態(0:読み込み成功/1:不正な行/2:S1,S3レコード/3:その他のレコード)
    Function SetMotData(ByVal strLine As String) As Integer
        Dim w As String = ""
        Dim adr As Long, strByteCount As String
        Dim dat As Integer
        Dim recType As Integer
        Dim rByteCount As Long
        Dim indexAdrS As Long       'Mot S-Record データ開始アドレス
        Dim indexAdrE As Long       'Mot S-Record データ終了アドレス
        Dim ix As Long

        'ファイルの妥当性検査
        If Mid(strLine, 1, 1) <> "S" Then Return 1
        ' Only S2 records reach the copy loop; a non-digit type reads as 0 and returns 3 without
        ' touching the image.
        recType = Val(Mid(strLine, 2, 1))
        Select Case recType
            Case 1, 3
                Return 2
            Case 2
            Case Else
                Return 3
        End Select

        'バイト数取得
        strByteCount = Mid(strLine, 3, 2)
        ' The count covers address, data and checksum bytes; for S2 that leaves count - 4 data
        ' bytes, e.g. &H14 gives 16 bytes with hex pairs at positions 11 to 41.
        rByteCount = Val("&H" & strByteCount)

        'ターゲットアドレス取得
        Select Case recType

            Case 1
                indexAdrS = 9
                indexAdrE = ((rByteCount - 3) * 2) + indexAdrS - 1
                w = Mid(strLine, 5, 4)
            Case 2
                indexAdrS = 11
                indexAdrE = ((rByteCount - 4) * 2) + indexAdrS - 1
                w = Mid(strLine, 5, 6)
            Case 3
                indexAdrS = 13
                indexAdrE = ((rByteCount - 5) * 2) + indexAdrS - 1
                w = Mid(strLine, 5, 8)
                w = Mid(w, 4)
        End Select
        ' Six hex digits give a 24-bit address, e.g. "080000" becomes &H80000.
        adr = Val("&H" & w & "&")


        ' The trailing record checksum is not read or verified; a pair that is not valid hex
        ' yields 0.
        For ix = indexAdrS To indexAdrE Step 2
            w = Mid(strLine, ix, 2)
            dat = Val("&H" & w)
            intRom(adr) = dat
            '次の書き込みアドレスへ移動
            adr += 1
        Next

        Return 0
    End Function

End Class
