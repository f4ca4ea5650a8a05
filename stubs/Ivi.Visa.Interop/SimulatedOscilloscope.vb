' Stand-in for an oscilloscope behind the VISA COM library: a session that answers the queries the
' program sends from the CH1 frequency in the instrument list.
Option Strict On
Option Explicit On

Friend Class SimulatedOscilloscope
    Implements IMessage

    ' The screen shows SampleCount samples of CH1 over ScreenSeconds.
    Private Const SampleCount As Integer = 1000
    Private Const ScreenSeconds As Double = 0.005

    Private ReadOnly _resourceName As String
    Private _pendingAnswer As Byte()
    Private _closed As Boolean

    Public Sub New(resourceName As String)
        _resourceName = resourceName
    End Sub

    Public Property Timeout As Integer Implements IMessage.Timeout

    ''' <summary>
    ''' A query holds its answer for the next read; setting commands are taken without one.
    ''' </summary>
    Public Sub WriteString(data As String) Implements IMessage.WriteString
        Dim frequency As Double = GetFrequency()

        Select Case data.Trim().ToUpperInvariant()
            Case "*IDN?"
                _pendingAnswer = Encoding.ASCII.GetBytes("SIMULATED,OSCILLOSCOPE," & _resourceName & ",1.0" & vbLf)
            Case ":CURVE?"
                _pendingAnswer = Encoding.ASCII.GetBytes(":CURVE " & String.Join(",", GetSamples(frequency)) & vbLf)
            Case ":MEASUREMENT:IMMED:VALUE?"
                _pendingAnswer = Encoding.ASCII.GetBytes((1 / frequency).ToString("0.000E+00", CultureInfo.InvariantCulture) & vbLf)
            Case ":DISPLAY:DATA?"
                Dim image As Byte() = DrawScreen(GetSamples(frequency))
                _pendingAnswer = Encoding.ASCII.GetBytes(":DISPLAY:DATA ").Concat(BitConverter.GetBytes(image.Length)).Concat(image).Concat(New Byte() {10}).ToArray()
        End Select
    End Sub

    Public Function ReadString(count As Integer) As String Implements IMessage.ReadString
        Return Encoding.ASCII.GetString(Read(count))
    End Function

    ''' <summary>
    ''' Returns at most count bytes of the pending answer and keeps the rest for the next read.
    ''' </summary>
    Public Function Read(count As Integer) As Byte() Implements IMessage.Read
        GetFrequency()

        If _pendingAnswer Is Nothing Then
            Throw New TimeoutException("Timeout expired before the instrument answered.")
        End If

        Dim answer As Byte() = _pendingAnswer.Take(count).ToArray()
        _pendingAnswer = If(_pendingAnswer.Length > count, _pendingAnswer.Skip(count).ToArray(), Nothing)

        Return answer
    End Function

    Public Sub Close() Implements IMessage.Close
        _closed = True
    End Sub

    Private Function GetFrequency() As Double
        Dim frequency As Double

        If _closed Then
            Throw New InvalidOperationException("The session is closed.")
        End If

        If Not ResourceManager.ReadInstruments().TryGetValue(_resourceName, frequency) Then
            Throw New IOException("The connection to " & _resourceName & " was lost.")
        End If

        Return frequency
    End Function

    ''' <summary>
    ''' A sine of the given frequency, scaled to the signed 16-bit range.
    ''' </summary>
    Private Shared Function GetSamples(frequency As Double) As Integer()
        Return Enumerable.Range(0, SampleCount).Select(Function(index) CInt(Math.Round(Short.MaxValue * Math.Sin(2 * Math.PI * frequency * ScreenSeconds * index / SampleCount)))).ToArray()
    End Function

    Private Shared Function DrawScreen(samples As Integer()) As Byte()
        Using screen As New Bitmap(320, 240), graphics As Graphics = Graphics.FromImage(screen), stream As New MemoryStream()
            graphics.Clear(Color.Black)
            graphics.DrawLines(Pens.Yellow, samples.Select(Function(sample, index) New PointF(index * 320.0F / samples.Length, 120.0F - sample * 100.0F / Short.MaxValue)).ToArray())
            screen.Save(stream, ImageFormat.Png)

            Return stream.ToArray()
        End Using
    End Function
End Class
