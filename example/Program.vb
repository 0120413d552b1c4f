' Plays the host program's part: lists the imagers, exposes on imager 0 and saves the frame.
' Example.exe SECONDS FILE.fits writes FILE.fits and, beside it, FILE.png.
Module Program
    Function Main(ByVal args As String()) As Integer
        ' The exposure length is parsed in the invariant culture, so "0.5" means half a second
        ' whatever the machine's locale.
        Dim dSeconds As Double = Double.Parse(args(0), CultureInfo.InvariantCulture)
        Dim cam As New Camera

        Dim sDevices() As String = Nothing
        ' GetDeviceList fills the array through its ByRef argument; it is Nothing until this call.
        cam.GetDeviceList(sDevices)
        Console.WriteLine("{0} imager(s): {1}", cam.NumCameras, String.Join(", ", sDevices))
        For I As Integer = 0 To cam.NumCameras - 1
            Dim nWidth, nHeight As Integer
            Dim sCCDType As String = "", sMeadeModel As String = "", sMeadeName As String = ""
            cam.GetCCDInfo(I, nWidth, nHeight, sCCDType, sMeadeModel, sMeadeName)
            Console.WriteLine("{0}: {1}, {2}, CCD {3}, GetCCDInfo size {4} x {5}", I, sMeadeName, sMeadeModel, sCCDType, nWidth, nHeight)
        Next

        If Not cam.Connect(0) Then
            Console.WriteLine("Connect failed: " & cam.LastErrorMessage)
            Return 1
        End If
        Console.WriteLine("Connected to imager 0: {0} x {1}", cam.CameraXSize, cam.CameraYSize)
        ' NumX and NumY are set to the whole sensor, so the frame that SaveImage writes covers
        ' every pixel rather than a smaller region.
        cam.NumX = cam.CameraXSize
        cam.NumY = cam.CameraYSize

        If Not cam.TakeRawImage(dSeconds) Then
            Console.WriteLine("TakeRawImage failed: " & cam.LastErrorMessage)
            Return 1
        End If
        ' The wait polls every 10 ms. HadFatalError is read only after ImageReady turns true.
        Do Until cam.ImageReady()
            Threading.Thread.Sleep(10)
        Loop
        If cam.HadFatalError Then
            Console.WriteLine("Exposure failed: " & cam.LastErrorMessage)
            Return 1
        End If

        ' Samples the first two pixels of row 0, the first pixel of row 1 and the far corner,
        ' which shows whether the frame was read out to its end.
        For Each p As Point In {New Point(0, 0), New Point(1, 0), New Point(0, 1), New Point(cam.CameraXSize - 1, cam.CameraYSize - 1)}
            Console.WriteLine("Pixel({0}, {1}) = {2}", p.X, p.Y, cam.Pixel(p.X, p.Y))
        Next
        Console.WriteLine("Bus speed: " & cam.DsiBusSpeed)
        Dim sSettings As String = ""
        cam.ReadDsiSettings(sSettings)
        Console.WriteLine("Driver settings:" & Environment.NewLine & sSettings)

        If Not cam.SaveImage(args(1), dSeconds) Then
            Console.WriteLine("SaveImage failed: " & cam.LastErrorMessage)
            Return 1
        End If
        ' ChangeExtension swaps only the last extension, so "m31.fits" gives "m31.png" in the same
        ' folder.
        Dim sPng As String = IO.Path.ChangeExtension(args(1), ".png")
        cam.GetBitmap().Save(sPng, Imaging.ImageFormat.Png)
        Console.WriteLine("Wrote {0} and {1}", args(1), sPng)
        cam.Disconnect()
        Return 0
    End Function
End Module
