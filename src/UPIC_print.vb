Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

''' <summary>
''' Prints the slide shown in the active window as one UPIC page, through two temporary files in
''' the TEMP folder: the exported slide and the page that UPIC_convert makes of it.
''' </summary>
Public Class UPIC_print
    Private Const FILENAME_INPUT As String = "\tempUPIC_in.bmp"
    Private Const FILENAME_OUTPUT As String = "\tempUPIC_out.bmp"
    Private FILEPATH_INPUT As String
    Private FILEPATH_OUTPUT As String
    Private pImage As Image
    Private paper_wid As Integer, paper_hgt As Integer

    Public Sub New()
        FILEPATH_INPUT = Environment.GetEnvironmentVariable("temp") & FILENAME_INPUT
        FILEPATH_OUTPUT = Environment.GetEnvironmentVariable("temp") & FILENAME_OUTPUT
    End Sub

    ''' <summary>
    ''' Returns 0 on success, -17 with no presentation open, -16 when the slide was not exported,
    ''' -18 when the print dialog is not accepted, UPIC_conv's code when it fails, and -1 on any
    ''' other exception.
    ''' </summary>
    Public Function print(ByVal Application As Microsoft.Office.Interop.PowerPoint.Application) As Integer
        print = RET_OK

        If Application.Presentations.Count = 0 Then
            Return RET_NG_NoSelect
        End If

        Try
            ' The slide in the active window, as a BMP
            Application.ActiveWindow.View.Slide.Export(FILEPATH_INPUT, "BMP")
            If Not System.IO.File.Exists(FILEPATH_INPUT) Then
                Return RET_NG_Input
            End If

            Dim doc As New PrintDocument()
            Dim dlg As New PrintDialog()
            dlg.Document = doc
            If dlg.ShowDialog() <> DialogResult.OK Then
                print = RET_NG_PrintAbort
            Else
                ' Page size of the chosen printer, in hundredths of an inch.
                paper_wid = doc.DefaultPageSettings.Bounds.Width
                paper_hgt = doc.DefaultPageSettings.Bounds.Height
                print = New UPIC_convert().UPIC_conv(FILEPATH_INPUT, FILEPATH_OUTPUT, paper_wid, paper_hgt)
                If print = RET_OK Then
                    pImage = Image.FromFile(FILEPATH_OUTPUT)
                    AddHandler doc.PrintPage, AddressOf printPage
                    doc.Print()
                    pImage.Dispose()
                End If
            End If
        Catch ex As Exception
            print = RET_NG
        End Try

        ' temp
        Try
            System.IO.File.Delete(FILEPATH_INPUT)
            System.IO.File.Delete(FILEPATH_OUTPUT)
        Catch ex As Exception
            print = RET_NG
        End Try
    End Function

    Private Sub printPage(ByVal sender As Object, ByVal e As PrintPageEventArgs)
        e.Graphics.DrawImage(pImage, 0, 0, paper_wid, paper_hgt)
        e.HasMorePages = False
    End Sub

End Class
