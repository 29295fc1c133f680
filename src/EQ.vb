' Captures mono audio from a chosen DirectSound capture device and turns the newest 2048 samples
' into equalizer band levels. Initialize lists the devices and builds bit-reversal tables, and
' StartCapture opens a looping capture buffer. Each FFT call reads that ring and runs
' PowerSpectrum, which windows the samples, applies RealFFT's 1024-point complex transform and
' splits the result into real-signal bin powers; FFT then sums the bins into widening bands that
' EQBand returns. Calls must go Initialize, StartCapture, then FFT, and the capture and spectrum
' routines trap errors with On Error handlers instead of throwing.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.DirectSound

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)> _
Partial Public Class EQ
    Implements IComInterface, IDisposable

    Private DSDevice As CaptureDevicesCollection
    Private disposed As Boolean
    Private iNumberOfDevices As Integer
    Private sDeviceNames() As String
    ''' <summary>
    ''' Seventeen slots match the most bands FFT can fill: band edges run 4, 6, 8, 11, 15 ... 603,
    ''' 844, then 1182 passes 1024.
    ''' </summary>
    Private iEQBand() As Integer = New Integer(16) {}
    Private iDeviceGuids() As Guid
    Private applicationDevice As Capture
    Private buffer As CaptureBuffer
    Private desc As CaptureBufferDescription
    Private wf As WaveFormat

    Const numBits As Integer = 10
    Const SAMPLES As Integer = 2048
    Dim values(SAMPLES) As Int16
    Const Half As Integer = 1024
    Const M_PI As Double = 3.14159265358979
    Const theta As Double = 2.0# * M_PI / SAMPLES


    ''' <summary>
    ''' Power per bin of the 2048-point real transform, about 21.5 Hz apart at 44,100 Hz; only
    ''' indexes 0 to 1023 get written.
    ''' </summary>
    Dim spectrum(Half) As Double
    Dim realIn(Half) As Double
    Dim imagIn(Half) As Double
    Dim realOut(Half) As Double
    Dim imagOut(Half) As Double

    Dim realValues(SAMPLES) As Double

    Const maxFastBits As Integer = 16
    ''' <summary>
    ''' Row b - 1 holds the b-bit reversal of each value below 2^b, for b from 1 to 16.
    ''' </summary>
    Dim gFFTBitTable(maxFastBits)() As Integer

    Const angle_numerator As Double = 2.0# * M_PI

#Region "Properties"

    Public ReadOnly Property NumberOfDevices() As Integer Implements IComInterface.NumberOfDevices
        Get
            Return iNumberOfDevices
        End Get
    End Property

    Public ReadOnly Property DeviceNames(ByVal index As Integer) As String
        Get
            Return sDeviceNames(index)
        End Get
    End Property

    Public ReadOnly Property EQBand(ByVal index As Integer) As Integer Implements IComInterface.EQBand
        Get
            Return iEQBand(index)
        End Get
    End Property

#End Region

#Region "Interface Implementation (Initialize, Terminate)"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public Sub Terminate() Implements IComInterface.Terminate
        Dispose()
    End Sub

    ''' <summary>
    ''' The disposed flag turns repeated Dispose or Terminate calls into no-ops; capture objects are
    ''' released only when disposing is True.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
            If disposing Then
                If Not buffer Is Nothing Then buffer.Dispose()
                If Not applicationDevice Is Nothing Then applicationDevice.Dispose()
            End If
            disposed = True
        End If
    End Sub

    Public Function Initialize() As Boolean Implements IComInterface.Initialize
        On Error GoTo Err_Initialize
        Dim ctr As Object
        Dim ctr2 As Object
        Dim device As Object
        Dim blnTemp As Boolean

        blnTemp = False

        DSDevice = New CaptureDevicesCollection()

        ctr = DSDevice.Count

        If ctr > 0 Then
            ' ReDim takes an upper bound, so each array gets Count + 1 slots; iNumberOfDevices
            ' holds the filled count.
            ReDim sDeviceNames(ctr)
            ReDim iDeviceGuids(ctr)
            ctr2 = 0
            For Each device In DSDevice
                sDeviceNames(ctr2) = device.Description
                iDeviceGuids(ctr2) = device.DriverGuid
                ctr2 = ctr2 + 1
            Next

            blnTemp = True

            iNumberOfDevices = ctr2

            InitFFT()
        End If

Err_Initialize:
        Return blnTemp

    End Function

#End Region

