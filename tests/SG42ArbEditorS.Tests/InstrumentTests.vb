''' <summary>
''' The signal generator (接続確認, ダウンロード) and the oscilloscope (波形転送), answered by the
''' instrument stand-ins through the VISA stand-in and DSOCtrl.
''' </summary>
Public Class InstrumentTests
    Private Const GeneratorIdn As String = "STAND-IN,SIGNAL GENERATOR,0,1.0"

    <Fact>
    Public Sub ConnectionCheckShowsTheGeneratorsIdentity()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        ' The connection check opens a Yes/No question first; Yes lets it go on.
        Harness.Answer(Harness.Press(DialogResult.Yes))
        Harness.Run(Sub()
                        main.TCPIpRadio.Checked = True
                        main.SGIPAddress.Text = "127.0.0.1"
                        main.ConnectToSG.PerformClick()
                        Assert.Equal(GeneratorIdn, main.SGIdnQuery.Text)
                        ' The TCP resource is built as TCPIP0:: plus the address field.
                        Assert.Equal("TCPIP0::127.0.0.1", main.VisaResource.Text)
                    End Sub)
        Harness.Answer(Harness.Press(DialogResult.Yes))
        Harness.Run(Sub()
                        main.SGIdnQuery.Text = ""
                        main.USBRadio.Checked = True
                        main.SerialNo.Text = "AE0001"
                        main.ConnectToSG.PerformClick()
                        ' The USB resource is built from fixed vendor and product parts with the
                        ' serial number appended.
                        Assert.Equal("USB0::0XF4EC::0X1102::AE0001", main.VisaResource.Text)
                        Assert.Equal(GeneratorIdn, main.SGIdnQuery.Text)
                    End Sub)
        ' Nothing listens on 127.0.0.2.
        Harness.Answer(Harness.Press(DialogResult.Yes), Harness.Press(DialogResult.OK))
        Harness.Run(Sub()
                        main.TCPIpRadio.Checked = True
                        main.SGIPAddress.Text = "127.0.0.2"
                        main.ConnectToSG.PerformClick()
                        Assert.Equal("SGと接続エラー.", main.ToolStripStatusLabel1.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub DownloadSendsTheWaveformAndItsSettings()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Answer(Harness.Press(DialogResult.Yes))
        Harness.Run(Sub()
                        Harness.MakeSine(main)
                        main.TCPIpRadio.Checked = True
                        main.SGIPAddress.Text = "127.0.0.1"
                        main.DLChCombo.SelectedIndex = 1
                        main.DLChOutputOnCheck.Checked = True
                        main.ExtMemFileName.Text = "TestWave"
                        ' The frequency field is sent multiplied by 1000: 2.5 becomes FREQ,2500 in
                        ' the log.
                        main.DLFreq.Text = "2.5"
                        main.DLOK.PerformClick()
                    End Sub)
        Harness.WaitFor(Function() Harness.Instruments.ToString().Contains("C2:OUTP ON"))
        Dim log As String = Harness.Instruments.ToString()
        ' The 0.5 Vpp and offset 0 from the editor fields go out in one WVDT command with the
        ' 16384 samples.
        Assert.Contains("C2:WVDT WVNM,TestWave,FREQ,2500,AMPL,0.5,OFST,0,WAVEDATA, 16384 samples", log)
        Assert.Contains("C2:ARWV Name,TestWave", log)
        Assert.Contains("C2:BSWV WVTP,ARB", log)
        Dim samples As String() = File.ReadAllLines(Path.Combine(Harness.Folder, "TestWave.txt"))
        Assert.Equal(16384, samples.Length)
        ' The 0.25 peak maps to 32767 at sample 2048 and the trough to -32767 at 6144, so samples
        ' are scaled by peak value to full 16-bit range.
        Assert.Equal("32767", samples(2048))
        Assert.Equal("-32767", samples(6144))
        ' A sample between peaks follows the same scaling, 32767·sin(2π·1000·2/16384).
        Assert.Equal(CInt(32767 * Math.Sin(2 * Math.PI * 1000 * 2 / 16384)), CInt(samples(1000)))
        ' A line drawn above the full scale raises the amplitude, which is sent clamped to 20 Vpp.
        Harness.Answer(Harness.Press(DialogResult.Yes))
        Harness.Run(Sub()
                        ' Amplitude 19 gives a sine of ±9.5.
                        Harness.MakeSine(main, "19")
                        main.InterpoEnableCheck.Checked = True
                        Dim press As New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)
                        ' Drawing at 15 makes the peak-to-peak 15 − (−9.5) = 24.5, above the 20
                        ' Vpp limit.
                        Harness.PointAt(main, 2000, 15)
                        Harness.Raise(main.DispWavePic, "MouseDown", press)
                        Harness.PointAt(main, 3000, 15)
                        Harness.Raise(main.DispWavePic, "MouseDown", press)
                        main.ExtMemFileName.Text = "Clamped"
                        main.DLOK.PerformClick()
                        ' The amplitude field is clamped to 20 before the download, and the log
                        ' check below shows AMPL,20 was sent.
                        Assert.Equal("20", main.DLAmple.Text)
                    End Sub)
        Harness.WaitFor(Function() Harness.Instruments.ToString().Contains("WVNM,Clamped,FREQ,2500,AMPL,20,OFST,0,WAVEDATA, 16384 samples"))
    End Sub

    <Fact>
    Public Sub DownloadFieldsAreClampedOnEnter()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Run(Sub()
                        ' 30 Vpp exceeds the limit and is cut back to 20 when Enter is pressed.
                        main.DLAmple.Text = "30"
                        Harness.PressEnter(main.DLAmple)
                        Assert.Equal("20", main.DLAmple.Text)
                        main.DLAmple.Text = "4"
                        Harness.PressEnter(main.DLAmple)
                        ' The offset is entered after the amplitude is set to 4; with that
                        ' amplitude, -9 becomes -8.
                        main.DLOffset.Text = "-9"
                        Harness.PressEnter(main.DLOffset)
                        Assert.Equal("-8", main.DLOffset.Text)
                        ' 70 MHz exceeds the limit and becomes 60000000.
                        main.DLFreq.Text = "70000000"
                        Harness.PressEnter(main.DLFreq)
                        Assert.Equal("60000000", main.DLFreq.Text)
                        ' A length above the memory size is cut to MaxMemorySize.
                        main.DLPoints.Text = "99999999"
                        Harness.PressEnter(main.DLPoints)
                        Assert.Equal(CStr(main.MaxMemorySize), main.DLPoints.Text)
                        ' Text that is not a number falls back to 8192.
                        main.DLPoints.Text = "many"
                        Harness.PressEnter(main.DLPoints)
                        Assert.Equal("8192", main.DLPoints.Text)
                    End Sub)
    End Sub

    <Fact>
    Public Sub OscilloscopeWaveformComesIntoTheEditor()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        ' The transfer shows one OK dialog, answered here.
        Harness.Answer(Harness.Press(DialogResult.OK))
        Harness.Run(Sub()
                        main.DevSelCombo.SelectedIndex = 0
                        main.AIChCombo.SelectedIndex = 0
                        main.IPAddress.Text = "127.0.0.1"
                        main.DSDaqStart.PerformClick()
                        Assert.Equal("STAND-IN,OSCILLOSCOPE,0,1.0", main.IdnQuery.Text)
                        ' Device 0 delivers 1000 samples: two cycles of a 1.5 peak sine, so the
                        ' amplitude field becomes 3 and the offset 0.
                        Assert.Equal("1000", main.DLPoints.Text)
                        Assert.Equal("3", main.DLAmple.Text)
                        Assert.Equal("0", main.DLOffset.Text)
                        ' Checked to one digit, since transferred samples carry the scope's
                        ' quantization.
                        Assert.Equal(1.5 * Math.Sin(2 * Math.PI * 50 * 2 / 1000), main.Wavef(50), 1)
                        ' The plot's top value is set to 2, above the 1.5 peak.
                        Assert.Equal(2, main.pscale(1).y)
                    End Sub)
        Harness.Answer(Harness.Press(DialogResult.OK))
        Harness.Run(Sub()
                        ' Device index 1 on channel index 1 delivers a different record, 1200
                        ' samples long.
                        main.DevSelCombo.SelectedIndex = 1
                        main.AIChCombo.SelectedIndex = 1
                        main.DSDaqStart.PerformClick()
                        Assert.Equal("1200", main.DLPoints.Text)
                        Assert.Equal(0.6, main.Wavef(100), 1)
                        ' Samples 100 and 300 sit at +0.6 and -0.6 in that record.
                        Assert.Equal(-0.6, main.Wavef(300), 1)
                    End Sub)
    End Sub

    <Fact>
    Public Sub OscilloscopeErrorsAreShown()
        Dim main As Arb_Editor_Main = Harness.StartEditor()
        Harness.Answer(Harness.Press(DialogResult.OK))
        Harness.Run(Sub()
                        ' An address that is not an IP ends the transfer with the cancelled status
                        ' after one OK dialog.
                        main.IPAddress.Text = "somewhere"
                        main.DSDaqStart.PerformClick()
                        Assert.Equal("波形転送中止.", main.ToolStripStatusLabel1.Text)
                    End Sub)
        ' A valid address with no listener raises two dialogs, each answered with OK.
        Harness.Answer(Harness.Press(DialogResult.OK), Harness.Press(DialogResult.OK))
        Harness.Run(Sub()
                        main.IPAddress.Text = "127.0.0.2"
                        main.DSDaqStart.PerformClick()
                        ' A connection failure sets the oscilloscope error status.
                        Assert.Equal("オシロ関連エラー.", main.ToolStripStatusLabel1.Text)
                    End Sub)
    End Sub
End Class
