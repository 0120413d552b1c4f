''' <summary>
''' Drives Camera through the simulated DSI driver in stubs/. DSI_IMAGERS is process-wide, so all
''' tests stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class CameraTests
    ''' <summary>
    ''' The variable is set before each Camera is made. Nothing clears it, which leaves the default
    ''' single imager of 1360 by 1024.
    ''' </summary>
    Private Shared Function NewCamera(ByVal sImagers As String) As Camera
        Environment.SetEnvironmentVariable("DSI_IMAGERS", sImagers)
        Return New Camera
    End Function

    Private Shared Function ConnectedCamera(ByVal sImagers As String) As Camera
        Dim cam As Camera = NewCamera(sImagers)
        Assert.True(cam.Connect(0))
        Return cam
    End Function

    ''' <summary>
    ''' Exposes and polls ImageReady as tightly as a caller can.
    ''' </summary>
    Private Shared Sub Expose(ByVal cam As Camera, ByVal dSeconds As Double)
        Assert.True(cam.TakeRawImage(dSeconds))
        ' There is no sleep here, so the frame must be fully readable the moment ImageReady first
        ' returns true.
        Do Until cam.ImageReady()
        Loop
        Assert.False(cam.HadFatalError, cam.LastErrorMessage)
    End Sub

    ''' <summary>
    ''' The simulated driver's bitmap is the frame in grey scaled to its brightest pixel; for a frame
    ''' whose brightest pixel is below 256 that scaling loses nothing.
    ''' </summary>
    Private Shared Sub AssertBitmapShowsPixels(ByVal cam As Camera)
        Dim bmp As Bitmap = cam.GetBitmap()
        Assert.Equal(New Size(cam.CameraXSize, cam.CameraYSize), bmp.Size)
        ' Starting at 1 matches the driver's own Math.Max(1, max), so an all-zero frame never
        ' divides by zero.
        Dim nMax As Integer = 1
        For y As Integer = 0 To cam.CameraYSize - 1
            For x As Integer = 0 To cam.CameraXSize - 1
                nMax = Math.Max(nMax, cam.Pixel(x, y))
            Next
        Next
        ' Below 256, each value maps to a distinct grey level. The floor of 20 keeps a nearly
        ' black frame from passing, and comparing it to the bitmap then checks every unpacked
        ' pixel; for example, 10 with a maximum of 200 gives 10 * 255 \ 200 = 12.
        Assert.InRange(nMax, 20, 255)
        For y As Integer = 0 To cam.CameraYSize - 1
            For x As Integer = 0 To cam.CameraXSize - 1
                ' The driver writes the same grey into all three channels, so red alone is enough.
                If cam.Pixel(x, y) * 255 \ nMax <> bmp.GetPixel(x, y).R Then Assert.True(False, String.Format("Pixel({0}, {1})", x, y))
            Next
        Next
    End Sub

    ''' <summary>
    ''' The header cards by keyword, and the pixels (x, y), of a FITS file.
    ''' </summary>
    Private Shared Function ReadFits(ByVal sPath As String, ByVal cards As Dictionary(Of String, String)) As Integer(,)
        Dim bytes As Byte() = IO.File.ReadAllBytes(sPath)
        Assert.Equal(0, bytes.Length Mod 2880)
        Dim nCards As Integer = 0
        Do
            Dim sCard As String = Text.Encoding.ASCII.GetString(bytes, 80 * nCards, 80)
            nCards += 1
            If sCard.TrimEnd() = "END" Then Exit Do
            ' The keyword is columns 1 to 8 and the value starts after "= " at column 11. A
            ' repeated keyword keeps its last value.
            cards(sCard.Substring(0, 8).Trim()) = sCard.Substring(10).Trim()
        Loop
        ' Pixels start at the next 2880-byte boundary after the cards. The writer's 12 cards take
        ' 960 bytes, so data begins at byte 2880.
        Dim nStart As Integer = ((80 * nCards + 2879) \ 2880) * 2880
        Dim nWidth As Integer = cards("NAXIS1")
        Dim pixels(nWidth - 1, CInt(cards("NAXIS2")) - 1) As Integer
        For y As Integer = 0 To pixels.GetLength(1) - 1
            For x As Integer = 0 To nWidth - 1
                Dim i As Integer = nStart + 2 * (y * nWidth + x)
                ' The big-endian pair is swapped before BitConverter reads it, which assumes a
                ' little-endian machine.
                pixels(x, y) = BitConverter.ToInt16({bytes(i + 1), bytes(i)}, 0)
            Next
        Next
        Return pixels
    End Function

    <Fact>
    Public Sub ListsTheImagers()
        Dim cam As Camera = NewCamera("First,ICX285AL,40,30;Second,ICX254AL,20,16")
        Dim sDevices() As String = Nothing

        Assert.Equal(2, cam.NumCameras)
        Assert.True(cam.GetDeviceList(sDevices))
        Assert.Equal({"First", "Second"}, sDevices)
    End Sub

    <Fact>
    Public Sub IdentifiesEachCcdOfTheTableAndNoImagerPastTheLast()
        ' ICX000 is in no table, so the model falls back to "Unknown CCD" plus the CCD name.
        Dim sCCDs() As String = {"ICX404AK", "ICX254AL", "ICX285AQ", "ICX285AL", "ICX429AKL", "ICX429ALL", "ICX000"}
        Dim sModels() As String = {"Color DSI 1", "DSI Pro 1", "Color DSI 3", "DSI Pro 3", "Color DSI 2", "DSI Pro 2", "Unknown CCD ICX000"}
        Dim cam As Camera = NewCamera(String.Join(";", sCCDs.Select(Function(s) "Imager " & s & "," & s & ",8,6")))
        Dim nWidth, nHeight As Integer
        Dim sCCDType As String = "", sMeadeModel As String = "", sMeadeName As String = ""

        For I As Integer = 0 To sCCDs.Length - 1
            Assert.True(cam.GetCCDInfo(I, nWidth, nHeight, sCCDType, sMeadeModel, sMeadeName))
            Assert.Equal({sCCDs(I), sModels(I), "Imager " & sCCDs(I)}, {sCCDType, sMeadeModel, sMeadeName})
            Assert.Equal({8, 6}, {nWidth, nHeight})
        Next
        ' An index one past the last imager returns False rather than throwing.
        Assert.False(cam.GetCCDInfo(sCCDs.Length, nWidth, nHeight, sCCDType, sMeadeModel, sMeadeName))
    End Sub

    <Fact>
    Public Sub ConnectsDisconnectsAndRefusesABadIndex()
        Dim cam As Camera = NewCamera("First,ICX285AL,40,30")

        Assert.True(cam.Connect(0))
        Assert.Equal({40, 30}, {cam.CameraXSize, cam.CameraYSize})
        Assert.Equal("HighSpeed", cam.DsiBusSpeed)
        cam.Disconnect()
        ' After Disconnect, the bus speed reads "Error" instead of a stale value.
        Assert.Equal("Error", cam.DsiBusSpeed)

        ' The test expects an index that is too high to fail quietly, and a negative one to set
        ' HadFatalError with the "DSI Connect Failed: " prefix.
        Assert.False(cam.Connect(1))
        Assert.False(cam.HadFatalError)
        Assert.False(cam.Connect(-1))
        Assert.True(cam.HadFatalError)
        Assert.StartsWith("DSI Connect Failed: ", cam.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub ReadsTheWholeFrameAsSoonAsImageReadyAndShowsItAsABitmap()
        Dim cam As Camera = ConnectedCamera(Nothing)
        cam.OverrideDefaultSettings = True
        cam.DsiGain = 0.5
        cam.DsiOffset = 0.0

        Expose(cam, 0.01)
        ' Pixel(1359, 1023) is the last pixel of the default sensor. Its ramp is (9513 + 13299)
        ' Mod 1000 = 812, so with device gain 32 and offset 0 it comes to 2 + 40.6, which rounds
        ' to 43.
        Dim nLast As Integer = cam.Pixel(1359, 1023)

        Assert.NotEqual(0, nLast)
        Assert.Equal(nLast, cam.Pixel(1359, 1023))
        AssertBitmapShowsPixels(cam)
    End Sub

    <Fact>
    Public Sub UnpacksTheTwoFieldsOfAnInterlacedCcd()
        Dim cam As Camera = ConnectedCamera("Pro,ICX254AL,64,49")
        Expose(cam, 0.01)

        AssertBitmapShowsPixels(cam)
    End Sub

    <Fact>
    Public Sub SendsTheStoredModesOnlyWithOverrideDefaultSettings()
        Dim cam As Camera = ConnectedCamera("First,ICX285AL,40,30")
        Dim sSettings As String = ""
        cam.DsiGain = 0.5
        cam.DsiOffset = 0.2
        cam.DsiReadoutDelay = 5

        ' The modes are set again on each pass because each exposure changes what reads back.
        For Each bOverride As Boolean In {False, True}
            cam.OverrideDefaultSettings = bOverride
            cam.DsiReadoutMode = 2
            cam.DsiReadoutSpeed = 0
            cam.DsiVddMode = 2
            cam.DsiFlushMode = 2
            cam.DsiExposureMode = 2
            Expose(cam, 0.01)

            Assert.True(cam.ReadDsiSettings(sSettings))
            ' The readback is quantised by the device: 0.5 of 63 rounds to 32, and 0.2 of 255 is
            ' 51.
            Assert.Equal({32 / 63.0, 51 / 255.0, 5}, {cam.DsiGain, cam.DsiOffset, cam.DsiReadoutDelay})
            ' 0.01 s is stored as 100 in units of 1/10000 s.
            Assert.Contains("ExposureTime = 100", sSettings)
            ' The new-image event puts the readout mode back to TimedNormal either way.
            Assert.Equal(1, cam.DsiReadoutMode)
            If bOverride Then
                Assert.Equal({0, 2, 2, 2}, {cam.DsiReadoutSpeed, cam.DsiVddMode, cam.DsiFlushMode, cam.DsiExposureMode})
            Else
                ' Without OverrideDefaultSettings, the test expects the Camera's defaults to be
                ' sent in place of the stored modes.
                Assert.Equal({1, 1, 0, 1}, {cam.DsiReadoutSpeed, cam.DsiVddMode, cam.DsiFlushMode, cam.DsiExposureMode})
            End If
        Next
    End Sub

    <Fact>
    Public Sub SavesTheRegionAsFitsAndLeavesWhatRunsPastTheSensorEdgeZero()
        Dim cam As Camera = ConnectedCamera("First,ICX285AL,40,30")
        Dim sPath As String = IO.Path.GetTempFileName()
        Dim cards As New Dictionary(Of String, String)
        Expose(cam, 0.01)
        cam.NumX = 10
        cam.NumY = 8
        ' The test expects binning 2 to appear only in XBINNING and YBINNING. NAXIS1 and NAXIS2
        ' stay at NumX and NumY, which are 10 and 8.
        cam.Bin = 2

        ' The second region starts at (35, 26) on a 40 by 30 sensor, so only columns 35 to 39 and
        ' rows 26 to 29 lie on it.
        For Each nStart As Integer() In {({5, 4}), ({35, 26})}
            cam.StartX = nStart(0)
            cam.StartY = nStart(1)
            Assert.True(cam.SaveImage(sPath, 0.01))
            Dim pixels(,) As Integer = ReadFits(sPath, cards)

            Assert.Equal({"T", "16", "2", "10", "8", "0.01", "2", "2"}, {"SIMPLE", "BITPIX", "NAXIS", "NAXIS1", "NAXIS2", "EXPTIME", "XBINNING", "YBINNING"}.Select(Function(k) cards(k)))
            For y As Integer = 0 To 7
                For x As Integer = 0 To 9
                    Dim bOnSensor As Boolean = nStart(0) + x < 40 AndAlso nStart(1) + y < 30
                    ' Saved pixel (x, y) is compared to the unbinned Pixel at start plus offset,
                    ' and off-sensor pixels must be 0.
                    Assert.Equal(If(bOnSensor, cam.Pixel(nStart(0) + x, nStart(1) + y), 0), pixels(x, y))
                Next
            Next
        Next
        IO.File.Delete(sPath)
    End Sub

    <Fact>
    Public Sub ResetsTheDeviceAndListsItsModes()
        Dim cam As Camera = ConnectedCamera("First,ICX285AL,40,30")
        Dim sSettings As String = ""
        Expose(cam, 0.01)

        ' After the reset, the device gain is back to 0, so DsiGain reads 0.0.
        Assert.True(cam.ResetDsi())
        Assert.True(cam.ReadDsiSettings(sSettings))
        Assert.Equal(0.0, cam.DsiGain)
        Assert.Contains("Gain = 0", sSettings)

        Assert.Equal({"Polled = 0", "TimedNormal = 1", "TimedOverlap = 2", "Speed2 = 3"}, cam.GetReadoutModes)
        Assert.Equal({"Speed1 = 0", "Speed2 = 1"}, cam.GetReadoutSpeeds)
        Assert.Equal({"AlwaysOn = 0", "Auto = 1", "OnOff = 2"}, cam.GetVddModes)
        Assert.Equal({"None = 0", "Auto = 1", "Always = 2"}, cam.GetFlushModes)
        ' Unlike the enum, which starts at 1, the exposure-mode list has an extra "Not Used = 0"
        ' entry.
        Assert.Equal({"Not Used = 0", "UniDirectional = 1", "BiDirectional = 2"}, cam.GetExposureModes)
    End Sub
End Class
