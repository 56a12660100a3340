' Keeps the form's settings and waveform files in step with disk and the signal generator.
' SaveResumeParam and LoadResumeParam write and read one comma-separated line per setting in a
' fixed order, and Get_Items splits each line, so the two must change together. SaveDataInf and
' RecallDataInf do the same for a waveform's scale and options, kept in a .TXT beside its .dat
' sample file. LongDataDL_Click builds a sine in the shared Wavef buffer, draws it, then sends it
' over VISA in one block or in 5000-point segments. MemoryopCheck_CheckedChanged sets
' MaxMemorySize and re-limits the range controls of three dialogs to it.
Option Explicit On

Imports System.Math
Imports System.IO
Imports System.Threading
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports Ivi.Visa.Interop
Imports System.Drawing.Imaging

Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Recomputes MaxMemorySize from the memory option and model radio, then re-limits the start
    ''' and end point controls of WaveSelDialog, WaveArithDialog and ArithWaveSelD. Range 1's
    ''' maximum always stays one below range 2's, so a start point leaves room for an end point. For
    ''' example, with the option unchecked and SG4208Radio checked, range 2 tops out at
    ''' XSCALEMAX2M-1 and range 1 at XSCALEMAX2M-2.
    ''' </summary>
    Sub MemoryopCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MemoryopCheck.CheckedChanged
        With WaveSelDialog
            ' Range 1 is reset to 0 before any Maximum changes, so lowering its Maximum can never
            ' leave it out of range.
            .WFRange1UD.Minimum = 0
            .WFRange1UD.Value = 0
            If MemoryopCheck.Checked Then
                MaxMemorySize = XSCALEMAX16M
                .WFRange2UD.Maximum = MaxMemorySize - 1
                .WFRange1UD.Maximum = MaxMemorySize - 2
            Else
                If SG4208Radio.Checked Then
                    MaxMemorySize = XSCALEMAX2M
                Else
                    MaxMemorySize = XSCALEMAX8M
                End If
                ' Range 2 is lowered to two below the size while the old, larger Maximum still
                ' allows it. NumericUpDown throws if Value is set outside Minimum..Maximum.
                If .WFRange2UD.Value > MaxMemorySize - 1 Then .WFRange2UD.Value = MaxMemorySize - 2
                .WFRange2UD.Maximum = MaxMemorySize - 1
                If .WFRange1UD.Value > MaxMemorySize - 2 Then
                    .WFRange1UD.Value = 0
                End If
                .WFRange1UD.Maximum = MaxMemorySize - 2
            End If
            ' With the all-range box checked, the selection becomes the whole memory, from 0 to
            ' the new maximum. Otherwise the values are only pulled down to the new limits.
            If .AllRangeCheck.Checked Then
                .WFRange2UD.Value = .WFRange2UD.Maximum
                .WFRange1UD.Value = 0
            Else
                If .WFRange2UD.Value > .WFRange2UD.Maximum Then .WFRange2UD.Value = .WFRange2UD.Maximum
                If .WFRange1UD.Value > .WFRange1UD.Maximum Then .WFRange1UD.Value = .WFRange1UD.Maximum
            End If
            ' Caps the download length to the new memory size. Val reads non-numeric text in
            ' DLPoints as 0.
            If Val(DLPoints.Text) > MaxMemorySize Then DLPoints.Text = CStr(MaxMemorySize)
        End With

        ' This dialog has no all-range step, so range 2 keeps its value whenever it still fits the
        ' new limits.
        With WaveArithDialog
            .WFRange1UD.Minimum = 0
            .WFRange1UD.Value = 0
            If MemoryopCheck.Checked Then
                MaxMemorySize = XSCALEMAX16M
                .WFRange2UD.Maximum = MaxMemorySize - 1
                .WFRange1UD.Maximum = MaxMemorySize - 2
            Else
                If SG4208Radio.Checked Then
                    MaxMemorySize = XSCALEMAX2M
                Else
                    MaxMemorySize = XSCALEMAX8M
                End If
                If .WFRange2UD.Value > MaxMemorySize - 1 Then .WFRange2UD.Value = MaxMemorySize - 2
                .WFRange2UD.Maximum = MaxMemorySize - 1
                If .WFRange1UD.Value > MaxMemorySize - 2 Then
                    .WFRange1UD.Value = 0
                End If
                .WFRange1UD.Maximum = MaxMemorySize - 2
            End If
        End With

        With ArithWaveSelD
            .WFRange1UD.Minimum = 0
            .WFRange1UD.Value = 0
            If MemoryopCheck.Checked Then
                MaxMemorySize = XSCALEMAX16M
                .WFRange2UD.Maximum = MaxMemorySize - 1
                .WFRange1UD.Maximum = MaxMemorySize - 2
            Else
                If SG4208Radio.Checked Then
                    MaxMemorySize = XSCALEMAX2M
                Else
                    MaxMemorySize = XSCALEMAX8M
                End If
                If .WFRange2UD.Value > MaxMemorySize - 1 Then .WFRange2UD.Value = MaxMemorySize - 2
                .WFRange2UD.Maximum = MaxMemorySize - 1
                If .WFRange1UD.Value > MaxMemorySize - 2 Then
                    .WFRange1UD.Value = 0
                End If
                .WFRange1UD.Maximum = MaxMemorySize - 2
            End If
            If .AllRangeCheck.Checked Then
                .WFRange2UD.Value = .WFRange2UD.Maximum
                .WFRange1UD.Value = 0
            Else
                If .WFRange2UD.Value > .WFRange2UD.Maximum Then .WFRange2UD.Value = .WFRange2UD.Maximum
                If .WFRange1UD.Value > .WFRange1UD.Maximum Then .WFRange1UD.Value = .WFRange1UD.Maximum
            End If
        End With

    End Sub

    ''' <summary>
    ''' Restores the form's settings from a file written by SaveResumeParam, reading lines in
    ''' exactly the order they were written. Each line's item(0) is its label and is ignored; values
    ''' start at item(1). Returns 0 on success and -1 on any failure: a missing or short file, or a
    ''' value that CBool, CInt or CDec cannot convert. Controls set before the failing line keep
    ''' their new values.
    ''' </summary>
    Function LoadResumeParam(ByRef filename As String) As Object

        '------ Local Declarations

        Dim PString As String
        Dim item(4) As String
        Dim i As Integer = 0

        '------ OPEN A FILE IF NOT ALREADY OPEN ------------

        On Error GoTo LoadResumeParamError        'Error trap
        i = FreeFile()                            'Get unused file channel
        FileOpen(i, filename, OpenMode.Input)     'Open file in Input mode

        PString = LineInput(i)
        Get_Items(PString, item)
        ' Booleans were saved as "True" or "False" by string concatenation, and CBool reads that
        ' text back.
        SG4208Radio.Checked = CBool(item(1))
        SG4212Radio.Checked = CBool(item(2))

        PString = LineInput(i)
        Get_Items(PString, item)
        USBRadio.Checked = CBool(item(1))
        TCPIpRadio.Checked = CBool(item(2))
        GPIBRadio.Checked = CBool(item(3))

        PString = LineInput(i)
        Get_Items(PString, item)
        SerialNo.Text = item(1)

        PString = LineInput(i)
        Get_Items(PString, item)
        SGIPAddress.Text = item(1)

        PString = LineInput(i)
        Get_Items(PString, item)
        SGGPIBAddress.Text = item(1)

        PString = LineInput(i)
        Get_Items(PString, item)
        DLPoints.Text = item(1)

        PString = LineInput(i)
        Get_Items(PString, item)
        DLAmple.Text = item(1)

        PString = LineInput(i)
        Get_Items(PString, item)
        ' Combo indexes were saved as integers. An index outside the item list makes the
        ' assignment throw, so the load ends with -1.
        DLModeCombo.SelectedIndex = CInt(item(1))

        PString = LineInput(i)
        Get_Items(PString, item)
        DLChCombo.SelectedIndex = CInt(item(1))

        PString = LineInput(i)
        Get_Items(PString, item)
        DLLocationCombo.SelectedIndex = CInt(item(1))

        PString = LineInput(i)
        Get_Items(PString, item)
        DLChOutputOnCheck.Checked = CBool(item(1))

        PString = LineInput(i)
        Get_Items(PString, item)
        DevSelCombo.SelectedIndex = CInt(item(1))

        PString = LineInput(i)
        Get_Items(PString, item)
        AIChCombo.SelectedIndex = CInt(item(1))

        PString = LineInput(i)
        Get_Items(PString, item)
        IPAddress.Text = item(1)

        PString = LineInput(i)
        Get_Items(PString, item)
        SaveIntMem.Checked = CBool(item(1))
        ' The number was written by concatenating a Decimal, so CDec must parse it under the same
        ' culture settings that wrote it.
        ArbNoUpDown.Value = CDec(item(2))

        PString = LineInput(i)
        Get_Items(PString, item)
        SaveExtMem.Checked = CBool(item(1))
        ExtMemFileName.Text = item(2)

        PString = LineInput(i)
        Get_Items(PString, item)
        ' This is the last line read. A file ending before it returns -1 with every earlier
        ' control already set.
        SG4204Radio.Checked = CBool(item(1))

        '------ Close the file and exit sub ----------------

        FileClose(i)
        On Error GoTo 0
        Return 0

        '------ The error code starts here -------

