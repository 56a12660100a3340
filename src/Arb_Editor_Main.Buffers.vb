Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Math

Imports Ivi.Visa.Interop

Partial Public Class Arb_Editor_Main
    Inherits System.Windows.Forms.Form

    Public timestamp(DATA_MAX) As Single
    ''' <summary>
    ''' dwl draws the grid, wave and cursors on DispWavePic and reads and writes the wave buffer
    ''' file that Undo and paste use.
    ''' </summary>
    Public dwl As New DispWaveLib()
    Public dwl2 As New DispWaveLib()
    Public pengrid As New System.Drawing.Pen(System.Drawing.Color.White, 1.0F)
    Public pench As System.Drawing.Pen() = {New System.Drawing.Pen(System.Drawing.Color.Yellow, 1.0F), New System.Drawing.Pen(System.Drawing.Color.Magenta, 1.0F), New System.Drawing.Pen(System.Drawing.Color.Cyan, 1.0F), New System.Drawing.Pen(System.Drawing.Color.Green, 1.0F)}
    ''' <summary>
    ''' Index 0 draws the two edit cursors and index 1 draws the copy-range cursors.
    ''' </summary>
    Public penCursor As System.Drawing.Pen() = {New System.Drawing.Pen(System.Drawing.Color.Fuchsia, 2.0F), New System.Drawing.Pen(System.Drawing.Color.FromArgb(128, 255, 128), 1.0F)}
    Public XpRange(1) As Integer
    Public YLabel(3) As System.Windows.Forms.Label
    Public XLabel(3) As System.Windows.Forms.Label
    Public ChName(3) As String
    ''' <summary>
    ''' The working waveform; opening a CSV re-dims it to XSCALEMAX16M and discards this first size.
    ''' </summary>
    Public Wavef(XSCALEMAX8M) As Single
    ''' <summary>
    ''' Index 0 is the lower data corner and index 1 the upper, in samples and values.
    ''' </summary>
    Public pscale(1) As PointD
    Public FuncSetup(2) As Arb_Editor_Main.FunctionSetup
    ''' <summary>
    ''' This COM object is created by a field initializer, so the VISA COM library must be
    ''' registered before the form can be constructed.
    ''' </summary>
    Public rm As New Ivi.Visa.Interop.ResourceManager()
    ''' <summary>
    ''' Pointer point on the current move, in plot pixels; MouseUpp holds the previous move, and the
    ''' S arrays hold both in samples and values.
    ''' </summary>
    Public MouseDownp(1) As Long
    Public MouseUpp(1) As Long
    Public MouseCurP(1) As Long
    Public MouseDownpS(1) As Double
    Public MouseUppS(1) As Double
    Public MouseCurPS(1) As Double
    ''' <summary>
    ''' Sample indices of the two edit cursors; dragging keeps index 0 at or below index 1.
    ''' </summary>
    Public CurrentCursorP(1) As Integer
    ''' <summary>
    ''' Set by Copy and Cut; -1 in index 0 hides the copy range.
    ''' </summary>
    Public CopyRange(1) As Integer
    Public PasteRange(1) As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not disposedValue Then
                disposedValue = True
            End If
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

End Class
