Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's forms on one UI thread as the program does, answers the dialogs a job opens,
''' and starts the instrument stand-ins once, their console kept in Instruments.
''' </summary>
Friend NotInheritable Class Harness
    Public Shared ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "SG42Tests" & Process.GetCurrentProcess().Id)).FullName
    Public Shared ReadOnly Instruments As New StringWriter()
    Private Shared ReadOnly Replies As New Queue(Of Action(Of Form))
    Private Shared ReadOnly Pump As Control = StartPump()

    Private Shared Function StartPump() As Control
        Console.SetOut(TextWriter.Synchronized(Instruments))
        InstrumentStandIn.Program.Start(Folder)
        Dim made As Control = Nothing
        Dim ready As New ManualResetEventSlim()
        Dim ui As New Thread(
            Sub()
                made = New Control()
                Dim handle As IntPtr = made.Handle
                Dim answering As New System.Windows.Forms.Timer() With {.Interval = 100}
                AddHandler answering.Tick, AddressOf AnswerDialog
                answering.Start()
                ready.Set()
                Application.Run()
            End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        ready.Wait()
        Return made
    End Function

    ''' <summary>
    ''' Runs work on the UI thread and waits for it.
    ''' </summary>
    Public Shared Sub Run(work As Action)
        Pump.Invoke(work)
    End Sub

    ''' <summary>
    ''' The replies, in order, to the next modal dialogs.
    ''' </summary>
    Public Shared Sub Answer(ParamArray replies As Action(Of Form)())
        SyncLock Replies
            For Each reply As Action(Of Form) In replies
                Harness.Replies.Enqueue(reply)
            Next
        End SyncLock
    End Sub

    Private Shared Sub AnswerDialog(sender As Object, e As EventArgs)
        Dim dialog As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
        If dialog Is Nothing Then Exit Sub
        ' A dialog that no test expects is cancelled, so that a fault fails the test instead of
        ' hanging it.
        SyncLock Replies
            If Replies.Count > 0 Then Replies.Dequeue()(dialog) Else dialog.DialogResult = DialogResult.Cancel
        End SyncLock
    End Sub

    Public Shared Function Press(result As DialogResult) As Action(Of Form)
        Return Sub(dialog) dialog.DialogResult = result
    End Function

    ''' <summary>
    ''' Types the path into a file dialog and accepts it.
    ''' </summary>
    Public Shared Function ChooseFile(fileName As String) As Action(Of Form)
        Return Sub(dialog)
                   Dim controls As List(Of Control) = AllControls(dialog).ToList()
                   controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                   controls.OfType(Of Button)().First(Function(b) b.Text = "Save" OrElse b.Text = "Open").PerformClick()
               End Sub
    End Function

    Private Shared Iterator Function AllControls(parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each inner As Control In AllControls(c)
                Yield inner
            Next
        Next
    End Function

    ''' <summary>
    ''' Raises a control's event as a user's action does, through its protected On... method.
    ''' </summary>
    Public Shared Sub Raise(target As Control, eventName As String, args As EventArgs)
        GetType(Control).GetMethod("On" & eventName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(target, {args})
    End Sub

    Public Shared Sub PressEnter(target As Control)
        Raise(target, "PreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Puts the pointer over sample s at value v, as the editor's mouse code reads it.
    ''' </summary>
    Public Shared Sub PointAt(main As Arb_Editor_Main, s As Double, v As Double)
        Dim pic As PictureBox = main.DispWavePic
        Dim x As Integer = CInt(pic.Left + main.WaveFrame.Left + Arb_Editor_Main.MARGINX + 1 + s * (pic.Width - 20) / main.dwl.PlotScale(1).x)
        Dim y As Integer = CInt(pic.Top + main.WaveFrame.Top + 1 + (main.dwl.PlotScale(1).y - v) * pic.Height / (main.dwl.PlotScale(1).y - main.dwl.PlotScale(0).y))
        Cursor.Position = main.PointToScreen(New Point(x, y))
    End Sub

    ''' <summary>
    ''' Waits up to five seconds for what a stand-in does on its own threads.
    ''' </summary>
    Public Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline As Date = Date.Now.AddSeconds(5)
        While Not condition() AndAlso Date.Now < deadline
            Thread.Sleep(50)
        End While
        Assert.True(condition())
    End Sub

    ''' <summary>
    ''' On the UI thread: 波形選択 makes a sine of 16384 samples, 2 cycles, 0.5 Vpp (or amplitude),
    ''' and OK puts it into the editor.
    ''' </summary>
    Public Shared Sub MakeSine(main As Arb_Editor_Main, Optional amplitude As String = "0.5")
        main.OpenWaveSelForm.PerformClick()
        Dim selection As WaveSelDialog = My.MyProject.Forms.WaveSelDialog
        selection.FuncSelCombo.SelectedIndex = 0
        selection.SamplePointType.Checked = False
        selection.SamplePointsCombo.SelectedIndex = 0
        selection.WFCyclesUD.Value = 2
        selection.WFAmplitude.Text = amplitude
        selection.SelectFunc.PerformClick()
        selection.OK_Button.PerformClick()
    End Sub

    ''' <summary>
    ''' Sample s of the sine MakeSine makes.
    ''' </summary>
    Public Shared Function Sine(s As Integer) As Double
        Return 0.25 * Math.Sin(2 * Math.PI * s * 2 / 16384)
    End Function

    ''' <summary>
    ''' Closes every window, then starts the editor's default instance (the one the dialogs read)
    ''' as the program does, from the test folder; with fresh, the settings of earlier runs are
    ''' removed first. Default instances are kept per thread, so only the UI thread reads them.
    ''' </summary>
    Public Shared Function StartEditor(Optional fresh As Boolean = True) As Arb_Editor_Main
        Dim main As Arb_Editor_Main = Nothing
        Run(Sub()
                For Each open As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    open.Close()
                Next
                Directory.SetCurrentDirectory(Folder)
                If fresh Then
                    For Each kept As String In Directory.GetFiles(Folder, "*resume.txt")
                        File.Delete(kept)
                    Next
                End If
                main = My.MyProject.Forms.Arb_Editor_Main
                main.Show()
            End Sub)
        Return main
    End Function
End Class