#Region "Capture Control (Start, Stop)"

    Public Sub StartCapture(ByVal device As Integer) Implements IComInterface.StartCapture
        On Error GoTo Err_StartCapture

        Debug.Print("EQGadget.dll: StartCapture called")

        ' FFT and PowerSpectrum assume 16-bit mono samples at 44,100 Hz.
        wf = New WaveFormat()
        wf.FormatTag = WaveFormatTag.Pcm
        wf.Channels = 1
        wf.BitsPerSample = 16
        wf.SamplesPerSecond = 44100
        wf.BlockAlign = wf.Channels * wf.BitsPerSample / 8
        wf.AverageBytesPerSecond = wf.SamplesPerSecond * wf.BlockAlign

        ' The ring holds exactly SAMPLES samples, so reading SAMPLES values from the capture
        ' position gives the latest ones, oldest first.
        desc = New CaptureBufferDescription()
        desc.Format = wf
        desc.BufferBytes = SAMPLES * wf.BlockAlign

        ' The index is a position in the list Initialize built; a bad index or a DirectSound
        ' failure ends in the handler below without raising.
        applicationDevice = New Capture(iDeviceGuids(device))
        buffer = New CaptureBuffer(desc, applicationDevice)
        buffer.Start(True)

        Debug.Print("EQGadget.dll: StartCapture successful")

Err_StartCapture:


    End Sub

    Public Sub StopCapture() Implements IComInterface.StopCapture
        On Error GoTo Err_StopCapture

        Debug.Print("EQGadget.dll: StopCapture called")

        buffer.Stop()

        Debug.Print("EQGadget.dll: StopCapture successful")

Err_StopCapture:


    End Sub

#End Region

#Region "Spectrum Data"

    Public Function FFT(ByVal iBands As Integer, ByVal volGain As Single) As String Implements IComInterface.FFT
        On Error GoTo Err_EQ
        Dim i, j, ir, ii, readPosition, writePosition As Integer
        Dim numSamplesBuffer As Integer() = New Integer() {SAMPLES}

        Dim ldBandLimit As Double
        Dim ldBandPower As Double


        ' If StartCapture never succeeded, buffer is Nothing, and the handler returns the
        ' function's unassigned value, Nothing, instead of "0".
        If Not buffer.Capturing Then
            Return "0"
        End If

        buffer.GetCurrentPosition(readPosition, writePosition)
        ' Reading the whole ring from the read position yields the samples oldest first, and the
        ' result replaces values with a new array.
        values = CType(buffer.Read(readPosition, GetType(Int16), LockFlag.None, numSamplesBuffer), Int16())

        PowerSpectrum()

        If UBound(iEQBand) < iBands Then
            ReDim iEQBand(iBands)
        End If

        j = 0
        i = 0
        ' j and ii bound the band's bins, start inclusive and end exclusive; the first band sums
        ' bins 0 to 3, about 0 to 86 Hz.
        ii = 4
        ldBandLimit = 512
        Do While ii < UBound(spectrum) And i < iBands
            ldBandPower = 0
            For ir = j To ii - 1
                ldBandPower = ldBandPower + spectrum(ir)
            Next
            ' The divisor shrinks for each band, so equal power reads higher in later bands: 512
            ' for band 0, about 379.3 for band 1 and about 280.9 for band 2.
            iEQBand(i) = CInt(ldBandPower / ldBandLimit * volGain)

            ldBandLimit = ldBandLimit / 1.35
            j = ii
            ' Edges grow by 1.4 with rounding: 4 becomes 6 (5.6), and 8 becomes 11 (11.2).
            ii = CInt(ii * 1.4)
            i = i + 1
        Loop

        Return "OK"

