Public Class Form1

    Public intSampleRate As Integer = 44100
    Public Const N As Integer = 1024 'points per FFT
    Dim REX(N - 1) As Double
    Dim IMX(N - 1) As Double
    Public Magnitude(N \ 2) As Double
    Public Running As Boolean

    Public Sub New()
        InitializeComponent()
        ' Set before any capture: samples skipped at the start of each buffer, then the buffer size.
        SkipAudioSamples = 64
        BUFFER_SIZE = (SkipAudioSamples + N) * 2
    End Sub

    ' One analysis step: capture a buffer, FFT it and take the magnitudes of bins 0..N/2.
    Public Sub AnalyseBuffer()
        StartInput()
        If fRecording = False Then
            ' The device refused and StartInput showed its message, so the analysis stops.
            Running = False
            Button1.Text = "Start"
            Exit Sub
        End If
        For i As Integer = 0 To N - 1
            GetMono16Sample(SkipAudioSamples + i, REX(i))
            IMX(i) = 0
        Next
        StopInput()
        FFT(N, REX, IMX)
        For i As Integer = 0 To N \ 2
            Magnitude(i) = Math.Sqrt(REX(i) * REX(i) + IMX(i) * IMX(i))
        Next
        PictureBox1.Invalidate()
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Running = Not Running
        Button1.Text = If(Running, "Stop", "Start")
        Timer1.Enabled = Running
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' The timer waits while a step runs, so a message box that StartInput shows comes once.
        Timer1.Enabled = False
        AnalyseBuffer()
        Timer1.Enabled = Running
    End Sub

    ' A full-scale sine gives a magnitude of N / 2, which reaches the top.
    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        Dim w As Integer = PictureBox1.ClientSize.Width
        Dim h As Integer = PictureBox1.ClientSize.Height
        For i As Integer = 0 To N \ 2
            Dim x As Single = i * (w - 1) / (N \ 2)
            e.Graphics.DrawLine(Pens.Lime, x, h, x, CSng(h - h * Magnitude(i) / (N \ 2)))
        Next
    End Sub

End Class
