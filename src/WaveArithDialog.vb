' Hosts a dialog that combines a source waveform with a second waveform by addition, subtraction
' or multiplication, and previews the source, the operand and the result in three plots. The
' source is copied from the main editor form into Wavef. Wave_Paint reads the operand from Wavef2
' and writes the combined samples into Wavef3, which OK_Button_Click copies back to the main
' form's buffer. Each plot first sets pscale, rounds its y range with GetAdjMaxMin2, and then runs
' the scale, grid, wave and axis calls on the shared DispWaveLib instance in that order. Control
' settings are restored from a resume file on load and saved to it on close.
Imports System.Math

Public Class WaveArithDialog

    Public Const MARGINX As Integer = 10

    Public Const XSCALEMIN As Integer = 0
    Public Const XSCALEMAX As Integer = 8192
    Public Const XSCALEMAX2M As Integer = 2000000
    Public Const XSCALEMAX8M As Integer = 8388608
    Public Const XSCALEMAX16M As Integer = 16000000

    Public dwl As DispWaveLib = New DispWaveLib
    ''' <summary>
    ''' Source, operand and result sample buffers, each holding XSCALEMAX8M + 1 values because VB
    ''' array bounds are inclusive; only the first maxmemorysize entries are copied to or from the
    ''' main form.
    ''' </summary>
    Public Wavef(XSCALEMAX8M) As Single, Wavef2(XSCALEMAX8M) As Single, Wavef3(XSCALEMAX8M) As Single
    Private maxmemorysize As Integer
    ''' <summary>
    ''' Plot scale: element 0 holds the x start and y minimum, element 1 the x end and y maximum;
    ''' each plot routine overwrites it before drawing.
    ''' </summary>
    Private pscale(1) As PointD
    Private range1 As Integer, range2 As Integer, ample As Double, offset As Double
    Private dispdl As Integer
    ''' <summary>
    ''' Set when a waveform selection is opened; while False, OK refuses to apply and Wave_Paint
    ''' draws nothing.
    ''' </summary>
    Private Wave_Enable As Boolean

    Public pengrid As New Pen(Color.White, 1)
    Public pench() As Pen = {New Pen(Color.Yellow, 1), New Pen(Color.Magenta, 1), New Pen(Color.Cyan, 1), New Pen(Color.Green, 1)}
    ''' <summary>
    ''' Operand range and level read by Wave_Paint; nothing in this class assigns them, and while
    ''' both ranges are equal Wave_Paint draws nothing.
    ''' </summary>
    Public range1_2 As Integer, range2_2 As Integer, ample_2 As Double, offset_2 As Double

    Private SamplePoints As Integer


    Private Sub WaveArithDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        With Arb_Editor_Main
            maxmemorysize = .MaxMemorySize
            LoadResumeParam(.ProgLoadPath + "\WaveArith_resume.txt")
        End With
        ' Called directly because restoring Checked raises CheckedChanged only when the value
        ' actually changes, so control visibility and SamplePoints would otherwise stay out of
        ' step with the restored state.
        SamplePointType_CheckedChanged(sender, e)
        Wave_Enable = False
    End Sub

    ''' <summary>
    ''' Enables previews and OK, disables its own button, and shows ArithWaveSelD modelessly, so the
    ''' dialog stays usable meanwhile.
    ''' </summary>
    Private Sub RedispSourceWave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RedispSourceWave.Click
        Wave_Enable = True
        RedispSourceWave.Enabled = False
        ArithWaveSelD.Show()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If Wave_Enable = False Then
            MsgBox("演算波形がありません。", , "確認")
            Exit Sub
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK

        With Arb_Editor_Main
            ' Copies maxmemorysize result entries over the main form's buffer, so samples past
            ' WFRange2UD are also replaced with whatever Wavef3 holds there.
            dwl.CoppyArray(Wavef3, 0, .Wavef, 0, maxmemorysize)
            .Disp_Edit_Wave(pscale, WFRange1UD.Value, WFRange2UD.Value)
            .DispWaveSource = "INT"
            .DLPoints.Text = WFRange2UD.Value + 1
            .DispPoints = CInt(.DLPoints.Text)
            Dim ymax As Double, ymin As Double
            ' The main form gets a symmetric full scale from the larger-magnitude peak: peaks of
            ' +0.8 and -1.5 give YFullScale 1.5 and an amplitude text of 3, rounded to three
            ' decimals, with zero offset.
            .Get_Wave_MaxMin(Wavef3, 0L, WFRange2UD.Value, ymax, ymin)
            If Abs(ymax) < Abs(ymin) Then
                ymax = ymin
            End If
            ymax = Abs(ymax)
            .YFullScale = ymax
            .DLAmple.Text = Round(ymax * 2.0, 3, MidpointRounding.AwayFromZero)
            .DLOffset.Text = "0"
            .pscale = pscale
            .InterpoEnableCheck.Checked = False
            .Disp_StatusBar("演算波形を生成しました.", .DLPoints.Text, "")
        End With
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Sub ArithWaveSel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ArithWaveSel.Click
        Wave_Enable = True
        ArithWaveSel.Enabled = False
        ArithWaveSelD.Show()
    End Sub

    ''' <summary>
    ''' Each repaint redraws the source plot and then the operand and result plots.
    ''' </summary>
    Public Sub WaveArithDialog_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Disp_SourceWave()
        Wave_Paint()
    End Sub


    ''' <summary>
    ''' Draws Wavef in the source plot. The y span is half the amplitude times 1.2 on each side of
    ''' the offset, then rounded outward: amplitude 2 with offset 0 gives ±1.2, which GetAdjMaxMin2
    ''' turns into ±2. Val yields 0 for non-numeric text.
    ''' </summary>
    Public Sub Disp_SourceWave()
        With dwl
            range1 = WFRange1UD.Value
            range2 = WFRange2UD.Value
            ample = Val(WFAmplitude.Text)
            offset = Val(WFOffset.Text)
            dispdl = range2 + 1
            pscale(0).x = 0.0#
            pscale(1).x = dispdl
            pscale(0).y = -ample / 2.0# * 1.2 + offset
            pscale(1).y = ample / 2.0# * 1.2 + offset
            GetAdjMaxMin2(pscale(1).y, pscale(0).y)
            .SetPlotScale(pscale)
            .DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 8, MARGINX, True)
            .PlotWave(pench(0), Wavef, range1, range2, 1)
            .PlotXYAxisScale(SXaxisScalePB, 4, SYaxisScalePB, 5)
        End With
    End Sub


    ''' <summary>
    ''' Restores controls from the resume file, one line per setting in the order SaveResumeParam
    ''' writes them; values start at index 1, after the label written first. Any failure, such as a
    ''' missing file or a value outside a control's range, closes the file and returns -1, leaving
    ''' earlier controls already set; success returns 0.
    ''' </summary>
    Public Function LoadResumeParam(ByRef filename As String)
        Dim str1 As String
        Dim items(4) As String
        Dim f As Integer = 0
        On Error GoTo ErrHandle
        f = FreeFile()
        FileOpen(f, filename, OpenMode.Input)
        With Arb_Editor_Main

            str1 = LineInput(f)
            .Get_Items(str1, items)
            WFRange1UD.Value = items(1)
            WFRange2UD.Value = items(2)

            str1 = LineInput(f)
            .Get_Items(str1, items)
            WFAmplitude.Text = items(1)
            WFOffset.Text = items(2)

            str1 = LineInput(f)
            .Get_Items(str1, items)
            PlusRadio.Checked = CBool(items(1))
            MinusRadio.Checked = CBool(items(2))
            MultiRadio.Checked = CBool(items(3))

            str1 = LineInput(f)
            .Get_Items(str1, items)
            SamplePointsCombo.SelectedIndex = items(1)
            str1 = LineInput(f)
            .Get_Items(str1, items)
            SamplePointsUD.Value = items(1)
            str1 = LineInput(f)
            .Get_Items(str1, items)
            SamplePointType.Checked = WaveSelDialog.Get_Bool_from_str(items(1))
        End With
        FileClose(f)
        On Error GoTo 0
        Return 0

ErrHandle:
        If f <> 0 Then
            FileClose(f)
        End If
        On Error GoTo 0
        Return -1
    End Function


    ''' <summary>
    ''' Writes six comma-separated lines, each a label followed by values; Booleans concatenate as
    ''' True or False for LoadResumeParam to read back. Returns 0 on success and -1 after any file
    ''' error.
    ''' </summary>
    Public Function SaveResumeParam(ByRef filename As String)
        Dim f As Integer = 0
        Dim str1 As String = ""
        On Error GoTo ErrHandle
        f = FreeFile()
        FileOpen(f, filename, OpenMode.Output)

        PrintLine(f, "Func範囲," & WFRange1UD.Value & "," & WFRange2UD.Value)
        PrintLine(f, "Func振幅/ｵﾌｾｯﾄ," & WFAmplitude.Text & "," & WFOffset.Text)
        PrintLine(f, "演算種別," & PlusRadio.Checked & "," & MinusRadio.Checked & "," & MultiRadio.Checked)

        PrintLine(f, "ｻﾝﾌﾟﾙ点数選択," & CStr(SamplePointsCombo.SelectedIndex))
        PrintLine(f, "ｻﾝﾌﾟﾙ点数UD," & CStr(SamplePointsUD.Value))
        PrintLine(f, "ｻﾝﾌﾟﾙ点数ﾀｲﾌﾟ," & CStr(SamplePointType.Checked))

        FileClose(f)
        On Error GoTo 0
        Return 0

