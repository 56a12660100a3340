Imports Graph_Obj_Lib_S

''' <summary>
''' The rules of the graph library that the waveform jobs rest on.
''' </summary>
Public Class DispWaveLibTests
    <Fact>
    Public Sub GeneratedShapesFollowDutySymmetryAndPhase()
        Dim library As New DispWaveLib()
        Dim wave(99) As Single
        ' With these arguments, exactly 25 of the 100 samples are expected at the high value 1.
        library.GenerateWave("Square", 0, 99, 1, wave, 1, 0, 0, 50, 25, 0, 0)
        Assert.Equal(25, wave.Count(Function(v) v = 1))
        ' The ramp starts at -0.5 and peaks at 1.5 on sample 25, so the 0.5 argument lifts a swing
        ' of ±1 by half a unit.
        library.GenerateWave("Ramp", 0, 99, 1, wave, 1, 0.5, 0, 25, 50, 0, 0)
        Assert.Equal(1.5, wave(25), 4)
        Assert.Equal(-0.5, wave(0), 4)
        ' The upper-case name is accepted. With amplitude 2 and 90, the wave starts at its peak of
        ' 2 and reaches -2 at sample 50.
        library.GenerateWave("SINE", 0, 99, 1, wave, 2, 0, 90, 50, 50, 0, 0)
        Assert.Equal(2, wave(0), 4)
        Assert.Equal(-2, wave(50), 4)
        library.GenerateWave("Sweep", 0, 99, 1, wave, 5, 0, 0, 50, 50, 0, 0)
        Assert.Equal(2, wave(0), 4)
    End Sub

    <Fact>
    Public Sub ShorterDataFileFillsWhatItHolds()
        Dim library As New DispWaveLib()
        Dim dat As String = Path.Combine(Harness.Folder, "short.dat")
        library.FileBinWrite(dat, {1.0F, 2.0F, 3.0F}, 1)
        Dim wave As Single() = {9, 9, 9, 9}
        ' The file written from three values yields only two samples on this read; the later
        ' entries keep their 9, and a missing file leaves the array as it was.
        library.FileBinRead(dat, wave, 3)
        Assert.Equal({1.0F, 2.0F, 9.0F, 9.0F}, wave)
        library.FileBinRead(Path.Combine(Harness.Folder, "missing.dat"), wave, 3)
        Assert.Equal({1.0F, 2.0F, 9.0F, 9.0F}, wave)
    End Sub
End Class
