''' <summary>
''' 波形演算 (WaveArithDialog) with the waveforms chosen in ArithWaveSelD.
''' </summary>
Public Class WaveArithTests
    ''' <summary>
    ''' On the UI thread: a 選択 button of 波形演算 opens ArithWaveSelD, which makes a waveform of
    ''' the list's funcIndex and hands it on with OK.
    ''' </summary>
    Private Shared Sub Choose(button As Button, funcIndex As Integer)
        ' While ArithWaveSelD is open, the button that opened it is disabled; OK enables it again.
        button.PerformClick()
        Assert.False(button.Enabled)
        Dim pick As ArithWaveSelD = My.MyProject.Forms.ArithWaveSelD
        pick.FuncSelCombo.SelectedIndex = funcIndex
        pick.SelectFunc.PerformClick()
        pick.OK_Button.PerformClick()
        Assert.True(button.Enabled)
    End Sub

    <Fact>
    Public Sub OperandIsAddedSubtractedAndMultiplied()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        main.WaveArith.PerformClick()
                        Dim arith As WaveArithDialog = My.MyProject.Forms.WaveArithDialog
                        ' Redisplay loads the editor's sine into the source array Wavef.
                        arith.Redisplay.PerformClick()
                        ' Function index 1 makes the operand, which is 0.25 at sample 1000.
                        Choose(arith.ArithWaveSel, 1)
                        Assert.Equal(Harness.Sine(1000), arith.Wavef(1000), 4)
                        Assert.Equal(0.25, arith.Wavef2(1000), 4)
                        ' Refresh recomputes Wavef3 from Wavef and Wavef2 with the chosen
                        ' operation; addition is the default.
                        arith.Refresh()
                        Assert.Equal(Harness.Sine(1000) + 0.25, arith.Wavef3(1000), 4)
                        arith.MinusRadio.Checked = True
                        arith.Refresh()
                        Assert.Equal(Harness.Sine(1000) - 0.25, arith.Wavef3(1000), 4)
                        arith.MultiRadio.Checked = True
                        arith.Refresh()
                        Assert.Equal(Harness.Sine(1000) * 0.25, arith.Wavef3(1000), 4)
                        ' At 5000 the operand is -0.25, so the product is the sine times -0.25.
                        Assert.Equal(-Harness.Sine(5000) * 0.25, arith.Wavef3(5000), 4)
                        ' OK copies the result into the editor's waveform.
                        arith.OK_Button.PerformClick()
                        Assert.Equal(Harness.Sine(1000) * 0.25, main.Wavef(1000), 4)
                        Assert.Equal("16384", main.DLPoints.Text)
                        ' The product runs from -0.0625 to 0.0625, so the amplitude field is its
                        ' peak-to-peak, 0.125.
                        Assert.Equal("0.125", main.DLAmple.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ChosenSourceReplacesTheSourceAndKeepsTheOperand()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        main.WaveArith.PerformClick()
                        Dim arith As WaveArithDialog = My.MyProject.Forms.WaveArithDialog
                        ' The operand is chosen first; choosing a new source afterwards must leave
                        ' Wavef2 as it is.
                        Choose(arith.ArithWaveSel, 1)
                        Choose(arith.RedispSourceWave, 2)
                        ' A symmetric ramp of two cycles rises from -0.25 at 0 to 0.25 at 4096.
                        Assert.Equal(0.125, arith.Wavef(3072), 4)
                        Assert.Equal(0.25, arith.Wavef2(3072), 4)
                        arith.Refresh()
                        ' Refresh sums the new source and the kept operand: 0.125 + 0.25 = 0.375.
                        Assert.Equal(0.375, arith.Wavef3(3072), 4)
                    End Sub)
    End Sub
End Class