ErrHandle:
        If f <> 0 Then
            FileClose(f)
        End If
        On Error GoTo 0
        Return -1
    End Function

    ''' <summary>
    ''' Draws the operand, builds the result and draws it. Wavef3 takes Wavef below rg1, the chosen
    ''' operation of Wavef and Wavef2 from rg1 to rg2, and Wavef again from rg2 + 1 up to
    ''' WFRange2UD. If no operation is checked, entries rg1..rg2 keep their previous contents.
    ''' </summary>
    Public Sub Wave_Paint()
        Dim rg1 As Integer, rg2 As Integer, amp As Double, ofset As Double
        If Wave_Enable = False Then
            Exit Sub
        End If
        rg1 = range1_2
        rg2 = range2_2
        amp = ample_2
        ofset = offset_2

        If rg1 = rg2 Then
            'Single Pixcel...Not displayed
            Exit Sub
        End If

        With dwl
            dispdl = rg2 + 1
            pscale(0).x = 0.0#
            pscale(1).x = dispdl
            pscale(0).y = -amp / 2.0# * 1.2 + ofset
            pscale(1).y = amp / 2.0# * 1.2 + ofset
            GetAdjMaxMin2(pscale(1).y, pscale(0).y)
            .SetPlotScale(pscale)
            .DispGridforArbEdit(pengrid, Color.Navy, ArithWavePB, dwl, 8, MARGINX, True)
            .PlotWave(pench(0), Wavef2, rg1, rg2, 1)
            .PlotXYAxisScale(AXAxisScalePB, 4, AYAxisScalePB, 5)
            Dim i As Integer
            For i = 0 To rg1 - 1
                Wavef3(i) = Wavef(i)
            Next
            If PlusRadio.Checked = True Then
                For i = rg1 To rg2
                    Wavef3(i) = Wavef(i) + Wavef2(i)
                Next
            ElseIf MinusRadio.Checked = True Then
                For i = rg1 To rg2
                    Wavef3(i) = Wavef(i) - Wavef2(i)
                Next
            ElseIf MultiRadio.Checked = True Then
                For i = rg1 To rg2
                    Wavef3(i) = Wavef(i) * Wavef2(i)
                Next
            End If

            ' Runs only when the source range ends past the operand range; operand range 0..99
            ' with WFRange2UD at 199 copies source samples 100..199 unchanged.
            If WFRange2UD.Value >= (rg2 + 1) Then
                For i = rg2 + 1 To WFRange2UD.Value
                    Wavef3(i) = Wavef(i)
                Next
            End If
            rg1 = WFRange1UD.Value
            rg2 = WFRange2UD.Value
            Dim dataplen As Integer = rg2 + 1
            Dim ymax As Double, ymin As Double
            With Arb_Editor_Main
                ' The peak of the whole result over 0..WFRange2UD updates the main form at once;
                ' here the amplitude text is twice the peak rounded to four decimals, while
                ' OK_Button_Click later writes it with three.
                .Get_Wave_MaxMin(Wavef3, 0L, dataplen - 1, ymax, ymin)
                Dim yy As Double = ymax
                If Abs(ymax) < Abs(ymin) Then
                    yy = ymin
                End If
                .YFullScale = Abs(yy)
                yy = Abs(yy) * 2.0#
                .DLAmple.Text = Math.Round(yy, 4, MidpointRounding.AwayFromZero)
                .DLOffset.Text = "0"
                .DispPoints = dataplen
                .DLPoints.Text = dataplen
            End With

            dispdl = dataplen
            pscale(0).x = 0.0#
            pscale(1).x = dispdl
            ' Unlike the other two plots, the result plot scales from the actual minimum and
            ' maximum, rounded outward.
            pscale(0).y = ymin
            pscale(1).y = ymax
            GetAdjMaxMin2(pscale(1).y, pscale(0).y)
            .SetPlotScale(pscale)
            .DispGridforArbEdit(pengrid, Color.Navy, ArithResultPB, dwl, 8, MARGINX, True)
            .PlotWave(pench(0), Wavef3, rg1, rg2, 1)
            .PlotXYAxisScale(XAxisScalePB, 4, YAxisScalePB, 5)
        End With
    End Sub

    ''' <summary>
    ''' Moves each end of a y range outward to a 1-2-5 step: a positive maximum grows, a negative
    ''' maximum shrinks toward zero, and the minimum mirrors this. Max 3.7 and min -1.2 give 5 and
    ''' -2. A span below 1e-30 becomes -1..1, so a flat wave still gets a drawable axis.
    ''' </summary>
    Private Sub GetAdjMaxMin2(ByRef maxv As Double, ByRef minv As Double)
        If Math.Abs(maxv - minv) < 1.0E-30 Then
            maxv = 1.0#
            minv = -1.0#
        Else
            If maxv >= 0.0# Then
                maxv = GetScaleOverV(maxv)
            Else
                maxv = GetScaleUnderV(maxv)
            End If
            If minv >= 0.0# Then
                minv = GetScaleUnderV(minv)
            Else
                minv = GetScaleOverV(minv)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Rounds a magnitude up to the next 1-2-5 step and keeps the sign: 120 gives 200, and 0.3
    ''' gives 0.5. Dividing by 1.01 first lets a value up to about 1% past a step land on that step:
    ''' 100 stays 100, and 201 becomes 200 instead of 500.
    ''' </summary>
    Private Function GetScaleOverV(ByVal fval2 As Double) As Double
        Dim ans2 As Double
        Dim fval As Double = Math.Abs(fval2) / 1.01
        If fval = 0.0# Then
            ans2 = 0.0#
            Return ans2
        End If
        Dim ex As Double = log10(fval)
        ' Int floors, so negative exponents work: 0.297 has exponent -1 and mantissa 2.97.
        Dim i As Integer = Microsoft.VisualBasic.Int(ex)
        Dim t As Integer = Microsoft.VisualBasic.Int(fval / 10.0# ^ i)
        If t < 1 Then
            t = 1
        ElseIf t < 2 Then
            t = 2
        ElseIf t < 5 Then
            t = 5
        Else
            t = 10
        End If
        ans2 = t * 10.0# ^ i
        If fval2 < 0.0# Then
            ans2 = -ans2
        End If
        Return ans2
    End Function

    ''' <summary>
    ''' Rounds a magnitude down to a 1-2-5 step and keeps the sign: 3.7 gives 2, 7 gives 5, and 120
    ''' gives 100.
    ''' </summary>
    Private Function GetScaleUnderV(ByVal fval2 As Double) As Double
        Dim ans2 As Double
        Dim fval As Double = Math.Abs(fval2)
        If fval = 0.0# Then
            ans2 = 0.0#
            Return ans2
        End If
        Dim ex As Double = log10(fval)
        Dim i As Integer = Microsoft.VisualBasic.Int(ex)
        Dim t As Integer = Microsoft.VisualBasic.Int(fval / 10.0# ^ i)
        If t < 1 Then
            t = 0
        ElseIf t < 2 Then
            t = 1
        ElseIf t < 5 Then
            t = 2
        ElseIf t < 10 Then
            t = 5
        Else
            t = 10
        End If
        ans2 = t * 10.0# ^ i
        If fval2 < 0.0# Then
            ans2 = -ans2
        End If
        Return ans2
    End Function

    ''' <summary>
    ''' Non-positive input returns -40 instead of calling Math.Log; both scale functions return
    ''' before calling this with zero.
    ''' </summary>
    Private Function log10(ByVal X As Double) As Double
        If X > 0 Then
            Return Math.Log(X) / Arb_Editor_Main.Clog10
        Else
            Return -40.0#
        End If
    End Function

    ''' <summary>
    ''' Changing the operation recomputes and redraws the result.
    ''' </summary>
    Private Sub PlusRadio_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PlusRadio.CheckedChanged, PlusRadio.Click
        Wave_Paint()
    End Sub

    Private Sub minusRadio_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MinusRadio.Click, PlusRadio.CheckedChanged
        Wave_Paint()
    End Sub

    Private Sub multiRadio_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MultiRadio.Click, PlusRadio.CheckedChanged
        Wave_Paint()
    End Sub

    Private Sub AYAxisScalePB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AYAxisScalePB.Click

    End Sub

    Private Sub WFOffset_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles WFOffset.KeyDown

    End Sub

    Private Sub WFAmpleLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WFAmpleLabel.Click

    End Sub

    Private Sub WFOffsetLabel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WFOffsetLabel.Click

    End Sub

    ''' <summary>
    ''' Saves settings on every close, whether by OK or Cancel, so the next load of the dialog
    ''' restores them.
    ''' </summary>
    Private Sub WaveArithDialog_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        With Arb_Editor_Main
            SaveResumeParam(.ProgLoadPath + "\WaveArith_resume.txt")
        End With
    End Sub

    ''' <summary>
    ''' Reloads the source from the main form: it takes the main form's scale array, sets the range
    ''' to all displayed points, sets the amplitude text to half the y span and clears the offset.
    ''' It then reallocates Wavef, copies maxmemorysize samples into it and plots it. pscale now
    ''' refers to the main form's array, so later scale writes here also change that array. Any
    ''' error shows a message box instead.
    ''' </summary>
    Private Sub Redisplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Redisplay.Click
        On Error GoTo ERR101
        With Arb_Editor_Main
            pscale = .pscale
            range2 = .DispPoints - 1
            range1 = 0
            WFAmplitude.Text = Math.Abs(pscale(1).y - pscale(0).y) / 2.0#
            WFOffset.Text = ""

            ReDim Wavef(maxmemorysize)

            WFRange1UD.Value = range1
            WFRange2UD.Value = range2

            dispdl = range2 + 1
            dwl.CoppyArray(Arb_Editor_Main.Wavef, 0, Wavef, 0, maxmemorysize)

            'Deciede the Max/Min value of the yaxis
            dwl.SetPlotScale(pscale)
            dwl.DispGridforArbEdit(Arb_Editor_Main.pengrid, Color.Navy, Me.DispWavePic, dwl, 8, MARGINX, True)
            dwl.PlotWave(Arb_Editor_Main.pench(0), Wavef, range1, range2, 1)
            dwl.PlotXYAxisScale(SXaxisScalePB, 4, SYaxisScalePB, 5)
        End With

        Exit Sub
ERR101:
        MsgBox("演算波形がありません。", , "確認")
    End Sub

    Private Sub MultiRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MultiRadio.CheckedChanged

    End Sub

    ''' <summary>
    ''' The check box picks which control supplies SamplePoints: the up-down when checked, otherwise
    ''' the combo, whose text Val parses as its leading number.
    ''' </summary>
    Private Sub SamplePointType_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SamplePointType.CheckedChanged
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

    Private Sub SamplePointsCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SamplePointsCombo.SelectedIndexChanged
        SamplePoints = Val(Me.SamplePointsCombo.Text)
    End Sub

    Private Sub SamplePointsUD_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SamplePointsUD.ValueChanged
        SamplePoints = SamplePointsUD.Value
    End Sub

    ''' <summary>
    ''' Enter copies the typed up-down value into SamplePoints immediately.
    ''' </summary>
    Private Sub SamplePointsUD_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SamplePointsUD.KeyPress
        If e.KeyChar = vbCr Then
            SamplePoints = SamplePointsUD.Value
        End If
    End Sub
End Class
