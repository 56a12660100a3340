''' <summary>
''' 波形選択 (WaveSelDialog): 新規, 挿入, 点列接続, the grid, 編集波形, 戻す, OK and its kept settings.
''' </summary>
Public Class WaveSelTests
    <Fact>
    Public Sub NewWaveGoesIntoTheEditorAndComesBack()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        Assert.Equal("16384", main.DLPoints.Text)
                        Assert.Equal("0.5", main.DLAmple.Text)
                        ' Two cycles in 16384 samples put the peak at 2048 and the trough at 6144.
                        Assert.Equal(0.25, main.Wavef(2048), 4)
                        Assert.Equal(-0.25, main.Wavef(6144), 4)
                        ' The x scale is set to 17000, above the 16384 samples.
                        Assert.Equal(17000, main.pscale(1).x)
                        ' A change made in the editor must be seen by the dialog after Redisplay.
                        main.Wavef(100) = 1
                        main.OpenWaveSelForm.PerformClick()
                        Dim selection As WaveSelDialog = My.MyProject.Forms.WaveSelDialog
                        ' Redisplay copies the editor's waveform into the dialog, including the
                        ' edited sample 100.
                        selection.Redisplay.PerformClick()
                        Assert.Equal(1, selection.Wavef(100))
                        Assert.Equal(Harness.Sine(3000), selection.Wavef(3000), 4)
                        ' A waveform made from there and cancelled leaves the editor's scale.
                        Dim top As Double = main.pscale(1).y
                        selection.WFAmplitude.Text = "4"
                        selection.SelectFunc.PerformClick()
                        selection.Cancel_Button.PerformClick()
                        ' A 4 V waveform is made in the dialog, then cancelled; the editor's y
                        ' scale must stay at its earlier top.
                        Assert.Equal(top, main.pscale(1).y)
                    End Sub)
    End Sub

    <Fact>
    Public Sub InsertOverwritesOnlyItsSectionAndUndoRestores()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        main.OpenWaveSelForm.PerformClick()
                        Dim selection As WaveSelDialog = My.MyProject.Forms.WaveSelDialog
                        ' A new waveform is made first, from the kept sine settings, so the insert
                        ' has something to overwrite.
                        selection.SelectFunc.PerformClick()
                        selection.FuncSelCombo.SelectedIndex = 1
                        selection.SamplePointType.Checked = True
                        ' Index 1 with the sample count set explicitly to 8000 makes a section of
                        ' only 8000 samples.
                        selection.SamplePointsUD.Value = 8000
                        ' The insert overwrites samples from 0 for 8000 samples: 1000 and 3000
                        ' take the new shape, and 9000 keeps the sine.
                        selection.InsertWave.PerformClick()
                        Assert.Equal(0.25, selection.Wavef(1000), 4)
                        Assert.Equal(-0.25, selection.Wavef(3000), 4)
                        Assert.Equal(Harness.Sine(9000), selection.Wavef(9000), 4)
                        ' Undo restores the waveform as it was before the insert.
                        selection.UndoWave.PerformClick()
                        Assert.Equal(Harness.Sine(3000), selection.Wavef(3000), 4)
                        ' Right after 新規, 戻す keeps the new waveform.
                        selection.SelectFunc.PerformClick()
                        selection.UndoWave.PerformClick()
                        Assert.Equal(0.25, selection.Wavef(1000), 4)
                    End Sub)
    End Sub

    <Fact>
    Public Sub GridPointsAreJoinedByLines()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        main.OpenWaveSelForm.PerformClick()
                        Dim selection As WaveSelDialog = My.MyProject.Forms.WaveSelDialog
                        ' 新規 with the dialog's initial settings makes one cycle at 0.25 peak,
                        ' which remains where the grid points do not reach.
                        selection.SelectFunc.PerformClick()
                        selection.DataGridView1.Rows.Add("0", "0")
                        selection.DataGridView1.Rows.Add("8000", "1")
                        selection.DataGridView1.Rows.Add("16000", "0")
                        ' The three rows (0,0), (8000,1) and (16000,0) are joined by straight
                        ' lines.
                        selection.SeriesPoints.PerformClick()
                        ' 4000 is halfway up the first line, so 0.5.
                        Assert.Equal(0.5, selection.Wavef(4000), 4)
                        Assert.Equal(1, selection.Wavef(8000), 4)
                        ' 14000 is 6000 of 8000 samples down the second line: 1 − 0.75 = 0.25.
                        Assert.Equal(0.25, selection.Wavef(14000), 4)
                        ' Sample 16200 lies past the last point, so it keeps the earlier one-cycle
                        ' sine.
                        Assert.Equal(0.25 * Math.Sin(2 * Math.PI * 16200 / 16384), selection.Wavef(16200), 4)
                    End Sub)
    End Sub

    <Fact>
    Public Sub GridRowsAreInsertedAndDeletedAtTheCurrentRow()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        main.OpenWaveSelForm.PerformClick()
                        Dim grid As DataGridView = My.MyProject.Forms.WaveSelDialog.DataGridView1
                        grid.Rows.Add("0", "0")
                        grid.Rows.Add("100", "1")
                        grid.CurrentCell = grid(0, 1)
                        ' With row 1 current, a blank row is inserted before it, and "100" moves
                        ' to row 2.
                        My.MyProject.Forms.WaveSelDialog.InsertLine.PerformClick()
                        Assert.Equal({"0", "", "100"}, Enumerable.Range(0, 3).Select(Function(r) CStr(grid(0, r).Value)))
                        grid.CurrentCell = grid(0, 0)
                        ' Cutting row 0 removes the "0" row, so the blank row and "100" move up.
                        My.MyProject.Forms.WaveSelDialog.CutRow.PerformClick()
                        Assert.Equal("", CStr(grid(0, 0).Value))
                        Assert.Equal("100", CStr(grid(0, 1).Value))
                        My.MyProject.Forms.WaveSelDialog.ClearList.PerformClick()
                        ' After clearing, the grid holds one row.
                        Assert.Equal(1, grid.RowCount)
                        My.MyProject.Forms.WaveSelDialog.CutRow.PerformClick()
                        ' Cutting when that single row is all that is left does not remove it.
                        Assert.Equal(1, grid.RowCount)
                    End Sub)
    End Sub

    <Fact>
    Public Sub SettingsAndGridAreKeptBetweenOpenings()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        main.OpenWaveSelForm.PerformClick()
                        Dim selection As WaveSelDialog = My.MyProject.Forms.WaveSelDialog
                        selection.FuncSelCombo.SelectedIndex = 2
                        selection.WFAmplitude.Text = "1.5"
                        selection.DataGridView1.Rows.Add("100", "0.5")
                        ' The dialog is cancelled, yet its inputs must survive into the next
                        ' opening.
                        selection.Cancel_Button.PerformClick()
                        main.OpenWaveSelForm.PerformClick()
                        selection = My.MyProject.Forms.WaveSelDialog
                        ' The function choice, amplitude text and grid rows all come back
                        ' unchanged on reopening.
                        Assert.Equal(2, selection.FuncSelCombo.SelectedIndex)
                        Assert.Equal("1.5", selection.WFAmplitude.Text)
                        Assert.Equal("100", CStr(selection.DataGridView1(0, 0).Value))
                        Assert.Equal("0.5", CStr(selection.DataGridView1(1, 0).Value))
                    End Sub)
    End Sub
End Class