Err_EQ:
        Debug.Print("EQGadget.dll: FFT error")
        Return FFT

    End Function

    Private Sub PowerSpectrum()

        Dim br As Double
        Dim bi As Double
        Dim yr As Double
        Dim yi As Double
        Dim sa As Double
        Dim sb As Double
        Dim ar As Double
        Dim ai As Double
        Dim i, j As Integer

        Dim wpr, wpi As Double
        Dim wr, wi As Double
        Dim wtemp As Double

        On Error GoTo Err_EQSpectrum

        ' wpr = cos(theta) - 1 is computed as -2 sin^2(theta / 2) to keep precision at this tiny
        ' angle; wr and wi start as the bin 1 twiddle.
        wtemp = Math.Sin(M_PI / SAMPLES)
        wpr = -2.0# * wtemp * wtemp
        wpi = Math.Sin(theta)

        wr = 1.0# + wpr
        wi = wpi


        ' Dividing by 65536 maps a full-scale 32767 to about 0.5, and the weights form a Hamming
        ' window over 2048 points.
        For i = 0 To SAMPLES - 1
            ' Apply windowing function
            realValues(i) = (values(i) / 65536.0#) * (0.54 - 0.46 * Math.Cos((angle_numerator * i) / (SAMPLES - 1)))
        Next


        ' Even samples go to the real part and odd samples to the imaginary part, so one
        ' 1024-point complex transform covers all 2048 samples.
        For i = 0 To Half - 1
            j = 2 * i
            realIn(i) = realValues(j)
            imagIn(i) = realValues(j + 1)

            realOut(i) = 0.0
            imagOut(i) = 0.0
        Next

        RealFFT()

        ' Unpacks bins i and Half - i of the real transform: ar, ai is the even-sample spectrum
        ' and br, bi the odd-sample one, joined by the twiddle for bin i. For example, i = 1 fills
        ' bins 1 and 1023.
        For i = 1 To (Half / 2) - 1
            j = Half - i
            ar = 0.5 * (realOut(i) + realOut(j))
            ai = 0.5 * (imagOut(i) - imagOut(j))
            br = 0.5 * (imagOut(i) + imagOut(j))
            bi = -0.5 * (realOut(i) - realOut(j))


            yr = ar + wr * br - wi * bi
            yi = ai + wr * bi + wi * br

            spectrum(i) = yr * yr + yi * yi

            yr = ar - wr * br + wi * bi
            yi = -ai + wr * bi + wi * br

            spectrum(j) = yr * yr + yi * yi

            sa = wr
            sb = wi
            wr = sa * wpr - sb * wpi + wr
            wi = sb * wpr + sa * wpi + wi
        Next

        ' Bin 0 folds the DC term (real plus imaginary) and the Nyquist term (real minus
        ' imaginary) into one value, and bin 512's power equals element 512's.
        ar = realOut(0)
        yr = ar + imagOut(0)
        yi = ar - imagOut(0)

        spectrum(0) = yr * yr + yi * yi

        yr = realOut(Half / 2)
        yi = imagOut(Half / 2)
        spectrum(Half / 2) = yr * yr + yi * yi
        Return

Err_EQSpectrum:
        Debug.Print("EQGadget.dll: PowerSpectrum error")
        Return

    End Sub

    ''' <summary>
    ''' Reverses the low numBits bits, so index 1 with 3 bits gives 4 and 6 gives 3; the parameter
    ''' hides the class constant.
    ''' </summary>
    Private Function reverseBits(ByVal index As Integer, ByVal numBits As Integer) As Integer
        Dim i, rev As Integer

        rev = 0
        i = 0
        Do While (i < numBits)
            rev = (rev << 1) Or (index And 1)
            index = index >> 1
            i = i + 1
        Loop
        Return rev
    End Function

    ''' <summary>
    ''' Must run before RealFFT reads the table; bitlim = 2^nbits, and each row gets bitlim + 1
    ''' slots.
    ''' </summary>
    Private Sub InitFFT()
        Dim i, nbits, bitlim As Integer

        bitlim = 2
        nbits = 1
        Do While nbits <= maxFastBits
            ReDim gFFTBitTable(nbits - 1)(bitlim)
            For i = 0 To bitlim - 1
                gFFTBitTable(nbits - 1)(i) = reverseBits(i, nbits)
            Next
            bitlim = bitlim << 1
            nbits = nbits + 1
        Loop
    End Sub


    ''' <summary>
    ''' Computes an in-place iterative radix-2 complex transform of Half points into realOut and
    ''' imagOut.
    ''' </summary>
    Private Sub RealFFT()
        Dim ai0, ai1, ai2, ar0, ar1, ar2 As Double
        Dim blockEnd, blockSize As Integer
        Dim cm1, cm2, delta_angle As Double
        Dim i As Integer
        Dim j As Integer

        On Error GoTo Err_EQRealFFT

        ' Bit-reversed placement: input 1, for example, lands in slot 512.
        For i = 0 To Half - 1
            j = gFFTBitTable(numBits - 1)(i)
            realOut(j) = realIn(i)
            imagOut(j) = imagIn(i)
        Next

        blockEnd = 1
        blockSize = 2
        Do Until blockSize > Half

            ' Do an accurate calculation this time.
            delta_angle = angle_numerator / blockSize
            Dim k, n As Integer
            Dim sm1 As Double
            Dim sm2 As Double = Math.Sin(-2 * delta_angle)
            sm1 = Math.Sin(-delta_angle)
            cm2 = Math.Cos(-2 * delta_angle)
            cm1 = Math.Cos(-delta_angle)
            Dim ti, tr As Double
            Dim w As Double = 2 * cm1

            i = 0
            While i < Half
                ' Seeding cos(n a) = 2 cos(a) cos((n - 1) a) - cos((n - 2) a) with -2 delta and
                ' -delta makes the twiddles run 0, -delta, -2 delta, which gives a forward
                ' transform.
                ar2 = cm2
                ar1 = cm1
                ai2 = sm2
                ai1 = sm1
                j = i

                For n = 0 To blockEnd - 1
                    ar0 = w * ar1 - ar2
                    ar2 = ar1
                    ar1 = ar0
                    ai0 = w * ai1 - ai2
                    ai2 = ai1
                    ai1 = ai0
                    ' k is j's partner half a block later; j becomes j + t and k becomes j - t,
                    ' and at blockSize 2 the twiddle is 1.
                    k = j + blockEnd
                    tr = ar0 * realOut(k) - ai0 * imagOut(k)
                    ti = ar0 * imagOut(k) + ai0 * realOut(k)
                    realOut(k) = realOut(j) - tr
                    imagOut(k) = imagOut(j) - ti
                    realOut(j) += tr
                    imagOut(j) += ti
                    j = j + 1
                Next

                i = i + blockSize
            End While
            blockEnd = blockSize
            blockSize = blockSize << 1
        Loop

        Return

Err_EQRealFFT:
        Debug.Print("EQGadget.dll: RealFFT error")
        Return
    End Sub

#End Region

End Class
