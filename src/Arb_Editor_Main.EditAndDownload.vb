' Runs the waveform editing canvas and sends the edited waveform to an instrument over VISA. Mouse
' moves on the picture either drag one of two vertical cursors or, in trace mode, draw straight
' segments into Wavef between successive pointer samples. Disp_Wave_Axis_CopyCursor repaints the
' grid, the wave and the cursors after each change. Copy and cut save all of Wavef to a buffer
' file under ProgLoadPath, which undo and paste read back. CopyRange, CurrentCursorP and
' DispCursor1Flag carry the selected ranges between these handlers. DLOK_Click checks the download
' fields, scales the samples to ±1, packs them as 16-bit little-endian bytes after a command
' prefix, and sends them with channel setup commands through a session opened from rm.
Imports gs_42dll_ns.General_sg42_Lib
Imports Ivi.Visa.Interop
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Math

Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Does nothing unless cursor mode or interpolation mode is on. The On Error jump makes any
    ''' runtime error end the handler silently.
    ''' </summary>
    Private Sub DispWavePic_MouseMove(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles DispWavePic.MouseMove
        If CursorDispCheck.Checked = False And InterpoEnableCheck.Checked = False Then
            Exit Sub
        End If
        On Error GoTo Err0
        Dim pos2 As Point, pos As Point
        Dim x As Integer, y As Integer, x0sa As Integer
        Dim xRg As Double(), YRg As Double()
        Dim i As Integer, points As Integer
        Dim X1 As Integer

        '////////////////カーソルプロット
        'マウス座標を求める
        pos2 = System.Windows.Forms.Cursor.Position
        ' Cursor.Position is in screen coordinates and PointToClient turns it into form
        ' coordinates, so the picture and frame offsets must still be subtracted below.
        pos = Me.PointToClient(pos2)
        x = pos.X
        y = pos.Y
        ReDim xRg(1), YRg(1)
        ' x0sa is the form x of the first plotted pixel, so x - x0sa is the pixel offset inside
        ' the plot.
        x0sa = DispWavePic.Left + WaveFrame.Left + MARGINX + 1   'waveframeのマージンの１ピクセル右のx座標
        'プロットの範囲を求める
        xRg(0) = dwl.PlotScale(0).x
        xRg(1) = dwl.PlotScale(1).x
        YRg(0) = dwl.PlotScale(0).y
        YRg(1) = dwl.PlotScale(1).y
        'マウスが押された時の点を求める
        MouseDownp(0) = x - x0sa
        MouseDownp(1) = y - DispWavePic.Top - WaveFrame.Top - 1
        'x,ｙレンジの設定
        xRg(0) = dwl.PlotScale(0).x
        xRg(1) = dwl.PlotScale(1).x
        YRg(0) = dwl.PlotScale(0).y
        YRg(1) = dwl.PlotScale(1).y
        'マウスが押された時の点の物理スケールでの座標を求める
        MouseDownpS(0) = MouseDownp(0) * xRg(1) / (DispWavePic.Width - 20)
        MouseDownpS(1) = (YRg(1) * (DispWavePic.Height - MouseDownp(1)) + YRg(0) * (MouseDownp(1))) / (DispWavePic.Height)
        ' The previous point is converted the same way so that the trace path can join the two
        ' points.
        MouseUppS(0) = MouseUpp(0) * xRg(1) / (DispWavePic.Width - 20)
        MouseUppS(1) = (YRg(1) * (DispWavePic.Height - MouseUpp(1)) + YRg(0) * (MouseUpp(1))) / (DispWavePic.Height)
        DispMousePos(MouseDownpS(0), MouseDownpS(1))

        ' Cursor drag runs only while CursorNO selects a cursor. CursorDispCheck resets CursorNO
        ' to -1, which disables dragging until it is set again.
        If CursorNO >= 0 And CursorDispCheck.Checked Then
            ' Control.MouseButtons is the shared live button state, so this checks that the left
            ' button is still held.
            If (sender.MouseButtons And sender.MouseButtons.Left) <> sender.MouseButtons.Left Then
                Exit Sub
            End If
            ' Repainting the grid, the wave and the cursors first erases the cursor lines from the
            ' previous move.
            Disp_Wave_Axis_CopyCursor(DispCursor1Flag)

            'カーソルを表示
            X1 = (x - x0sa) * xRg(1) / (DispWavePic.Width - 20)
            'カーソルの範囲制限

            If CurrentCursorP(0) < 0 Then
                ' The stored positions are clamped so that cursor 0 stays in 0..DispPoints-2 and
                ' cursor 1 stays in 1..DispPoints-1. With 8192 points that means 0..8190 and
                ' 1..8191.
                CurrentCursorP(0) = 0
            ElseIf CurrentCursorP(0) > DispPoints - 2 Then
                CurrentCursorP(0) = DispPoints - 2
            End If
            If CurrentCursorP(1) < 1 Then
                CurrentCursorP(1) = 1
            ElseIf CurrentCursorP(1) > DispPoints - 1 Then
                CurrentCursorP(1) = DispPoints - 1
            End If
            If CurrentCursorP(0) > CurrentCursorP(1) Then
                i = CurrentCursorP(1)
                CurrentCursorP(1) = CurrentCursorP(0)
                CurrentCursorP(0) = i
                ' The dragged cursor has passed the other, so it now moves the other slot.
                CursorNO = 1 - CursorNO
            End If

            ' The dragged cursor is drawn at the raw X1 and the other at its stored position.
            If CursorNO = 0 Then
                dwl.PlotCursor(penCursor(0), 1, X1)
                dwl.PlotCursor(penCursor(0), 2, CurrentCursorP(1))
            Else
                dwl.PlotCursor(penCursor(0), 1, CurrentCursorP(0))
                dwl.PlotCursor(penCursor(0), 2, X1)
            End If
            ' X1 is stored unclamped, so the clamping above takes effect on the next move event.
            CurrentCursorP(CursorNO) = X1

            Exit Sub
        End If
        ' The trace path needs interpolation on, mouse-trace mode selected and the left button
        ' held.
        If InterpoEnableCheck.Checked = False Then Exit Sub
        If MouseTraceRadio.Checked = False Then Exit Sub
        '///////////////////補間データの作成
        If (sender.MouseButtons And sender.MouseButtons.Left) <> sender.MouseButtons.Left Then
            Exit Sub
        End If
        '.x0(0)はスクリーン上
        Dim a As Double, b As Double, xp As Double
        Dim xd As Integer
        points = DispPoints
        ' When the pointer has moved right by more than one sample, every sample between the two
        ' points is set on the line through them. For example, a previous point (100, 0.2) and a
        ' current point (104, 0.6) give a=0.1 and b=-9.8, so samples 100..104 become 0.2, 0.3,
        ' ..., 0.6. A leftward or tiny move writes only one sample.
        If MouseDownpS(0) - MouseUppS(0) > 1 Then

            a = (MouseDownpS(1) - MouseUppS(1)) / (MouseDownpS(0) - MouseUppS(0))

            b = MouseDownpS(1) - MouseDownpS(0) * a
            For xd = CInt(MouseUppS(0)) To CInt(MouseDownpS(0))

                ' Indices below 0 or above points are skipped.
                If xd >= 0 Then
                    xp = xd
                    If xd <= points Then Wavef(xd) = a * xd + b
                End If
            Next

        Else
            Wavef(CInt(MouseDownpS(0))) = MouseDownpS(1)
        End If

        ' The grid is repainted only on every third trace event. In between, the wave is
        ' overplotted onto the existing picture.
        If PbClearCounter Mod 3 = 0 Then
            dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
        End If
        dwl.PlotWave(pench(0), Wavef, 0&, points - 1, 2)
        ' The current point becomes the previous point for the next trace event.
        MouseUpp(0) = MouseDownp(0)
        MouseUpp(1) = MouseDownp(1)
        PbClearCounter = PbClearCounter + 1
        Exit Sub
' The error handler only switches error trapping off, so the handler ends with the error
' swallowed.
Err0:
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' In interpolation mode a full repaint clears the partial overplots left by MouseMove. In
    ''' cursor mode the cursors are redrawn at their final positions, and lastcpx records where the
    ''' dragged cursor ended.
    ''' </summary>
    Private Sub DispWavePic_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles DispWavePic.MouseUp
        Dim points As Integer
        If CursorDispCheck.Checked = False And InterpoEnableCheck.Checked = False Then
            Exit Sub
        End If
        If InterpoEnableCheck.Checked = True Then
            points = DispPoints
            dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
            dwl.PlotWave(pench(0), Wavef, 0&, points - 1, 2)
            Exit Sub
        End If

        'カーソル判定
        If CursorNO >= 0 And CursorDispCheck.Checked = True Then
            Disp_Wave_Axis_CopyCursor(DispCursor1Flag)

            lastcpx = CurrentCursorP(CursorNO)
            If CursorNO = 0 Then
                dwl.PlotCursor(penCursor(0), 1, lastcpx)
                dwl.PlotCursor(penCursor(0), 2, CurrentCursorP(1))
            Else
                dwl.PlotCursor(penCursor(0), 1, CurrentCursorP(0))
                dwl.PlotCursor(penCursor(0), 2, lastcpx)
            End If
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Repaints the grid and samples 0..DispPoints-1. When cursors are shown, it draws the copy
    ''' range with penCursor(1) only if DispCursor1Flag is set and CopyRange(0) is on screen, then
    ''' draws the current cursors with penCursor(0).
    ''' </summary>
    Private Sub Disp_Wave_Axis_CopyCursor(ByVal DispCursor1Flag As Boolean)
        Dim points As Integer
        points = DispPoints
        dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 20, MARGINX, True)

        ' 新しい描画法　波形描画はインストラクション文で指定-----------(2)
        dwl.PlotWave(pench(0), Wavef, 0&, points - 1, 2)

        If CursorDispCheck.Checked = True Then
            ' CopyRange(0) = -1, set by CursorDispCheck, hides the copy cursors here.
            If CopyRange(0) >= 0 And CopyRange(0) < DispPoints Then
                If DispCursor1Flag = True Then
                    dwl.PlotCursor(penCursor(1), 1, CopyRange(0))
                    dwl.PlotCursor(penCursor(1), 3, CopyRange(1))
                End If
            End If

            If CurrentCursorP(0) >= 0 And CurrentCursorP(1) < DispPoints Then
                dwl.PlotCursor(penCursor(0), 1, CurrentCursorP(0))
                dwl.PlotCursor(penCursor(0), 3, CurrentCursorP(1))

            End If
        End If

    End Sub


    Private Sub OpenWaveSelForm_Click(sender As System.Object, e As System.EventArgs) Handles OpenWaveSelForm.Click
        Disp_StatusBar("波形選択中です.", "", "波形選択")
        WaveSelDialog.Left = Me.Left + Me.OpenWaveSelForm.Left
        ' The dialog opens beside the button, offset below the frame top by a factor of 1.3.
        WaveSelDialog.Top = Me.Top + WaveFrame.Top * 1.3
        WaveSelDialog.Show()
    End Sub

    ''' <summary>
    ''' Sets the three status labels; the second and third get fixed prefixes.
    ''' </summary>
    Sub Disp_StatusBar(ByVal mes1 As String, ByVal mes2 As String, ByVal mes3 As String)
        ToolStripStatusLabel1.Text = mes1
        ToolStripStatusLabel2.Text = "データ長:" & mes2
        ToolStripStatusLabel3.Text = "モード:" & mes3
    End Sub

    Private Sub UndoWave_Click(sender As System.Object, e As System.EventArgs) Handles UndoWave.Click
        ' Reloads Wavef from the buffer file written by the last copy or cut, so undo returns to
        ' that moment, not to the previous edit.
        dwl.FileBinRead(ProgLoadPath & WAVE_BUFFER_FILE, Wavef, UBound(Wavef))
        Disp_Wave_Axis_CopyCursor(DispCursor1Flag)
    End Sub

    ''' <summary>
    ''' Turning cursors on switches interpolation off and places the cursors at 7/16 and 9/16 of the
    ''' points (3584 and 4608 for 8192). CursorNO -1 leaves both cursors not yet selected for
    ''' dragging. Turning cursors off repaints without cursors and clears the position readouts.
    ''' </summary>
    Private Sub CursorDispCheck_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles CursorDispCheck.CheckedChanged
        Dim Cpos As Single, points As Integer
        points = DispPoints
        'カーソルチェックボックスの処理
        If CursorDispCheck.Checked = True Then
            InterpoEnableCheck.Checked = False
            Cpos = (points - 0) * 7 / 16
            dwl.PlotCursor(penCursor(0), 1, CInt(Cpos))
            CurrentCursorP(0) = CInt(Cpos)
            Cpos = (points - 0) * 9 / 16
            dwl.PlotCursor(penCursor(0), 2, CInt(Cpos))
            CurrentCursorP(1) = CInt(Cpos)
            CursorNO = -1
        Else
            dwl.DispGridforArbEdit(pengrid, Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
            dwl.PlotWave(pench(0), Wavef, 0&, points - 1, 2)
            MouseXP.Text = ""
            MouseYP.Text = ""
        End If
        ' Both branches hide the copy range by moving it outside 0..points.
        CopyRange(0) = -1
        CopyRange(1) = points + 1000

    End Sub

    ''' <summary>
    ''' Saves all MaxMemorySize samples to the buffer file and remembers the cursor range. The set
    ''' flag makes paste edit Wavef in place and makes the repaint show the copy cursors.
    ''' </summary>
    Private Sub CopyPartWave_Click(sender As System.Object, e As System.EventArgs) Handles CopyPartWave.Click
        '全波形をコピー
        dwl.FileBinWrite(ProgLoadPath & WAVE_BUFFER_FILE, Wavef, MaxMemorySize)

        'カーソルポジションを記録

        CopyRange(0) = CurrentCursorP(0)
        CopyRange(1) = CurrentCursorP(1)
        DispCursor1Flag = True
        Disp_Wave_Axis_CopyCursor(DispCursor1Flag)
    End Sub

    ''' <summary>
    ''' Stretches the source range CoppyR onto the destination PasteR. For example, copy 100..200
    ''' pasted onto 1000..1050 sends source sample 150 to 1025.
    ''' </summary>
    Private Sub PastePartWave_Click(sender As System.Object, e As System.EventArgs) Handles PastePartWave.Click
        Dim Wavebuf(XSCALEMAX16M) As Single
        Dim X0 As Integer, x1 As Integer, y0 As Integer, a As Double, b As Double, i As Integer
        Dim PasteR(1) As Integer, CoppyR(1) As Integer

        PasteRange(0) = CurrentCursorP(0)
        PasteRange(1) = CurrentCursorP(1)
        '
        PasteR = PasteRange
        CoppyR = CopyRange
        '
        dwl.SwapInt(PasteR)
        dwl.SwapInt(CoppyR)
        '
        If CoppyR(0) < 1 Then
            CoppyR(0) = 1
        End If
        'Wavefに挿入する
        If DispCursor1Flag = False Then
            dwl.CoppyArray(Wavef, 0, Wavebuf, 0, MaxMemorySize)
            dwl.FileBinRead(ProgLoadPath & WAVE_BUFFER_FILE, Wavef, UBound(Wavef))
            X0 = PasteR(0)
            For i = CoppyR(0) To CoppyR(1)
                ' Assigning to the Integer x1 rounds the stretched position to a sample index.
                x1 = (PasteR(1) - PasteR(0)) / Max(CoppyR(1) - CoppyR(0), 1) * (i - CoppyR(0)) + PasteR(0)
                If Abs(x1 - X0) < 2 Then
                    Wavebuf(x1) = Wavef(i)
                Else
                    ' The line runs from Wavef(i-1) at X0 to Wavef(i) at x1, because a*X0+b equals
                    ' Wavef(i) - a*(x1-X0), and it fills every destination sample between them.
                    a = (Wavef(i) - Wavef(i - 1)) / (x1 - X0)
                    b = Wavef(i) - a * x1
                    For y0 = X0 To x1
                        Wavebuf(y0) = a * y0 + b
                    Next
                End If
                X0 = x1
            Next
            dwl.CoppyArray(Wavebuf, 0, Wavef, 0, MaxMemorySize)
        Else
            ' After a copy the flag is true, and samples are read from and written to Wavef
            ' directly.
            X0 = PasteR(0)
            For i = CoppyR(0) To CoppyR(1)
                x1 = (PasteR(1) - PasteR(0)) / Max(CoppyR(1) - CoppyR(0), 1) * (i - CoppyR(0)) + PasteR(0)
                If Abs(x1 - X0) < 2 Then
                    Wavef(x1) = Wavef(i)
                Else
                    a = (Wavef(i) - Wavef(i - 1)) / (x1 - X0)
                    b = Wavef(i) - a * x1
                    For y0 = X0 To x1
                        Wavef(y0) = a * y0 + b
                    Next
                End If
                X0 = x1
            Next
        End If

        Disp_Wave_Axis_CopyCursor(DispCursor1Flag)
    End Sub

    ''' <summary>
    ''' Saves the wave, orders the cursors into MIN and max, then shifts the data starting at max
    ''' down to MIN and zeroes the tail. For example, with MIN 100, max 300 and 8192 samples, sample
    ''' 300 moves to 100 and slots from 7992 up become 0.
    ''' </summary>
    Private Sub CutPartWave_Click(sender As System.Object, e As System.EventArgs) Handles CutPartWave.Click
        Dim i As Integer, j As Integer, max As Integer, MIN As Integer
        MIN = CurrentCursorP(0)
        max = CurrentCursorP(1)

        dwl.FileBinWrite(ProgLoadPath & WAVE_BUFFER_FILE, Wavef, MaxMemorySize)

        j = 1
        If CurrentCursorP(0) > CurrentCursorP(1) Then
            MIN = CurrentCursorP(1)
            max = CurrentCursorP(0)
        End If
        'WAVEFのデータ削除
        dwl.CoppyArray(Wavef, max, Wavef, MIN, MaxMemorySize - max - 1)
        For i = MIN + MaxMemorySize - max To MaxMemorySize - 1
            Wavef(i) = 0
        Next

        ' The cleared flag makes the next paste take the buffer-file branch.
        CopyRange(0) = CurrentCursorP(0)
        CopyRange(1) = CurrentCursorP(1)
        DispCursor1Flag = False
        Disp_Wave_Axis_CopyCursor(DispCursor1Flag)
    End Sub

    Private Sub DLOK_Click(sender As System.Object, e As System.EventArgs) Handles DLOK.Click
        Dim SourceList(10) As String '波形 SOURCE_LIST, 10 チャネル
        Dim i As Integer
        ' Check_DL_Param corrects the text fields before DLPoints.Text sizes the arrays below.
        Check_DL_Param()
        ' Sized from DLPoints.Text as checked; dataByte holds 2 bytes per sample plus 100, so the
        ' command text before the samples must fit in those 100 bytes.
        Dim datax(Val(DLPoints.Text)) As Single
        Dim daqcommand As String
        Dim xmax As Double, xmin As Double
        Dim dataByte(Val(DLPoints.Text) * 2 + 100) As Byte
        Dim DataLength As Integer
        'OKボタンを無効に
        SGSetupBox.Enabled = False
        DownLoadBox.Enabled = False
        DeviceIDF.Enabled = False

        DataLength = Val(DLPoints.Text)

        Disp_StatusBar("SGに編集波形をダウンロードしています.", DLPoints.Text, "波形ﾀﾞｳﾝﾛｰﾄﾞ")

        ' Unchecking these boxes runs their CheckedChanged handlers, which repaint without
        ' cursors.
        CursorDispCheck.Checked = False   ' デジタル出力設定時にカーソル消去
        InterpoEnableCheck.Checked = False

        On Error GoTo Err0
        'y軸スケールの自動設定
        If UBound(Wavef) < DataLength Then
            DLPoints.Text = UBound(Wavef)
        End If
        DataLength = Val(DLPoints.Text)
        Get_Wave_MaxMin(Wavef, 0, DataLength - 1, xmax, xmin)

        ' If the wave peak exceeds YFullScale, the scale grows to the larger absolute extreme.
        ' Unless DLAmpleUpdateFlag is set, the amplitude becomes twice that peak and the offset
        ' becomes 0. For example, max 0.8, min -1.25 and scale 1 give YFullScale 1.25 and
        ' amplitude 2.5.
        If (Abs(xmax) > YFullScale Or Abs(xmin) > YFullScale) Then
            If Abs(xmax) < Abs(xmin) Then
                xmax = xmin
            End If
            xmax = Abs(xmax)
            YFullScale = xmax
            If DLAmpleUpdateFlag = False Then
                DLAmple.Text = Math.Round(xmax * 2, 3, MidpointRounding.AwayFromZero)
                DLOffset.Text = "0"
            End If
        End If
        Dim DataScale As Double
        DataScale = YFullScale
        ' A floor of 1e-9 keeps the division below finite when the scale is zero.
        If Abs(DataScale) < 0.000000001 Then
            DataScale = 0.000000001
        End If
        'ダウンロード開始
        '           ターゲットSG (1.チャネル) にパラメータをダウンロード
        MakeVisaResource()
        sgiftype = VisaResource.Text & "::INSTR"
        ' Answering No restores the controls and aborts before any session is opened.
        If MsgBox("SG ID＝<" & sgiftype & ">で合っていますか?SGの<UTILITY:IOｺﾝﾌｨｸﾞ>で確認して下さい!",
                  MsgBoxStyle.YesNo, "確認") = MsgBoxResult.No Then
            Disp_StatusBar("ダウンロード中止.", DLPoints.Text, "波形ﾀﾞｳﾝﾛｰﾄﾞ")

            SGSetupBox.Enabled = True
            DownLoadBox.Enabled = True
            DeviceIDF.Enabled = True
            Exit Sub
        End If
        sg42 = Nothing
        ' Opens the session without a lock and with a 2000 ms timeout. SendEndEnabled asserts END
        ' with the last byte of each write, and the *IDN? reply is shown.
        sg42 = rm.Open(sgiftype, AccessMode.NO_LOCK, 2000, "")
        sg42.SendEndEnabled = True
        SGIdnQuery.Text = GetQResp42(sg42, "*IDN?")

        ' Text properties passed ByRef are copied back, so the corrected amplitude and offset land
        ' in the text boxes and then in the command.
        Check_Ampl_Offset(DLAmple.Text, DLOffset.Text)
        ' Each sample is divided by the full scale and clipped to ±1 for 16-bit conversion.
        For i = 0 To DataLength - 1
            datax(i) = Wavef(i) / DataScale
            If datax(i) > 1 Then
                datax(i) = 1
            ElseIf datax(i) < -1 Then
                datax(i) = -1
            End If
        Next i

        Dim Freq As String
        ' The DLFreq value times 1000 is sent as FREQ.
        Freq = Val(DLFreq.Text) * 1000
        daqcommand = ":WVDT WVNM," & ExtMemFileName.Text & ",FREQ," & Freq & ",AMPL,"
        daqcommand = daqcommand & DLAmple.Text & ",OFST," & DLOffset.Text & ",WAVEDATA,"
        ' The helper returns the number of bytes it filled, so Write sends only the prefix and the
        ' samples.
        DataLength = Get_ByteDataBlock_Sig(DLChCombo.Text, Val(DLPoints.Text), daqcommand, datax, 0, dataByte)
        sg42.Write(dataByte, DataLength)

        ' After the data is stored, the channel selects the waveform by name, switches to ARB and
        ' sets its output state.
        daqcommand = DLChCombo.Text & ":ARWV Name," & ExtMemFileName.Text
        sg42.WriteString(daqcommand)

        daqcommand = DLChCombo.Text & ":BSWV WVTP,ARB"
        sg42.WriteString(daqcommand)

        daqcommand = DLChCombo.Text & ":OUTP"
        If DLChOutputOnCheck.Checked = True Then
            daqcommand = daqcommand & " ON"
        Else
            daqcommand = daqcommand & " OFF"
        End If
        sg42.WriteString(daqcommand)


        sg42.Close()
        Disp_StatusBar("ダウンロード完了です.", DLPoints.Text, "波形ﾀﾞｳﾝﾛｰﾄﾞ")
        'OKボタンを復活
        SGSetupBox.Enabled = True
        DownLoadBox.Enabled = True
        DeviceIDF.Enabled = True

        Exit Sub
' Closes any open session, reports the failure and re-enables the controls.
Err0:   'エラーの時の処理
        If Not sg42 Is Nothing Then sg42.Close()
        MsgBox("装置接続エラーです｡" & vbLf & "装置設定を見直して下さい!", , "確認")
        Disp_StatusBar("ダウンロード失敗です.", DLPoints.Text, "波形ﾀﾞｳﾝﾛｰﾄﾞ")
        SGSetupBox.Enabled = True
        DownLoadBox.Enabled = True
        DeviceIDF.Enabled = True
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Defaults non-numeric fields and clamps amplitude to 20, offset to ±(20-amplitude)/2 and
    ''' frequency to 1e-6..6e7. For example, amplitude 4 allows offset -8..8. A negative amplitude
    ''' becomes 0.1.
    ''' </summary>
    Private Sub Check_DL_Param()
        If Not IsNumeric(DLPoints.Text) Then
            DLPoints.Text = "8192"
        Else
            If Val(DLPoints.Text) > MaxMemorySize Then
                DLPoints.Text = MaxMemorySize
            End If
        End If
        If Not IsNumeric(DLAmple.Text) Then
            DLAmple.Text = "1"
        End If
        Dim ampl As Double
        ampl = Val(DLAmple.Text)
        If ampl < 0 Then
            ampl = 0.1
        ElseIf ampl > 20 Then
            ampl = 20
        End If
        DLAmple.Text = ampl

        If Not IsNumeric(DLOffset.Text) Then
            DLOffset.Text = "0"
        End If
        Dim offset As Double
        offset = Val(DLOffset.Text)

        If offset > (20 - ampl) / 2 Then
            offset = (20 - ampl) / 2
        ElseIf offset < -(20 - ampl) / 2 Then
            offset = -(20 - ampl) / 2
        End If
        DLOffset.Text = offset
        If Not IsNumeric(DLFreq.Text) Then
            DLFreq.Text = "20000000"
        Else
            If Val(DLFreq.Text) < 0.000001 Then
                DLFreq.Text = 0.000001
            ElseIf Val(DLFreq.Text) > 60000000 Then
                DLFreq.Text = 60000000
            End If
        End If

    End Sub
    ''' <summary>
    ''' Amplitude is limited to 0.002..20, defaulting to 1, and the offset is kept within
    ''' ±(20-amplitude)/2, defaulting to 0.
    ''' </summary>
    Private Sub Check_Ampl_Offset(ByRef Sample As String, ByRef Soffset As String)
        Dim ampl As Double

        If IsNumeric(Sample) Then
            ampl = Val(Sample)
            If ampl < 0.002 Then
                Sample = "0.002"
            ElseIf ampl > 20 Then
                Sample = "20"
            End If
        Else
            Sample = "1"
        End If
        ampl = Val(Sample)
        If IsNumeric(Soffset) Then
            Dim offset As Double
            offset = Val(Soffset)
            If offset > (20 - ampl) / 2 Then
                offset = (20 - ampl) / 2
            End If
            If offset < -(20 - ampl) / 2 Then
                offset = -(20 - ampl) / 2
            End If
            Soffset = offset
        Else
            Soffset = "0"
        End If

    End Sub
    ''' <summary>
    ''' Adds a definite-length block header ",#5" plus a five-digit byte count. For example, 100
    ''' points give "0000200" and then ",#500200". The samples follow as little-endian 16-bit
    ''' values.
    ''' </summary>
    Private Function Get_ByteDataBlock(ByVal source As String, ByVal points As Integer, ByVal daqcommand As String, ByVal data() As Single, ByVal displ As Integer, ByVal ByteData() As Byte) As Integer
        Dim datablock As String
        Dim bilen As String
        bilen = "0000" & points * 2 '2 byte
        bilen = ",#5" & Strings.Right(bilen, 5)
        datablock = source & daqcommand & bilen
        Dim j As Integer, K As Integer
        Dim idata As Short   '- (-32767～32768)
        Dim hibyte As Byte, lobyte As Byte
        K = 0
        For j = 0 To Len(datablock) - 1
            ByteData(K) = Asc(Mid(datablock, j + 1, 1))
            K = K + 1
        Next j
        For j = 0 To points - 1
            ' Int floors toward minus infinity, so -0.5 gives -16383.5 and then -16384.
            idata = CShort(Int(data(j + displ) * 32767))  '- (-32767～32768)
            hibyte = CByte((idata >> 8) And &HFF)
            lobyte = idata And &HFF


            ByteData(K) = lobyte
            K = K + 1
            ByteData(K) = hibyte
            K = K + 1


        Next j
        Return K
    End Function

    ''' <summary>
    ''' Copies the command characters as bytes, then appends each sample times 32767 as low byte
    ''' then high byte, and returns the total length.
    ''' </summary>
    Private Function Get_ByteDataBlock_Sig(ByVal source As String, ByVal points As Integer, ByVal daqcommand As String, ByVal data() As Single, ByVal displ As Integer, ByVal ByteData() As Byte) As Integer
        Dim datablock As String
        Dim i As Integer, j As Integer
        Dim idata As Int16   '- (-32767～32768)
        Dim hibyte As Int16, lobyte As Int16
        datablock = source & daqcommand
        j = 0

        For i = 0 To Len(datablock) - 1
            ByteData(j) = Asc(Mid(datablock, i + 1, 1))
            j = j + 1
        Next i

        For i = 0 To points - 1
            ' CShort rounds half to even, so 0.5 gives 16383.5 and then 16384. Inputs within ±1
            ' stay within ±32767.
            idata = CShort(data(i + displ) * 32767)  '- (-32767～32768)
            ' For example, -1 gives -32767 (0x8001), which is stored as 0x01 then 0x80.
            hibyte = (idata >> 8) And (&HFF)
            lobyte = idata And &HFF


            ByteData(j) = lobyte
            j = j + 1
            ByteData(j) = hibyte
            j = j + 1


        Next i
        Return j
    End Function

    ''' <summary>
    ''' Follows the same open-and-confirm sequence as the download, but only reads the identity and
    ''' closes.
    ''' </summary>
    Private Sub ConnectToSG_Click(sender As System.Object, e As System.EventArgs) Handles ConnectToSG.Click
        Disp_StatusBar("SGと接続中です.", "", "SG接続")
        '
        On Error GoTo Err0
        MakeVisaResource()
        sgiftype = VisaResource.Text & "::INSTR"
        If MsgBox("SG ID＝<" & sgiftype & ">" & vbLf & "で合っていますか?" & vbLf & "SGの<UTILITY:IOｺﾝﾌｨｸﾞ>で確認して下さい!",
                  MsgBoxStyle.YesNo, "確認") = MsgBoxResult.No Then
            Disp_StatusBar("SGと接続中止.", "", "SG接続")
            Exit Sub
        End If
        sg42 = Nothing
        sg42 = rm.Open(sgiftype, AccessMode.NO_LOCK, 2000, "")
        sg42.SendEndEnabled = True
        SGIdnQuery.Text = GetQResp42(sg42, "*IDN?")

        sg42.Close()
        Disp_StatusBar("SGと正常接続.", "", "SG接続")

        Exit Sub
Err0:   'エラーの時の処理
        If Not sg42 Is Nothing Then sg42.Close()
        MsgBox("装置接続エラーです｡" & vbLf & "装置設定を見直して下さい!", , "確認")
        Disp_StatusBar("SGと接続エラー.", "", "SG接続")
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Sends the command with a line feed, reads up to 256 characters and cuts the reply at the
    ''' first line end.
    ''' </summary>
    Function GetQResp42(ByVal session As Ivi.Visa.Interop.IMessage, ByVal command As String) As String
        Dim resp As String
        session.WriteString(command & vbLf)

        resp = session.ReadString(256)
        Return (GPTrim(resp))

    End Function

    ''' <summary>
    ''' Copies characters up to the first line feed (10) or carriage return (13), dropping NULs.
    ''' </summary>
    Function GPTrim(ByRef rbuf As String) As String
        Dim i
        Dim rbuf2 As String
        Dim rbuf1 As String
        rbuf2 = ""
        For i = 1 To Len(rbuf)
            rbuf1 = Mid(rbuf, i, 1)
            Select Case Asc(rbuf1)
                Case 10, 13
                    Exit For
                Case 0
                Case Else
                    rbuf2 = rbuf2 & rbuf1
            End Select
        Next i
        GPTrim = rbuf2
    End Function

    ''' <summary>
    ''' Fills the first points samples. SIN gives one period using 3.14159. TRI rises 0 to 1, falls
    ''' to -1, then rises again; for example, n=8 gives 0, 0.5, 1, 0.5, 0, -0.5, -1, -0.5. LIN ramps
    ''' from -1 up to 1-2/n. Other types leave the array unchanged.
    ''' </summary>
    Sub GenerateWave(ByVal WaveType As String, ByVal points As Long, ByVal wavef() As Single)
        Dim i As Integer, n As Integer, Fi As Double

        n = points

        If WaveType = "SIN" Then
            Fi = 3.14159
            For i = 0 To n - 1
                wavef(i) = Sin(2 * Fi * i / Val(n))
            Next i
        ElseIf WaveType = "TRI" Then
            For i = 0 To n - 1
                If i < n / 4 Then
                    wavef(i) = 4 * i / n
                ElseIf i < n * 3 / 4 Then
                    wavef(i) = -4 * i / n + 2
                Else
                    wavef(i) = 4 * i / n - 4
                End If
            Next i
        ElseIf WaveType = "LIN" Then
            For i = 0 To n - 1
                wavef(i) = 2 / points * i - 1
            Next i
        End If

    End Sub

    Private Sub VisaResource_TextChanged(sender As System.Object, e As System.EventArgs) Handles VisaResource.TextChanged

    End Sub

    ''' <summary>
    ''' Changing the model rebuilds the resource string and reruns the MemoryopCheck handler; the
    ''' interface radios below only rebuild the string.
    ''' </summary>
    Private Sub SG4208Radio_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles SG4208Radio.CheckedChanged
        MakeVisaResource()
        MemoryopCheck_CheckedChanged(sender, e)
    End Sub

    Private Sub SG4212Radio_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles SG4212Radio.CheckedChanged
        MakeVisaResource()
        MemoryopCheck_CheckedChanged(sender, e)
    End Sub

    Private Sub USBRadio_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles USBRadio.CheckedChanged
        MakeVisaResource()
    End Sub

    Private Sub TCPIpRadio_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles TCPIpRadio.CheckedChanged
        MakeVisaResource()
    End Sub

    Private Sub GPIBRadio_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles GPIBRadio.CheckedChanged
        MakeVisaResource()
    End Sub

End Class
