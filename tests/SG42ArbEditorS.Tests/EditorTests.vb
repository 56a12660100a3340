''' <summary>
''' The main window's own jobs: start, .dat and CSV files, mouse editing, cursors, status bar.
''' </summary>
Public Class EditorTests
    <Fact>
    Public Sub SettingsOfTheLastRunAreRestoredAtStart()
        ' The first start removes earlier *resume.txt files, so the values set next are the only
        ' kept state.
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        main.SerialNo.Text = "XY4242"
                        main.TCPIpRadio.Checked = True
                    End Sub)
        ' With fresh:=False the kept settings files survive, and the new window must read them at
        ' load time.
        main = Harness.StartEditor(fresh:=False)
        Harness.Run(Sub()
                        Assert.Equal("XY4242", main.SerialNo.Text)
                        Assert.True(main.TCPIpRadio.Checked)
                        ' The resource string is rebuilt from the restored IP address with the
                        ' TCPIP0:: prefix, not stored as typed text.
                        Assert.Equal("TCPIP0::" & main.SGIPAddress.Text, main.VisaResource.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub SavedDataIsReadBack()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Dim dat As String = Path.Combine(Harness.Folder, "saved.dat")
        Harness.Run(Sub() Harness.MakeSine(main))
        Harness.Answer(Harness.ChooseFile(dat))
        ' Saving writes the .dat and, beside it, a .TXT file of the same name, which the assert
        ' below checks.
        Harness.Run(Sub() main.SaveData.PerformClick())
        Assert.True(File.Exists(Path.ChangeExtension(dat, ".TXT")))
        Harness.Run(Sub()
                        ' The waveform and the two fields are wiped so that every value asserted
                        ' after recall must come from the files.
                        Array.Clear(main.Wavef, 0, main.Wavef.Length)
                        main.DLPoints.Text = "10"
                        main.DLAmple.Text = "1"
                    End Sub)
        Harness.Answer(Harness.ChooseFile(dat))
        Harness.Run(Sub()
                        main.RecallData.PerformClick()
                        ' 16384 samples and 0.5 Vpp are what MakeSine set, so recall restores the
                        ' field values along with the samples.
                        Assert.Equal("16384", main.DLPoints.Text)
                        Assert.Equal("0.5", main.DLAmple.Text)
                        Assert.Equal(16384, main.DispPoints)
                        ' Samples 2048 (the peak, a quarter of the 8192-sample cycle) and 5000
                        ' compare the recalled data with the formula.
                        Assert.Equal(Harness.Sine(2048), main.Wavef(2048), 4)
                        Assert.Equal(Harness.Sine(5000), main.Wavef(5000), 4)
                    End Sub)
    End Sub

    <Fact>
    Public Sub CsvColumnIsReadAndScaled()
        Dim csv As String = Path.Combine(Harness.Folder, "wave.csv")
        ' A header line plus 2500 rows whose second column is 1500·sin(2πi/1000), rounded, giving
        ' two and a half cycles of 1000 rows.
        File.WriteAllLines(csv, {"time,volt"}.Concat(Enumerable.Range(0, 2500).Select(Function(i) i & "," & Math.Round(1500 * Math.Sin(2 * Math.PI * i / 1000)))))
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Answer(Harness.ChooseFile(csv))
        Harness.Run(Sub()
                        main.SkipLines.Text = "1"
                        main.ColNo.Text = "2"
                        main.CsvDataRate.Text = "0.001"
                        ' Skipping 1 line drops the header, column 2 takes the volt values, and
                        ' the rate 0.001 scales them: row 250 holds 1500 and reads as 1.5.
                        main.ReadCSVFile.PerformClick()
                        Assert.Equal(2500, main.DispPoints)
                        Assert.Equal(1.5, main.Wavef(250), 4)
                        ' The amplitude field is the peak-to-peak of the read data: 1.5 − (−1.5) =
                        ' 3.
                        Assert.Equal("3", main.DLAmple.Text)
                        ' The plot's x scale is set to 3000 here, above the 2500 samples read.
                        Assert.Equal(3000, main.pscale(1).x)
                    End Sub)
        ' More lines to skip than the file holds is a read error, not an empty waveform.
        Harness.Answer(Harness.ChooseFile(csv))
        Harness.Run(Sub()
                        main.SkipLines.Text = "3000"
                        main.ReadCSVFile.PerformClick()
                        Assert.Equal("波形データ読出しエラー.", main.ToolStripStatusLabel1.Text)
                        ' After the failed read, the length label shows -1 rather than 0.
                        Assert.Equal("データ長:-1", main.ToolStripStatusLabel2.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub ClicksAreJoinedByLinesAndUndone()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Dim press As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        main.InterpoEnableCheck.Checked = True
                        ' The pointer goes to sample 2000 at value 0.1 through the same mapping
                        ' the mouse code inverts.
                        Harness.PointAt(main, 2000, 0.1)
                        Harness.Raise(main.DispWavePic, "MouseMove", press)
                        ' Pixel rounding lets the shown sample drift, so a window of ±30 around
                        ' 2000 is accepted.
                        Assert.InRange(CInt(main.MouseXP.Text), 1970, 2030)
                        Assert.Equal(0.1, CDbl(main.MouseYP.Text), 2)
                        Harness.Raise(main.DispWavePic, "MouseDown", press)
                        Harness.PointAt(main, 4000, -0.1)
                        ' The second click at (4000, -0.1) draws a line from the first: 3000 is
                        ' its middle, at 0, and 2500 is a quarter along, at 0.1 − 0.05 = 0.05.
                        Harness.Raise(main.DispWavePic, "MouseDown", press)
                        Assert.Equal(0, main.Wavef(3000), 2)
                        Assert.Equal(0.05, main.Wavef(2500), 2)
                        ' Sample 5000 lies outside the drawn span and must keep its sine value.
                        Assert.Equal(Harness.Sine(5000), main.Wavef(5000), 4)
                        ' 戻し takes back the last click's line.
                        main.WInterpoUndo.PerformClick()
                        ' After undo, the middle of the line is the sine again.
                        Assert.Equal(Harness.Sine(3000), main.Wavef(3000), 4)
                    End Sub)
    End Sub

    <Fact>
    Public Sub CursorsCopyPasteAndCut()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        main.CursorDispCheck.Checked = True
                        ' Showing the cursors places them at 7168 and 9216, which are 7/16 and
                        ' 9/16 of 16384.
                        Assert.Equal({7168, 9216}, main.CurrentCursorP)
                        main.CurrentCursorP(0) = 1000 : main.CurrentCursorP(1) = 2000
                        main.CopyPartWave.PerformClick()
                        ' The paste cursors are set in reverse order; the assert at 5500 shows the
                        ' paste starts at the lower one, 5000, with copied sample 1500.
                        main.CurrentCursorP(0) = 6000 : main.CurrentCursorP(1) = 5000
                        main.PastePartWave.PerformClick()
                        Assert.Equal(Harness.Sine(1500), main.Wavef(5500), 4)
                        ' Sample 6500 lies past the pasted span and keeps its own value.
                        Assert.Equal(Harness.Sine(6500), main.Wavef(6500), 4)
                        main.UndoWave.PerformClick()
                        Assert.Equal(Harness.Sine(5500), main.Wavef(5500), 4)
                        main.CurrentCursorP(0) = 1000 : main.CurrentCursorP(1) = 2000
                        main.CutPartWave.PerformClick()
                        ' Cutting 1000..2000 shifts the rest down by 1000, so sample 1500 now
                        ' holds the old 2500.
                        Assert.Equal(Harness.Sine(2500), main.Wavef(1500), 4)
                        ' The freed end of the buffer is filled with 0.
                        Assert.Equal(0, main.Wavef(main.MaxMemorySize - 1))
                        ' A copy range of one sample pastes that sample.
                        main.CurrentCursorP(0) = 500 : main.CurrentCursorP(1) = 500
                        main.CopyPartWave.PerformClick()
                        main.CurrentCursorP(0) = 3000 : main.CurrentCursorP(1) = 3000
                        main.PastePartWave.PerformClick()
                        ' Equal cursors copy the single sample 500, and pasting with equal cursors
                        ' writes it at 3000.
                        Assert.Equal(Harness.Sine(500), main.Wavef(3000), 4)
                    End Sub)
    End Sub

    <Fact>
    Public Sub StatusBarShowsStateAndAltRedraws()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        Assert.Equal(Arb_Editor_Main.VERSION, main.ToolStripStatusLabel5.Text)
                        Harness.MakeSine(main)
                        Assert.Equal("選択波形を表示しました.", main.ToolStripStatusLabel1.Text)
                        Assert.Equal("データ長:16384", main.ToolStripStatusLabel2.Text)
                        Using g As Graphics = Graphics.FromImage(main.DispWavePic.Image)
                            g.Clear(Color.Black)
                        End Using
                        ' An Alt key-up (Keys.Menu) on the window must repaint the picture that
                        ' was cleared to black.
                        Harness.Raise(main, "KeyUp", New KeyEventArgs(Keys.Menu))
                        Dim image As Bitmap = CType(main.DispWavePic.Image, Bitmap)
                        ' The repaint fills the background with Navy, checked at a pixel near the
                        ' corner.
                        Assert.Equal(Color.Navy.ToArgb(), image.GetPixel(2, 2).ToArgb())
                    End Sub)
        ' Label 4 is filled with a date only some time after start, so the test waits before
        ' reading it.
        Threading.Thread.Sleep(300)
        Harness.Run(Sub() Assert.True(IsDate(main.ToolStripStatusLabel4.Text)))
    End Sub
End Class
