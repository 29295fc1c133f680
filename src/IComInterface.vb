''' <summary>
''' Contract for listing capture devices, starting and stopping capture, computing and reading band
''' levels, and terminating.
''' </summary>
Public Interface IComInterface
    ReadOnly Property NumberOfDevices() As Integer
    ReadOnly Property EQBand(ByVal index As Integer) As Integer
    Function Initialize() As Boolean
    Sub Terminate()
    Sub StartCapture(ByVal device As Integer)
    Sub StopCapture()
    Function FFT(ByVal iBands As Integer, ByVal volGain As Single) As String
End Interface