LoadResumeParamError:
        ' Every error, from opening the file to converting a value, lands here. The channel is
        ' closed only if FreeFile had assigned one.
        If i <> 0 Then FileClose(i)
        On Error GoTo 0
        Return -1

    End Function

    ''' <summary>
    ''' Splits strL at commas and tabs into item(0), item(1) and so on, drops CR and LF, and returns
    ''' the number of items found. For "DL/CH,2" it sets item(0)="DL/CH" and item(1)="2" and returns
    ''' 2. An empty string gives one empty item and returns 1.
    ''' </summary>
    Function Get_Items(ByVal strL As String, ByVal item() As String) As Integer

        '------ Local Declarations

        On Error Resume Next              'Initialize error handling
        Dim i, PPos As Integer
        Dim NOfItem As Integer = 0
        Dim c As String
        Dim c_item As String = ""

        '------ Find items separated by commas --- 

        For PPos = 1 To Len(strL)       'Step 1 char at a time
            c = Mid(strL, PPos, 1)      '  and pick it out

            'Comma - new item ---------------------
            If c = "," Or c = vbTab Then
                item(NOfItem) = c_item
                NOfItem = NOfItem + 1
                c_item = ""

                'End of line - last item -------------
            ElseIf c <> vbLf And c <> vbCr Then
                c_item = c_item & c
            End If

        Next

        item(NOfItem) = c_item      'Put last item in array
        i = NOfItem + 1

        On Error GoTo 0
        Return i
 
    End Function

    ''' <summary>
    ''' Writes one line per setting, label first and then values, in the order LoadResumeParam reads
    ''' them back, so adding or moving a line means changing both. Output mode replaces any existing
    ''' file. Returns 0 on success and -1 on any failure, closing the channel if one was opened.
    ''' </summary>
    Function SaveResumeParam(ByRef filename As String) As Object

        Dim FPNo As Integer = 0
        Dim PString As String = ""

        '------ OPEN A FILE IF NOT ALREADY OPEN ------------

        On Error GoTo SaveResumeParamError

        FPNo = FreeFile()       'Get unused file channel
        FileOpen(FPNo, filename, OpenMode.Output)     'Open file in Output mode

        ' Booleans concatenate as "True" or "False". Text boxes are written raw, so a comma or tab
        ' in SerialNo, an address or ExtMemFileName splits into extra items on reload.
        PString = "SG選択ﾁｪｯｸ," & SG4208Radio.Checked & "," & SG4212Radio.Checked
        PrintLine(FPNo, PString)
        PString = "SG/IF選択ﾁｪｯｸ," & USBRadio.Checked & "," & TCPIpRadio.Checked & "," & GPIBRadio.Checked
        PrintLine(FPNo, PString)
        PString = "SG/シリアル番号," & SerialNo.Text
        PrintLine(FPNo, PString)
        PString = "SG/IPアドレス," & SGIPAddress.Text
        PrintLine(FPNo, PString)
        PString = "SG/GPIBアドレス," & SGGPIBAddress.Text
        PrintLine(FPNo, PString)
        PString = "DL点数," & DLPoints.Text
        PrintLine(FPNo, PString)
        PString = "DL振幅," & DLAmple.Text
        PrintLine(FPNo, PString)
        PString = "DLモード," & DLModeCombo.SelectedIndex
        PrintLine(FPNo, PString)
        PString = "DL/CH," & DLChCombo.SelectedIndex
        PrintLine(FPNo, PString)
        PString = "DLロケーション," & DLLocationCombo.SelectedIndex
        PrintLine(FPNo, PString)
        PString = "DL/CH出力チェック," & DLChOutputOnCheck.Checked
        PrintLine(FPNo, PString)
        PString = "装置選択," & DevSelCombo.SelectedIndex
        PrintLine(FPNo, PString)
        PString = "AI/CH," & AIChCombo.SelectedIndex
        PrintLine(FPNo, PString)
        PString = "Comポート/IPアドレス," & IPAddress.Text
        PrintLine(FPNo, PString)
        PString = "内部メモリ格納チェック/番号," & SaveIntMem.Checked & "," & ArbNoUpDown.Value
        PrintLine(FPNo, PString)
        PString = "外部メモリ格納チェック/ファイル名," & SaveExtMem.Checked & "," & ExtMemFileName.Text
        PrintLine(FPNo, PString)
        PString = "Sig選択ﾁｪｯｸ," & SG4204Radio.Checked
        PrintLine(FPNo, PString)

        '------ Close the file and exit sub ----------------

        FileClose(FPNo)    'Close the file
        On Error GoTo 0 ' 'Turn off error catching

        Return 0

        '------ The error code starts here -------

