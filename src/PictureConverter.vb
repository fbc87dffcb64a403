' Converts between .NET images and OLE IPictureDisp objects by reaching AxHost's protected shared
' converters through a subclass. The private constructor stops other code from creating an
' instance.
Imports System.Drawing
Imports System.Windows.Forms

Public Class PictureConverter
    Inherits AxHost

    Private Sub New()
        MyBase.New(String.Empty)
    End Sub

    Public Shared Function ImageToPictureDisp(ByVal image As Image) As stdole.IPictureDisp
        Return CType(AxHost.GetIPictureDispFromPicture(image), stdole.IPictureDisp)
    End Function

    Public Shared Function IconToPictureDisp(ByVal icon As Icon) As stdole.IPictureDisp
        ' The icon is first drawn into a temporary bitmap, which is disposed when the Using block
        ' ends.
        Using bmp As Bitmap = icon.ToBitmap()
            Return ImageToPictureDisp(bmp)
        End Using
    End Function

    Public Shared Function PictureDispToImage(ByVal picture As stdole.IPictureDisp) As Image
        Return AxHost.GetPictureFromIPicture(picture)
    End Function

End Class
