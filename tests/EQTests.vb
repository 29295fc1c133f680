''' <summary>
''' The jobs as the gadget's script runs them, on WAV devices of the DirectSound stand-in. One
''' class, so that the tests don't race on DSOUND_CAPTURE_DIR.
''' </summary>
Public Class EQTests

    <Fact>
    Public Sub InitializeListsTheCaptureDevices()
        MakeDevices(1000, 5000)
        Dim eq As New EQ()
        Assert.True(eq.Initialize())
        Assert.Equal(2, eq.NumberOfDevices)
        Assert.Equal("1000 Hz", eq.DeviceNames(0))
        Assert.Equal("5000 Hz", eq.DeviceNames(1))

        MakeDevices()
        Assert.False(New EQ().Initialize())
    End Sub

    <Fact>
    Public Sub FFTPutsTheLoudestLevelInTheBandOfTheTone()
        MakeDevices(1000, 5000)
        Dim eq As New EQ()
        eq.Initialize()
        eq.StartCapture(0)
        Dim bands As Integer() = Levels(eq)
        Assert.Equal(8, Array.IndexOf(bands, bands.Max()))
        eq.StartCapture(1)
        bands = Levels(eq)
        Assert.Equal(13, Array.IndexOf(bands, bands.Max()))
        eq.Terminate()
    End Sub

    <Fact>
    Public Sub StopCaptureKeepsTheLevels()
        MakeDevices(1000)
        Dim eq As New EQ()
        eq.Initialize()
        eq.StartCapture(0)
        Dim before As Integer() = Levels(eq)
        eq.StopCapture()
        Assert.Equal("0", eq.FFT(17, 1))
        Assert.Equal(before, Enumerable.Range(0, 17).Select(Function(i) eq.EQBand(i)))
        eq.Terminate()
    End Sub

    <Fact>
    Public Sub TerminateReleasesTheCapture()
        MakeDevices(1000)
        Dim eq As New EQ()
        eq.Initialize()
        eq.StartCapture(0)
        eq.Terminate()
        Assert.Null(eq.FFT(17, 1))
    End Sub

    <Fact>
    Public Sub FailuresReturnNothingAndMoreBandsGrowTheLevels()
        MakeDevices(1000, 5000)
        Dim eq As New EQ()
        eq.Initialize()
        Assert.Null(eq.FFT(17, 1))
        eq.StartCapture(5)
        Assert.Null(eq.FFT(17, 1))

        eq.StartCapture(0)
        Threading.Thread.Sleep(150)
        Assert.Equal("OK", eq.FFT(20, 1))
        Assert.Equal(0, eq.EQBand(20))
        eq.Terminate()
    End Sub

    ''' <summary>Waits until the ring is full, then returns the 17 levels that FFT gives.</summary>
    Private Shared Function Levels(ByVal eq As EQ) As Integer()
        Threading.Thread.Sleep(150)
        Assert.Equal("OK", eq.FFT(17, 1))
        Return Enumerable.Range(0, 17).Select(Function(i) eq.EQBand(i)).ToArray()
    End Function

    ''' <summary>
    ''' Points the stand-in at a new folder with one device per tone: a quarter second of a 16-bit
    ''' mono 44,100 Hz sine, named like "1000 Hz".
    ''' </summary>
    Private Shared Sub MakeDevices(ByVal ParamArray tones() As Integer)
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        For Each tone As Integer In tones
            Using writer As New BinaryWriter(File.Create(Path.Combine(folder, tone & " Hz.wav")))
                writer.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                writer.Write(36 + 22050)
                writer.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                writer.Write(16)
                writer.Write(CShort(1)) ' PCM
                writer.Write(CShort(1)) ' channels
                writer.Write(44100)
                writer.Write(88200)
                writer.Write(CShort(2)) ' block align
                writer.Write(CShort(16)) ' bits
                writer.Write(Text.Encoding.ASCII.GetBytes("data"))
                writer.Write(22050)
                For n As Integer = 0 To 11024
                    writer.Write(CShort(16000 * Math.Sin(2 * Math.PI * tone * n / 44100)))
                Next
            End Using
        Next
        Environment.SetEnvironmentVariable("DSOUND_CAPTURE_DIR", folder)
    End Sub

End Class
