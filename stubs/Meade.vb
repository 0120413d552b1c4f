' Stand-in for Meade's DSI imager driver (Meade.Imager, Meade.Imaging): it simulates a camera and
' drives no hardware. Only the members that Camera.vb calls are here.

Namespace Meade.Imaging
    Public Class MeadeImage
        Public Property TheBitmap As Bitmap
    End Class
End Namespace

Namespace Meade.Imager
    Public Class Util
        ''' <summary>
        ''' Names of the attached imagers.
        ''' </summary>
        Public Shared Function GetDeviceNames() As String()
            Return DSI.Attached().Select(Function(e) e(0)).ToArray()
        End Function
    End Class

    Public Class ImageEventArgs
        Inherits EventArgs

        Public theImage As Meade.Imaging.MeadeImage

        Public Sub New(ByVal image As Meade.Imaging.MeadeImage)
            theImage = image
        End Sub
    End Class

    Public MustInherit Class AImager
        Public Enum ImagerStatusType
            Disconnected = 0
            Connected = 1
        End Enum

        Public Property ImagerStatus As ImagerStatusType = ImagerStatusType.Disconnected
        Public Property CCDNumber As String = ""
        Public Property Name As String = ""

        Public Event OnNewImage(ByVal sender As Object, ByVal e As ImageEventArgs)

        ''' <summary>
        ''' Opens the attached imager of that name; any other name leaves it disconnected.
        ''' </summary>
        Public MustOverride Sub InitImager(ByVal sName As String)

        Friend Sub RaiseNewImage(ByVal image As Meade.Imaging.MeadeImage)
            RaiseEvent OnNewImage(Me, New ImageEventArgs(image))
        End Sub
    End Class
End Namespace
