' Stand-in for Meade's DSI imager driver: the DSI imager class and its device. It simulates a camera
' and drives no hardware. The attached imagers come from the setting DSI_IMAGERS, entries split by
' ";", each "name,CCD,width,height"; unset, one DSI Pro III (ICX285AL, 1360 by 1024) is attached.

Public Class DSI
    Inherits AImager

    Public dsi As DsiDevice

    Public Enum DsiReadoutMode
        Polled = 0
        TimedNormal = 1
        TimedOverlap = 2
        Speed2 = 3
    End Enum

    Public Enum DsiReadoutSpeed
        Speed1 = 0
        Speed2 = 1
    End Enum

    Public Enum DsiVddMode
        AlwaysOn = 0
        Auto = 1
        OnOff = 2
    End Enum

    Public Enum DsiFlushMode
        None = 0
        Auto = 1
        Always = 2
    End Enum

    Public Enum DsiExposureMode
        UniDirectional = 1
        BiDirectional = 2
    End Enum

    Public Enum DsiBusSpeed
        FullSpeed = 0
        HighSpeed = 1
    End Enum

    Public Sub New()
        dsi = New DsiDevice(Me)
    End Sub

    Friend Shared Function Attached() As String()()
        Dim sSetting As String = Environment.GetEnvironmentVariable("DSI_IMAGERS")
        If String.IsNullOrEmpty(sSetting) Then sSetting = "DSI Pro III,ICX285AL,1360,1024"
        Return sSetting.Split(";"c).Select(Function(s) s.Split(","c)).ToArray()
    End Function

    Public Function ImagerList() As String()
        Return Util.GetDeviceNames()
    End Function

    Public Overrides Sub InitImager(ByVal sName As String)
        For Each sEntry As String() In Attached()
            If sEntry(0) = sName Then
                Name = sName
                CCDNumber = sEntry(1)
                dsi.ImgWidth = CInt(sEntry(2))
                dsi.ImgHeight = CInt(sEntry(3))
                ImagerStatus = ImagerStatusType.Connected
                Return
            End If
        Next
    End Sub

    Public Class DsiDevice
        Private m_Imager As DSI
        ''' <summary>
        ''' The last frame's two fields, freed at the next GetImage.
        ''' </summary>
        Private m_pData As IntPtr
        Private m_pData2 As IntPtr

        Public Property ImgWidth As Integer
        Public Property ImgHeight As Integer
        Public Property Gain As Integer
        Public Property Offset As Integer
        ''' <summary>
        ''' In 1/10000 s.
        ''' </summary>
        Public Property ExposureTime As UInteger
        Public Property NormalModeReadoutDelay As Integer
        Public Property ReadoutMode As DsiReadoutMode
        Public Property ReadoutSpeed As DsiReadoutSpeed
        Public Property FlushMode As DsiFlushMode
        Public Property ExposureMode As DsiExposureMode
        Public Property VddMode As DsiVddMode
        Public Property CleanMode As Integer

        Friend Sub New(ByVal imager As DSI)
            m_Imager = imager
            ResetDevice()
        End Sub

        ''' <summary>
        ''' The simulated camera sits on USB 2.0.
        ''' </summary>
        Public ReadOnly Property BusSpeed As DsiBusSpeed
            Get
                Return DsiBusSpeed.HighSpeed
            End Get
        End Property

        Public Function IsOpen() As Boolean
            Return m_Imager.ImagerStatus = ImagerStatusType.Connected
        End Function

        Public Function WasRemoved() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Back to the power-on settings.
        ''' </summary>
        Public Sub ResetDevice()
            Gain = 0
            Offset = 0
            ExposureTime = 0
            NormalModeReadoutDelay = 0
            ReadoutMode = DsiReadoutMode.Polled
            ReadoutSpeed = DsiReadoutSpeed.Speed1
            FlushMode = DsiFlushMode.None
            ExposureMode = DsiExposureMode.UniDirectional
            VddMode = DsiVddMode.AlwaysOn
            CleanMode = 0
        End Sub

        Public Function GetDriverSettings() As String
            Return String.Join(Environment.NewLine, {"Gain = " & Gain, "Offset = " & Offset, _
                "ExposureTime = " & ExposureTime, "NormalModeReadoutDelay = " & NormalModeReadoutDelay, _
                "ReadoutMode = " & ReadoutMode.ToString, "ReadoutSpeed = " & ReadoutSpeed.ToString, _
                "FlushMode = " & FlushMode.ToString, "ExposureMode = " & ExposureMode.ToString, _
                "VddMode = " & VddMode.ToString, "CleanMode = " & CleanMode})
        End Function

        ''' <summary>
        ''' The simulated sky: a diagonal ramp that grows with the exposure time and the gain, on a
        ''' bias set by Offset, with a small fixed pattern so that a dark frame is not flat.
        ''' </summary>
        Private Function SimulatedPixel(ByVal x As Integer, ByVal y As Integer) As Integer
            Dim nRamp As Integer = (x * 7 + y * 13) Mod 1000
            Dim dSignal As Double = nRamp * (ExposureTime / 10000.0) * (1 + Gain / 8.0)
            Return Math.Max(0, Math.Min(65535, CInt(Offset * 16 + nRamp Mod 10 + dSignal)))
        End Function

        ''' <summary>
        ''' Waits out the exposure and hands back the frame as big-endian 16-bit words: each line
        ''' nStride words long with its pixels from word nLineStart, after nSkipLines lines. An
        ''' interlaced CCD gives frame line y at field line nSkipLines \ 2 + y \ 2, in pData2 for an
        ''' even y and one line further on in pData for an odd y; a progressive one gives it at line
        ''' nSkipLines + y of pData2, and no lines in pData.
        ''' </summary>
        Public Sub GetImage(ByRef pData As IntPtr, ByRef pData2 As IntPtr, ByRef nStride As Integer, _
            ByRef nLines As Integer, ByRef nLines2 As Integer, ByRef nBins As Integer, ByRef nExtra As Integer, _
            ByRef nLineLength As Integer, ByRef nLineCount As Integer, ByRef nLineStart As Integer, ByRef nSkipLines As Integer)
            Thread.Sleep(CInt(ExposureTime \ 10))

            Dim bInterlaced As Boolean = Array.IndexOf({"ICX404AK", "ICX254AL", "ICX429AKL", "ICX429ALL"}, m_Imager.CCDNumber) >= 0
            nStride = ImgWidth + 4
            nLineStart = 2
            nSkipLines = 3
            nLineLength = ImgWidth
            nLineCount = ImgHeight
            nBins = 1
            nExtra = 0
            If bInterlaced Then
                nLines = nSkipLines \ 2 + ImgHeight \ 2 + 1
                nLines2 = nSkipLines \ 2 + (ImgHeight + 1) \ 2
            Else
                nLines = 0
                nLines2 = nSkipLines + ImgHeight
            End If

            Dim frame(ImgWidth * ImgHeight - 1) As Integer
            Dim fields As Byte()() = {New Byte(2 * nStride * nLines2 - 1) {}, New Byte(2 * nStride * nLines - 1) {}}
            For y As Integer = 0 To ImgHeight - 1
                Dim nField As Integer = If(bInterlaced, y Mod 2, 0)
                Dim nLine As Integer = If(bInterlaced, nSkipLines \ 2 + y \ 2 + nField, nSkipLines + y)
                For x As Integer = 0 To ImgWidth - 1
                    Dim nValue As Integer = SimulatedPixel(x, y)
                    Dim i As Integer = 2 * (nLine * nStride + nLineStart + x)
                    frame(y * ImgWidth + x) = nValue
                    fields(nField)(i) = nValue >> 8
                    fields(nField)(i + 1) = nValue And 255
                Next
            Next

            Marshal.FreeHGlobal(m_pData)
            Marshal.FreeHGlobal(m_pData2)
            m_pData2 = Marshal.AllocHGlobal(fields(0).Length)
            Marshal.Copy(fields(0), 0, m_pData2, fields(0).Length)
            m_pData = Marshal.AllocHGlobal(fields(1).Length)
            Marshal.Copy(fields(1), 0, m_pData, fields(1).Length)
            pData = m_pData
            pData2 = m_pData2

            m_Imager.RaiseNewImage(New Meade.Imaging.MeadeImage With {.TheBitmap = GreyBitmap(frame)})
        End Sub

        ''' <summary>
        ''' The frame in 8-bit grey, scaled so that its brightest pixel is white.
        ''' </summary>
        Private Function GreyBitmap(ByVal frame As Integer()) As Bitmap
            Dim bmp As New Bitmap(ImgWidth, ImgHeight, PixelFormat.Format24bppRgb)
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, ImgWidth, ImgHeight), ImageLockMode.WriteOnly, PixelFormat.Format24bppRgb)
            Dim nMax As Integer = Math.Max(1, frame.Max())
            Dim rgb(data.Stride * ImgHeight - 1) As Byte
            For y As Integer = 0 To ImgHeight - 1
                For x As Integer = 0 To ImgWidth - 1
                    Dim nGrey As Byte = frame(y * ImgWidth + x) * 255 \ nMax
                    For c As Integer = 0 To 2
                        rgb(y * data.Stride + 3 * x + c) = nGrey
                    Next
                Next
            Next
            Marshal.Copy(rgb, 0, data.Scan0, rgb.Length)
            bmp.UnlockBits(data)
            Return bmp
        End Function
    End Class
End Class
