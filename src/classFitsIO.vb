''' <summary>
''' Writes a single-image FITS file: a primary header of 80-character cards and 16-bit integer pixels,
''' each part padded to 2880-byte blocks.
''' </summary>
Public Class classFitsIO
    Public Enum FitsDataType
        Integer16 = 16
    End Enum

    Public Property XBinning As Integer = 1
    Public Property YBinning As Integer = 1
    Public Property Axes As Integer = 2
    Public Property Width As Integer
    Public Property Height As Integer
    ''' <summary>
    ''' A pixel is stored as (value - Zero) / Scale, as the BSCALE and BZERO cards tell a reader.
    ''' </summary>
    Public Property Scale As Double = 1
    Public Property Zero As Double = 0
    Public Property Bias As Double = 0
    Public Property ExposureTime As Double
    Public Property DataType As FitsDataType = FitsDataType.Integer16
    Public Property Planes As Integer = 1

    Dim m_nPixels(,) As Integer
    Dim m_sHeader As New List(Of String)

    ''' <summary>
    ''' Width by Height pixels, all 0.
    ''' </summary>
    Public Sub InitArray()
        ReDim m_nPixels(Width - 1, Height - 1)
    End Sub

    Public Sub InitSimpleHeader()
        m_sHeader.Clear()
        AddCard("SIMPLE", "T")
        AddCard("BITPIX", 16)
        AddCard("NAXIS", Axes)
        AddCard("NAXIS1", Width)
        AddCard("NAXIS2", Height)
        AddCard("BSCALE", Scale)
        AddCard("BZERO", Zero)
        AddCard("EXPTIME", ExposureTime)
        AddCard("XBINNING", XBinning)
        AddCard("YBINNING", YBinning)
        AddCard("PEDESTAL", Bias)
        m_sHeader.Add("END")
    End Sub

    ''' <summary>
    ''' A fixed-format card: the keyword in columns 1 to 8, "= ", and the value ending at column 30.
    ''' </summary>
    Private Sub AddCard(ByVal sKeyword As String, ByVal oValue As Object)
        m_sHeader.Add(sKeyword.PadRight(8) & "= " & Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture).PadLeft(20))
    End Sub

    Public Property PixelInt(ByVal x As Integer, ByVal y As Integer) As Integer
        Get
            Return m_nPixels(x, y)
        End Get
        Set(ByVal Value As Integer)
            m_nPixels(x, y) = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the header, then the pixels row by row as big-endian signed words, clipped to the
    ''' 16-bit range.
    ''' </summary>
    Public Sub WriteFits(ByVal sFileName As String)
        Dim nHeaderBytes As Integer = BlockSize(80 * m_sHeader.Count)
        Dim bytes(nHeaderBytes + BlockSize(2 * Width * Height) - 1) As Byte
        Dim sCards As String = String.Concat(m_sHeader.Select(Function(s) s.PadRight(80))).PadRight(nHeaderBytes)
        Text.Encoding.ASCII.GetBytes(sCards, 0, nHeaderBytes, bytes, 0)

        Dim i As Integer = nHeaderBytes
        For y As Integer = 0 To Height - 1
            For x As Integer = 0 To Width - 1
                Dim nValue As Integer = Math.Max(-32768, Math.Min(32767, Math.Round((m_nPixels(x, y) - Zero) / Scale)))
                bytes(i) = (nValue >> 8) And 255
                bytes(i + 1) = nValue And 255
                i += 2
            Next
        Next

        IO.File.WriteAllBytes(sFileName, bytes)
    End Sub

    Private Function BlockSize(ByVal nBytes As Integer) As Integer
        Return ((nBytes + 2879) \ 2880) * 2880
    End Function
End Class
