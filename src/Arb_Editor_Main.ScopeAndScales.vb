' Starts and closes the editor form, builds the VISA resource text for the generator, and pulls a
' captured waveform from an oscilloscope into the editor's buffers, then scales and plots it.
' DSDaqStart_Click picks an interface type from DevSelCombo and the IPAddress text, then follows
' one of two paths. One path talks through DSOCtrl over TCP or serial (types 0 and 1). The other
' opens a VISA session ds52 (types 3 and 4). Both paths fill Wave.Wf and DSO.WaveLength before a
' shared step copies the data into Wavef and sets the amplitude fields. The scale helpers round
' axis limits to 1-2-5 steps, and the mouse handler on DispWavePic either moves the two cursors or
' draws into Wavef, sharing pscale, dwl, Wavef and the MouseUpp/MouseDownp state with
' Disp_Edit_Wave.
Imports System.Math
Imports System.IO
Imports System.Threading
Imports Ivi.Visa.Interop

Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    Private Sub Arb_Editor_Main_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Every failing step is skipped and the rest still run; for example, MkDir on a folder
        ' that already exists raises an error, so without this line a second start would stop
        ' here.
        On Error Resume Next
        Dim FileAttrib As FileAttributes
        ProgLoadPath = "C:\ProgramData\SG4204_08_12任意波形エディタ"

        MkDir(DATAFOLDER)

        MkDir(ProgLoadPath)
        ChDir(ProgLoadPath)
        ' CurDir replaces the literal path with the current directory after ChDir, so the resume
        ' file below and the wave buffer file used by the mouse handler both resolve against it.
        ProgLoadPath = CurDir()

        FileAttrib = File.GetAttributes(ProgLoadPath)
        '属性の判定と変更
        If (FileAttrib And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
            '読み取り専用属性を外す
            FileAttrib = FileAttrib And Not FileAttributes.ReadOnly
        Else
            '読み取り専用属性を付ける
            FileAttrib = FileAttrib Or FileAttributes.ReadOnly
        End If
        File.SetAttributes(ProgLoadPath, FileAttrib)

        LoadResumeParam(ProgLoadPath + "\resume.txt")

        SG4204Radio.Checked = True
        DLPoints.Text = XSCALEMAX
        ' Calls the handler directly so the memory option state is applied once at startup, not
        ' just when the user clicks the check box.
        MemoryopCheck_CheckedChanged(eventSender, eventArgs)
        ' Before any waveform exists, the X range runs from 0 to the full memory size.
        pscale(0).x = 0.0#
        pscale(1).x = MaxMemorySize
        dwl.SetPlotScale(pscale)
        ' Runs after the model radio is set so the resource text is built for the checked model
        ' and interface.
        MakeVisaResource()
        DispCursor1Flag = True

        DispWaveSource = "INT"
        Timer1.Enabled = True
        ToolStripStatusLabel5.Text = VERSION
        ToolStripStatusLabel1.Text = "波形選択/波形演算/データ読出しをクリックして下さい."
        MouseXP.Text = ""
        MouseYP.Text = ""
        ' Widens the form so its right edge sits one tenth of SGSetupBox's width past that box's
        ' left edge plus its width.
        Width = SGSetupBox.Left + SGSetupBox.Width * 1.1
        DLAmpleUpdateFlag = False
    End Sub
    Private Sub Arb_Editor_Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Saves to the same file that the Load handler reads, so settings carry over to the next
        ' start.
        SaveResumeParam(ProgLoadPath + "\resume.txt")
    End Sub
    Private Sub MakeVisaResource()
        ' All three address inputs are hidden first, and then only the input for the checked
        ' interface is shown again.
        SGIPAddress.Visible = False
        SerialNo.Visible = False
        SGGPIBAddress.Visible = False
        ' The USB string is the same for all three model radios; if none of them is checked,
        ' VisaResource keeps its previous text.
        If USBRadio.Checked = True Then
            SerialNo.Visible = True
            If SG4208Radio.Checked = True Then
                VisaResource.Text = "USB0::0XF4EC::0X1102::" + SerialNo.Text
            ElseIf SG4212Radio.Checked = True Then
                VisaResource.Text = "USB0::0XF4EC::0X1102::" + SerialNo.Text
            ElseIf SG4204Radio.Checked = True Then
                VisaResource.Text = "USB0::0XF4EC::0X1102::" + SerialNo.Text
            End If
        ElseIf TCPIpRadio.Checked = True Then
            SGIPAddress.Visible = True
            VisaResource.Text = "TCPIP0::" + SGIPAddress.Text
        Else
            SGGPIBAddress.Visible = True
            VisaResource.Text = "GPIB0::" + SGGPIBAddress.Text
        End If
    End Sub
    Private Sub DevSelCombo_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Index 0 is forced to 1, so only indexes 1 and up stay selected; the address box and
        ' start button appear only above index 1.
        If DevSelCombo.SelectedIndex() > 1 Then
            IPAddress.Visible = True
            DSDaqStart.Visible = True
        Else
            DevSelCombo.SelectedIndex = 1
            IPAddress.Visible = False
            DSDaqStart.Visible = False
        End If
    End Sub
    Private Sub DSDaqStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DSDaqStart.Click

        Dim wm, wl As Double
        Dim asterl As Integer
        Dim sharpp As Integer
        Dim datasp As Integer
        ' Each transfer reallocates the buffers, discarding any waveform held from an earlier run.
        ReDim Wave.Wf(DATA_MAX)
        ReDim Wave.Wi(DATA_MAX)
        ReDim Wave.Wfs(1)
        ReDim Wave.Wis(1)

        Disp_StatusBar("オシロから編集波形を転送します.", "", "ｵｼﾛ波形")
        CursorDispCheck.Checked = False
        InterpoEnableCheck.Checked = False

        ' From here on, any runtime error jumps to paramerror, which closes whichever connection
        ' this run opened.
        On Error GoTo paramerror
        ' A value of 2 means no usable interface; the checks below replace it only when the
        ' address text matches a known form.
        iftype = 2
        StopFlag = False
        ' Indexes above 2 leave iftype at 2 and end with the message below. Index 2 uses VISA:
        ' dotted text gives 3 (TCP), and text starting "S:" gives 4 (USB). Lower indexes use
        ' DSOCtrl: dotted text gives 1, and text starting "COM" gives 0.
        If DevSelCombo.SelectedIndex() > 2 Then
        ElseIf DevSelCombo.SelectedIndex = 2 Then
            If InStr(IPAddress.Text, ".") > 0 Then
                iftype = 3
            Else
                If UCase(Strings.Left(IPAddress.Text, 2)) = "S:" Then iftype = 4
            End If
        Else
            If InStr(IPAddress.Text, ".") > 0 Then
                iftype = 1
            Else
                If UCase(Strings.Left(IPAddress.Text, 3)) = "COM" Then
                    iftype = 0
                End If
            End If
        End If
        If iftype = 2 Then
            MsgBox("非該当です。", vbOKOnly, "確認")
            Disp_StatusBar("波形転送中止.", "", "ｵｼﾛ波形")
            Exit Sub
        ElseIf iftype < 2 Then
            IFConnected = False
            DaqEnd = False
            If InitDevice(iftype, RS232C, IPAddress.Text) <> 0 Then
                Disp_StatusBar("オシロ波形転送中止.", "", "ｵｼﾛ波形")
                Exit Sub
            End If
            IFConnected = True
            Timer1.Enabled = True

            IdnQuery.Text = ""
            DSO.idn = DSO.GetResp("*IDN?", 256)
            IdnQuery.Text = DSO.idn
            DSO.SendToDSO("*ESE 255;DISP OFF")
            ' Takes the last character of the channel text as a one-based number, so "CH2" gives
            ' channel index 1.
            ch = Integer.Parse(Strings.Right(AIChCombo.Text, 1)) - 1
            ToolStripStatusLabel1.Text = AIChCombo.Text + "の波形を転送中."
            DSO.TimepDiv = CStr(CSng(DSO.GetResp("TDIV?", 256)))
            DSO.TrigDelay = DSO.GetResp("TRDL?", 256)
            If DevSelCombo.SelectedIndex() = 0 Then
                DSO.WaveLength = DSO.Get_Wave(0, ch, Wave, DATA_MAX)
                ' The time step is the screen time divided by the point count. Index 0 counts 10
                ' divisions and index 1 counts 12, so 1e-3 s/div with 1000 points gives 1e-5 s at
                ' index 0.
                DSO.DeltaX = DSO.TimepDiv * 10 / DSO.WaveLength
            ElseIf DevSelCombo.SelectedIndex() = 1 Then
                DSO.WaveLength = DSO.Get_Wave(1, ch, Wave, DATA_MAX)
                DSO.DeltaX = DSO.TimepDiv * 12 / DSO.WaveLength
            End If

            Disp_StatusBar("オシロ波形転送完了.", DSO.WaveLength, "ｵｼﾛ波形")
            DaqEnd = True
            pscale(0).x = 0.0#
            pscale(1).x = DSO.WaveLength
            ' The Y range spans four divisions either side of minus the offset; vdiv 0.5 and
            ' offset 0.1 give -2.1 to 1.9, which GetAdjMaxMin2 then widens to round limits.
            pscale(0).y = -DSO.vdiv(ch) * 4 - DSO.voffset(ch)
            pscale(1).y = DSO.vdiv(ch) * 4 - DSO.voffset(ch)
            GetAdjMaxMin2(pscale(1).y, pscale(0).y)

            dwl.SetPlotScale(pscale)
            dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 16, MARGINX, True)
            dwl.PlotWave(pench(0), Wave.Wf, 0, DSO.WaveLength - 1, 1)

            If DSO.WaveLength < 5000000 Then
                dwl.PlotXYAxisScale(XAxisScalePB, 8, YAxisScalePB, 10)
            Else
                dwl.PlotXYAxisScale(XAxisScalePB, 8, YAxisScalePB, 10)
            End If

            ' The instrument is sent GTL before the connection is closed.
            DSO.SendToDSO("GTL")
            DSO.Close()
        ElseIf iftype > 2 Then
            IFConnected = False
            If InitDevice52(iftype, IPAddress.Text) <> 0 Then
                Disp_StatusBar("オシロ波形転送中止.", "", "ｵｼﾛ波形")
                Exit Sub
            End If
            IFConnected = True
            Timer1.Enabled = True

            ds52.WriteString("CHDR OFF" + ControlChars.Lf)
            IdnQuery.Text = ""
            ' Replies from here on are read as plain values and passed straight to Val.
            DSO.idn = GetQResp42(ds52, "*IDN?")
            IdnQuery.Text = DSO.idn

            ds52.WriteString("MENU OFF" + ControlChars.Lf)
            ' The INR? reply is read and discarded.
            GetQResp42(ds52, "INR?")
            ch = Integer.Parse(Strings.Right(AIChCombo.Text, 1)) - 1
            Dim AQNAM As String
            AQNAM = "C" + Strings.Right(AIChCombo.Text, 1)
            DSO.traonoff(ch) = GetQResp42(ds52, AQNAM + ":TRA? ")
            ' A channel whose trace is off is handled as an error, so the session is closed and
            ' the error message is shown.
            If DSO.traonoff(ch) = "OFF" Then GoTo paramerror
            ToolStripStatusLabel1.Text = AIChCombo.Text + "の波形を転送中."
            DSO.TimepDiv = Val(GetQResp42(ds52, "TDIV?"))
            Dim SaraV As String
            SaraV = GetQResp42(ds52, "SARA?")    '★サンプルレート取得★
            Dim vmsara As Double
            vmsara = get_SaraV(SaraV)
            ' The time step is the reciprocal of the parsed sample rate, so 1e9 samples per second
            ' gives 1e-9 s per point.
            DSO.DeltaX = 1 / vmsara
            DSO.vdiv(ch) = Val(GetQResp42(ds52, AQNAM + ":VDIV?"))
            DSO.voffset(ch) = Val(GetQResp42(ds52, AQNAM + ":OFST?"))
            Dim d52Wave(DATA_MAX) As Byte
            Dim rlen As Long
            rlen = DATA_MAX
            ' The read length is set inside Get_DS52_Wave, not taken from rlen, and d52Wave is
            ' replaced by the bytes that were read.
            Call Get_DS52_Wave(AQNAM, rlen, d52Wave)
            ' Replaces the buffer size with the point count from the block header and finds where
            ' the sample bytes start. If no header is found, the count is -1 and no samples are
            ' converted.
            rlen = Get_Real_Wave_Length(d52Wave, sharpp, asterl, datasp)
            DSO.WaveLength = rlen
            DS52ByteToScaleWave(datasp, rlen, DSO.vdiv(ch), DSO.voffset(ch), d52Wave, Wave.Wi, Wave.Wf)

            Disp_StatusBar("オシロ波形転送完了.", DSO.WaveLength, "ｵｼﾛ波形")
            DaqEnd = True
            pscale(0).x = 0.0#
            pscale(1).x = DSO.WaveLength
            pscale(0).y = -DSO.vdiv(ch) * 4 - DSO.voffset(ch)
            pscale(1).y = DSO.vdiv(ch) * 4 - DSO.voffset(ch)
            GetAdjMaxMin2(pscale(1).y, pscale(0).y)

            dwl.SetPlotScale(pscale)
            dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 16, MARGINX, True)
            dwl.PlotWave(pench(0), Wave.Wf, 0, DSO.WaveLength - 1, 1)

            If DSO.WaveLength < 5000000 Then
                dwl.PlotXYAxisScale(XAxisScalePB, 8, YAxisScalePB, 10)
            Else
                dwl.PlotXYAxisScale(XAxisScalePB, 8, YAxisScalePB, 10)
            End If
            ds52.Close()
        End If
        ' Both transfer paths reach this point; only the early exits and the error handler skip
        ' it.
        Timer1.Enabled = False
        Dim tdiff As Integer
        ' At most 524288 points are copied into the editing buffer, so a 1,000,000-point capture
        ' keeps its first 524288 points.
        If DSO.WaveLength > 524288 Then
            tdiff = 524288
        Else
            tdiff = DSO.WaveLength
        End If
        Call dwl.CoppyArray(Wave.Wf, 0, Wavef, 0, tdiff)
        Call Get_Wave_MaxMin(Wavef, 0, tdiff - 1, wm, wl)
        ' Picks the larger magnitude of max and min; max 1.2 and min -1.5 give 1.5, so the
        ' amplitude field shows 3.
        If Abs(wm) < Abs(wl) Then wm = wl
        wm = Abs(wm)
        YFullScale = wm
        DLAmple.Text = Math.Round(wm * 2, 4, MidpointRounding.AwayFromZero)
        DLOffset.Text = "0"
        DispWaveSource = "V"
        DLPoints.Text = tdiff
        DispPoints = tdiff
        Check_DL_Param()
        Disp_StatusBar("オシロ波形転送完了.", DSO.WaveLength, "ｵｼﾛ波形")

        ' Exit Sub keeps the normal path out of the error handler below.
        Exit Sub