SaveResumeParamError:
        If (FPNo <> 0) Then FileClose(FPNo)
        On Error GoTo 0
        Return -1

    End Function

    ''' <summary>
    ''' Opens the arithmetic dialog without blocking this form. Its left edge is offset from this
    ''' form by OpenWaveSelForm.Left, and its top sits 1.3 times WaveFrame.Top below this form's
    ''' top.
    ''' </summary>
    Private Sub WaveArith_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WaveArith.Click
        Disp_StatusBar("演算波形を生成しています.", "", "演算波形生成")

        WaveArithDialog.Left = Me.Left + OpenWaveSelForm.Left
        WaveArithDialog.Top = CInt(Me.Top + WaveFrame.Top * 1.3)
        WaveArithDialog.Show()
    End Sub

    ''' <summary>
    ''' Builds a sine of DLPoints samples, with amplitude DLAmple, into Wavef and draws it. After
    ''' the user confirms the VISA resource, it sends the sine to the generator channel named in
    ''' DLChCombo.
    ''' </summary>
    Private Sub LongDataDL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LongDataDL.Click
        Dim PState(10) As String
        Dim dlsenddata(40000) As Byte
        Dim DataPoint As Integer = CInt(Val(DLPoints.Text))
        Dim DLAmpleValue As Double = Val(DLAmple.Text)
        Dim i, ByteCount As Integer
        Dim holdstr, dlch, strL, dlmem As String

        'Wave setting
        ReDim Wavef(XSCALEMAX16M)
        With dwl
            .GenerateWave("SINE", 0, DataPoint, 10, Wavef, DLAmpleValue / 2, 0, 0, 0, 0, 0, 0)
        End With

        ' The plot runs on x from 0 to DataPoint, and on y 20% beyond the half amplitude each way.
        ' A DLAmple of 2 gives y from -1.2 to 1.2.
        pscale(0).x = 0 : pscale(1).x = DataPoint - 0
        pscale(0).y = -DLAmpleValue / 2 * 1.2 + 0 : pscale(1).y = DLAmpleValue / 2 * 1.2 + 0
        dwl.SetPlotScale(pscale)
        Call Disp_Edit_Wave(pscale, 0, DataPoint)

        'SG instans generate
        Call MakeVisaResource()
        ' sgiftype is the resource string shown to the user and then opened. Answering No returns
        ' before any connection is made.
        sgiftype = VisaResource.Text + "::INSTR"

        holdstr = "SG ID＝<" & sgiftype & ">" & vbLf & _
                  "で合っていますか?" & vbLf & _
                  "SGの<UTILITY:IOｺﾝﾌｨｸﾞ>で確認して下さい!"
        i = CInt(MsgBox(holdstr, MsgBoxStyle.YesNo, "確認"))
        If i = MsgBoxResult.No Then
            Exit Sub
        End If

        ' The 2000 passed to Open is the VISA open timeout in milliseconds. The *OPT? reply is
        ' kept to decide below whether a segmented transfer is allowed.
        sg42 = rm.Open(sgiftype, AccessMode.NO_LOCK, 2000, "")
        sg42.SendEndEnabled = True
        SGIdnQuery.Text = GetQResp42(sg42, "*IDN?")
        dlmem = GetQResp42(sg42, "*OPT?")

        ''''' Data Download '''''
        dlch = "SOUR" & Strings.Right(DLChCombo.Text, 1) & ":"

        ' The channel prefix comes from the last character of DLChCombo.Text, so "CH2" yields
        ' "SOUR2:". DLFreq and DLAmple are sent exactly as typed.
        strL = dlch & "APPL:ARB " & DLFreq.Text & "," & DLAmple.Text & vbLf
        sg42.WriteString(strL)

        ' Up to 16000 points go as one DATA:DAC block. Larger data needs the *OPT? reply to equal
        ' the literal checked below; otherwise the session is closed and nothing is sent.
        If DataPoint <= 16000 Then
            strL = "DATA:DAC VOLATILE"
            ByteCount = Get_ByteDataBlock(dlch, DataPoint, strL, Wavef, 0, dlsenddata)
            sg42.Write(dlsenddata, ByteCount)

            sg42.Close()
            holdstr = "ダウンロードしました!"
            MsgBox(holdstr, MsgBoxStyle.OkOnly, "SGとの接続")
        Else
            If dlmem <> "OFFICAL" Then
                sg42.Close()
                MsgBox("転送できません｡", MsgBoxStyle.OkOnly, "SGとの接続")
                Exit Sub
            End If
            ToolStripStatusLabel1.Text = "ダウンロード中"
            Dim dataseg As Integer = 5000
            Dim con_flag As String = "CON"
            Dim cnt As Integer

            cnt = 0
            ' The download boxes stay disabled while DoEvents below lets other clicks run.
            SGSetupBox.Enabled = False : DownLoadBox.Enabled = False
            ' Sends 5000 points per segment flagged CON, then a final segment flagged END with the
            ' remainder. For 17000 points, segments start at 0, 5000 and 10000 with CON. After the
            ' third, 2000 remain, so the fourth sends 2000 with END and the loop exits at cnt
            ' 17000.
            Do While True
                strL = "DATA:DAC16 VOLATILE," & con_flag
                ByteCount = Get_ByteDataBlock(dlch, dataseg, strL, Wavef, cnt, dlsenddata)
                sg42.Write(dlsenddata, ByteCount)
                cnt = cnt + dataseg
                ToolStripStatusLabel3.Text = "転送済ﾃﾞｰﾀ:" & cnt
                System.Windows.Forms.Application.DoEvents()

                ' The END check comes before the remainder check, so the END segment is sent once.
                ' A remainder of exactly 5000 still gets its own END segment: 20000 points end
                ' with a 5000-point END segment starting at 15000.
                If con_flag = "END" Then Exit Do
                If DataPoint - cnt <= 5000 Then
                    dataseg = DataPoint - cnt
                    con_flag = "END"
                End If
            Loop
            SGSetupBox.Enabled = True : DownLoadBox.Enabled = True

            sg42.Close()
            holdstr = "ダウンロードしました!"
            MsgBox(holdstr, MsgBoxStyle.OkOnly, "SGとの接続")
        End If

    End Sub

    Private Sub DLPoints_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DLPoints.TextChanged

    End Sub

    Private Sub XEScale_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)

        If e.KeyChar = Chr(13) Then
        End If

    End Sub

    ''' <summary>
    ''' Saves the edited waveform: the settings go through SaveDataInf, then DispPoints samples of
    ''' Wavef go through dwl.FileBinWrite. Interpolation and cursor display are cleared first, and
    ''' each change fires its CheckedChanged handler.
    ''' </summary>
    Private Sub SaveData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveData.Click
        Disp_StatusBar("編集波形をファイルに書き込みます.", "", "波形格納")
        InterpoEnableCheck.Checked = False
        CursorDispCheck.Checked = False

        ' ファイル名
        SaveFileDialog.FileName = "SG42_Data.dat"
        ' ファイルタイプ
        SaveFileDialog.Filter = "DATファイル(*.dat)|*.dat|すべてのファイル(*.*)|*.*"
        ' 何番目のファイルタイプを表示するか指定
        SaveFileDialog.FilterIndex = 1
        ' ダイアログボックスのタイトル
        SaveFileDialog.Title = "データ保存ファイルを選択してください"
        ' ダイアログボックスを閉じる前に現在のディレクトリを復元するようにする
        SaveFileDialog.RestoreDirectory = True
        ' すでに存在するファイル名を指定したとき警告する
        SaveFileDialog.OverwritePrompt = True

        ' ダイアログを表示する
        If SaveFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' The settings go to a .TXT file beside the chosen file. The samples go to the chosen
            ' file itself. Val reads non-numeric text in these boxes as 0.
            SaveDataInf(SaveFileDialog.FileName, CInt(Val(DLPoints.Text)), DispPoints, pscale, Val(DLAmple.Text), Val(DLOffset.Text), _
                        YFullScale, SG4208Radio.Checked, MemoryopCheck.Checked)

            Call dwl.FileBinWrite(SaveFileDialog.FileName, Wavef, DispPoints)
            Disp_StatusBar("編集波形書き込み完了.", "", "波形格納")
        Else
            Disp_StatusBar("編集波形書き込み中止.", "", "波形格納")
        End If

    End Sub

    ''' <summary>
    ''' Loads a waveform saved by SaveData_Click. RecallDataInf restores the settings, then Wavef is
    ''' resized, filled from the .dat file and redrawn. Any error, including one re-raised by
    ''' RecallDataInf, jumps to RecallError and is only reported in the status bar.
    ''' </summary>
    Private Sub RecallData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RecallData.Click

        Disp_StatusBar("波形データをファイルから読み出します.", "", "波形読出し")

        CursorDispCheck.Checked = False
        InterpoEnableCheck.Checked = False
        On Error GoTo RecallError
        ' File selection
        OpenFileDialog.FileName = "*.dat"
        OpenFileDialog.Filter = "DATファイル(*.dat)|*.dat|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "データ読出しファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        If OpenFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' Text properties passed ByRef are copied back into the text boxes by VB when the call
            ' returns. DispPoints and pscale are updated directly.
            RecallDataInf(OpenFileDialog.FileName, DLPoints.Text, DispPoints, pscale, DLAmple.Text, DLOffset.Text, YFullScale, SG4208Radio.Checked, MemoryopCheck.Checked)
            ' ReDim gives indices 0..DispPoints, one slot more than the DispPoints samples read
            ' and drawn.
            ReDim Wavef(DispPoints)
            Call dwl.FileBinRead(OpenFileDialog.FileName, Wavef, DispPoints)
            Call Disp_Edit_Wave(pscale, 0, DispPoints - 1)
            Disp_StatusBar("波形データ読出し完了.", DLPoints.Text, "波形読出し")
        Else
            Disp_StatusBar("波形データ読出し中止.", DLPoints.Text, "波形読出し")
        End If
        Exit Sub
