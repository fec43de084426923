''' <summary>
''' Turns a ribbon image into the OLE picture that Office asks getImage for. AxHost keeps the OLE
''' conversion as a protected shared member, so the class derives from it only to reach it.
''' </summary>
Public Class PictureDispConverter
    Inherits System.Windows.Forms.AxHost

    Private Sub New()
        MyBase.New(Nothing)
    End Sub

    Public Shared Function ToIPictureDisp(ByVal image As System.Drawing.Image) As stdole.IPictureDisp
        Return CType(GetIPictureDispFromPicture(image), stdole.IPictureDisp)
    End Function
End Class