paramerror:
        ' A connection opened in this run is closed again.
        If IFConnected And iftype < 2 Then DSO.Close()
        If IFConnected And iftype > 2 Then ds52.Close()
        MsgBox("オシロ関連エラーです｡" + vbLf + "装置状態を見直して下さい!", vbOKOnly, "確認")
        Disp_StatusBar("オシロ関連エラー.", DSO.WaveLength, "ｵｼﾛ波形")
        ' Turns off the error trap for anything after the handler.
        On Error GoTo 0
    End Sub
    Private Function ConvEngUnitToVal52(tdel As String) As String
        Dim retp As String
        Dim rets As String = "e0"
        Dim rets2 As String
        ' The last character (the unit) is dropped, then a trailing n, u or m becomes an exponent,
        ' so "100ns" gives "100e-9" and "100s" gives "100e0".
        retp = Strings.Left(tdel, Len(tdel) - 1)
        rets2 = Strings.Right(retp, 1)
        If rets2 = "n" Then
            rets = "e-9"
        ElseIf rets2 = "u" Then
            rets = "e-6"
        ElseIf rets2 = "m" Then
            rets = "e-3"
        End If
        If rets <> "e0" Then retp = Strings.Left(retp, Len(retp) - 1)
        ConvEngUnitToVal52 = retp & rets
    End Function

    Private Function get_SaraV(sara As String) As Double
        Dim retval As Double
        Dim multiplier As Double = 1.0#
        Dim saraKM As String
        Dim saralen As Integer
        Dim saraval As String
        ' The last three characters are taken as prefix plus unit, so "2.5GSa" gives "2.5" times
        ' 1e9. With no G, M or K prefix, only two characters are removed, so "100Sa" gives 100.
        saraKM = Strings.Right(sara, 3)
        saralen = Len(sara)
        saraval = Strings.Left(sara, saralen - 3)
        retval = Val(saraval)
        If Strings.Left(saraKM, 1) = "G" Then
            multiplier = 1000000000.0#
        ElseIf Strings.Left(saraKM, 1) = "M" Then
            multiplier = 1000000.0#
        ElseIf Strings.Left(saraKM, 1) = "K" Then
            multiplier = 1000.0#
        Else
            multiplier = 1.0#
            saraval = Strings.Left(sara, saralen - 2)
        End If
        retval = Val(saraval) * multiplier
        get_SaraV = retval
    End Function

    Private Function DS52ByteToScaleWave(sp As Integer, wl As Integer, vdiv As Double, offset As Double, ByRef wavebuf() As Byte, ByRef waveI() As Short, ByRef Wave() As Single) As Integer
        Dim i As Integer
        Dim tmp As Double

        DS52ByteToScaleWave = 0
        ' Each byte is read as a signed two's-complement count (200 becomes -56), and 25 counts
        ' make one division. With vdiv 1 and offset 0, byte 50 gives 2 V and byte 200 gives -2.24.
        ' The Short copy maps the count onto about 0 to 255 around 128, so -56 gives 56. The
        ' function always returns 0.
        For i = 0 To wl - 1
            tmp = wavebuf(sp + i)
            If tmp > 127 Then tmp = tmp - 256
            waveI(i) = tmp * 256 / 200 + 128
            Wave(i) = CSng(tmp) / 25 * vdiv - offset
        Next i
    End Function
    Private Sub Get_DS52_Wave(ch As String, wl As Integer, ByRef sdata() As Byte)
        ' The timeout is in milliseconds. The termination character is disabled so a byte in the
        ' binary data that matches it does not end the read early.
        ds52.Timeout = 10000
        ds52.TerminationCharacterEnabled = False
        wl = 20971520
        ds52.WriteString(ch + ":WF? DAT2")
        ReDim sdata(wl + 2)
        sdata = ds52.Read(wl + 2)
    End Sub
    ''' <summary>
    ''' Parses a definite-length block header of the form "#", one digit N, then N digits of length.
    ''' "#9000001000" gives asterL 9, a length of 1000, and data starting 11 bytes after the "#".
    ''' Only the first 257 bytes are searched; if no "#" is found, the function returns -1 and
    ''' datasp is built from whatever values the caller passed in.
    ''' </summary>
    Private Function Get_Real_Wave_Length(ByRef wavebuf() As Byte, ByRef sharpP As Integer, ByRef asterL As Integer, ByRef datasp As Integer) As Integer
        Dim retcode As Integer
        Dim i As Integer
        Dim k As Integer
        Dim retsl As String = ""
        retcode = -1
        i = 0
        Do
            If Chr(wavebuf(i)) = "#" Then
                sharpP = i
                asterL = wavebuf(i + 1) - &H30 'Asc("0")
                For k = 0 To asterL - 1
                    retsl = retsl & Chr(wavebuf(i + 2 + k))
                Next k
                retcode = Val(retsl)
                Exit Do
            End If
            i = i + 1
        Loop While i <= 256
        datasp = sharpP + asterL + 2
        Get_Real_Wave_Length = retcode
    End Function

    ''' <summary>
    ''' Returns 0 only when the user confirms the dialog and DSOCtrl is created; a cancel returns -1
    ''' and leaves DSO unchanged.
    ''' </summary>
    Private Function InitDevice(iftype As Integer, rs232c As Object, IPAddress As String) As Integer
        Dim Res As Integer
        InitDevice = -1
        If iftype = 1 Then
            Res = MsgBox("インタフェースはTCP：" & IPAddress & "です｡接続OK?", MsgBoxStyle.OkCancel, "確認")
            If Res = MsgBoxResult.Ok Then
                DSO = New DSOCtrl(rs232c, IPAddress, 5198, 0)
            Else
                Exit Function
            End If
        Else
            Res = MsgBox("インタフェースはUSB(" + IPAddress + ")です｡接続OK?", MsgBoxStyle.OkCancel, "確認")
            If Res = MsgBoxResult.Ok Then
                ' The port number is taken from the characters after "COM", so "COM3" gives 3 and
                ' "COM12" gives 12.
                DSO = New DSOCtrl(rs232c, "", CInt(Mid$(IPAddress, 4, 3)), 38400)
            Else
                Exit Function
            End If
        End If
        InitDevice = 0
    End Function

    Private Function InitDevice52(iftype As Integer, IPAddress As String) As Integer
        Dim rmconnect As String
        InitDevice52 = -1
        ' A DSOCtrl is created even on the VISA path because the transfer code stores idn, vdiv,
        ' offset and length in DSO's fields.
        DSO = New DSOCtrl(RS232C, IPAddress, 5198, 0)    '52用DSOコントロール関数生成
        Dim vstr As String
        ' The first two characters are dropped for both interface types, so "S:ABC" gives "ABC",
        ' and the TCP address text needs a two-character prefix too.
        vstr = Mid$(IPAddress, 3, 256)
        If iftype = 3 Then
            rmconnect = "TCPIP0::" + vstr + "::INSTR"
        ElseIf iftype = 4 Then
            rmconnect = "USB0::0xF4EC::0xEE3A::" + vstr + "::INSTR"
        Else
            GoTo optype_err52
        End If
        ' If the open fails, the error goes to the caller's handler and the return value stays -1.
        ds52 = rm.Open(rmconnect, AccessMode.NO_LOCK, 2000, "")
        InitDevice52 = 0
        Exit Function
