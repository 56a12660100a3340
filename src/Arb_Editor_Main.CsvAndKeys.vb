' Loads a single-precision waveform from one column of a CSV or text file into the shared Wavef
' buffer, scales it, and redraws the edit view. It also handles Enter and Alt keys on several form
' fields, the undo and redisplay buttons, and a channel limit. The read path has three steps:
' ReadCSVFile_Click checks the UI fields, CsvFileRead fills the buffer line by line through
' Line1Input, and the click handler then derives amplitude, point count and plot scale from the
' samples it read. The key and button handlers share the form-level state DispPoints, YFullScale,
' Wavef and the dwl drawing object.
Imports System.Runtime.InteropServices.Marshal
Imports Ivi.Visa.Interop
Imports System.Math
Imports SGLib_Prot_S
Imports CLASS_DSO_SGLib4
Imports Tellato_Library_Module_VB
Imports Graph_Obj_Lib_S
Imports SG42_Arb_Editor_S.WaveCalcLib

Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    Dim disposedValue As Boolean

    Public Structure FunctionSetup
        Public range1 As Integer
        Public range2 As Integer
        Public WaveType As String
        Public cycles As Integer
        Public ample As Double
        Public offset As Double
        Public phase As Double
        Public symmetryv As Double
        Public duty As Double
        Public startf As Double
        Public endf As Double
        Public timerate As Double
    End Structure

    'csvファイル読み出し
    Private Sub ReadCSVFile_Click(sender As Object, e As EventArgs) Handles ReadCSVFile.Click
        Dim i, j, k As Integer
        Dim maxf, minf As Double
        Dim peakf As Double

        Disp_StatusBar("CSV波形データをファイルから読み出します.", "", "CSVファイル読出し")
        CursorDispCheck.Checked = False
        InterpoEnableCheck.Checked = False
        OpenFileDialog.FileName = "*.csv"
        OpenFileDialog.Filter = "csvファイル(*.csv)|*.csv|csvファイル(*.txt)|*.txt|すべてのファイル(*.*)|*.*"
        OpenFileDialog.FilterIndex = 1
        OpenFileDialog.Title = "CSVファイルを選択してください"
        OpenFileDialog.RestoreDirectory = True
        If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' ReDim clears the buffer and sets its size, and CsvFileRead stops storing once the
            ' index passes this upper bound.
            ReDim Wavef(0 To XSCALEMAX16M)
            ' A non-numeric or out-of-range entry is reset to its default (skip 0 lines, column 1,
            ' rate 1), so the CInt calls below get usable text.
            If IsNumeric(SkipLines.Text) = False Then
                SkipLines.Text = 0
            End If
            If Val(SkipLines.Text) < 0 Then
                SkipLines.Text = 0
            End If
            If IsNumeric(ColNo.Text) = False Then
                ColNo.Text = 1
            End If
            If Val(ColNo.Text) < 1 Then
                ColNo.Text = 1
            End If
            If IsNumeric(CsvDataRate.Text) = False Then
                CsvDataRate.Text = 1
            End If
            If Val(CsvDataRate.Text) <= 0 Then
                CsvDataRate.Text = 1
            End If
            ' j is the number of samples stored, or -1 if the file could not be read or ended
            ' inside the skipped header lines.
            j = CsvFileRead(OpenFileDialog.FileName, Wavef, CInt(SkipLines.Text), CInt(ColNo.Text))
            If j > 0 Then
                Dim rate As Single
                ' Each sample is multiplied by the rate, so a rate of 1 leaves the values as they
                ' were in the file.
                rate = CSng(Val(CsvDataRate.Text))
                For i = 0 To j - 1
                    Wavef(i) = Wavef(i) * rate
                Next
                ' The peak is whichever extreme has the larger magnitude. For max 1.5 and min -2.0
                ' the peak is -2.0, so YFullScale becomes 2.0 and DLAmple shows 4.0, twice the
                ' peak.
                Get_Wave_MaxMin(Wavef, 0, j - 1, maxf, minf)
                peakf = maxf
                If Abs(maxf) < Abs(minf) Then
                    peakf = minf
                End If
                YFullScale = Abs(peakf)
                peakf = Abs(peakf) * 2
                DLAmple.Text = Round(peakf, 4, MidpointRounding.AwayFromZero)
                DLOffset.Text = "0"
                DispPoints = j
                DLPoints.Text = j
                ' The X scale is rounded up to the next multiple of 1000. For example, 2345 points
                ' give Int(2.345)+1 = 3 and k = 3000, while exactly 3000 points stay at 3000.
                If j Mod 1000 <> 0 Then
                    k = CInt((Int(j / 1000) + 1) * 1000)
                Else
                    k = j
                End If
                ' The plot spans X from 0 to k and Y from the raw min to max, not the symmetric
                ' full scale.
                pscale(0).x = 0
                pscale(1).x = k
                pscale(0).y = minf
                pscale(1).y = maxf
                Disp_Edit_Wave(pscale, 0, DispPoints - 1)
                Disp_StatusBar("波形データ読出し完了.", CStr(DispPoints), "CSVファイル読出し")
            Else
                Disp_StatusBar("波形データ読出しエラー.", CStr(j), "CSVファイル読出し")
            End If
        Else
            Disp_StatusBar("波形データ読出し中止.", "", "CSVファイル読出し")
        End If
    End Sub
    ''' <summary>
    ''' Returns how many numeric values from the chosen column were stored from index 0 upward, or
    ''' -1 on any runtime error or a short header; the file is closed on both paths.
    ''' </summary>
    Private Function CsvFileRead(FileName As String, Wavef() As Single, SkipLines As Integer, ColNo As Integer) As Integer
        Dim DataAq As String
        Dim i, Ofs As Integer
        Dim ITEMS(9) As String
        Dim fn As Integer = 0

        On Error GoTo ReadError
        If SkipLines < 0 Then
            SkipLines = 0
        End If
        If ColNo < 1 Then
            ColNo = 1
        End If
        ' ITEMS holds indices 0 to 9, so ColNo is kept at 10 or below and ColNo - 1 stays in range.
        If ColNo > 10 Then
            ColNo = 10
        End If
        fn = FreeFile()
        FileOpen(fn, FileName, OpenMode.Input, OpenAccess.Default)
        ' Each skipped line is read whatever it contains, so blank lines count toward SkipLines.
        For i = 0 To SkipLines - 1
            If EOF(fn) Then
                FileClose(fn)
                GoTo ReadError
            End If
            DataAq = Line1Input(fn)

        Next
        Dim ub As Integer
        ub = UBound(Wavef)
        Ofs = 0
        Do Until EOF(fn)
            DataAq = Line1Input(fn)
            ' Blank data lines are ignored. A line whose chosen column is not numeric uses no
            ' buffer slot, so the samples stay contiguous.
            If DataAq <> "" Then
                DataAq = GPTrim(DataAq)
                Get_Items(DataAq, ITEMS)

                ' The check comes before the store, so reading stops at a full buffer and never
                ' writes past UBound.
                If Ofs > ub Then
                    Exit Do
                End If
                If IsNumeric(ITEMS(ColNo - 1)) = True Then
                    Wavef(Ofs) = CSng(ITEMS(ColNo - 1))
                    Ofs = Ofs + 1
                End If
                ' Every 1000 stored values the status bar shows progress and DoEvents lets the
                ' form repaint during long reads.
                If Ofs Mod 1000 = 0 Then
                    ToolStripStatusLabel2.Text = "読取済ﾃﾞｰﾀ:" & CStr(Ofs)
                    Application.DoEvents()
                End If
            End If
        Loop
        FileClose(fn)
        On Error GoTo 0
        Return Ofs
