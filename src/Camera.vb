Imports System
Imports System.Threading
Imports System.Drawing

Imports Dsi
Imports Win32
Imports Meade.Imager

Public Class Camera
    ''' <summary>
    ''' GetImage rebuilds m_imgBuffer only while this is False.
    ''' </summary>
    Dim m_bIsColor As Boolean = False

    'Meade DSI object
    Dim m_util As Util = Nothing
    ''' <summary>
    ''' Imager names returned by the constructor's DSI.ImagerList call. Its length sets
    ''' m_nImagerCount and bounds the index that Connect accepts.
    ''' </summary>
    Dim m_sDeviceList() As String
    ''' <summary>
    ''' Holds one imager per entry of m_sDeviceList, each initialised in the constructor.
    ''' m_nCameraIndex selects the one that every other method talks to.
    ''' </summary>
    Dim m_DsiDevs() As AImager = Nothing
    ''' <summary>
    ''' The capture thread sets this flag once the image is in m_imgBuffer. Assigning True stores -1,
    ''' so ImageReady tests for non-zero rather than for 1.
    ''' </summary>
    Dim m_bImageReady As Integer = 0 '0 = No, -1 = True
    ''' <summary>
    ''' Latest image delivered by the new-image event. GetBitmap returns its bitmap, while Pixel
    ''' reads m_imgBuffer instead.
    ''' </summary>
    Dim m_CurrentImage As Meade.Imaging.MeadeImage
    Dim m_EvenPtr As IntPtr
    Dim m_OddPtr As IntPtr
    ''' <summary>
    ''' Starts with two elements, so before the first capture any Pixel read past index 1 fails and
    ''' is logged. GetImage replaces it with nLineLength * (nLineCount + 1) + 1 entries, one 16-bit sample
    ''' per element.
    ''' </summary>
    Dim m_imgBuffer(1) As Integer
    ''' <summary>
    ''' A fraction scaled to the device range. GetImage sends m_dGain * 63 and ReadDsiSettings
    ''' divides by 63, so 1.0 corresponds to device gain 63.
    ''' </summary>
    Dim m_dGain As Double = 1.0
    ''' <summary>
    ''' Uses the same scheme with 255, so an offset of 0.2 is sent as 51.
    ''' </summary>
    Dim m_dOffset As Double = 0.0
    Dim m_Fastmode As Boolean = True
    ''' <summary>
    ''' Sent as NormalModeReadoutDelay on every capture, whatever OverrideDefaultSettings says.
    ''' </summary>
    Dim m_nReadoutDelay As Integer = 2
    Dim m_bConnected As Boolean = False

    'Connection dets
    Dim m_nBinning As Integer = 1
    ''' <summary>
    ''' StartX, StartY, NumX and NumY only choose the region that SaveImage copies to the file. A
    ''' capture always fills the whole buffer.
    ''' </summary>
    Dim m_nStartX As Integer = 0
    Dim m_nStartY As Integer = 0
    Dim m_nNumX As Integer = 100
    Dim m_nNumY As Integer = 100
    ''' <summary>
    ''' Set from the device's image size in Connect. Pixel uses it as the row stride.
    ''' </summary>
    Dim m_nPixelsWidth As Integer = 100
    Dim m_nPixelsHeight As Integer = 100

    'Temp Settings
    Dim m_bOverrideDefaultSettings As Boolean = False
    Dim m_bCcdVdd As Boolean = False
    Dim m_bCleanMode As Boolean = False
    ''' <summary>
    ''' These mode settings reach the device only when OverrideDefaultSettings is True; otherwise
    ''' GetImage sends fixed values. ReadDsiSettings overwrites them from the device.
    ''' </summary>
    Dim m_nReadoutMode As Dsi.DsiReadoutMode = Dsi.DsiReadoutMode.TimedNormal
    Dim m_nReadoutSpeed As Dsi.DsiReadoutSpeed = Dsi.DsiReadoutSpeed.Speed2
    Dim m_nVddMode As Dsi.DsiVddMode = Dsi.DsiVddMode.AlwaysOn
    Dim m_nFlushMode As Dsi.DsiFlushMode = Dsi.DsiFlushMode.None
    Dim m_nExposureMode As Dsi.DsiExposureMode = Dsi.DsiExposureMode.UniDirectional

    'Error Reporting
    Dim _HadFatalError As Boolean = False
    ''' <summary>
    ''' Holds the message from the most recent HandleException call. The constructor clears it,
    ''' while Connect resets only the error flag.
    ''' </summary>
    Dim _LastErrorMessage As String = ""

    ''' <summary>
    ''' Number of imagers found by the constructor. It stays 0 if the listing threw.
    ''' </summary>
    Dim m_nImagerCount As Integer = 0

    ''' <summary>
    ''' GetCCDInfo sets this from the CCD identifier string. It stays Unknown when the string
    ''' matches none of the cases.
    ''' </summary>
    Dim m_Model As enumMeadeCameraType = enumMeadeCameraType.Unknown
    ''' <summary>
    ''' -1 means no camera is selected. Methods that index m_DsiDevs with it fail inside their Try
    ''' blocks and report through HandleException.
    ''' </summary>
    Dim m_nCameraIndex As Integer = -1
    ''' <summary>
    ''' TakeRawImage hands this to the capture thread, which reads it once when it starts.
    ''' </summary>
    Dim m_dDuration As Double = 0

    ''' <summary>
    ''' When True, GetImage sends the stored readout, speed, flush, exposure and Vdd modes. When
    ''' False, it sends its own fixed choices and picks the readout mode from the exposure length.
    ''' </summary>
    Public Property OverrideDefaultSettings() As Boolean
        Get
            Return m_bOverrideDefaultSettings
        End Get
        Set(ByVal value As Boolean)
            m_bOverrideDefaultSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the bus speed from the selected imager. With no camera connected the index is -1, the
    ''' lookup throws and the text "Error" is returned.
    ''' </summary>
    Public ReadOnly Property DsiBusSpeed() As String
        Get
            Try
                Dim dev As DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), DSI).dsi

                Return dev.BusSpeed.ToString
            Catch ex As Exception
                Return "Error"
            End Try
        End Get
    End Property

    Public Property DsiCcdVdd() As Boolean
        Get
            Return m_bCcdVdd
        End Get
        Set(ByVal value As Boolean)
            m_bCcdVdd = value
        End Set
    End Property

    Public Property DsiCleanMode() As Boolean
        Get
            Return m_bCleanMode
        End Get
        Set(ByVal value As Boolean)
            m_bCleanMode = value
        End Set
    End Property

    ''' <summary>
    ''' Takes and returns the enum as an Integer. The setter casts without checking that the value
    ''' is a defined member.
    ''' </summary>
    Public Property DsiReadoutMode() As Integer
        Get
            Return m_nReadoutMode
        End Get
        Set(ByVal value As Integer)
            m_nReadoutMode = CType(value, Dsi.DsiReadoutMode)
        End Set
    End Property

    ''' <summary>
    ''' Each entry pairs a mode name with the integer a caller passes to DsiReadoutMode.
    ''' </summary>
    Public ReadOnly Property GetReadoutModes() As String()
        Get
            Dim sModes(3) As String

            sModes(0) = Dsi.DsiReadoutMode.Polled.ToString & " = 0"
            sModes(1) = Dsi.DsiReadoutMode.TimedNormal.ToString & " = 1"
            sModes(2) = Dsi.DsiReadoutMode.TimedOverlap.ToString & " = 2"
            sModes(3) = Dsi.DsiReadoutMode.Speed2.ToString & " = 3"

            Return sModes
        End Get
    End Property

    Public Property DsiReadoutSpeed() As Integer
        Get
            Return m_nReadoutSpeed
        End Get
        Set(ByVal value As Integer)
            m_nReadoutSpeed = CType(value, Dsi.DsiReadoutSpeed)
        End Set
    End Property

    Public ReadOnly Property GetReadoutSpeeds() As String()
        Get
            ' Two entries, labelled 0 and 1, for use with the DsiReadoutSpeed setter.
            Dim sModes(1) As String

            sModes(0) = Dsi.DsiReadoutSpeed.Speed1.ToString & " = 0"
            sModes(1) = Dsi.DsiReadoutSpeed.Speed2.ToString & " = 1"

            Return sModes
        End Get
    End Property

    Public Property DsiVddMode() As Integer
        Get
            Return m_nVddMode
        End Get
        Set(ByVal value As Integer)
            m_nVddMode = CType(value, Dsi.DsiVddMode)
        End Set
    End Property

    Public ReadOnly Property GetVddModes() As String()
        Get
            Dim sModes(2) As String

            sModes(0) = Dsi.DsiVddMode.AlwaysOn.ToString & " = 0"
            sModes(1) = Dsi.DsiVddMode.Auto.ToString & " = 1"
            sModes(2) = Dsi.DsiVddMode.OnOff.ToString & " = 2"

            Return sModes
        End Get
    End Property

    Public Property DsiFlushMode() As Integer
        Get
            Return m_nFlushMode
        End Get
        Set(ByVal value As Integer)
            m_nFlushMode = CType(value, Dsi.DsiFlushMode)
        End Set
    End Property

    Public ReadOnly Property GetFlushModes() As String()
        Get
            Dim sModes(2) As String

            sModes(0) = Dsi.DsiFlushMode.None.ToString & " = 0"
            sModes(1) = Dsi.DsiFlushMode.Auto.ToString & " = 1"
            sModes(2) = Dsi.DsiFlushMode.Always.ToString & " = 2"

            Return sModes
        End Get
    End Property

    Public Property DsiExposureMode() As Integer
        Get
            Return m_nExposureMode
        End Get
        Set(ByVal value As Integer)
            m_nExposureMode = CType(value, Dsi.DsiExposureMode)
        End Set
    End Property

    Public ReadOnly Property GetExposureModes() As String()
        Get
            Dim sModes(2) As String

            ' Index 0 is a placeholder label, so the two exposure modes appear as 1 and 2.
            sModes(0) = "Not Used = 0"
            sModes(1) = Dsi.DsiExposureMode.UniDirectional.ToString & " = 1"
            sModes(2) = Dsi.DsiExposureMode.BiDirectional.ToString & " = 2"

            Return sModes
        End Get
    End Property

    Public Property DsiReadoutDelay() As Integer
        Get
            Return m_nReadoutDelay
        End Get
        Set(ByVal value As Integer)
            m_nReadoutDelay = value
        End Set
    End Property

    Public Property DsiGain() As Double
        Get
            Return m_dGain
        End Get
        Set(ByVal Value As Double)
            m_dGain = Value
        End Set
    End Property

    Public Property DsiOffset() As Double
        Get
            Return m_dOffset
        End Get
        Set(ByVal Value As Double)
            m_dOffset = Value
        End Set
    End Property

    ''' <summary>
    ''' Not range-checked. MaxBin reports 1, and only SaveImage uses this value, as the file's X and
    ''' Y binning.
    ''' </summary>
    Public Property Bin() As Integer
        Get
            Return m_nBinning
        End Get
        Set(ByVal Value As Integer)
            m_nBinning = Value
        End Set
    End Property

    Public Property StartX() As Integer
        Get
            Return m_nStartX
        End Get
        Set(ByVal Value As Integer)
            m_nStartX = Value
        End Set
    End Property

    Public Property StartY() As Integer
        Get
            Return m_nStartY
        End Get

        Set(ByVal Value As Integer)
            m_nStartY = Value
        End Set
    End Property

    Public Property NumX() As Integer
        Get
            Return m_nNumX
        End Get
        Set(ByVal Value As Integer)
            m_nNumX = Value
        End Set
    End Property

    Public Property NumY() As Integer
        Get
            Return m_nNumY
        End Get
        Set(ByVal Value As Integer)
            m_nNumY = Value
        End Set
    End Property

    Public ReadOnly Property CameraXSize() As Integer
        Get
            Return m_nPixelsWidth
        End Get
    End Property

    Public ReadOnly Property CameraYSize() As Integer
        Get
            Return m_nPixelsHeight
        End Get
    End Property

    ''' <summary>
    ''' Fixed at 1, since the capture path has no binning step.
    ''' </summary>
    Public ReadOnly Property MaxBin() As Integer
        Get
            Return 1
        End Get
    End Property

    ''' <summary>
    ''' Row-major lookup that uses the sensor width from Connect as the stride: with a width of 100,
    ''' Pixel(3, 2) reads element 203. An index outside the buffer is caught and printed, and the
    ''' getter then returns 0, the Integer default.
    ''' </summary>
    Default Public Property Pixel(ByVal nX As Integer, ByVal nY As Integer) As Integer
        Get
            Try
                Return m_imgBuffer(nY * m_nPixelsWidth + nX)
            Catch ex As Exception
                Console.WriteLine("Meade Error Reading Camera.Pixel({0},{1}): {2}", nX, nY, ex.Message)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Try
                m_imgBuffer(nY * m_nPixelsWidth + nX) = Value
            Catch ex As Exception
                Console.WriteLine("Meade Error Writing Camera.Pixel({0},{1}): {2}", nX, nY, ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Becomes True after any HandleException call and stays so until Connect or the constructor
    ''' clears it. Callers polling ImageReady should check it once the capture finishes.
    ''' </summary>
    Public ReadOnly Property HadFatalError() As Boolean
        Get
            Return _HadFatalError
        End Get
    End Property

    Public ReadOnly Property LastErrorMessage() As String
        Get
            Return _LastErrorMessage
        End Get
    End Property

    'Return the number of cameras we created in the New routine
    Public ReadOnly Property NumCameras() As Integer
        Get
            Return m_nImagerCount
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the attached imagers and initialises one DSI object per name, so NumCameras and
    ''' GetCCDInfo work before Connect. Any exception stops the loop and sets HadFatalError, leaving
    ''' later entries unset.
    ''' </summary>
    Public Sub New()
        Try
            m_util = New Util
            Dim oDsi As New DSI
            m_sDeviceList = oDsi.ImagerList()

            m_nImagerCount = m_sDeviceList.Length

            ' ReDim takes an upper bound, so the array gets m_nImagerCount + 1 slots. Only slots 0
            ' to m_nImagerCount - 1 are filled.
            ReDim m_DsiDevs(m_nImagerCount)

            For I As Integer = 0 To m_nImagerCount - 1
                m_DsiDevs(I) = New DSI
                m_DsiDevs(I).InitImager(m_sDeviceList(I))
            Next

            _HadFatalError = False
            _LastErrorMessage = ""
        Catch ex As Exception
            HandleException("Error creating DSI device: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Records the failure in _HadFatalError and _LastErrorMessage and can show a foreground
    ''' critical message box. It does not rethrow, so every caller falls through to its False
    ''' return.
    ''' </summary>
    Private Sub HandleException(ByVal sMsg As String, ByVal bThrow As Boolean, Optional ByVal bMsgBox As Boolean = False)
        _HadFatalError = True
        _LastErrorMessage = sMsg
        If bMsgBox Then MsgBox(sMsg, vbMsgBoxSetForeground Or vbCritical)
    End Sub

    ''' <summary>
    ''' Gets names through the shared Util.GetDeviceNames call, independently of the list the
    ''' constructor cached.
    ''' </summary>
    Public Function GetDeviceList(ByRef Devices() As String) As Boolean

        Try
            Devices = Util.GetDeviceNames
            Return True
        Catch ex As Exception
            HandleException("Error getting DSI device names: " & ex.Message, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Fills the size and names for one imager and, as a side effect, sets m_Model; GetImage calls
    ''' it before every capture. Returns False without touching the outputs when nCameraIndex is at
    ''' or beyond the imager count.
    ''' </summary>
    Public Function GetCCDInfo(ByVal nCameraIndex As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer, _
    ByRef sCCDType As String, ByRef sMeadeModel As String, ByRef sMeadeName As String) As Boolean
        Try
            If (nCameraIndex < m_nImagerCount) Then
                Dim dev As DsiDevice = DirectCast(m_DsiDevs(nCameraIndex), DSI).dsi

                nWidth = dev.ImgWidth
                nHeight = dev.ImgHeight
                sCCDType = m_DsiDevs(nCameraIndex).CCDNumber
                sMeadeName = m_DsiDevs(nCameraIndex).Name

                m_Model = enumMeadeCameraType.Unknown

                ' Exact, case-sensitive match on the CCD identifier. Any other string leaves
                ' m_Model as Unknown and is reported inside sMeadeModel.
                Select Case sCCDType
                    Case "ICX404AK"
                        m_Model = enumMeadeCameraType.ColorDsi1
                        sMeadeModel = "Color DSI 1"

                    Case "ICX254AL"
                        m_Model = enumMeadeCameraType.ProDsi1
                        sMeadeModel = "DSI Pro 1"

                    Case "ICX285AQ"
                        m_Model = enumMeadeCameraType.ColorDsi3
                        sMeadeModel = "Color DSI 3"

                    Case "ICX285AL"
                        m_Model = enumMeadeCameraType.ProDsi3
                        sMeadeModel = "DSI Pro 3"

                    Case "ICX429AKL"
                        m_Model = enumMeadeCameraType.ColorDsi2
                        sMeadeModel = "Color DSI 2"

                    Case "ICX429ALL"
                        m_Model = enumMeadeCameraType.ProDsi2
                        sMeadeModel = "DSI Pro 2"

                    Case Else
                        sMeadeModel = "Unknown CCD " & sCCDType
                End Select

                Return (True)
            End If
        Catch ex As Exception
            HandleException("Error getting DSI CCD information: " & ex.Message, False)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Selects an imager, takes its image size for Pixel and SaveImage, and subscribes to its
    ''' new-image event. Only the upper bound is tested; a negative index throws inside the Try, and
    ''' the catch sets the index back to -1.
    ''' </summary>
    Public Function Connect(ByVal nIndex As Integer) As Boolean
        Try
            If (nIndex < m_sDeviceList.Length) Then
                m_nCameraIndex = nIndex

                Dim dev As DsiDevice = DirectCast(m_DsiDevs(nIndex), DSI).dsi

                m_nPixelsHeight = dev.ImgHeight
                m_nPixelsWidth = dev.ImgWidth

                'Add the new image event, once
                RemoveHandler m_DsiDevs(nIndex).OnNewImage, AddressOf DsiNewImageEvent
                AddHandler m_DsiDevs(nIndex).OnNewImage, AddressOf DsiNewImageEvent

                _HadFatalError = False

                Return True
            End If
        Catch ex As Exception
            HandleException("DSI Connect Failed: " & ex.Message, False)
            m_nCameraIndex = -1
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Runs on whatever thread the imager raises its event on. It stores the image, then puts the
    ''' device back to TimedNormal readout, which stays in force until GetImage sets another mode.
    ''' </summary>
    Private Sub DsiNewImageEvent(ByVal Imager As Object, ByVal image As Meade.Imager.ImageEventArgs)
        m_CurrentImage = image.theImage

        Try
            Dim dev As DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), DSI).dsi
            'return readout mode to normal
            dev.ReadoutMode = Dsi.DsiReadoutMode.TimedNormal
        Catch ex As Exception
            HandleException("DsiNewImageEvent: " & ex.Message, False, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing until a new-image event has arrived. The bitmap comes from the device's
    ''' image, not from m_imgBuffer.
    ''' </summary>
    Public Function GetBitmap() As Bitmap
        If Not m_CurrentImage Is Nothing Then
            Return m_CurrentImage.TheBitmap
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only clears the selected index; the imager objects and the event subscription stay in place.
    ''' </summary>
    Public Sub Disconnect()
        m_nCameraIndex = -1
    End Sub

    ''' <summary>
    ''' Starts an asynchronous capture: it checks that the imager is connected, clears the ready
    ''' flag, stores the duration for GetImage and returns at once. Callers then poll ImageReady
    ''' before reading Pixel or saving. Returns False when the imager is not connected or the index
    ''' is invalid.
    ''' </summary>
    Public Function TakeRawImage(ByVal dDuration As Double) As Boolean
        Try
            Dim dev As AImager = m_DsiDevs(m_nCameraIndex)

            If dev.ImagerStatus <> AImager.ImagerStatusType.Connected Then Return False

            ' Cleared before the thread starts, so a poll cannot see the previous capture's ready
            ' state.
            m_bImageReady = 0
            m_dDuration = dDuration

            Dim thdGetter As New Thread(AddressOf GetImage)
            thdGetter.Start()

            Return True

        Catch ex As Exception
            HandleException("Dsi TakeRawImage: " & ex.Message, True, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Pulls the device's current settings into the stored fields and returns the driver's settings
    ''' text. It reverses GetImage's scaling, so device gain 63 and device offset 255 both become
    ''' 1.0. sDriverSettings stays "Error" if any read fails.
    ''' </summary>
    Public Function ReadDsiSettings(ByRef sDriverSettings As String) As Boolean
        Try
            sDriverSettings = "Error"
            Dim dev As DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), DSI).dsi

            m_dGain = dev.Gain / 63.0
            m_dOffset = dev.Offset / 255.0

            m_nReadoutDelay = dev.NormalModeReadoutDelay

            m_nReadoutMode = dev.ReadoutMode
            m_nReadoutSpeed = dev.ReadoutSpeed
            m_nFlushMode = dev.FlushMode
            m_nExposureMode = dev.ExposureMode
            m_nVddMode = dev.VddMode
            ' Any non-zero device value counts as enabled.
            m_bCleanMode = (dev.CleanMode <> 0)

            sDriverSettings = dev.GetDriverSettings()

            Return True
        Catch ex As Exception
            HandleException("Error reading DSI Settings: " & ex.Message, False, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Resets the selected imager only; stored settings and the image buffer are left as they are.
    ''' </summary>
    Public Function ResetDsi() As Boolean
        Try
            Dim dev As DsiDevice = DirectCast(m_DsiDevs(m_nCameraIndex), DSI).dsi

            dev.ResetDevice()

            Return True
        Catch ex As Exception
            HandleException("Error resetting DSI: " & ex.Message, False, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Body of the capture thread that TakeRawImage starts. It validates the imager, pushes
    ''' exposure and readout settings, blocks in dev.GetImage, then unpacks the two returned line
    ''' buffers into m_imgBuffer. Whatever happens, it ends by setting m_bImageReady, so a polling
    ''' caller stops waiting.
    ''' </summary>
    Private Sub GetImage()
        Dim nSource As Integer
        Dim nTarget As Integer

        Try
            ' Scales the stored duration by 10000 into an unsigned count, so 1.5 gives 15000. A
            ' negative duration makes this conversion throw.
            Dim nDuration As UInteger = m_dDuration * 10000.0
            Dim dev As DsiDevice
            Try
                dev = DirectCast(m_DsiDevs(m_nCameraIndex), DSI).dsi
            Catch ex As Exception
                Throw New Exception("GetImage: BAD DSI Device at Index " & m_nCameraIndex & ": " & ex.Message)
            End Try

            Dim sCCDType As String = ""
            Dim sMeadeModel As String = ""
            Dim sMeadeName As String = ""

            ' Called to refresh m_Model and to fail early on a bad index. nTarget and nSource receive
            ' the sizes here but are reused as buffer offsets below.
            If GetCCDInfo(m_nCameraIndex, nTarget, nSource, sCCDType, sMeadeModel, sMeadeName) = False Then
                Throw New Exception("GetImage: Failed to get CCD Info for DSI Device at Index " & m_nCameraIndex)
            End If

            If dev.IsOpen() = False Then
                Throw New Exception("GetImage: DSI device is not open")
            End If
            If dev.WasRemoved() = True Then
                Throw New Exception("GetImage: DSI Device was removed")
            End If


            ' Exposure, gain, offset and delay are sent the same way in both branches; only the
            ' mode settings differ.
            If m_bOverrideDefaultSettings Then  'Use Settings displayed in the settings dialog
                dev.ExposureTime = nDuration
                dev.Gain = m_dGain * 63
                dev.Offset = m_dOffset * 255
                dev.NormalModeReadoutDelay = m_nReadoutDelay

                dev.ReadoutMode = m_nReadoutMode
                dev.ReadoutSpeed = m_nReadoutSpeed
                dev.FlushMode = m_nFlushMode
                dev.ExposureMode = m_nExposureMode
                dev.VddMode = m_nVddMode

            Else

                dev.ExposureTime = nDuration
                dev.Gain = m_dGain * 63
                dev.Offset = m_dOffset * 255
                dev.NormalModeReadoutDelay = m_nReadoutDelay

                ' With the scaling above, durations of 1.0 or more use timed normal readout and
                ' shorter ones use polled readout; 0.5 gives 5000 and so Polled.
                If nDuration >= 10000 Then
                    dev.ReadoutMode = Dsi.DsiReadoutMode.TimedNormal
                Else
                    dev.ReadoutMode = Dsi.DsiReadoutMode.Polled
                End If

                dev.ReadoutSpeed = Dsi.DsiReadoutSpeed.Speed2
                dev.VddMode = Dsi.DsiVddMode.Auto
                dev.FlushMode = Dsi.DsiFlushMode.None
                dev.ExposureMode = Dsi.DsiExposureMode.UniDirectional
            End If

            Dim pData As IntPtr
            Dim pData2 As IntPtr
            Dim nSkipLines As Integer, nLines As Integer, nLines2 As Integer
            Dim nStride As Integer, nLineStart As Integer
            Dim nLineCount As Integer, nLineLength As Integer
            Dim nBins As Integer, nExtra As Integer

            Try
                ' Outputs arrive by position. nStride and nLineStart count 16-bit words, and
                ' nSkipLines sets how many leading lines are skipped.
                dev.GetImage(pData, pData2, nStride, nLines, nLines2, nBins, nExtra, nLineLength, nLineCount, nLineStart, nSkipLines)
            Catch ex As Exception
                ' When an inner exception exists, its message is appended after a CR LF so the
                ' device's reason is kept.
                If ex.InnerException Is Nothing Then
                    Throw New Exception("DSI GetImage Failed: " & ex.Message)
                End If
                Throw New Exception("DSI GetImage Failed: " & ex.Message & vbCrLf & ex.InnerException.Message)
            End Try

            ' A positive nLines means the image arrived as two interleaved fields; zero means
            ' every line is in pData2.
            If nLines > 0 Then
                ' An exception while unpacking is passed on to the outer handler, which sets
                ' HadFatalError before the ready flag is raised.
                Try
                    ' Sized nSkipLines + 1 lines beyond the copied data, so the skip offset below
                    ' stays inside the arrays. With nStride 10, nLines 5 and nSkipLines 2,
                    ' buf1 has 161 bytes, 100 are copied, and iBuf1 gets 50 filled words followed
                    ' by zeros.
                    Dim buf1(2 * nStride * (nLines + nSkipLines + 1)) As Byte
                    Dim buf2(2 * nStride * (nLines2 + nSkipLines + 1)) As Byte

                    Dim iBuf1(nStride * (nLines + nSkipLines + 1)) As Integer
                    Dim iBuf2(nStride * (nLines2 + nSkipLines + 1)) As Integer


                    ' Leaves nLineLength + 1 spare entries beyond the nLineCount * nLineLength that
                    ' the loops fill.
                    ReDim m_imgBuffer(nLineLength * (nLineCount + 1))
                    Runtime.InteropServices.Marshal.Copy(pData, buf1, 0, 2 * nStride * nLines)
                    ' Combines byte pairs, high byte first, into words. Only the copied words are
                    ' converted; the rest of iBuf1 stays 0.
                    SwapWords(buf1, iBuf1, nStride * nLines)

                    Runtime.InteropServices.Marshal.Copy(pData2, buf2, 0, 2 * nStride * nLines2)
                    SwapWords(buf2, iBuf2, nStride * nLines2)

                    If m_bIsColor = False Then
                        ' Int floors, so the skip is half of nSkipLines rounded down; 5 gives a
                        ' start line of 2.
                        Dim nSourceLine As Integer = Int(nSkipLines / 2)
                        For nY As Integer = 0 To nLineCount - 1 Step 2
                            nTarget = nY * nLineLength
                            nSource = nLineStart + nSourceLine * nStride
                            For nX As Integer = 0 To nLineLength - 1
                                m_imgBuffer(nX + nTarget) = iBuf2(nX + nSource)
                            Next
                            nSourceLine += 1
                        Next

                        nSourceLine = Int(nSkipLines / 2) + 1 'skip the first line
                        For nY As Integer = 1 To nLineCount - 1 Step 2
                            nTarget = nY * nLineLength
                            nSource = nLineStart + nSourceLine * nStride
                            For nX As Integer = 0 To nLineLength - 1
                                m_imgBuffer(nX + nTarget) = iBuf1(nX + nSource)
                            Next
                            nSourceLine += 1
                        Next
                    End If
                Catch ex As Exception
                    Throw
                End Try
            Else
                Try
                    ' Doubling makes the skip below equal to the full nSkipLines count, since one
                    ' field supplies every output line; nSkipLines 3 becomes 6 and nSourceLine starts
                    ' at 3.
                    nSkipLines *= 2
                    Dim buf1(2 * nStride * (nLines2 + nSkipLines + 1)) As Byte
                    Dim iBuf1(nStride * (nLines2 + nSkipLines + 1)) As Integer
                    ReDim m_imgBuffer(nLineLength * (nLineCount + 1))
                    Runtime.InteropServices.Marshal.Copy(pData2, buf1, 0, 2 * nStride * nLines2)
                    SwapWords(buf1, iBuf1, nStride * nLines2)
                    If m_bIsColor = False Then
                        Dim nSourceLine As Integer = Int(nSkipLines / 2)
                        ' Each output line takes the next consecutive line of pData2, one source
                        ' line per output line.
                        For nY As Integer = 0 To nLineCount - 1
                            nTarget = nY * nLineLength
                            nSource = nLineStart + nSourceLine * nStride
                            For nX As Integer = 0 To nLineLength - 1
                                m_imgBuffer(nX + nTarget) = iBuf1(nX + nSource)
                            Next
                            nSourceLine += 1
                        Next
                    End If
                Catch ex As Exception
                    Throw
                End Try
            End If
        Catch ex As Exception
            ' Runs on the worker thread, so the message box appears from there as well as the
            ' error being recorded.
            HandleException("DSI GetImage error: " & ex.Message, True, True)
        End Try
        ' Set after success or failure alike; callers tell them apart by checking HadFatalError.
        m_bImageReady = True
    End Sub

    ''' <summary>
    ''' Converts big-endian 16-bit samples to Integers, so bytes 1 and 2 give 1 * 256 + 2 = 258. It
    ''' reads 2 * len bytes, so buf must hold at least that many.
    ''' </summary>
    Private Sub SwapWords(ByVal buf() As Byte, ByRef obuf() As Integer, ByVal len As Integer)
        Dim high As Integer
        Dim low As Integer

        For I As Integer = 0 To len - 1
            high = buf(I * 2)
            low = buf(I * 2 + 1)
            obuf(I) = high * 256 + low
        Next
    End Sub

    ''' <summary>
    ''' Widens signed 16-bit values one by one, so -1 stays -1 rather than becoming 65535.
    ''' </summary>
    Private Sub CopyWords(ByVal buf() As Int16, ByRef obuf() As Integer, ByVal len As Integer)
        Dim data As Integer

        For I As Integer = 0 To len - 1
            data = buf(I)
            obuf(I) = data
        Next
    End Sub

    ' Return True if the camera has completed the exposure and is ready to download the image
    Public Function ImageReady() As Boolean
        ' Becomes True when the capture thread finishes, after it has unpacked the image.
        Return m_bImageReady <> 0
    End Function

    ''' <summary>
    ''' Always returns False; a capture thread that has already started keeps running.
    ''' </summary>
    Public Function AbortTakeImage() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' This overload writes nothing and returns False. The overload that takes an exposure duration
    ''' writes the FITS file.
    ''' </summary>
    Public Function SaveImage(ByVal sSaveFileName As String) As Boolean
        Return False
    End Function

    Public Sub Dispose()

    End Sub

    ''' <summary>
    ''' Writes a 16-bit integer FITS image of NumX by NumY with the given exposure time. It copies
    ''' the region that starts at StartX, StartY from m_imgBuffer through Pixel.
    ''' </summary>
    Public Function SaveImage(ByVal sSaveFileName As String, ByVal dExposureDuration As Double) As Boolean
        Try
            Dim fits As classFitsIO
            fits = New classFitsIO

            fits.XBinning = Bin
            fits.YBinning = Bin
            fits.Axes = 2
            fits.Width = NumX
            fits.Height = NumY
            fits.Scale = 1
            fits.Zero = 0.0
            fits.Bias = 0.0
            fits.ExposureTime = dExposureDuration

            fits.DataType = classFitsIO.FitsDataType.Integer16
            fits.Planes = 1
            fits.InitArray()
            fits.InitSimpleHeader()

            Dim x1, y1, x2, y2, x, y As Integer
            ' The start is clamped to the sensor and the end to the sensor edge. With StartX
            ' 10, NumX 100 and a width of 50, columns 10 to 49 fill file columns 0 to 39, and the
            ' rest of the 100-wide array is not written here.
            x1 = Math.Max(0, StartX)
            x1 = Math.Min(CameraXSize - 1, x1)
            x2 = Math.Min(CameraXSize - 1, x1 + NumX - 1)
            y1 = Math.Max(0, StartY)
            y1 = Math.Min(CameraYSize - 1, y1)
            y2 = Math.Min(CameraYSize - 1, y1 + NumY - 1)

            For x = x1 To x2
                For y = y1 To y2
                    fits.PixelInt(x - x1, y - y1) = Pixel(x, y)
                Next
            Next

            fits.WriteFits(sSaveFileName)

            Return True

        Catch ex As Exception
            HandleException("DSI SaveImage Exception: " & ex.Message, False, True)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Model identified from the CCD string in GetCCDInfo. The enum is private, and only m_Model
    ''' holds its values.
    ''' </summary>
    Private Enum enumMeadeCameraType
        Unknown = 0
        ColorDsi1 = 1
        ColorDsi2 = 2
        ColorDsi3 = 3
        ProDsi1 = 4
        ProDsi2 = 5
        ProDsi3 = 6
    End Enum

End Class