optype_err52:
        Exit Function
    End Function
    ''' <summary>
    ''' Rounds the minimum down to a power of ten and sets the maximum xdiv decades above it. A
    ''' minimum of 0.03 gives 0.01, and with xdiv 3 the maximum is 10. A minimum that is zero or
    ''' negative is replaced by 1e-30.
    ''' </summary>
    Public Sub GetAdjMaxMin_Log(ByRef maxv As Single, ByRef minv As Single, ByRef xdiv As Double)

        Dim i As Double
        If minv > 0 Then
            i = 10 ^ Int(log10(minv))
        Else
            i = 10 ^ -30
        End If
        minv = i
        maxv = i * (10 ^ xdiv)
    End Sub

    Public Sub Get_Wave_MaxMin(ByVal Wave() As Single, ByVal StartAddress As Long, _
                            ByVal EndAddress As Long, ByRef wavemax As Double, _
                            ByRef wavemin As Double)

        Dim i As Long
        Dim tmp As Single
        Dim wamax, wamin As Single

        ' The starting extremes are ±1e30, so an empty range (end below start) returns them
        ' unchanged.
        wamax = -10 ^ 30
        wamin = 10 ^ 30
        For i = StartAddress To EndAddress
            tmp = Wave(i)
            If wamax < tmp Then wamax = tmp
            If wamin > tmp Then wamin = tmp
        Next i
        wavemax = wamax
        wavemin = wamin
    End Sub

    ''' <summary>
    ''' Equal limits become -1 to 1. Otherwise the maximum is moved upward to a 1-2-5 value, the
    ''' step (span / 10) is rounded up, and the minimum is set ten steps below. For example, 1.9 and
    ''' -2.1 give a maximum of 2 and a step of 0.5, so the minimum becomes -3.
    ''' </summary>
    Public Sub GetAdjMaxMin2(ByRef maxv As Double, ByRef minv As Double)

        Dim i As Double
        If Abs(maxv - minv) < 10 ^ -30 Then
            maxv = 1
            minv = -1
        Else
            If maxv >= 0 Then
                maxv = GetScaleOverV(maxv)
            Else
                maxv = GetScaleUnderV(maxv)
            End If
            i = GetScaleOverV((maxv - minv) / 10)
            minv = maxv - i * 10
        End If
    End Sub
    Public Function GetScaleOverV(fval2 As Double) As Double

        Dim log10val, mtai, keta As Double

        ' Dividing by 1.01 keeps a value that is already round, or up to about 1% above one, on
        ' that step: 2.0 stays 2 instead of jumping to 5.
        mtai = Abs(fval2) / 1.01
        If mtai = 0 Then
            GetScaleOverV = 0
        Else
            log10val = log10(mtai)
            keta = Int(log10val)
            ' The leading digit (1 to 9) maps to the next step: 1 goes to 2, 2 to 4 go to 5, and 5
            ' to 9 go to 10. So 3.7 gives 5, and the sign is restored at the end.
            mtai = Int(mtai / 10 ^ keta)
            If mtai < 1 Then
                mtai = 1
            ElseIf mtai < 2 Then
                mtai = 2
            ElseIf mtai < 5 Then
                mtai = 5
            Else
                mtai = 10
            End If

            GetScaleOverV = mtai * 10 ^ keta
            If fval2 < 0 Then GetScaleOverV = -GetScaleOverV
        End If
    End Function
    Public Function GetScaleUnderV(fval2 As Double) As Double

        Dim log10val, mtai, keta As Double

        mtai = Abs(fval2)
        If mtai = 0 Then
            GetScaleUnderV = 0
        Else
            log10val = log10(mtai)
            keta = Int(log10val)
            ' Rounds the magnitude down to a 1-2-5 step: 3.7 gives 2 and 7 gives 5. For the
            ' negative maximum passed by GetAdjMaxMin2, this moves the value toward zero, which is
            ' upward.
            mtai = Int(mtai / 10 ^ keta)
            If mtai < 1 Then
                mtai = 0
            ElseIf mtai < 2 Then
                mtai = 1
            ElseIf mtai < 5 Then
                mtai = 2
            ElseIf mtai < 10 Then
                mtai = 5
            Else
                mtai = 10
            End If

            GetScaleUnderV = mtai * 10 ^ keta
            If fval2 < 0 Then GetScaleUnderV = -GetScaleUnderV
        End If
    End Function

    Public Function GetLogXStv(fval1 As Double) As Integer

        ' Returns the decade below the value: 0.5 gives -1 and 50 gives 1. Anything below 0.01
        ' returns -5, not -3.
        If fval1 < 0.01 Then
            GetLogXStv = -5
        ElseIf fval1 < 0.1 Then
            GetLogXStv = -2
        ElseIf fval1 < 1 Then
            GetLogXStv = -1
        ElseIf fval1 < 10 Then
            GetLogXStv = 0
        ElseIf fval1 < 100 Then
            GetLogXStv = 1
        ElseIf fval1 < 1000 Then
            GetLogXStv = 2
        ElseIf fval1 < 10000 Then
            GetLogXStv = 3
        Else
            GetLogXStv = 4
        End If

    End Function

    Public Function GetLogXEndv(fval2 As Double) As Integer

        ' Returns the decade at or above the value, so 50 gives 2 and exactly 100 also gives 2;
        ' values of 10 or less give 1.
        If fval2 <= 10 Then
            GetLogXEndv = 1
        ElseIf fval2 <= 100 Then
            GetLogXEndv = 2
        ElseIf fval2 <= 1000 Then
            GetLogXEndv = 3
        ElseIf fval2 <= 10000 Then
            GetLogXEndv = 4
        Else
            GetLogXEndv = 5
        End If

    End Function

    ''' <summary>
    ''' The natural log is divided by Clog10. Zero or negative input returns -40, so callers get a
    ''' finite value instead of an error.
    ''' </summary>
    Public Function log10(ByVal X As Double) As Double

        If X > 0 Then
            log10 = log(X) / Clog10
        Else
            log10 = -40
        End If

    End Function

    Public Function RoundVdiv(ByVal vdiv As Single) As Single

        Dim veep, ka As Single

        If vdiv > 10 ^ -30 Then
            veep = (10 ^ Int(log10(vdiv)))
        Else
            RoundVdiv = 1
            Exit Function
        End If
        ' ka is the leading digit plus one, from 2 to 10. Values up to 3 are kept, 4 to 5 become
        ' 5, 6 to 8 become 8, and 9 to 10 become 10. So 0.23 gives 0.3 and 0.47 gives 0.5; input
        ' at or below 1e-30 returns 1.
        ka = Int(vdiv / veep + 1)
        If ka <= 3 Then
            ka = ka
        ElseIf ka <= 5 Then
            ka = 5
        ElseIf ka <= 8 Then
            ka = 8
        ElseIf ka <= 10 Then
            ka = 10

        End If
        RoundVdiv = ka * veep

    End Function

    Private Sub StopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopButton.Click
        ' Only sets the flag; DSDaqStart_Click clears it again at the start of each transfer.
        StopFlag = True
    End Sub

    Public Sub Disp_Edit_Wave(ByVal pscale() As PointD, ByVal stp As Integer, ByVal endp As Integer)

        Call GetAdjMaxMin2(pscale(1).y, pscale(0).y)

        dwl.SetPlotScale(pscale)

        dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 16, MARGINX, True)
        dwl.PlotWave(pench(0), Wavef, stp, endp, 1)

        dwl.PlotXYAxisScale(XAxisScalePB, 8, YAxisScalePB, 10)

        ' Resetting the last point and setting MouseOpinitFlag makes the next interpolation click
        ' start a new line instead of joining the point from before the redraw.
        MouseUpp(0) = 0.0#
        MouseOpinitFlag = True
        MouseMovecount = 1
    End Sub

    Private Sub DispWavePic_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DispWavePic.MouseDown

        Dim wrkp As Point
        Dim ix, iy As Integer
        Dim i As Integer
        Dim stk, radk As Double
        Dim linef As Integer

        ' Clicks do nothing unless cursor mode or interpolation mode is checked; cursor mode wins
        ' when both are checked.
        If CursorDispCheck.Checked = False And InterpoEnableCheck.Checked = False Then Exit Sub

        wrkp = Cursor.Position
        wrkp = PointToClient(wrkp)
        ix = wrkp.X
        iy = wrkp.Y

        Dim ppscalex(1), ppscaley(1) As Double
        On Error GoTo mousedown_err
        ' The whole editing buffer is written to a file before each click can change it.
        dwl.FileBinWrite(ProgLoadPath & WAVE_BUFFER_FILE, Wavef, UBound(Wavef))
        linef = DispWavePic.Left + WaveFrame.Left + MARGINX + 1
        ppscalex(0) = dwl.PlotScale(0).x
        ppscalex(1) = dwl.PlotScale(1).x
        ppscaley(0) = dwl.PlotScale(0).y
        ppscaley(1) = dwl.PlotScale(1).y

        If CursorDispCheck.Checked = True Then
            MouseDownp(0) = ix - linef
            MouseDownp(1) = iy - (DispWavePic.Top + WaveFrame.Top + 1)

            ppscalex(0) = dwl.PlotScale(0).x
            ppscalex(1) = dwl.PlotScale(1).x
            ppscaley(0) = dwl.PlotScale(0).y
            ppscaley(1) = dwl.PlotScale(1).y

            ' Pixel X maps to a sample as X times the X maximum over (width - 20). Only the upper
            ' X limit is used, so this assumes the lower limit is 0.
            MouseDownpS(0) = (MouseDownp(0) * ppscalex(1)) / (DispWavePic.Width - 20)
            ' Y is interpolated between the upper limit at the top and the lower limit at the
            ' bottom. With height 400, pixel 100, and limits 2 and -3, the result is (2×300 −
            ' 3×100)/400 = 0.75.
            MouseDownpS(1) = (ppscaley(1) * (DispWavePic.Height - MouseDownp(1)) + ppscaley(0) * MouseDownp(1)) / (DispWavePic.Height)

            MouseUppS(0) = (MouseUpp(0) * ppscalex(1)) / (DispWavePic.Width - 20)
            MouseUppS(1) = (ppscaley(1) * (DispWavePic.Height - MouseUpp(1)) + ppscaley(0) * MouseUpp(1)) / (DispWavePic.Height)

            MouseDownp(0) = ix - linef
            MouseDownp(1) = iy - (DispWavePic.Top + WaveFrame.Top + 1)
            MouseDownpS(0) = (MouseDownp(0) * ppscalex(1)) / (DispWavePic.Width - 20)
            MouseDownpS(1) = (ppscaley(1) * (DispWavePic.Height - MouseDownp(1)) + ppscaley(0) * MouseDownp(1)) / (DispWavePic.Height)

            ' The cursor whose stored position is nearer the click moves there; on a tie, cursor 1
            ' moves.
            If Abs(MouseDownpS(0) - CurrentCursorP(0)) < Abs(MouseDownpS(0) - CurrentCursorP(1)) Then
                CursorNO = 0
            Else
                CursorNO = 1
            End If
            CurrentCursorP(CursorNO) = MouseDownpS(0)
            Call Disp_Wave_Axis_CopyCursor(DispCursor1Flag)

        Else

            Dim w As Integer
            w = DispPoints
            If InterpoEnableCheck.Checked = True Then
                ' A click to the left of the previous point starts a fresh line, so lines are only
                ' drawn from left to right.
                If MouseDownp(0) > ix - linef Then
                    MouseOpinitFlag = True
                    MouseDownp(0) = 0
                End If
                If MouseOpinitFlag = True Then
                    MouseOpinitFlag = False

                    MouseUpp(0) = ix - linef
                    MouseUpp(1) = iy - (DispWavePic.Top + WaveFrame.Top + 1)
                    MouseUppS(0) = (MouseUpp(0) * ppscalex(1)) / (DispWavePic.Width - 20)
                    MouseUppS(1) = (ppscaley(1) * (DispWavePic.Height - MouseUpp(1)) + ppscaley(0) * MouseUpp(1)) / (DispWavePic.Height)


                    If MouseUppS(0) >= 0 And MouseUppS(0) <= w Then
                        ' The fractional sample position is converted to an integer index by the
                        ' array access.
                        Wavef(MouseUppS(0)) = MouseUppS(1)

                    End If
                    dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
                    dwl.PlotWave(pench(0), Wavef, 0, w - 1, 1)
                Else
                    MouseDownp(0) = ix - linef
                    MouseDownp(1) = iy - (DispWavePic.Top + WaveFrame.Top + 1)
                    MouseDownpS(0) = (MouseDownp(0) * ppscalex(1)) / (DispWavePic.Width - 20)
                    MouseDownpS(1) = (ppscaley(1) * (DispWavePic.Height - MouseDownp(1)) + ppscaley(0) * MouseDownp(1)) / (DispWavePic.Height)
                    MouseUppS(0) = (MouseUpp(0) * ppscalex(1)) / (DispWavePic.Width - 20)
                    MouseUppS(1) = (ppscaley(1) * (DispWavePic.Height - MouseUpp(1)) + ppscaley(0) * MouseUpp(1)) / (DispWavePic.Height)

                    ' Fills every sample between the previous point and this one on the straight
                    ' line through both. With points (10, 0) and (20, 1), the slope is 0.1 and the
                    ' intercept is -1, so sample 15 becomes 0.5. A click at or left of the
                    ' previous X sets only the single sample.
                    If MouseDownpS(0) > MouseUppS(0) Then
                        stk = (MouseDownpS(1) - MouseUppS(1)) / (MouseDownpS(0) - MouseUppS(0))
                        radk = MouseDownpS(1) - (MouseDownpS(0) * stk)
                        For i = CInt(MouseUppS(0)) To CInt(MouseDownpS(0))
                            If i >= 0 Then
                                ix = i
                                If i >= 0 And i <= w Then Wavef(i) = stk * i + radk

                            End If
                        Next i

                    Else
                        If MouseDownpS(0) >= 0 And MouseDownpS(0) <= w Then
                            Wavef(MouseDownpS(0)) = MouseDownpS(1)
                        Else
                            Exit Sub
                        End If

                    End If
                    dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
                    dwl.PlotWave(pench(0), Wavef, 0, w - 1, 1)
                    ' This click becomes the start of the next line segment.
                    MouseUpp(0) = MouseDownp(0)
                    MouseUpp(1) = MouseDownp(1)

                    PbClearCounter = 0
                End If
            End If
        End If
        Exit Sub
mousedown_err:
        ' Any error during the edit ends the handler silently.
        On Error GoTo 0
    End Sub

    Private Sub DispMousePos(x As Integer, y As Double)
        ' Values below -1e30 are shown as a blank Y field instead of a number.
        If y < -1 * 10 ^ 30 Then
            MouseYP.Text = ""
        Else
            MouseYP.Text = y
        End If
        MouseXP.Text = CStr(x)
    End Sub
End Class
