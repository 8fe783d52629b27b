' Stand-in for the host: PowerPoint's Application, where each presentation is one slide holding
' the picture of an image file.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Application
        ''' <summary>
        ''' "11.0" is PowerPoint 2003.
        ''' </summary>
        Public Property Version As String = "11.0"
        Public ReadOnly Property CommandBars As New Global.Microsoft.Office.Core.CommandBars
        Public ReadOnly Property Presentations As Presentations
        Public Property ActiveWindow As DocumentWindow

        Public Sub New()
            Presentations = New Presentations(Me)
        End Sub
    End Class

    Public Class Presentations
        Private ReadOnly owner As Application

        Private opened As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return opened
            End Get
        End Property

        Friend Sub New(ByVal owner As Application)
            Me.owner = owner
        End Sub

        ''' <summary>
        ''' Opens the image file as a one-slide presentation and shows it in the active window.
        ''' </summary>
        Public Sub Open(ByVal FileName As String)
            Dim window As New DocumentWindow
            window.View.Slide = New Slide(FileName)
            owner.ActiveWindow = window
            opened = opened + 1
        End Sub
    End Class

    Public Class DocumentWindow
        Public ReadOnly Property View As New View
    End Class

    Public Class View
        Public Property Slide As Slide
    End Class

    Public Class Slide
        Private ReadOnly picture As Bitmap

        Friend Sub New(ByVal FileName As String)
            Using image As Image = Image.FromFile(FileName)
                picture = New Bitmap(image)
            End Using
        End Sub

        ''' <summary>
        ''' Writes the slide's picture to FileName in the format named by FilterName: "BMP", "PNG"
        ''' or "JPG".
        ''' </summary>
        Public Sub Export(ByVal FileName As String, ByVal FilterName As String)
            Dim format As ImageFormat
            Select Case FilterName.ToUpperInvariant()
                Case "BMP"
                    format = ImageFormat.Bmp
                Case "PNG"
                    format = ImageFormat.Png
                Case "JPG"
                    format = ImageFormat.Jpeg
                Case Else
                    Throw New ArgumentException("Unknown filter " & FilterName)
            End Select
            picture.Save(FileName, format)
        End Sub
    End Class

End Namespace
