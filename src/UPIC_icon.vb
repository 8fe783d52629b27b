Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' Derives from AxHost only to reach its protected GetIPictureFromPicture, which turns an Image
''' into an OLE picture.
''' </summary>
Public Class UPIC_icon
    Inherits AxHost

    'Create a New instance Of the AxHost helper class.
    Public Sub New()
        ' Call the base constructor passing in a GUID value.
        MyBase.New("59EE46BA-677D-4d20-BF10-8D8067CB8B32")
    End Sub

    Public Shared Function Convert(ByVal Image As System.Drawing.Image) As stdole.IPictureDisp
        Return CType(AxHost.GetIPictureFromPicture(Image), stdole.IPictureDisp)
    End Function

End Class
