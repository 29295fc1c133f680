' Stand-in for Managed DirectX's DirectSound capture (Microsoft.DirectX.DirectSound), which is
' Windows-only. It is no sound driver: each 16-bit PCM .wav file in the folder named by the
' environment variable DSOUND_CAPTURE_DIR is one capture device, which plays its file into the
' capture ring over and over.
Namespace Microsoft.DirectX.DirectSound

    Public Enum LockFlag
        None = 0
    End Enum

    Public Enum WaveFormatTag
        Pcm = 1
    End Enum

    Public Structure WaveFormat
        Public FormatTag As WaveFormatTag
        Public Channels As Short
        Public SamplesPerSecond As Integer
        Public AverageBytesPerSecond As Integer
        Public BlockAlign As Short
        Public BitsPerSample As Short
    End Structure

    Public Class CaptureBufferDescription
        Public Format As WaveFormat
        Public BufferBytes As Integer
    End Class

    ''' <summary>
    ''' One device: a .wav file's format and sample bytes, named after the file, with a Guid made
    ''' from its full path.
    ''' </summary>
    Public Class DeviceInformation
        Public ReadOnly Property Description As String
        Public ReadOnly Property DriverGuid As Guid
        Friend Format As WaveFormat
        Friend Samples As Byte()

        Friend Sub New(ByVal file As String)
            Description = Path.GetFileNameWithoutExtension(file)
            Using md5 = System.Security.Cryptography.MD5.Create()
                DriverGuid = New Guid(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(Path.GetFullPath(file))))
            End Using
            Using reader As New BinaryReader(IO.File.OpenRead(file))
                reader.ReadBytes(12) ' "RIFF", the file's size, "WAVE"
                Do While Samples Is Nothing
                    Dim id As String = Text.Encoding.ASCII.GetString(reader.ReadBytes(4))
                    Dim size As Integer = reader.ReadInt32()
                    If id = "fmt " Then
                        Format.FormatTag = CType(reader.ReadInt16(), WaveFormatTag)
                        Format.Channels = reader.ReadInt16()
                        Format.SamplesPerSecond = reader.ReadInt32()
                        Format.AverageBytesPerSecond = reader.ReadInt32()
                        Format.BlockAlign = reader.ReadInt16()
                        Format.BitsPerSample = reader.ReadInt16()
                        size = size - 16
                    ElseIf id = "data" Then
                        Samples = reader.ReadBytes(size)
                        size = 0
                    End If
                    reader.ReadBytes(size + (size And 1))
                Loop
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' The capture devices: the 16-bit PCM .wav files in DSOUND_CAPTURE_DIR, in file-name order.
    ''' </summary>
    Public Class CaptureDevicesCollection
        Inherits List(Of DeviceInformation)

        Public Sub New()
            Dim folder As String = Environment.GetEnvironmentVariable("DSOUND_CAPTURE_DIR")
            If String.IsNullOrEmpty(folder) OrElse Not Directory.Exists(folder) Then Return
            Dim files As String() = Directory.GetFiles(folder, "*.wav")
            Array.Sort(files, StringComparer.Ordinal)
            For Each file As String In files
                Dim device As New DeviceInformation(file)
                If device.Format.FormatTag = WaveFormatTag.Pcm AndAlso device.Format.BitsPerSample = 16 Then Add(device)
            Next
        End Sub
    End Class

    Public Class Capture
        Implements IDisposable

        Friend ReadOnly Device As DeviceInformation

        Public Sub New(ByVal driverGuid As Guid)
            Device = New CaptureDevicesCollection().Find(Function(d) d.DriverGuid = driverGuid)
            If Device Is Nothing Then Throw New ArgumentException("No capture device has this Guid.", "driverGuid")
        End Sub

        ''' <summary>The device holds only its file's bytes, so there is nothing to release.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' The capture ring. While capturing, the device writes its file's bytes into it at the format's
    ''' AverageBytesPerSecond, starting the file again at its end; the ring catches up on the time
    ''' passed whenever it is asked. The capture position is where the next byte goes.
    ''' </summary>
    Public Class CaptureBuffer
        Implements IDisposable

        Private ReadOnly ring As Byte()
        Private ReadOnly format As WaveFormat
        Private ReadOnly samples As Byte()
        Private ReadOnly clock As New Stopwatch()
        Private written, writtenAtStart As Long
        Private isCapturing, disposed As Boolean

        Public Sub New(ByVal desc As CaptureBufferDescription, ByVal capture As Capture)
            Dim own As WaveFormat = capture.Device.Format
            If desc.Format.SamplesPerSecond <> own.SamplesPerSecond OrElse desc.Format.BitsPerSample <> own.BitsPerSample OrElse desc.Format.Channels <> own.Channels Then
                Throw New ArgumentException("The capture device can't capture this format.", "desc")
            End If
            format = desc.Format
            samples = capture.Device.Samples
            ring = New Byte(desc.BufferBytes - 1) {}
        End Sub

        Public ReadOnly Property Capturing As Boolean
            Get
                CatchUp()
                Return isCapturing
            End Get
        End Property

        ''' <summary>The ring always loops, whatever looping says.</summary>
        Public Sub Start(ByVal looping As Boolean)
            CatchUp()
            writtenAtStart = written
            clock.Restart()
            isCapturing = True
        End Sub

        Public Sub [Stop]()
            CatchUp()
            isCapturing = False
        End Sub

        Public Sub GetCurrentPosition(ByRef capturePosition As Integer, ByRef readPosition As Integer)
            CatchUp()
            capturePosition = CInt(written Mod ring.Length)
            readPosition = capturePosition
        End Sub

        ''' <summary>Returns ranks(0) values of the given type from that byte offset on, wrapping at the ring's end.</summary>
        Public Function Read(ByVal bufferStartingLocation As Integer, ByVal returnedDataType As Type, ByVal flag As LockFlag, ByVal ParamArray ranks() As Integer) As Array
            Dim bytes(ranks(0) * System.Runtime.InteropServices.Marshal.SizeOf(returnedDataType) - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = ring((bufferStartingLocation + i) Mod ring.Length)
            Next
            Dim values As Array = Array.CreateInstance(returnedDataType, ranks(0))
            Buffer.BlockCopy(bytes, 0, values, 0, bytes.Length)
            Return values
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            disposed = True
        End Sub

        Private Sub CatchUp()
            If disposed Then Throw New ObjectDisposedException("CaptureBuffer")
            If Not isCapturing Then Return
            Dim due As Long = writtenAtStart + CLng(Math.Floor(clock.Elapsed.TotalSeconds * format.AverageBytesPerSecond / format.BlockAlign)) * format.BlockAlign
            For n As Long = Math.Max(written, due - ring.Length) To due - 1
                ring(CInt(n Mod ring.Length)) = samples(CInt(n Mod samples.Length))
            Next
            written = due
        End Sub
    End Class

End Namespace