RecallError:
        Disp_StatusBar("波形データ読出しエラー.", DLPoints.Text, "波形読出し")
    End Sub

    ''' <summary>
    ''' Reads the .TXT written by SaveDataInf, in the same line order. The first error, such as a
    ''' missing or short file, closes the file and is passed on to the caller.
    ''' </summary>
    Private Sub RecallDataInf(ByVal filename As String, ByRef dlp As String, ByRef displ As Integer, ByRef pscale() As PointD, _
                              ByRef dlample As String, ByRef dloffset As String, ByRef wavemax As Double, ByRef sg4222radio As Boolean, _
                              ByRef memorycheck As Boolean)

        Dim i, FPNo, ln As Integer
        Dim strL As String
        ' item holds indices 0 to 2, enough for a label and two values per line.
        Dim item(2) As String

        '------ OPEN A FILE IF NOT ALREADY OPEN ------------

        On Error GoTo RecallDataInfError      'Initialize error handling
        ' The settings file name replaces the last four characters, normally ".dat", with ".TXT",
        ' so "SG42_Data.dat" becomes "SG42_Data.TXT". A name shorter than four characters makes
        ' Strings.Left throw.
        ln = Len(filename)
        strL = Strings.Left(filename, ln - 4) & ".TXT"
        FPNo = FreeFile()                            'Get unused file channel
        FileOpen(FPNo, strL, OpenMode.Input)     'Open file in Input mode

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        dlp = item(1)

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        displ = CInt(item(1))

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        pscale(0).x = CDbl(item(1)) : pscale(0).y = CDbl(item(2))

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        pscale(1).x = CDbl(item(1)) : pscale(1).y = CDbl(item(2))

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        dlample = item(1) : dloffset = item(2)

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        wavemax = CDbl(item(1))

        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        ' The line labelled for sg4222radio holds whatever flag the caller passed to SaveDataInf,
        ' which is SG4208Radio.Checked in SaveData_Click.
        sg4222radio = WaveSelDialog.Get_Bool_from_str(item(1))
        strL = LineInput(FPNo)
        Call Get_Items(strL, item)
        memorycheck = WaveSelDialog.Get_Bool_from_str(item(1))

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        FileClose(FPNo)
        On Error GoTo 0
        Exit Sub
