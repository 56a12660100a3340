Imports System.IO

Namespace Global.Graph_Obj_Lib_S

    ''' <summary>
    ''' A corner of the plot range: x in samples, y in volts.
    ''' </summary>
    Public Structure PointD
        Public x As Double
        Public y As Double
    End Structure

    ''' <summary>
    ''' The editor's graph library: draws grid, waveform, cursors and axis values on picture boxes,
    ''' makes the standard waveforms, copies sample arrays and keeps them in .dat files (binary
    ''' Singles). Sample s lands at x pixel margin + 1 + s * (Width - 2 * margin) / PlotScale(1).x and
    ''' value v at y pixel (PlotScale(1).y - v) / (PlotScale(1).y - PlotScale(0).y) * Height, where the
    ''' mouse code of the editor reads them back.
    ''' </summary>
    Public Class DispWaveLib
        ''' <summary>
        ''' 0 is the lower-left corner, 1 the upper-right.
        ''' </summary>
        Public PlotScale(1) As PointD

        Private Shared ReadOnly NoiseSource As New Random()
        Private box As PictureBox
        Private margin As Integer
        Private xDivisions As Integer = 10
        Private yDivisions As Integer = 10

        Public Sub SetPlotScale(ByVal p() As PointD)
            PlotScale(0) = p(0)
            PlotScale(1) = p(1)
        End Sub

        ''' <summary>
        ''' Clears pb to colour and draws the grid with pen; later plots draw on pb. The drawing is
        ''' the picture box's image, so it stays through repaints. Values take the full height, so
        ''' ymargin is not used; owner and redraw are the callers' and change nothing.
        ''' </summary>
        Public Sub DispGridforArbEdit(ByVal pen As Pen, ByVal colour As Color, ByVal pb As PictureBox, ByVal owner As DispWaveLib,
                                      ByVal ymargin As Integer, ByVal xmargin As Integer, ByVal redraw As Boolean)
            box = pb
            margin = xmargin
            Dim image As Bitmap = Canvas(pb)
            Using g As Graphics = Graphics.FromImage(image)
                g.Clear(colour)
                For k As Integer = 0 To xDivisions
                    Dim x As Integer = XPixel(PlotScale(1).x * k / xDivisions, image.Width)
                    g.DrawLine(pen, x, 0, x, image.Height)
                Next
                For k As Integer = 0 To yDivisions
                    Dim y As Integer = CInt(image.Height * k / yDivisions)
                    g.DrawLine(pen, 0, y, image.Width, y)
                Next
            End Using
            pb.Invalidate()
        End Sub

        ''' <summary>
        ''' Draws samples first..last on the last grid: one stroke from the lowest to the highest
        ''' sample of each pixel column, joined column to column, so millions of samples draw quickly;
        ''' the callers' mode changes nothing.
        ''' </summary>
        Public Sub PlotWave(ByVal pen As Pen, ByVal wave() As Single, ByVal first As Integer, ByVal last As Integer, ByVal mode As Integer)
            If box Is Nothing Then Exit Sub
            first = Math.Max(first, 0)
            last = Math.Min(last, UBound(wave))
            If last < first Then Exit Sub
            Dim image As Bitmap = Canvas(box)
            Dim pixelsPerSample As Double = If(PlotScale(1).x = 0, 0, (image.Width - 2 * margin) / PlotScale(1).x)
            Using g As Graphics = Graphics.FromImage(image)
                Dim started As Boolean = False
                Dim lastX As Integer, lastY As Integer
                Dim i As Integer = first
                While i <= last
                    Dim column As Integer = XPixel(i, image.Width)
                    ' The column's last sample is the last one left of its right edge.
                    Dim columnEnd As Integer = last
                    If pixelsPerSample > 0 Then columnEnd = CInt(Math.Max(i, Math.Min(last, Math.Ceiling((column + 0.5 - margin - 1) / pixelsPerSample) - 1)))
                    Dim low As Single = wave(i), high As Single = wave(i)
                    For k As Integer = i + 1 To columnEnd
                        If wave(k) < low Then low = wave(k)
                        If wave(k) > high Then high = wave(k)
                    Next
                    If started Then g.DrawLine(pen, lastX, lastY, column, YPixel(wave(i), image.Height))
                    Dim top As Integer = YPixel(high, image.Height), bottom As Integer = YPixel(low, image.Height)
                    If bottom > top Then g.DrawLine(pen, column, top, column, bottom)
                    started = True
                    lastX = column
                    lastY = YPixel(wave(columnEnd), image.Height)
                    i = columnEnd + 1
                End While
            End Using
            box.Invalidate()
        End Sub

        ''' <summary>
        ''' A vertical line at sample x on the last grid; cursorNo (1-3) tells the cursor.
        ''' </summary>
        Public Sub PlotCursor(ByVal pen As Pen, ByVal cursorNo As Integer, ByVal x As Integer)
            If box Is Nothing Then Exit Sub
            Dim image As Bitmap = Canvas(box)
            Using g As Graphics = Graphics.FromImage(image)
                Dim column As Integer = XPixel(x, image.Width)
                g.DrawLine(pen, column, 0, column, image.Height)
            End Using
            box.Invalidate()
        End Sub

        ''' <summary>
        ''' Writes the x values of the plot range into xBox in nx divisions and the y values into
        ''' yBox in ny divisions; later grids take the same divisions.
        ''' </summary>
        Public Sub PlotXYAxisScale(ByVal xBox As PictureBox, ByVal nx As Integer, ByVal yBox As PictureBox, ByVal ny As Integer)
            xDivisions = Math.Max(nx, 1)
            yDivisions = Math.Max(ny, 1)
            DrawScale(xBox, xDivisions, PlotScale(0).x, PlotScale(1).x, False)
            DrawScale(yBox, yDivisions, PlotScale(1).y, PlotScale(0).y, True)
        End Sub

        Private Shared Sub DrawScale(ByVal pb As PictureBox, ByVal divisions As Integer, ByVal startValue As Double, ByVal endValue As Double, ByVal vertical As Boolean)
            Dim image As Bitmap = Canvas(pb)
            Using g As Graphics = Graphics.FromImage(image), f As New Font(FontFamily.GenericSansSerif, 7.0!)
                g.Clear(pb.BackColor)
                For k As Integer = 0 To divisions
                    Dim text As String = ((startValue * (divisions - k) + endValue * k) / divisions).ToString(If(vertical, "G4", "0"))
                    Dim size As SizeF = g.MeasureString(text, f)
                    If vertical Then
                        Dim y As Single = CSng(image.Height * k / divisions - size.Height / 2)
                        g.DrawString(text, f, Brushes.Black, 0, Math.Max(0, Math.Min(image.Height - size.Height, y)))
                    Else
                        Dim x As Single = CSng(image.Width * k / divisions - size.Width / 2)
                        g.DrawString(text, f, Brushes.Black, Math.Max(0, Math.Min(image.Width - size.Width, x)), 0)
                    End If
                Next
            End Using
            pb.Invalidate()
        End Sub

        ''' <summary>
        ''' The picture box's image, made anew when it is missing or of another size.
        ''' </summary>
        Private Shared Function Canvas(ByVal pb As PictureBox) As Bitmap
            Dim image As Bitmap = TryCast(pb.Image, Bitmap)
            If image Is Nothing OrElse image.Width <> Math.Max(pb.Width, 1) OrElse image.Height <> Math.Max(pb.Height, 1) Then
                Dim old As Image = pb.Image
                image = New Bitmap(Math.Max(pb.Width, 1), Math.Max(pb.Height, 1))
                pb.Image = image
                If old IsNot Nothing Then old.Dispose()
            End If
            Return image
        End Function

        Private Function XPixel(ByVal sample As Double, ByVal width As Integer) As Integer
            If PlotScale(1).x = 0 Then Return margin + 1
            Return Pixel(margin + 1 + sample * (width - 2 * margin) / PlotScale(1).x)
        End Function

        Private Function YPixel(ByVal value As Double, ByVal height As Integer) As Integer
            If PlotScale(1).y = PlotScale(0).y Then Return height \ 2
            Return Pixel((PlotScale(1).y - value) / (PlotScale(1).y - PlotScale(0).y) * height)
        End Function

        ''' <summary>
        ''' Rounds to a pixel kept within what the drawing calls take.
        ''' </summary>
        Private Shared Function Pixel(ByVal p As Double) As Integer
            If Double.IsNaN(p) Then Return 0
            Return CInt(Math.Max(-30000, Math.Min(30000, p)))
        End Function

        ''' <summary>
        ''' Writes samples first..last of wave only: cycles periods over that range of
        ''' peak * shape + offset, the phase in degrees. The names are those of WaveSelDialog's list,
        ''' compared without case; another name leaves the array unchanged. No listed type sweeps, so
        ''' startf and endf change nothing.
        ''' </summary>
        Public Sub GenerateWave(ByVal waveType As String, ByVal first As Integer, ByVal last As Integer, ByVal cycles As Integer, ByVal wave() As Single,
                                ByVal peak As Double, ByVal offset As Double, ByVal phase As Double, ByVal symmetry As Double, ByVal duty As Double,
                                ByVal startf As Double, ByVal endf As Double)
            Dim kind As String = waveType.ToUpperInvariant()
            Dim n As Integer = last - first + 1
            Dim rise As Double = 1 - Math.Exp(-5)
            If n < 1 OrElse Array.IndexOf({"SINE", "SQUARE", "RAMP", "NOISE", "SINC", "DC", "EXPRISE", "EXPFALL"}, kind) < 0 Then Exit Sub
            For i As Integer = Math.Max(first, 0) To Math.Min(last, UBound(wave))
                Dim t As Double = (i - first) / n
                Dim p As Double = t * cycles + phase / 360
                p -= Math.Floor(p)
                Dim shape As Double
                Select Case kind
                    Case "SINE"
                        shape = Math.Sin(2 * Math.PI * p)
                    Case "SQUARE"
                        shape = If(p * 100 < duty, 1, -1)
                    Case "RAMP"
                        Dim s As Double = symmetry / 100
                        shape = If(p < s, -1 + 2 * p / s, 1 - 2 * (p - s) / (1 - s))
                    Case "NOISE"
                        shape = 2 * NoiseSource.NextDouble() - 1
                    Case "SINC"
                        Dim x As Double = 2 * Math.PI * cycles * (t - 0.5) + phase * Math.PI / 180
                        shape = If(x = 0, 1, Math.Sin(x) / x)
                    Case "DC"
                        shape = 1
                    Case "EXPRISE"
                        shape = 2 * (1 - Math.Exp(-5 * p)) / rise - 1
                    Case Else
                        shape = 2 * (Math.Exp(-5 * p) - Math.Exp(-5)) / rise - 1
                End Select
                wave(i) = CSng(peak * shape + offset)
            Next
        End Sub

        ''' <summary>
        ''' Copies count samples, as many as both arrays hold; source and target may be one array.
        ''' </summary>
        Public Sub CoppyArray(ByVal source() As Single, ByVal sourceStart As Integer, ByVal target() As Single, ByVal targetStart As Integer, ByVal count As Integer)
            count = Math.Min(count, Math.Min(source.Length - sourceStart, target.Length - targetStart))
            If count > 0 AndAlso sourceStart >= 0 AndAlso targetStart >= 0 Then Array.Copy(source, sourceStart, target, targetStart, count)
        End Sub

        ''' <summary>
        ''' Orders the pair so that a(0) &lt;= a(1).
        ''' </summary>
        Public Sub SwapInt(ByVal a() As Integer)
            If a(0) > a(1) Then
                Dim keep As Integer = a(0)
                a(0) = a(1)
                a(1) = keep
            End If
        End Sub

        ''' <summary>
        ''' Writes samples 0..n (as far as the array goes) as binary Singles.
        ''' </summary>
        Public Sub FileBinWrite(ByVal fileName As String, ByVal wave() As Single, ByVal n As Integer)
            Dim bytes((Math.Min(n, UBound(wave)) + 1) * 4 - 1) As Byte
            Buffer.BlockCopy(wave, 0, bytes, 0, bytes.Length)
            File.WriteAllBytes(fileName, bytes)
        End Sub

        ''' <summary>
        ''' Reads samples 0..n (as far as the array goes) from binary Singles; a shorter or missing
        ''' file fills what it holds.
        ''' </summary>
        Public Sub FileBinRead(ByVal fileName As String, ByVal wave() As Single, ByVal n As Integer)
            If Not File.Exists(fileName) Then Exit Sub
            Dim bytes As Byte() = File.ReadAllBytes(fileName)
            Buffer.BlockCopy(bytes, 0, wave, 0, Math.Min(Math.Min(n, UBound(wave)) + 1, bytes.Length \ 4) * 4)
        End Sub
    End Class

End Namespace