ReadError:
        FileClose(fn)
        On Error GoTo 0
        Return -1
    End Function
    ''' <summary>
    ''' Reads one character at a time up to LF and drops every CR, so CRLF and LF line endings give
    ''' the same text. A last line without LF is returned when EOF is reached.
    ''' </summary>
    Private Function Line1Input(fn As Integer) As String
        Dim c As String
        Dim s As String
        s = ""
        Do Until EOF(fn)
            c = InputString(fn, 1)
            If c = vbLf Then
                Exit Do
            Else
                If c <> vbCr Then
                    s = s & c
                End If
            End If
        Loop
        Return s
    End Function
    '-----デジタイザー設定パラメーター設定時のEnter Key処理-----
    Private Sub DLFreq_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles DLFreq.PreviewKeyDown
        ' Enter applies the typed value by re-running the parameter check.
        If e.KeyCode = Keys.Enter Then
            Check_DL_Param()
        End If
    End Sub
    Private Sub DLAmple_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles DLAmple.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            ' The entered amplitude is treated as peak-to-peak, so YFullScale is half of it;
            ' entering 4 gives 2. The offset is reset to 0 before the check runs.
            YFullScale = Abs(Val(DLAmple.Text)) / 2
            DLOffset.Text = "0"
            Check_DL_Param()
            DLAmpleUpdateFlag = True
        End If
    End Sub
    Private Sub DLOffset_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles DLOffset.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            Check_DL_Param()
        End If
    End Sub
    Private Sub DLPoints_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles DLPoints.PreviewKeyDown
        If e.KeyCode = Keys.Enter Then
            Check_DL_Param()
        End If
    End Sub
    Private Sub Label13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label13.Click

    End Sub

    Private Sub WInterpoUndo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WInterpoUndo.Click
        With dwl
            ' Reloads Wavef from the buffer file under ProgLoadPath, redraws the grid, and plots
            ' the reloaded samples over the current DispPoints range.
            .FileBinRead(ProgLoadPath & WAVE_BUFFER_FILE, Wavef, UBound(Wavef))
            .DispGridforArbEdit(pengrid, System.Drawing.Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
            .PlotWave(pench(0), Wavef, 0, DispPoints - 1, 1)
        End With
    End Sub

    Private Sub EditWaveRedisp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles EditWaveRedisp.Click
        ' With no points loaded there is nothing to plot, and the DispPoints - 1 range below would
        ' be empty.
        If DispPoints < 1 Then Exit Sub
        ' When cursors are shown, the cursor-aware redraw is used so the cursors stay in place;
        ' otherwise only the grid, the wave and the axis scales are redrawn.
        If CursorDispCheck.Checked = True Then
            Disp_Wave_Axis_CopyCursor(DispCursor1Flag)
        Else
            With dwl
                .DispGridforArbEdit(pengrid, System.Drawing.Color.Navy, DispWavePic, dwl, 20, MARGINX, True)
                .PlotWave(pench(0), Wavef, 0, DispPoints - 1, 1)
                .PlotXYAxisScale(XAxisScalePB, 10, YAxisScalePB, 10)
            End With
        End If
    End Sub

    Private Sub MouseTraceRadio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MouseTraceRadio.CheckedChanged

    End Sub

    Private Sub Arb_Editor_Main_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Keys.Menu is the Alt key. Releasing it redraws the wave, and DoEvents lets that repaint
        ' finish.
        If e.KeyCode = Keys.Menu Then
            EditWaveRedisp_Click(sender, e)
            Application.DoEvents()
        End If
    End Sub
    ''' <summary>
    ''' Pressing Alt on the form or in DLAmple also redraws the wave.
    ''' </summary>
    Private Sub Arb_Editor_Main_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown, DLAmple.KeyDown
        If e.KeyCode = Keys.Menu Then
            EditWaveRedisp_Click(sender, e)
        End If
    End Sub


    Private Sub SGIdnQuery_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SGIdnQuery.TextChanged

    End Sub

    Private Sub ArbNoUpDown_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ArbNoUpDown.ValueChanged

    End Sub


    Private Sub SaveIntMem_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub AIChCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AIChCombo.SelectedIndexChanged
        ' When the first device entry is selected, the channel index is limited to 3, which allows
        ' four channels (indices 0 to 3).
        If DevSelCombo.SelectedIndex = 0 Then
            If AIChCombo.SelectedIndex > 3 Then
                AIChCombo.SelectedIndex = 3
            End If
        End If
    End Sub

    Private Sub DLChOutputOnCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DLChOutputOnCheck.CheckedChanged

    End Sub

    Private Sub SG4204Radio_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SG4204Radio.CheckedChanged

    End Sub

    Private Sub SerialNo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SerialNo.TextChanged
    End Sub

    Private Sub SGIPAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SGIPAddress.TextChanged
    End Sub

    Private Sub SerialNo_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SerialNo.KeyPress
        ' On Enter an empty serial field is given a default value before the VISA resource is
        ' rebuilt from the fields.
        If e.KeyChar = Chr(13) Then
            If SerialNo.Text = "" Then
                SerialNo.Text = "AE2342"
            End If
            MakeVisaResource()
        End If
    End Sub

    Private Sub SGIPAddress_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles SGIPAddress.KeyPress
        ' On Enter an empty address field is given a default before MakeVisaResource builds the
        ' resource from it.
        If e.KeyChar = Chr(13) Then
            If SGIPAddress.Text = "" Then
                SGIPAddress.Text = "192.168.1.1"
            End If
            MakeVisaResource()
        End If
    End Sub

End Class
