' Builds a waveform in the sample array Wavef, either from a standard function or from a grid of
' points, draws it through the DispWaveLib instance dwl, and on OK copies the array, plot scale
' and point count into the main editor form. SelectFunc_Click and Redisplay_Click start a new
' waveform and record the undo state: the backup file, PlotScale_Backup and Backup_dispdl.
' InsertWave_Click and SeriesPoints_Click write the backup file first and then overwrite samples
' in place. UndoWave_Click reads that file back. Wave_Enable must be set by one of the generating
' actions before OK or insertion is accepted. Control settings and the point grid are read from
' resume files at Load and written back at FormClosed.
Imports System.Math

Public Class WaveSelDialog


    ''' <summary>
    ''' Every plot in this form goes through this instance. Paint reuses whatever scale was last
    ''' passed to its SetPlotScale, so each action that changes Pscale calls SetPlotScale before
    ''' drawing.
    ''' </summary>
    Public dwl As New DispWaveLib()
    Public DSO As DSOCtrl               ''ＤＳＯクラス（測定制御クラス)
    Public Wp As DispWaveLib         ''波形表示ライブラリ(Wpが問題)
    Public pengrid As New Pen(Color.White, 1)    ''波形描画ペン
    Public pench As Pen() = {New Pen(Color.Yellow, 1), New Pen(Color.Magenta, 1), New Pen(Color.Cyan, 1), New Pen(Color.Green, 1)}
    ''' <summary>
    ''' Starts with XSCALEMAX8M+1 elements. SelectFunc_Click and Redisplay_Click ReDim it to
    ''' maxmemorysize+1 elements, which gives indices 0 to maxmemorysize and clears the old
    ''' contents.
    ''' </summary>
    Public Wavef(XSCALEMAX8M) As Single ''波形配列（HEADER)  
    ''' <summary>
    ''' Index 0 is the lower-left corner of the plot (x 0, minimum y) and index 1 is the upper-right
    ''' corner (x dispdl, maximum y).
    ''' </summary>
    Dim Pscale(1) As PointD
    Dim PlotRange_Backup(1) As Point
    Dim PlotScale_Backup(1) As PointD
    ''' <summary>
    ''' The X extent of the plot. Spans longer than 999 points are rounded up to a multiple of 1000,
    ''' so the axis labels fall on round numbers.
    ''' </summary>
    Public dispdl As Integer
    ''' <summary>
    ''' Set to range2 by SelectFunc_Click and Redisplay_Click. UndoWave_Click copies it into dispdl
    ''' and plots indices 0 to dispdl-1.
    ''' </summary>
    Public Backup_dispdl As Integer
    Dim FuncSetup As Arb_Editor_Main.FunctionSetup
    ''' <summary>
    ''' Copied from the main form at Load. It sets the upper limit of the range up-downs, the size
    ''' of each ReDim and the number of samples written to and read from the backup file.
    ''' </summary>
    Protected maxmemorysize As Integer
    ''' <summary>
    ''' The span of the last generated waveform. OK_Button_Click writes these back into the up-downs
    ''' before HandOn, because InsertWave_Click may have changed the controls since generation.
    ''' </summary>
    Protected range1 As Integer, range2 As Integer
    Dim Wave_Enable As Boolean
    ''' <summary>
    ''' SaveData_Click clears this flag. When SaveData.Click reaches RecallData_Click after that,
    ''' the flag is only re-armed and the open dialog does not appear. Load sets it so the first
    ''' Recall click opens the dialog.
    ''' </summary>
    Dim recalldaialogopenflag As Boolean = False
    ''' <summary>
    ''' Kept up to date by the three sample-point handlers at the end of the class. SelectFunc_Click
    ''' and InsertWave_Click set the end of the range to SamplePoints-1.
    ''' </summary>
    Dim SamplePoints As Integer

    Public Const MARGINX = 10      ''波形表示レンジの左側と右側のマージン
    Public Const XSCALEMIN = 0      ''X方向最小目盛（最小表示サンプル点
    Public Const XSCALEMAX = 8192   ''X方向最大目盛（通常）
    Public Const XSCALEMAX2M = 2000000 ''X方向最大目盛（最大メモリーサイズ2M）
    Public Const XSCALEMAX8M = 8388608 ''X方向最大目盛（最大メモリーサイズ8M）
    Public Const XSCALEMAX16M = 16000000 ''X方向最大目盛（最大メモリーサイズ16M）
    ''' <summary>
    ''' Appended to ProgLoadPath. This one file is the only undo slot, so each new write replaces
    ''' the previous undo state.
    ''' </summary>
    Public Const WAVE_BUFFER_FILE = "\Wavef_Backup.bin"

    ''' <summary>
    ''' The main form's handler runs before MaxMemorySize is read, so any value it updates is picked
    ''' up. The full range is set before the resume file is loaded. If that load fails, it returns
    ''' -1 and these defaults stay.
    ''' </summary>
    Private Sub WaveSelDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Arb_Editor_Main.MemoryopCheck_CheckedChanged(sender, e)
        Me.maxmemorysize = Arb_Editor_Main.MaxMemorySize
        WFRange1UD.Minimum = 0
        WFRange1UD.Value = 0
        WFRange2UD.Maximum = Me.maxmemorysize - 1
        WFRange2UD.Value = Me.maxmemorysize - 1
        Me.LoadResumeParam(Arb_Editor_Main.ProgLoadPath & "\WaveSel_resume.txt")
        ''レジューム波形データの読み出し
        Call RecallPSData(Arb_Editor_Main.ProgLoadPath & "\PSData_resume.txt", DataGridView1)

        ' Recomputes SamplePoints from whichever sample-point control the resume file left active.
        ' It then re-applies the function's field visibility, which overrides the Visible flags
        ' restored from the resume file.
        Call SamplePointType_CheckedChanged(sender, e)
        Call FuncSelCombo_SelectedIndexChanged(sender, e)
        ' OK is refused until a waveform has been generated in this session.
        Wave_Enable = False
        recalldaialogopenflag = True
    End Sub

    Private Sub WaveSelDialog_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Me.SaveResumeParam(Arb_Editor_Main.ProgLoadPath & "\WaveSel_resume.txt")
        ''レジューム波形点列データの保存
        Call SavePSData(Arb_Editor_Main.ProgLoadPath & "\PSData_resume.txt", DataGridView1)
    End Sub


    ''' <summary>
    ''' Generates the selected function over 0..SamplePoints-1. On Error Resume Next skips any
    ''' failing step and carries on with the next one, so a bad input can leave a partly drawn or
    ''' partly stored result.
    ''' </summary>
    Private Sub SelectFunc_Click(sender As Object, e As EventArgs) Handles SelectFunc.Click
        ''選択波形の生成
        On Error Resume Next
        Dim funcValue As String = FuncSelCombo.Text
        Dim cycles As Integer = CInt(WFCyclesUD.Value)
        Dim ample As Double = Val(WFAmplitude.Text)
        Dim offset As Double = Val(WFOffset.Text)
        Dim phase As Double = Val(WFPhase.Text)
        Dim symmetryv As Double = Val(Symmetry.Text)
        Dim duty As Double = Val(WFDuty.Text)
        Dim startf As Double = Val(StartFreq.Text)
        Dim endf As Double = Val(EndFreq.Text)
        ' These assignments fire the range handlers, which enforce a span of at least 10 points.
        ' For example, SamplePoints 5 gives an end of 4, which the handler raises to 10. For that
        ' reason range1 and range2 are read back from the controls.
        WFRange1UD.Value = 0
        WFRange2UD.Value = SamplePoints - 1

        range1 = CInt(WFRange1UD.Value)
        range2 = CInt(WFRange2UD.Value)

        '' End frequncecy and Start Fruquncecy
        If startf > endf Then
            Dim buff As String = StartFreq.Text
            StartFreq.Text = EndFreq.Text
            EndFreq.Text = buff
        End If
        endf = Val(EndFreq.Text)
        startf = Val(StartFreq.Text)

        ''Symmetry
        If symmetryv <= 0 Then Symmetry.Text = "0.1"
        If symmetryv >= 100 Then Symmetry.Text = "99.9"
        symmetryv = Val(Symmetry.Text)
        ReDim Wavef(Me.maxmemorysize)

        '' Duty
        If duty < 20 Then WFDuty.Text = "20"
        duty = Val(WFDuty.Text)
       
        ''Check Sweep times
        If (funcValue = "Sweep") Then
            duty = Val(TimeRate.Text)
            If duty < 0 Then TimeRate.Text = "1e-6"
            duty = Val(TimeRate.Text)
        End If


        ' SamplePoints 2500 gives Int(2.5)+1 = 3, so dispdl is 3000. SamplePoints 2000 is an exact
        ' multiple, and 800 is under 1000, so both fall through to range2+1. Because the span
        ' handler may have raised range2, SamplePoints 5 gives dispdl 11.
        If 999 < SamplePoints And (SamplePoints Mod 1000) <> 0 Then
            ''サンプル点数が1000より大きい場合はX軸目盛を1000の倍数にする
            dispdl = (Int(SamplePoints / 1000) + 1) * 1000    ''データ配列
        Else
            dispdl = range2 + 1
        End If

        Pscale(0).x = 0 : Pscale(1).x = dispdl
        ' The Y limits are the nominal peak ±20% around the offset. For amplitude 2 and offset
        ' 0.5, that is -1.2+0.5 = -0.7 and 1.2+0.5 = 1.7.
        Pscale(0).y = -ample / 2 * 1.2 + offset : Pscale(1).y = ample / 2 * 1.2 + offset
        
        ' The bounds go to the main form's GetAdjMaxMin2 before SetPlotScale, so the scale, and
        ' the backup cloned from it, hold whatever that call leaves.
        Arb_Editor_Main.GetAdjMaxMin2(Pscale(1).y, Pscale(0).y)
        dwl.SetPlotScale(Pscale)
        ' A copy, so later writes to Pscale elements leave the scale that UndoWave restores.
        Me.PlotScale_Backup = Pscale.Clone()
        ' This is the form's own Backup_dispdl, not the value of dispdl.
        Backup_dispdl = range2
        ''波形の生成
        With dwl
            ''波形の生成
            .GenerateWave(funcValue, _
                          range1, range2, cycles, _
                          Wavef, ample / 2, offset, phase, symmetryv, duty,
                          startf, endf)
            ''区間指定部の表示と背景黒色
            ''波形グリッドの表示（背景黒色） 
            .DispGridforArbEdit(Arb_Editor_Main.pengrid, Color.Navy, DispWavePic, Wp, 0, MARGINX, True)
            ' GenerateWave receives half the amplitude box value, because the box holds
            ' peak-to-peak. With 1,000,000 or more X units, 4 X divisions are used instead of 10.
            .PlotWave(Arb_Editor_Main.pench(0), Wavef, range1, range2, 1)
            If Pscale(1).x < 1000000 Then
                .PlotXYAxisScale(XAxisScalePB, 10, YAxisScalePB, 10) ''スケールの表示
            Else
                .PlotXYAxisScale(XAxisScalePB, 4, YAxisScalePB, 10) ''スケールの表示
            End If
        End With
        ' Written after generation, so UndoWave restores the generated waveform with its scale.
        ''区間データ（FileBinWrite予定）
        dwl.FileBinWrite(Arb_Editor_Main.ProgLoadPath & WAVE_BUFFER_FILE, Wavef, Me.maxmemorysize)

        ' WaveArithDialog receives its own copy of the new waveform; ArithWaveSelD hands it on at OK.
        If Not TypeOf Me Is ArithWaveSelD Then Call dwl.CoppyArray(Wavef, 0, WaveArithDialog.Wavef, 0, Me.maxmemorysize)
        ' Enables OK and InsertWave_Click.
        Wave_Enable = True

    End Sub
    ''' <summary>
    ''' Records the current control values into the given setup. It is the counterpart of
    ''' Load_FuncSetup.
    ''' </summary>
    Private Sub Save_FuncSetup(ByVal Setup As Arb_Editor_Main.FunctionSetup)
        Setup.range1 = WFRange1UD.Value
        Setup.range2 = WFRange2UD.Value
        Setup.WaveType = FuncSelCombo.Text
        Setup.cycles = WFCyclesUD.Value
        Setup.ample = Val(WFAmplitude.Text)
        Setup.offset = Val(WFOffset.Text)
        Setup.phase = Val(WFPhase.Text)
        Setup.symmetryv = Val(Symmetry.Text)
        Setup.duty = Val(WFDuty.Text)
        Setup.startf = Val(StartFreq.Text)
        Setup.endf = Val(EndFreq.Text)
        Setup.timerate = Val(TimeRate.Text)
    End Sub
    ''' <summary>
    ''' The range is set first, so its handlers adjust the span. The end value is then copied into
    ''' whichever sample-point control is currently active.
    ''' </summary>
    Private Sub Load_FuncSetup(ByVal Setup As Arb_Editor_Main.FunctionSetup)
        WFRange1UD.Value = Setup.range1
        WFRange2UD.Value = Setup.range2
        If SamplePointType.Checked = False Then
            SamplePointsCombo.Text = WFRange2UD.Value
        Else
            SamplePointsUD.Value = WFRange2UD.Value
        End If
        FuncSelCombo.Text = Setup.WaveType
        WFCyclesUD.Value = Setup.cycles
        WFAmplitude.Text = Setup.ample
        WFOffset.Text = Setup.offset
        WFPhase.Text = Setup.phase
        Symmetry.Text = Setup.symmetryv
        WFDuty.Text = Setup.duty
        StartFreq.Text = Setup.startf
        EndFreq.Text = Setup.endf
        TimeRate.Text = Setup.timerate
    End Sub


    ''' <summary>
    ''' DialogResult is set before HandOn and Close, so the caller sees OK even though the hand-on
    ''' runs inside this click.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        ''OKクリック時のイベント処理
        If Wave_Enable = False Then
            MsgBox("波形選択がありません。", MsgBoxStyle.OkOnly, "確認")
            Exit Sub
        End If
        Me.WFRange1UD.Value = Me.range1 : Me.WFRange2UD.Value = Me.range2
        Me.DialogResult = DialogResult.OK
        HandOn()
        Me.Close()
    End Sub

    ''' <summary>
    ''' OK's hand-on: the waveform, its scale and point count go to the editor.
    ''' </summary>
    Protected Overridable Sub HandOn()
        Dim maxamp As Double, minampl As Double
        ' A fresh array gives the editor a waveform that later writes to this form's Wavef do not
        ' touch.
        Arb_Editor_Main.Wavef = New Single(Me.maxmemorysize) {}
        dwl.CoppyArray(Me.Wavef, 0, Arb_Editor_Main.Wavef, 0, Me.maxmemorysize)    ''表示データの更新
        dwl.SetPlotScale(Pscale)
        Arb_Editor_Main.Disp_Edit_Wave(Pscale, Me.WFRange1UD.Value, Me.WFRange2UD.Value)
        Arb_Editor_Main.DispWaveSource = "INT"
        ' The editor's point count is the end index plus one. For example, an end of 999 gives
        ' 1000 points.
        Arb_Editor_Main.DLPoints.Text = Me.WFRange2UD.Value + 1

        ''データ点数の更新
        Arb_Editor_Main.DispPoints = Arb_Editor_Main.DLPoints.Text
        ' Assigns the array itself, not a copy, so the editor and this form share the same two
        ' PointD elements.
        Arb_Editor_Main.pscale = Me.Pscale
        Arb_Editor_Main.InterpoEnableCheck.Checked = False : Arb_Editor_Main.CursorDispCheck.Checked = False ''補間データON解除
        ''最大・最小振幅
        Arb_Editor_Main.Get_Wave_MaxMin(Wavef, 0, Me.WFRange2UD.Value, maxamp, minampl)
        If Abs(maxamp) < Abs(minampl) Then maxamp = minampl
        maxamp = Abs(maxamp)
        Arb_Editor_Main.YFullScale = maxamp
        Arb_Editor_Main.DLAmple.Text = Round(maxamp * 2, 3, MidpointRounding.AwayFromZero) : Arb_Editor_Main.DLOffset.Text = 0
        Arb_Editor_Main.Disp_StatusBar("選択波形を表示しました.", Arb_Editor_Main.DLPoints.Text, "")
        Arb_Editor_Main.DLAmpleUpdateFlag = False     ''DLAmpleの更新をFalseにする
    End Sub

    ''' <summary>
    ''' Nothing is copied to the editor, and the backup file is left as it is.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()


    End Sub

    ''' <summary>
    ''' The full-range check is handled entirely by the main form's memory handler.
    ''' </summary>
    Private Sub AllRangeCheck_CheckedChanged(sender As Object, e As EventArgs) Handles AllRangeCheck.CheckedChanged
        Arb_Editor_Main.MemoryopCheck_CheckedChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Overwrites part of the existing waveform with the selected function, clamped to the span of
    ''' the last generated waveform. The backup file is written first, so Undo returns to the
    ''' waveform as it was before the insertion.
    ''' </summary>
    Private Sub InsertWave_Click(sender As Object, e As EventArgs) Handles InsertWave.Click
        ''選択波形の挿入よう
        Dim funcValue As String = FuncSelCombo.Text
        Dim cycles As Integer = CInt(WFCyclesUD.Value)
        Dim ample As Double = Val(WFAmplitude.Text)
        Dim offset As Double = Val(WFOffset.Text)
        Dim phase As Double = Val(WFPhase.Text)
        Dim symmetryv As Double = Val(Symmetry.Text)
        Dim duty As Double = Val(WFDuty.Text)
        Dim startf As Double = Val(StartFreq.Text)
        Dim endf As Double = Val(EndFreq.Text)
        Dim bufname As String
        ''波形データが選択されていない場合
        WFRange2UD.Value = SamplePoints - 1
        WFRange1UD.Value = 0


        Dim RawWaveRange1 As Integer = WFRange1UD.Value
        Dim RawWaveRange2 As Integer = WFRange2UD.Value

        ' Requires that a waveform was generated or loaded, and that dispdl is positive.
        If Wave_Enable = False Or dispdl < 1 Then
            MsgBox("元波形がありません。", MsgBoxStyle.OkOnly, "確認")
            Exit Sub
        End If

        ''挿入区間のチェック
        If RawWaveRange1 < Me.range1 Then
            WFRange1UD.Value = Me.range1
        ElseIf RawWaveRange2 > Me.range2 Then
            WFRange2UD.Value = Me.range2
        End If
        RawWaveRange1 = WFRange1UD.Value
        RawWaveRange2 = WFRange2UD.Value

        ' If the start is beyond the end plus one, the span falls back to range1+1..range2-1, just
        ' inside the original span.
        If RawWaveRange1 > RawWaveRange2 + 1 Then WFRange1UD.Value = Me.range1 + 1 : WFRange2UD.Value = Me.range2 - 1

        ''周波数の設定
        RawWaveRange1 = WFRange1UD.Value
        RawWaveRange2 = WFRange2UD.Value

        ''開始周波数
        If startf > endf Then
            bufname = StartFreq.Text
            StartFreq.Text = EndFreq.Text
            EndFreq.Text = bufname
        End If

        endf = Val(EndFreq.Text)
        startf = Val(StartFreq.Text)

        ''対象性の確認
        If symmetryv <= 0 Then Symmetry.Text = "0.1"
        If symmetryv >= 100 Then Symmetry.Text = "99.9"
        symmetryv = Val(Symmetry.Text)

        ''デューティーの確認
        If duty < 20 Then WFDuty.Text = "20"
        duty = Val(WFDuty.Text)
        ''Check Sweep times
        If (funcValue = "Sweep") Then
            duty = Val(TimeRate.Text)
            If duty < 0 Then TimeRate.Text = "1e-6"
            duty = Val(TimeRate.Text)
        End If


      
        ' PlotScale_Backup and Backup_dispdl are not updated here. Undo therefore restores these
        ' samples together with the scale recorded at the last SelectFunc_Click or
        ' Redisplay_Click.
        dwl.FileBinWrite(Arb_Editor_Main.ProgLoadPath & WAVE_BUFFER_FILE, Wavef, Me.maxmemorysize)    ''挿入区間データのバックアップ

        ''上書き
        With dwl
            ''波形の生成
            .GenerateWave(funcValue, _
                          RawWaveRange1, RawWaveRange2, cycles, _
                          Wavef, ample / 2, offset, phase, symmetryv, duty, startf, endf)
            ''区間指定部の表示と背景黒色
            .DispGridforArbEdit(Arb_Editor_Main.pengrid, Color.Navy, DispWavePic, dwl, 10, MARGINX, True) ''波形表示画面のグリッドの表示
            Pscale(0).x = 0 : Pscale(1).x = dispdl
            ''最大・最小値の計算
            Dim ymin As Double, ymax As Double
            ' Scans samples 0..dispdl-1. A nearly flat result (span under 1e-6) falls back to the
            ' amplitude-based limits.
            Arb_Editor_Main.Get_Wave_MaxMin(Wavef, 0, dispdl - 1, ymax, ymin)
            If Abs(ymax - ymin) < 0.000001 Then
                Pscale(0).y = -ample / 2 * 1.2 + offset
                Pscale(1).y = ample / 2 * 1.2 + offset
            Else
                ' Each limit is widened away from zero by 20%, or moved toward zero by 20% when
                ' its sign would otherwise squeeze the plot. A minimum of -1 becomes -1.2, while a
                ' minimum of 0.5 becomes 0.4. A maximum of 2 becomes 2.4, while a maximum of -0.5
                ' becomes -0.4.
                If ymin < 0 Then ymin = ymin * 1.2 Else ymin = ymin * 0.8
                Pscale(0).y = ymin
                If ymax > 0 Then ymax = ymax * 1.2 Else ymax = ymax * 0.8
                Pscale(1).y = ymax
            End If
            ''最大・最小振幅の調整（4に規格化）
            Arb_Editor_Main.GetAdjMaxMin2(Pscale(1).y, Pscale(0).y)
            .SetPlotScale(Pscale)
            ' Plots the whole generated span range1..range2, not just the inserted part. With more
            ' than 10000 X units, 5 X divisions are used.
            .PlotWave(Arb_Editor_Main.pench(0), Wavef, range1, range2, 1)
            If Pscale(1).x <= 10000 Then
                .PlotXYAxisScale(XAxisScalePB, 10, YAxisScalePB, 10) ''スケールの表示
            Else
                .PlotXYAxisScale(XAxisScalePB, 5, YAxisScalePB, 10) ''スケールの表示
            End If
        End With

        Call Save_FuncSetup(FuncSetup)
    End Sub

    Private Sub UndoWave_Click(sender As Object, e As EventArgs) Handles UndoWave.Click
        ' Cloned, so later edits to Pscale leave the backup ready for a second Undo.
        Pscale = Me.PlotScale_Backup.Clone()
        dwl.SetPlotScale(Pscale)

        dispdl = Backup_dispdl
        With dwl
            ' Reads maxmemorysize samples from the file written by the last generate, insert or
            ' point action. This form's own pen fields are used here rather than the main form's
            ' pens.
            .FileBinRead(Arb_Editor_Main.ProgLoadPath & WAVE_BUFFER_FILE, Wavef, Me.maxmemorysize)    ''表示データの更新
            .DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 10, MARGINX, True) ''波形表示画面のグリッドの表示
            .PlotWave(pench(0), Wavef, 0, dispdl - 1, 1)
            If Pscale(1).x <= 10000 Then
                .PlotXYAxisScale(XAxisScalePB, 10, YAxisScalePB, 10) ''スケールの表示
            Else
                .PlotXYAxisScale(XAxisScalePB, 5, YAxisScalePB, 10) ''スケールの表示
            End If
        End With

    End Sub

    Private Sub WFCyclesUD_ValueChanged(sender As Object, e As EventArgs) Handles WFCyclesUD.ValueChanged

    End Sub

    Private Sub WFOffset_TextChanged(sender As Object, e As EventArgs) Handles WFOffset.TextChanged

    End Sub

    Private Sub WFAmplitude_TextChanged(sender As Object, e As EventArgs) Handles WFAmplitude.TextChanged

    End Sub

    Private Sub WFPhase_TextChanged(sender As Object, e As EventArgs) Handles WFPhase.TextChanged

    End Sub

    Private Sub Symmetry_TextChanged(sender As Object, e As EventArgs) Handles Symmetry.TextChanged

    End Sub

    ''' <summary>
    ''' Hides all optional inputs and shows phase and cycles, then reveals the extra inputs for the
    ''' chosen list index. Index 1 shows duty and index 2 shows symmetry. Indices 3 and 5 hide phase
    ''' and cycles, indices 6 and 7 show ConvRate, and index 8 shows the sweep fields.
    ''' </summary>
    Private Sub FuncSelCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles FuncSelCombo.SelectedIndexChanged

        Me.Symmetry.Visible = False
        StartFreq.Visible = False
        EndFreq.Visible = False
        Me.WFDuty.Visible = False
        Me.WFPhase.Visible = True : Me.WFCyclesUD.Visible = True
        SweepUnit.Visible = False
        ConvRate.Visible = False
        TimeRate.Visible = False
        If FuncSelCombo.SelectedIndex = 1 Then
            Me.WFDuty.Visible = True
        ElseIf FuncSelCombo.SelectedIndex = 2 Then
            Me.Symmetry.Visible = True
        ElseIf FuncSelCombo.SelectedIndex = 3 Then
            Me.WFPhase.Visible = False : Me.WFCyclesUD.Visible = False
        ElseIf FuncSelCombo.SelectedIndex = 5 Then
            Me.WFPhase.Visible = False : Me.WFCyclesUD.Visible = False
        ElseIf FuncSelCombo.SelectedIndex = 6 Then
            ConvRate.Visible = True
        ElseIf FuncSelCombo.SelectedIndex = 7 Then
            ConvRate.Visible = True
        ElseIf FuncSelCombo.SelectedIndex = 8 Then
            Me.WFPhase.Visible = False : StartFreq.Visible = True : EndFreq.Visible = True : Me.WFCyclesUD.Visible = False : TimeRate.Visible = True
        End If

    End Sub

    Private Sub StdWaveform_Enter(sender As Object, e As EventArgs) Handles StdWaveform.Enter

    End Sub

    Private Sub WaveFrame_Enter(sender As Object, e As EventArgs) Handles WaveFrame.Enter

    End Sub

    Private Sub DispWavePic_Click(sender As Object, e As EventArgs)
       
    End Sub

    Private Sub XAxisScalePB_Click(sender As Object, e As EventArgs) Handles XAxisScalePB.Click

    End Sub

    Private Sub EndFreq_TextChanged(sender As Object, e As EventArgs) Handles EndFreq.TextChanged

    End Sub

    Private Sub StartFreq_TextChanged(sender As Object, e As EventArgs) Handles StartFreq.TextChanged

    End Sub

    Private Sub FreqLabel_Click(sender As Object, e As EventArgs) Handles FreqLabel.Click

    End Sub

    ''' <summary>
    ''' On Enter, non-numeric text is replaced by a default value. The value is not range-checked
    ''' here.
    ''' </summary>
    Private Sub Startfreq_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles StartFreq.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            If IsNumeric(StartFreq.Text) = False Then StartFreq.Text = "1000"
        End If
    End Sub

    ''' <summary>
    ''' WFPhase.PreviewKeyDown is also wired to this handler and to the duty and symmetry handlers
    ''' below. Pressing Enter in the phase box therefore checks the end frequency, duty and symmetry
    ''' texts as well.
    ''' </summary>
    Private Sub Endfreq_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles EndFreq.PreviewKeyDown, WFPhase.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            If IsNumeric(EndFreq.Text) = False Then EndFreq.Text = "10000000"
        End If
    End Sub

    Private Sub WFPhase_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WFPhase.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            If IsNumeric(WFPhase.Text) = False Then WFPhase.Text = "0"
        End If
    End Sub


    Private Sub WFDuty_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WFPhase.PreviewKeyDown, WFDuty.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            If IsNumeric(WFDuty.Text) = False Then WFDuty.Text = "50"
        End If
    End Sub

    Private Sub DutyLabel_Click(sender As Object, e As EventArgs) Handles DutyLabel.Click

    End Sub

    Private Sub Symmetry_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WFPhase.PreviewKeyDown, Symmetry.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            If IsNumeric(Symmetry.Text) = False Then Symmetry.Text = "50"
        End If
    End Sub

    Private Sub SymmetryLabel_Click(sender As Object, e As EventArgs) Handles SymmetryLabel.Click

    End Sub

    ''' <summary>
    ''' Keeps at least 10 samples between the ends, capped at Maximum. Setting the same
    ''' value again does not raise another event.
    ''' </summary>
    Private Sub WFRange2UD_ValueChanged(sender As Object, e As EventArgs) Handles WFRange2UD.ValueChanged
        Dim r1 As Integer, r2 As Integer
        r1 = WFRange1UD.Value : r2 = WFRange2UD.Value
        ''小さすぎるレンジの防止
        If r2 - r1 < 10 Then
            r2 = r1 + 10
            If r2 > WFRange2UD.Maximum Then
                r2 = WFRange2UD.Maximum
            End If
        End If
        WFRange2UD.Value = r2
        ' Allows at most one cycle per 10 samples, with a minimum of 1. A span of 0..5 is raised
        ' to 0..10, which gives a maximum of 1 cycle.
        WFCyclesUD.Maximum = (r2 - r1) / 10
        If WFCyclesUD.Maximum < 1 Then WFCyclesUD.Maximum = 1
    End Sub

    ''' <summary>
    ''' Mirrors the end handler but moves the start down instead. With an end of 5 and a start of 0,
    ''' r1 becomes -5 and is then floored at Minimum 0.
    ''' </summary>
    Private Sub WFRange1UD_ValueChanged(sender As Object, e As EventArgs) Handles WFRange1UD.ValueChanged
        Dim r1 As Integer, r2 As Integer
        r1 = WFRange1UD.Value : r2 = WFRange2UD.Value
        ''小さすぎるレンジの防止
        If r2 - r1 < 10 Then
            r1 = r2 - 10
            If r1 < WFRange1UD.Minimum Then
                r1 = WFRange1UD.Minimum
            End If
        End If
        WFRange1UD.Value = r1
        WFCyclesUD.Maximum = (r2 - r1) / 10
        If WFCyclesUD.Maximum < 1 Then WFCyclesUD.Maximum = 1
    End Sub

    Private Sub PhaseLabel_Click(sender As Object, e As EventArgs) Handles PhaseLabel.Click

    End Sub

    Private Sub CycleLabel_Click(sender As Object, e As EventArgs) Handles CycleLabel.Click

    End Sub

    Private Sub WFOffsetLabel_Click(sender As Object, e As EventArgs) Handles WFOffsetLabel.Click

    End Sub

    Private Sub WFAmpleLabel_Click(sender As Object, e As EventArgs) Handles WFAmpleLabel.Click

    End Sub

    Private Sub WFpointsLabel_Click(sender As Object, e As EventArgs) Handles WFpointsLabel.Click

    End Sub

    Private Sub FuncSelBox_Enter(sender As Object, e As EventArgs) Handles FuncSelBox.Enter

    End Sub

    ''' <summary>
    ''' Redraws on every paint with 8-pixel margins. It uses 8 or 4 X divisions, depending on
    ''' whether the X extent is above 10000.
    ''' </summary>
    Private Sub WaveSelDialog_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        With dwl
            ''波形グリッドの表示（背景黒色）
            .DispGridforArbEdit(Arb_Editor_Main.pengrid, Color.Navy, DispWavePic, dwl, 8, 8, True)
            .PlotWave(Arb_Editor_Main.pench(0), Wavef, range1, range2, 1)
            If Pscale(1).x <= 10000 Then
                .PlotXYAxisScale(XAxisScalePB, 8, YAxisScalePB, 8) ''スケールの表示
            Else
                .PlotXYAxisScale(XAxisScalePB, 4, YAxisScalePB, 8) ''スケールの表示
            End If

        End With
    End Sub


    ''' <summary>
    ''' Reads the fixed 14-line layout that SaveResumeParam writes. Each line starts with a label in
    ''' Items(0), and values begin at Items(1). Any error, such as a missing file, a short file or a
    ''' bad conversion, jumps to L0, closes the file and returns -1. Controls set before the error
    ''' keep their new values, and 0 is returned on success.
    ''' </summary>
    Public Function LoadResumeParam(ByRef filename As String)
        ''Resumeデータファイルの読み出し
        Dim text As String
        Dim Items(4) As String
        Dim filenum As Integer = 0
        On Error GoTo L0
        filenum = FreeFile()     ''使用可能なファイル番号をセット
        FileOpen(filenum, filename, OpenMode.Input)
        With Arb_Editor_Main
            text = LineInput(filenum)    ''最初の行を読み出す（File番号　Input処理　ファイルから)
            .Get_Items(text, Items)
            ' Setting SelectedIndex fires the function handler, which resets visibility before the
            ' saved Visible flags below are applied.
            FuncSelCombo.SelectedIndex = Items(1)
            text = LineInput(filenum)
            .Get_Items(text, Items)
            ' These assignments fire the range ValueChanged handlers, which keep a span of at
            ' least 10 and cap WFCyclesUD.
            WFRange1UD.Value = Items(1) : WFRange2UD.Value = Items(2)

            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.WFAmplitude.Text = Items(1) : Me.WFOffset.Text = Items(2)
            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.WFCyclesUD.Value = Items(1)

            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.WFPhase.Text = Items(1) : Me.WFPhase.Visible = Get_Bool_from_str(Items(2))
            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.Symmetry.Text = Items(1) : Me.Symmetry.Visible = Get_Bool_from_str(Items(2))

            text = LineInput(filenum)
            .Get_Items(text, Items)
            ' CBool raises an error on unexpected text and ends the read at L0. The other flags go
            ' through Get_Bool_from_str, which gives False instead.
            Me.AllRangeCheck.Checked = CBool(Items(1))

            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.WFDuty.Text = Items(1) : Me.WFDuty.Visible = Get_Bool_from_str(Items(2))
            text = LineInput(filenum)
            .Get_Items(text, Items)
            StartFreq.Text = Items(1) : EndFreq.Text = Items(2)
            StartFreq.Visible = Get_Bool_from_str(Items(3)) : EndFreq.Visible = Get_Bool_from_str(Items(4))
            text = LineInput(filenum)
            .Get_Items(text, Items)
            ConvRate.Text = Items(1) : ConvRate.Visible = Get_Bool_from_str(Items(2))
            text = LineInput(filenum)
            .Get_Items(text, Items)
            TimeRate.Text = Items(1) : TimeRate.Visible = Get_Bool_from_str(Items(2))

            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.SamplePointsCombo.SelectedIndex = Items(1)

            text = LineInput(filenum)
            .Get_Items(text, Items)
            Me.SamplePointsUD.Value = Items(1)

            text = LineInput(filenum)
            .Get_Items(text, Items)
            ' Restored last. Its handler fires only if the value changes, and Load calls that
            ' handler explicitly afterwards anyway.
            Me.SamplePointType.Checked = Get_Bool_from_str(Items(1))

        End With
        FileClose(filenum)
        On Error GoTo 0
        Return 0
L0:
        ''Resumeデータファイルが記録されていない場合
        If filenum <> 0 Then FileClose(filenum)
        On Error GoTo 0
        Return -1
    End Function

    ''' <summary>
    ''' Only the exact text "True", as written by Boolean.ToString, counts as True. Any other text,
    ''' including an empty string, counts as False.
    ''' </summary>
    Public Function Get_Bool_from_str(ByVal str As String) As Boolean
        If str = "True" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes one labelled, comma-separated line per setting, in the same order that
    ''' LoadResumeParam reads them. A failure to open or write returns -1 after closing the file.
    ''' </summary>
    Public Function SaveResumeParam(ByRef filename As String)
        Dim filenum As Integer = 0
        Dim text As String = ""
        On Error GoTo L0
        filenum = FreeFile()     ''使用可能なファイル番号をセット
        FileOpen(filenum, filename, OpenMode.Output)
        PrintLine(filenum, "Func選択," & FuncSelCombo.SelectedIndex)
        PrintLine(filenum, "Func範囲," & WFRange1UD.Value.ToString & "," & WFRange2UD.Value.ToString)
        PrintLine(filenum, "Func振幅/ｵﾌｾｯﾄ," & WFAmplitude.Text & "," & WFOffset.Text)
        PrintLine(filenum, "Funcｻｲｸﾙ," & WFCyclesUD.Value.ToString)
        PrintLine(filenum, "Func位相," & WFPhase.Text & "," & WFPhase.Visible.ToString)
        PrintLine(filenum, "Funcｼﾒﾄﾘ," & Symmetry.Text & "," & Symmetry.Visible.ToString)
        PrintLine(filenum, "Func全範囲ﾁｪｯｸ," & AllRangeCheck.Checked.ToString)
        PrintLine(filenum, "Funcﾃﾞｭｰﾃｨ," & WFDuty.Text & "," & WFDuty.Visible.ToString)
        PrintLine(filenum, "Func周波数," & StartFreq.Text & "," & EndFreq.Text & "," & StartFreq.Visible.ToString & "," & EndFreq.Visible.ToString)
        PrintLine(filenum, "Func収束割合," & ConvRate.Text & "," & ConvRate.Visible.ToString)
        PrintLine(filenum, "Func時間ﾚｰﾄ," & TimeRate.Text & "," & TimeRate.Visible.ToString)

        PrintLine(filenum, "ｻﾝﾌﾟﾙ点数選択," & SamplePointsCombo.SelectedIndex.ToString)
        PrintLine(filenum, "ｻﾝﾌﾟﾙ点数UD," & SamplePointsUD.Value.ToString)
        PrintLine(filenum, "ｻﾝﾌﾟﾙ点数ﾀｲﾌﾟ," & SamplePointType.Checked.ToString)

        FileClose(filenum)
        On Error GoTo 0
        Return 0
L0:
        ''Resumeデータファイルが記録されていない場合
        If filenum <> 0 Then FileClose(filenum)
        On Error GoTo 0
        Return -1
    End Function


    ''' <summary>
    ''' Clamps the amplitude to between 0.002 and 20 and uses 1 for non-numeric text. The offset is
    ''' then limited so that the amplitude/2 plus the offset stays within ±10. For amplitude 4, the
    ''' offset is limited to ±8.
    ''' </summary>
    Private Sub WFAmplitude_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WFAmplitude.PreviewKeyDown
        If (e.KeyCode = Keys.Enter) Then
            Dim amp As Double
            If IsNumeric(WFAmplitude.Text) Then
                amp = Val(WFAmplitude.Text)
                If amp < 0.002 Then
                    WFAmplitude.Text = 0.002
                ElseIf amp > 20 Then
                    WFAmplitude.Text = 20
                End If
            Else
                WFAmplitude.Text = 1
            End If
            amp = Val(WFAmplitude.Text)
            If IsNumeric(WFOffset.Text) Then
                Dim offset As Double

                offset = Val(WFOffset.Text)
                If offset > (20 - amp) / 2 Then offset = (20 - amp) / 2
                If offset < -(20 - amp) / 2 Then offset = -(20 - amp) / 2
                WFOffset.Text = offset
            Else
                WFOffset.Text = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applies the same offset limit as the amplitude handler but does not clamp the amplitude
    ''' itself. Non-numeric amplitude becomes 1 and non-numeric offset becomes 0.
    ''' </summary>
    Private Sub WFOffset_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WFOffset.PreviewKeyDown
        If (e.KeyCode = Keys.Enter) Then
            Dim amp As Double
            If IsNumeric(WFAmplitude.Text) Then
                amp = Val(WFAmplitude.Text)
            Else
                amp = 1
                WFAmplitude.Text = amp
            End If
            If IsNumeric(WFOffset.Text) Then
                Dim offset As Double

                offset = Val(WFOffset.Text)
                If offset > (20 - amp) / 2 Then offset = (20 - amp) / 2
                If offset < -(20 - amp) / 2 Then offset = -(20 - amp) / 2
                WFOffset.Text = offset
            Else
                WFOffset.Text = 0
            End If
        End If

    End Sub


    ''' <summary>
    ''' Loads the editor's current waveform and scale as the base for further edits. Any error shows
    ''' the no-waveform message. Unlike SelectFunc_Click, any count that is not a multiple of 1000
    ''' is rounded up here, so DispPoints 500 gives dispdl 1000.
    ''' </summary>
    Private Sub Redisplay_Click(sender As Object, e As EventArgs) Handles Redisplay.Click
        ''演算対象の選択
        On Error GoTo L0
        ReDim Wavef(Me.maxmemorysize)
        range2 = Arb_Editor_Main.DispPoints - 1
        range1 = 0
        WFRange1UD.Value = range1
        WFRange2UD.Value = range2

        If (range2 + 1) Mod 1000 <> 0 Then
            dispdl = (Int((range2 + 1) / 1000) + 1) * 1000
        Else
            dispdl = range2 + 1
        End If
        dwl.CoppyArray(Arb_Editor_Main.Wavef, 0, Wavef, 0, Me.maxmemorysize)
        ' A copy of the main form's scale, so what this window does leaves the editor's scale.
        Pscale = Arb_Editor_Main.pscale.Clone()
        dwl.SetPlotScale(Pscale)
        With dwl
            .DispGridforArbEdit(Arb_Editor_Main.pengrid, Color.Navy, DispWavePic, dwl, 10, MARGINX, True) ''波形表示画面のグリッドの表示
            .PlotWave(Arb_Editor_Main.pench(0), Wavef, range1, range2, 1)
            If Pscale(1).x <= 10000 Then
                .PlotXYAxisScale(XAxisScalePB, 10, YAxisScalePB, 10) ''スケールの表示
            Else
                .PlotXYAxisScale(XAxisScalePB, 5, YAxisScalePB, 10) ''スケールの表示
            End If
        End With
        dwl.FileBinWrite(Arb_Editor_Main.ProgLoadPath & WAVE_BUFFER_FILE, Wavef, Me.maxmemorysize) ''バックアップファイル
        ' Records the undo state, so Undo after later edits returns to the waveform loaded from
        ' the editor.
        PlotScale_Backup = Pscale.Clone() : Backup_dispdl = range2
        Wave_Enable = True
        Exit Sub
L0:
        MsgBox("演算波形がありません。", MsgBoxStyle.OkOnly, "確認")


    End Sub

    ''' <summary>
    ''' Serves both range up-downs and reads their raw typed text. A non-numeric start becomes 0,
    ''' and a non-numeric end becomes maxmemorysize-1.
    ''' </summary>
    Private Sub WFRange1UD_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles WFRange1UD.PreviewKeyDown, WFRange2UD.PreviewKeyDown
        If (e.KeyCode = Keys.Enter) Then
            Dim r1 As Integer
            If IsNumeric(WFRange1UD.Text) Then
                r1 = Val(WFRange1UD.Text)
            Else
                r1 = 0
                WFRange1UD.Text = r1
            End If
            Dim r2 As Integer
            If IsNumeric(WFRange2UD.Text) Then
                r2 = Val(WFRange2UD.Text)
            Else
                r2 = Me.maxmemorysize - 1
                WFRange2UD.Text = r2
            End If


            ' A span under 10 falls back to the full memory range.
            If r2 - r1 < 10 Then
                r1 = 0
                r2 = Me.maxmemorysize - 1
            End If
            WFRange1UD.Text = CStr(r1)
            WFRange2UD.Text = CStr(r2)

        End If
    End Sub

    ''' <summary>
    ''' Clamps the value to between 1 and 1000. Non-numeric text becomes 10.
    ''' </summary>
    Private Sub ConvRate_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles ConvRate.PreviewKeyDown
        If (e.KeyCode = Keys.Enter) Then
            If IsNumeric(ConvRate.Text) Then
                Dim cr As Double
                cr = Val(ConvRate.Text)
                If cr < 1 Then
                    cr = 1
                ElseIf cr > 1000 Then
                    cr = 1000
                End If
                ConvRate.Text = cr
            Else
                ConvRate.Text = "10"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only negative values are replaced by 1e-6, so zero is kept. Non-numeric text also becomes
    ''' 1e-6.
    ''' </summary>
    Private Sub TimeRate_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles TimeRate.PreviewKeyDown
        If (e.KeyCode = Keys.Enter) Then
            If IsNumeric(TimeRate.Text) Then
                Dim tr As Double
                tr = Val(TimeRate.Text)
                If tr < 0 Then
                    tr = 0.000001
                End If
                TimeRate.Text = tr
            Else
                TimeRate.Text = "1e-6"
            End If
        End If

    End Sub


   
    ''' <summary>
    ''' Builds straight-line segments between grid points, with X as the sample index in column 0
    ''' and Y in column 1. The backup file is written first for Undo. On Error Resume Next starts
    ''' only after the range and dispdl have been set.
    ''' </summary>
    Private Sub SeriesPoints_Click(sender As Object, e As EventArgs) Handles SeriesPoints.Click
        ''波形点列データの表示

        Dim row As Integer = 0
        dwl.FileBinWrite(Arb_Editor_Main.ProgLoadPath & WAVE_BUFFER_FILE, Wavef, Me.maxmemorysize) ''バックアップファイル
        DSO = Arb_Editor_Main.DSO
        range1 = CInt(WFRange1UD.Value)
        range2 = CInt(WFRange2UD.Value)


        If 999 < range2 + 1 And (range2 + 1) Mod 1000 <> 0 Then
            dispdl = (Int((range2 + 1) / 1000) + 1) * 1000
        Else
            dispdl = range2 + 1
        End If

        On Error Resume Next
        ''点列接続
        Dim x1 As Integer, x2 As Integer
        Dim y1 As Double, y2 As Double


        If DataGridView1.Item(0, row).Value = "" Then
            MsgBox("接続点情報がありません。", MsgBoxStyle.OkOnly, "確認")
            Exit Sub
        End If
        x1 = DataGridView1.Item(0, row).Value

        ' An empty Y in the first row counts as 0. In later rows, an empty Y repeats the previous
        ' Y, which gives a flat segment.
        If DataGridView1.Item(1, row).Value <> "" Then y1 = DataGridView1.Item(1, row).Value Else y1 = 0

        row += 1
        Do
            '' 点列の終わりの条件　消去、V値が0未満（X値は増加につき)
            If DataGridView1.Item(0, row).Value = "" Then Exit Do
            x2 = DataGridView1.Item(0, row).Value
            If x2 < 0 Then Exit Do
            If DataGridView1.Item(1, row).Value = "" Then y2 = y1 Else y2 = DataGridView1.Item(1, row).Value
            If x1 < x2 Then
                Dim dy As Double, startY0 As Double
                Dim sx As Integer, ex As Integer
                ' Interpolation includes both end points. For (0,0) to (100,1), dy is 0.01 and
                ' startY0 is 1-0.01×100 = 0, so sample 50 is 0.5. Indices outside 0..maxmemorysize
                ' are skipped.
                dy = (y2 - y1) / (x2 - x1)
                startY0 = y2 - dy * x2
                sx = x1 : ex = x2
                For i As Integer = sx To ex
                    If i >= 0 Then
                        If i <= Me.maxmemorysize Then
                            Wavef(i) = CSng(dy * i + startY0)
                        End If
                    End If
                Next
            Else
                ' When X does not increase, the point is placed one sample after the previous X
                ' and becomes the start of the next segment. For example, a previous X of 100
                ' followed by 50 writes sample 101.
                x2 = x1 + 1
                Wavef(x2) = y2
            End If
            x1 = x2
            y1 = y2
            row += 1
        Loop
        With dwl
            ''波形グリッドの表示（背景黒色）
            .DispGridforArbEdit(Arb_Editor_Main.pengrid, Color.Navy, DispWavePic, Wp, 10, MARGINX, True)
            Pscale(0).x = 0 : Pscale(1).x = dispdl
            ''最大・最小値の計算
            Dim ymin As Double, ymax As Double
            Arb_Editor_Main.Get_Wave_MaxMin(Wavef, 0, dispdl - 1, ymax, ymin)
            Dim ample As Double, offset As Double
            ample = WFAmplitude.Text : offset = WFOffset.Text
            ' Uses the same Y-limit rule as InsertWave_Click. The amplitude and offset text are
            ' converted implicitly, and a failed conversion is skipped by Resume Next.
            If Abs(ymax - ymin) < 0.000001 Then
                Pscale(0).y = -ample / 2 * 1.2 + offset
                Pscale(1).y = ample / 2 * 1.2 + offset
            Else
                If ymin < 0 Then ymin = ymin * 1.2 Else ymin = ymin * 0.8
                Pscale(0).y = ymin
                If ymax > 0 Then ymax = ymax * 1.2 Else ymax = ymax * 0.8
                Pscale(1).y = ymax
            End If
            Arb_Editor_Main.GetAdjMaxMin2(Pscale(1).y, Pscale(0).y)
            .SetPlotScale(Pscale)
            .PlotWave(Arb_Editor_Main.pench(0), Wavef, range1, range2, 1)
            If Pscale(1).x <= 10000 Then
                .PlotXYAxisScale(XAxisScalePB, 10, YAxisScalePB, 10) ''スケールの表示
            Else
                .PlotXYAxisScale(XAxisScalePB, 5, YAxisScalePB, 10) ''スケールの表示
            End If
        End With

        Wave_Enable = True

    End Sub


    ''' <summary>
    ''' With OverwritePrompt off, an existing file is replaced without asking.
    ''' </summary>
    Private Sub SaveData_Click(sender As Object, e As EventArgs) Handles SaveData.Click
        ''波形点列データの格納
        Dim fileDlg As New SaveFileDialog()
        fileDlg.FileName = "SG42_PS_Data.csv"
        fileDlg.Filter = "CSVファイル(*.CSV)|*.CSV|すべてのファイル(*.*)|*.*"
        fileDlg.FilterIndex = 1
        fileDlg.Title = "波形点列保存ファイルを選択してください"
        fileDlg.RestoreDirectory = True
        'ダイアログを表示する
        fileDlg.OverwritePrompt = False
        If fileDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            'OKボタンがクリックされたとき、選択された文字列を返す
            Call SavePSData(fileDlg.FileName, DataGridView1)
        End If
        recalldaialogopenflag = False       ''読み出しに関する値

    End Sub
    ''' <summary>
    ''' Writes "row,x,y" for each row, including the terminating empty or negative-X row.
    ''' RecallPSData relies on that row to stop. Rows are read from DataGridView1, which is the grid
    ''' both callers pass.
    ''' </summary>
    Private Sub SavePSData(fntxt As String, PSDataGrid As DataGridView)
        On Error Resume Next
        Dim fn As Integer
        Dim text As String, Vtext As String
        fn = FreeFile()         ''使用可能なファイル番号を取得する
        FileOpen(fn, fntxt, OpenMode.Output)
        Dim row As Integer = 0
        Do
            text = DataGridView1.Item(0, row).Value
            Vtext = DataGridView1.Item(1, row).Value
            PrintLine(fn, CStr(row) & "," & text & "," & Vtext)
            If text = "" Or Val(text) < 0 Then Exit Do
            row += 1
        Loop

        FileClose(fn)
    End Sub

    Private Sub RecallData_Click(sender As Object, e As EventArgs) Handles RecallData.Click, SaveData.Click
        ''波形点列データの読み込み
        If recalldaialogopenflag = False Then
            recalldaialogopenflag = True
        Else
            OpenFileDialog.FileName = "*.csv"
            OpenFileDialog.Filter = "CSVファイル(*.CSV)|*.CSV|すべてのファイル(*.*)|*.*"
            OpenFileDialog.FilterIndex = 1
            OpenFileDialog.Title = "波形点列読出しファイルを選択してください"
            OpenFileDialog.RestoreDirectory = True
            If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Call RecallPSData(OpenFileDialog.FileName, DataGridView1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the grid and then fills it from the second and third fields of each line, skipping
    ''' the row number written first. Reading stops at end of file or after adding the terminating
    ''' row. File errors are skipped, which leaves the grid empty or partly filled.
    ''' </summary>
    Private Sub RecallPSData(fntxt As String, PSDataGrid As DataGridView)
        On Error Resume Next
        Dim text As String

        Dim fn As Integer
        Dim item(2), txt As String
        ''ファイルを読み込む
        PSDataGrid.Rows.Clear()
        With Arb_Editor_Main
            fn = FreeFile()         ''使用可能なファイル番号を取得する
            FileOpen(fn, fntxt, OpenMode.Input)   ''Fileのオープン
            Dim row As Integer = 0
            Do
                If EOF(fn) = True Then Exit Do
                txt = LineInput(fn)
                .Get_Items(txt, item)
                text = item(1)
                PSDataGrid.Rows.Add()
                PSDataGrid.Item(0, row).Value = text
                PSDataGrid.Item(1, row).Value = item(2)
                If text = "" Or Val(text) < 0 Then Exit Do
                row += 1
            Loop
        End With

        FileClose(fn)
        On Error GoTo 0
    End Sub

    Private Sub ClearList_Click(sender As Object, e As EventArgs) Handles ClearList.Click
        DataGridView1.Rows.Clear()
    End Sub

    ''' <summary>
    ''' Copies cells one row down, starting from the bottom, so each value is read before it is
    ''' overwritten. The current row is then blanked. For example, rows A, B, C with B current
    ''' become A, blank, B, C.
    ''' </summary>
    Private Sub InsertLine_Click(sender As Object, e As EventArgs) Handles InsertLine.Click
        If DataGridView1.Rows.Count = 0 Then Exit Sub
        DataGridView1.Rows.Add()
        Dim i As Integer, cur_index As Integer
        cur_index = DataGridView1.CurrentRow.Index
        For i = DataGridView1.RowCount - 2 To cur_index Step -1
            DataGridView1.Item(0, i + 1).Value = DataGridView1.Item(0, i).Value
            DataGridView1.Item(1, i + 1).Value = DataGridView1.Item(1, i).Value
        Next
        DataGridView1.Item(0, cur_index).Value = ""
        DataGridView1.Item(1, cur_index).Value = ""
    End Sub

    ''' <summary>
    ''' Copies each row up from the one below it, working top-down, then blanks the last row and
    ''' removes the row just above it.
    ''' </summary>
    Private Sub CutRow_Click(sender As Object, e As EventArgs) Handles CutRow.Click
        ' The empty new-row alone has no data row to remove.
        If DataGridView1.Rows.Count <= 1 Then Exit Sub
        Dim i As Integer, cur_index As Integer
        cur_index = DataGridView1.CurrentRow.Index
        For i = cur_index + 1 To DataGridView1.RowCount - 1
            DataGridView1.Item(0, i - 1).Value = DataGridView1.Item(0, i).Value
            DataGridView1.Item(1, i - 1).Value = DataGridView1.Item(1, i).Value
        Next
        DataGridView1.Item(0, DataGridView1.RowCount - 1).Value = ""
        DataGridView1.Item(1, DataGridView1.RowCount - 1).Value = ""

        DataGridView1.Rows.RemoveAt(DataGridView1.RowCount - 2)
    End Sub

    Private Sub ConvRate_TextChanged(sender As Object, e As EventArgs) Handles ConvRate.TextChanged

    End Sub

  
    ''' <summary>
    ''' Chooses which control supplies SamplePoints: the up-down when checked, otherwise the combo,
    ''' whose text is read with Val.
    ''' </summary>
    Private Sub SamplePointType_CheckedChanged(sender As Object, e As EventArgs) Handles SamplePointType.CheckedChanged
        If SamplePointType.Checked = True Then
            SamplePointsCombo.Visible = False
            SamplePointsUD.Visible = True
            SamplePoints = SamplePointsUD.Value
        Else
            SamplePointsCombo.Visible = True
            SamplePointsUD.Visible = False
            SamplePoints = Val(SamplePointsCombo.Text)
        End If

    End Sub

    ''' <summary>
    ''' Val takes the leading number of the combo text, and text with no number gives 0.
    ''' </summary>
    Private Sub SamplePointsCombo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles SamplePointsCombo.SelectedIndexChanged
        SamplePoints = Val(SamplePointsCombo.Text)
    End Sub

    Private Sub SamplePointsUD_ValueChanged(sender As Object, e As EventArgs) Handles SamplePointsUD.ValueChanged
        SamplePoints = SamplePointsUD.Value

    End Sub

End Class