RecallDataInfError:
        FileClose(FPNo)
        ' After the file is closed, raising the same error number hands the failure to the
        ' caller's error handler.
        Err.Raise(Err.Number)

    End Sub

    ''' <summary>
    ''' Writes eight label,value lines in the order RecallDataInf reads them. There is no error
    ''' trap, so a failure to open or write propagates to SaveData_Click. Doubles are formatted
    ''' under the current culture and read back by CDbl under the same rules.
    ''' </summary>
    Private Sub SaveDataInf(ByVal filename As String, ByVal dlp As Integer, ByVal displ As Integer, ByVal pscale() As PointD, _
                            ByVal dlample As Double, ByVal dloffset As Double, ByVal wavemax As Double, ByVal sg4222radio As Boolean, _
                            ByVal memorycheck As Boolean)

        Dim FPNo, ln As Integer
        Dim strL As String

        '------ OPEN A FILE IF NOT ALREADY OPEN ------------

        ln = Len(filename)
        strL = Strings.Left(filename, ln - 4) & ".TXT"
        FPNo = FreeFile()                            'Get unused file channel
        FileOpen(FPNo, strL, OpenMode.Output)     'Open file in Output mode

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        PrintLine(FPNo, "データ長," & dlp)
        PrintLine(FPNo, "xフルスケール," & displ)
        ' pscale(0) is the lower-left corner of the plot window and pscale(1) the upper-right,
        ' each written as x then y.
        PrintLine(FPNo, "左下スケール," & pscale(0).x & "," & pscale(0).y)
        PrintLine(FPNo, "右上スケール," & pscale(1).x & "," & pscale(1).y)
        PrintLine(FPNo, "DL振幅/オフセット," & dlample & "," & dloffset)
        PrintLine(FPNo, "YFS," & wavemax)
        PrintLine(FPNo, "SG4222チェック," & sg4222radio)
        PrintLine(FPNo, "16Mチェック," & memorycheck)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        FileClose(FPNo)

    End Sub

    ''' <summary>
    ''' Interpolation and cursor display exclude each other. Enabling interpolation clears the
    ''' cursor display, and disabling it clears the mouse position readout. Either way the waveform
    ''' is redrawn.
    ''' </summary>
    Private Sub InterpoEnableCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles InterpoEnableCheck.CheckedChanged
        If InterpoEnableCheck.Checked Then
            CursorDispCheck.Checked = False
        Else
            MouseXP.Text = ""
            MouseYP.Text = ""
        End If
        Call EditWaveRedisp_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Every repaint of the form redraws samples 0 through DispPoints-1 of the edited waveform.
    ''' </summary>
    Private Sub Arb_Editor_Main_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Call Disp_Edit_Wave(pscale, 0, DispPoints - 1)
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Each tick shows the current date and time in the status bar, formatted by the current
        ' culture.
        dtNow = Date.Now
        ToolStripStatusLabel4.Text = dtNow.ToString
    End Sub

    Private Sub StatusStrip1_ItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles StatusStrip1.ItemClicked
    End Sub

    Private Sub ChOutputOnCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub DLModeCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DLModeCombo.SelectedIndexChanged

    End Sub

    Private Sub DLFreq_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DLFreq.TextChanged

    End Sub

    Private Sub Label5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label5.Click

    End Sub

    Private Sub DispWavePic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DispWavePic.Click
    End Sub

    Private Sub LineInterpoNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LineInterpoNext.Click
        MouseOpinitFlag = True
    End Sub

    Private Sub Label9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label9.Click

    End Sub

    Private Sub DLOffset_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DLOffset.TextChanged

    End Sub

End Class
