''' <summary>
''' The waveform-selection window of 波形演算's 選択 buttons: WaveSelDialog, whose OK hands the
''' waveform to WaveArithDialog instead of to the editor. Opened from 元波形's 選択 (the button
''' WaveArithDialog disables while it is open) the waveform becomes the source, else the operand.
''' </summary>
Public Class ArithWaveSelD
    Inherits WaveSelDialog

    Protected Overrides Sub HandOn()
        With WaveArithDialog
            If .RedispSourceWave.Enabled = False Then
                dwl.CoppyArray(Wavef, 0, .Wavef, 0, Me.maxmemorysize)
                .WFRange1UD.Value = range1 : .WFRange2UD.Value = range2
                .WFAmplitude.Text = WFAmplitude.Text : .WFOffset.Text = WFOffset.Text
            Else
                dwl.CoppyArray(Wavef, 0, .Wavef2, 0, Me.maxmemorysize)
                .range1_2 = range1 : .range2_2 = range2
                .ample_2 = Val(WFAmplitude.Text) : .offset_2 = Val(WFOffset.Text)
            End If
        End With
    End Sub

    Private Sub ArithWaveSelD_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        With WaveArithDialog
            .RedispSourceWave.Enabled = True
            .ArithWaveSel.Enabled = True
            .Invalidate()
        End With
    End Sub
End Class
