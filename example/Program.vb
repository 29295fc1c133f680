' Does what the gadget's script does through COM: lists the capture devices, captures from one,
' prints its band levels three times, then stops and releases it.
' Arguments: device (default 0), bands (default 17), gain (default 1).
Module Program

    Sub Main(ByVal args As String())
        Dim device As Integer = If(args.Length > 0, CInt(args(0)), 0)
        Dim bands As Integer = If(args.Length > 1, CInt(args(1)), 17)
        Dim gain As Single = If(args.Length > 2, CSng(args(2)), 1)
        Dim eq As New EQGadget.EQ()

        If Not eq.Initialize() Then
            Console.WriteLine("No capture device found.")
            Return
        End If
        For i As Integer = 0 To eq.NumberOfDevices - 1
            Console.WriteLine(i & ": " & eq.DeviceNames(i))
        Next

        eq.StartCapture(device)
        For n As Integer = 1 To 3
            Threading.Thread.Sleep(200)
            Dim line As String = eq.FFT(bands, gain)
            For i As Integer = 0 To bands - 1
                line = line & " " & eq.EQBand(i)
            Next
            Console.WriteLine(line)
        Next

        eq.StopCapture()
        Console.WriteLine(eq.FFT(bands, gain))
        eq.Terminate()
    End Sub

End Module
