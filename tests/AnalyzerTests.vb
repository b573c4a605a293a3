' Module1's state is shared, so all tests are in this one class, which xunit runs in sequence.
Public Class AnalyzerTests

    ' Writes a 16-bit mono PCM WAV (44100 Hz unless another rate is given) for the wave input stand-in.
    Private Shared Sub UseWav(samples As Short(), Optional rate As Integer = 44100)
        ' The file name is fixed, so each call overwrites the previous test's WAV file; 36 plus
        ' the data bytes is the RIFF size, counting everything after the first eight bytes.
        Dim name As String = Path.Combine(Path.GetTempPath(), "AudioAnalyzer12.Tests.wav")
        Using w As New BinaryWriter(File.Create(name), Text.Encoding.ASCII)
            w.Write("RIFF".ToCharArray()) : w.Write(36 + samples.Length * 2)
            w.Write("WAVEfmt ".ToCharArray()) : w.Write(16) : w.Write(&H10001) : w.Write(rate)
            ' The byte rate is rate times two because each mono frame is one 16-bit sample.
            w.Write(rate * 2) : w.Write(&H100002) : w.Write("data".ToCharArray()) : w.Write(samples.Length * 2)
            For Each s As Short In samples : w.Write(s) : Next
        End Using
        Environment.SetEnvironmentVariable("WAVEIN_FILE", name)
    End Sub

    Private Shared Function MainForm() As Form1
        ' The My.Forms default instance, so the tests below share one Form1 while it is not
        ' disposed.
        Return Global.AudioAnalyzer12.My.MyProject.Forms.Form1
    End Function

    <Fact>
    Public Sub StartOpensTheMainWindow()
        ' Starts the application in its own process, with the current host executable and the
        ' application assembly as its argument.
        Dim start As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName,
                                          """" & GetType(Form1).Assembly.Location & """")
        start.UseShellExecute = False
        Using program As Process = Process.Start(start)
            Try
                Dim windows As String = ""
                ' Polls at most 60 times, 500 ms apart, for about 30 seconds, leaving early once
                ' the title appears or the process has exited.
                For i As Integer = 1 To 60
                    Threading.Thread.Sleep(500)
                    Dim xwininfo As New ProcessStartInfo("xwininfo", "-root -tree")
                    xwininfo.UseShellExecute = False : xwininfo.RedirectStandardOutput = True
                    windows = Process.Start(xwininfo).StandardOutput.ReadToEnd()
                    If windows.Contains("""AudioAnalyzer12""") Or program.HasExited Then Exit For
                Next
                Assert.Contains("""AudioAnalyzer12""", windows)
                ' The extra second checks that the window stays up rather than appearing and then
                ' crashing.
                Threading.Thread.Sleep(1000)
                Assert.False(program.HasExited)
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub CaptureReturnsTheDeviceSamples()
        Dim ramp(4999) As Short
        For k As Integer = 0 To 4999 : ramp(k) = k : Next
        UseWav(ramp)
        StartInput()
        Assert.True(fRecording)
        Dim first, value As Double
        GetMono16Sample(0, first)
        For i As Integer = 0 To BUFFER_SIZE \ 2 - 1
            GetMono16Sample(i, value)
            ' The ramp wraps at 5000, so if the first read gives 4998, then i = 3 expects 5001 Mod
            ' 5000 = 1; multiplying by 32768 undoes the sample scaling.
            Assert.Equal((CInt(first * 32768) + i) Mod 5000, CInt(value * 32768))
        Next
        StopInput()
        Assert.False(fRecording)
    End Sub

    <Fact>
    Public Sub SpectrumPeaksAtTheToneBin()
        ' With 40 whole cycles per N samples, any N-sample window taken from the 4N samples holds
        ' a whole number of cycles, so all the energy falls in bin 40.
        Dim tone(4 * Form1.N - 1) As Short
        For k As Integer = 0 To tone.Length - 1
            tone(k) = CShort(16384 * Math.Sin(2 * Math.PI * 40 * k / Form1.N))
        Next
        UseWav(tone)
        MainForm().AnalyseBuffer()
        Dim magnitude As Double() = MainForm().Magnitude
        Assert.Equal(40, Array.IndexOf(magnitude, magnitude.Max()))
        ' The amplitude 16384 is 0.5 of 32768, so the magnitude is 0.5 × 1024 / 2 = 256.
        Assert.Equal(Form1.N / 4, magnitude(40), 0) ' a half-scale sine reaches half the top
    End Sub

    <Fact>
    Public Sub RefusedDeviceShowsOneMessageAndStops()
        UseWav(New Short(99) {}, 8000)
        Dim form As Form1 = MainForm(), messages As Integer
        ' Every 700 ms, any open form other than the main one is closed and counted; over three
        ' seconds a repeated message would push the count past one.
        Dim closer As New Timer With {.Interval = 700, .Enabled = True}
        AddHandler closer.Tick, Sub()
                                    For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                        If box IsNot form Then box.Close() : messages += 1
                                    Next
                                End Sub
        form.Show()
        form.Button1.PerformClick()
        Dim until As Date = Now.AddSeconds(3)
        ' DoEvents keeps the message loop running on this thread, so Timer1 and the closer timer
        ' can fire.
        Do While Now < until : Application.DoEvents() : Loop
        closer.Dispose()
        form.Close()
        Assert.Equal(1, messages)
        Assert.Equal("Start", form.Button1.Text)
        Assert.False(form.Running)
    End Sub

    <Fact>
    Public Sub FftOfAnImpulseAndACosine()
        Dim n As Integer = Form1.N
        Dim rex(n - 1), imx(n - 1) As Double
        rex(1) = 1 ' one sample late: every bin has magnitude 1 and phase -2 pi k / N
        FFT(n, rex, imx)
        For k As Integer = 0 To n - 1
            Assert.Equal(Math.Cos(2 * Math.PI * k / n), rex(k), 9)
            Assert.Equal(-Math.Sin(2 * Math.PI * k / n), imx(k), 9)
        Next
        For k As Integer = 0 To n - 1
            rex(k) = Math.Cos(2 * Math.PI * 3 * k / n) : imx(k) = 0
        Next
        FFT(n, rex, imx)
        For k As Integer = 0 To n - 1
            ' A real cosine splits evenly between bins 3 and N − 3, each getting N/2 = 512, and
            ' has no imaginary part.
            Assert.Equal(If(k = 3 Or k = n - 3, n / 2, 0), rex(k), 9)
            Assert.Equal(0, imx(k), 9)
        Next
    End Sub

End Class
