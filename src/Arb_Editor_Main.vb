Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared without WithEvents, unlike the controls below, so no Handles clause can name its
    ''' events; any handler for it must be attached with AddHandler.
    ''' </summary>
    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' WithEvents lets methods bind to these objects' events through Handles clauses, and assigning
    ''' a different object to one of these fields moves those bindings to the new object.
    ''' </summary>
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel3 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel4 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel5 As System.Windows.Forms.ToolStripStatusLabel
    ''' <summary>
    ''' A Windows Forms Timer raises Tick on the UI thread, so its handlers may touch controls
    ''' directly, unlike the serial port below.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    ''' <summary>
    ''' SerialPort raises DataReceived on a worker thread, so a handler for it must go through
    ''' Invoke or BeginInvoke before touching any control on this form.
    ''' </summary>
    Friend WithEvents RS232C As System.IO.Ports.SerialPort
    Friend WithEvents WaveFrame As System.Windows.Forms.GroupBox
    Friend WithEvents DispWavePic As System.Windows.Forms.PictureBox
    Friend WithEvents DeviceIDF As System.Windows.Forms.GroupBox
    Friend WithEvents StopButton As System.Windows.Forms.Button
    Friend WithEvents AIChCombo As System.Windows.Forms.ComboBox
    Friend WithEvents ChLabel As System.Windows.Forms.Label
    Friend WithEvents DSDaqStart As System.Windows.Forms.Button
    Friend WithEvents IPAddress As System.Windows.Forms.TextBox
    Friend WithEvents YAxisScalePB As System.Windows.Forms.PictureBox
    Friend WithEvents XAxisScalePB As System.Windows.Forms.PictureBox
    Friend WithEvents WaveInterpo As System.Windows.Forms.GroupBox
    Friend WithEvents Spline3InterpoRadio As System.Windows.Forms.RadioButton
    Friend WithEvents MouseTraceRadio As System.Windows.Forms.RadioButton
    Friend WithEvents LinearInterpoRadio As System.Windows.Forms.RadioButton
    Friend WithEvents DevSelCombo As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents OpenWaveSelForm As System.Windows.Forms.Button
    Friend WithEvents EditWave As System.Windows.Forms.GroupBox
    Friend WithEvents CursorDispCheck As System.Windows.Forms.CheckBox
    Friend WithEvents CutPartWave As System.Windows.Forms.Button
    Friend WithEvents PastePartWave As System.Windows.Forms.Button
    Friend WithEvents CopyPartWave As System.Windows.Forms.Button
    Friend WithEvents UndoWave As System.Windows.Forms.Button
    Friend WithEvents DownLoadBox As System.Windows.Forms.GroupBox
    Friend WithEvents PointsLabel As System.Windows.Forms.Label
    Friend WithEvents DLAmple As System.Windows.Forms.TextBox
    Friend WithEvents AmpLabel As System.Windows.Forms.Label
    Friend WithEvents DLPoints As System.Windows.Forms.TextBox
    Friend WithEvents DLModeLabel As System.Windows.Forms.Label
    Friend WithEvents DLModeCombo As System.Windows.Forms.ComboBox
    Friend WithEvents DLFreq As System.Windows.Forms.TextBox
    Friend WithEvents FreqLabel As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents DLChCombo As System.Windows.Forms.ComboBox
    Friend WithEvents DLChSelLabel As System.Windows.Forms.Label
    Friend WithEvents SGSetupBox As System.Windows.Forms.GroupBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents SGGPIBAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents SGIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents SerialNo As System.Windows.Forms.TextBox
    Friend WithEvents IFTypebox As System.Windows.Forms.GroupBox
    Friend WithEvents GPIBRadio As System.Windows.Forms.RadioButton
    Friend WithEvents TCPIpRadio As System.Windows.Forms.RadioButton

    Public Const VERSION As String = "Ver1.0.5"
    Public Const MARGINX As Integer = 10

    ''' <summary>
    ''' 16384 is 2^14 and 8388608 is 2^23, which is 8 times 1048576, while 2000000 is a plain
    ''' decimal value.
    ''' </summary>
    Public Const XSCALEMIN As Integer = 0
    Public Const XSCALEMAX2M As Integer = 2000000
    Public Const XSCALEMAX8M As Integer = 8388608
    Public Const XSCALEMAX As Integer = 16384
    ''' <summary>
    ''' Larger than DATA_MAX, so a scale this wide can span more points than that limit allows.
    ''' </summary>
    Public Const XSCALEMAX16M As Integer = 16000000
    ''' <summary>
    ''' The leading backslash lets this be appended straight to a folder path that has no trailing
    ''' separator. For example, DATAFOLDER &amp; WAVE_BUFFER_FILE gives
    ''' "C:\ProgramData\Wavef_Backup.bin". Path.Combine would treat this value as rooted and return
    ''' it alone.
    ''' </summary>
    Public Const WAVE_BUFFER_FILE As String = "\Wavef_Backup.bin"
    ''' <summary>
    ''' No trailing backslash here, so any file name appended to it must bring its own separator.
    ''' </summary>
    Public Const DATAFOLDER As String = "C:\ProgramData"
    ''' <summary>
    ''' 15000000 is 6611392 above XSCALEMAX8M and far below Integer.MaxValue of 2147483647, so a
    ''' point count up to this limit fits an Integer.
    ''' </summary>
    Public Const DATA_MAX As Integer = 15000000
    ''' <summary>
    ''' 2.302585093 is ln 10 to nine places, so Math.Log(x) / Clog10 gives log10(x). For example, ln
    ''' 1000 = 6.9078, and 6.9078 / 2.3026 = 3.
    ''' </summary>
    Public Const Clog10 As Double = 2.302585093

    ''' <summary>
    ''' Class-level Dim fields are Private, so only this class, including its other partial files,
    ''' can reach them; numeric ones start at zero.
    ''' </summary>
    Dim Ret As Integer, Ret2 As Integer, Id As Short

    ''' <summary>
    ''' Public fields carry no validation, so any code holding the form can change them; Boolean
    ''' ones start False until assigned.
    ''' </summary>
    Public AnalysisError As Boolean
    Public ProgLoadPath As String
    Public iftype As Integer

    Public DeviceNo As Long
    Public DaqEnd As Boolean
    Public IFConnected As Boolean
    Public StopFlag As Boolean
    Public IFConfFlag As Boolean

    ''' <summary>
    ''' Class-typed fields start as Nothing, so they must be assigned before any member is called on
    ''' them.
    ''' </summary>
    Public wave As DSOWaves
    Public Setup As String
    ''' <summary>
    ''' The length is kept apart from Setup, so nothing holds it equal to Setup.Length; code that
    ''' changes one must update the other.
    ''' </summary>
    Public SetupLength As Integer

    Public DSO As DSOCtrl
    Public Wp As DispWaveLib

    Public sttime As Double
    Public endtime As Double

    Public DelayAddress As Integer

    Public ch As Integer
    Public WaveLength As Integer
    Public Samplesec As Integer

    ''' <summary>
    ''' String fields start as Nothing rather than an empty string, so calling a member such as
    ''' Length before assignment throws NullReferenceException.
    ''' </summary>
    Public tstype As String
    Public xtype As String
    Public ExtClockP As Integer

    Public MaxMemorySize As Integer
    Public DispWaveSource As String

    ''' <summary>
    ''' As a Double, a zero here makes division yield Infinity or NaN without an exception, whereas
    ''' integer division of an Integer by zero with \ throws DivideByZeroException.
    ''' </summary>
    Public YFullScale As Double
    Public DispPoints As Integer

    Public DLAmpleUpdateFlag As Boolean

    ''' <summary>
    ''' IMessage is the VISA COM message-based I/O interface. Each of these fields holds its own
    ''' session, separate from the resource manager.
    ''' </summary>
    Private sg42 As Ivi.Visa.Interop.IMessage
    Private ds52 As Ivi.Visa.Interop.IMessage

    Private date1 As String
    Private time1 As String
    ''' <summary>
    ''' DateTime is a value type, so it never holds Nothing; until assigned it is DateTime.MinValue.
    ''' </summary>
    Private dtNow As DateTime

    ''' <summary>
    ''' MouseOpinitFlag and DispCursor1Flag start False, CursorNO and PbClearCounter start 0, and
    ''' sgiftype starts as Nothing.
    ''' </summary>
    Dim MouseOpinitFlag As Boolean
    ''' <summary>
    ''' An Int64 reaches 9223372036854775807, about 4.3 billion times the Integer limit.
    ''' </summary>
    Dim MouseMovecount As Int64
    Dim CursorNO As Integer
    Dim sgiftype As String
    Dim DispCursor1Flag As Boolean
    Dim PbClearCounter As Integer

    ''' <summary>
    ''' Starts at 0, so any comparison against it before the first assignment treats the previous
    ''' value as 0.
    ''' </summary>
    Dim lastcpx As Integer

End Class
