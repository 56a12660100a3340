Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Math

Imports Ivi.Visa.Interop

Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The upper bound is 15000000, so the array holds 15,000,001 Singles, about 60 MB, allocated
    ''' whenever the form is constructed.
    ''' </summary>
    Public timestamp(DATA_MAX) As Single
    Public dwl As New DispWaveLib()
    Public dwl2 As New DispWaveLib()
    Public pengrid As New System.Drawing.Pen(System.Drawing.Color.White, 1.0F)
    ''' <summary>
    ''' There are four channel pens, indexed 0 to 3, the same range as YLabel, XLabel and ChName.
    ''' </summary>
    Public pench As System.Drawing.Pen() = {New System.Drawing.Pen(System.Drawing.Color.Yellow, 1.0F), New System.Drawing.Pen(System.Drawing.Color.Magenta, 1.0F), New System.Drawing.Pen(System.Drawing.Color.Cyan, 1.0F), New System.Drawing.Pen(System.Drawing.Color.Green, 1.0F)}
    Public penCursor As System.Drawing.Pen() = {New System.Drawing.Pen(System.Drawing.Color.Fuchsia, 2.0F), New System.Drawing.Pen(System.Drawing.Color.FromArgb(128, 255, 128), 1.0F)}
    ''' <summary>
    ''' Every array declared with (1) has two elements, index 0 and index 1.
    ''' </summary>
    Public XpRange(1) As Integer
    Public YLabel(3) As System.Windows.Forms.Label
    Public XLabel(3) As System.Windows.Forms.Label
    Public ChName(3) As String
    ''' <summary>
    ''' The upper bound is 8388608 (2^23), so the array holds 8,388,609 Singles, about 32 MB.
    ''' </summary>
    Public Wavef(XSCALEMAX8M) As Single
    Public pscale(1) As PointD
    ''' <summary>
    ''' Three entries, indexed 0 to 2.
    ''' </summary>
    Public FuncSetup(2) As Arb_Editor_Main.FunctionSetup
    ''' <summary>
    ''' This COM object is created by a field initializer, so the VISA COM library must be
    ''' registered before the form can be constructed.
    ''' </summary>
    Public rm As New Ivi.Visa.Interop.ResourceManager()
    Public MouseDownp(1) As Long
    Public MouseUpp(1) As Long
    Public MouseCurP(1) As Long
    Public MouseDownpS(1) As Double
    Public MouseUppS(1) As Double
    Public MouseCurPS(1) As Double
    Public CurrentCursorP(1) As Integer
    Public CopyRange(1) As Integer
    Public PasteRange(1) As Integer

    ''' <summary>
    ''' Field initializers, including the large arrays above, run before InitializeComponent in this
    ''' constructor.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            ' disposedValue is set only when Disposing is True, never on the finalizer path.
            If Not disposedValue Then
                disposedValue = True
            End If
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        ' The base Dispose runs on both paths, whatever the value of Disposing.
        MyBase.Dispose(Disposing)
    End Sub

End Class
