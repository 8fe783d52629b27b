Imports System.Drawing
Imports System.IO
Imports UpicNotepadOffice2003
Imports Xunit

Public Class ConvertTests

    ''' <summary>
    ''' Bounds of the pixels that are not white.
    ''' </summary>
    Private Shared Function InkBounds(ByVal page As Bitmap) As Rectangle
        Dim left As Integer = page.Width, top As Integer = page.Height, right As Integer = -1, bottom As Integer = -1
        For y As Integer = 0 To page.Height - 1
            For x As Integer = 0 To page.Width - 1
                If page.GetPixel(x, y).ToArgb() <> Color.White.ToArgb() Then
                    left = Math.Min(left, x) : right = Math.Max(right, x)
                    top = Math.Min(top, y) : bottom = Math.Max(bottom, y)
                End If
            Next
        Next
        Return Rectangle.FromLTRB(left, top, right + 1, bottom + 1)
    End Function

    Private Shared Function Convert(ByVal width As Integer, ByVal height As Integer, ByVal paper_wid As Integer, ByVal paper_hgt As Integer) As Bitmap
        Using image As New Bitmap(width, height)
            Using gr As Graphics = Graphics.FromImage(image)
                gr.Clear(Color.Red)
            End Using
            image.Save("in.png")
        End Using
        Assert.Equal(0, New UPIC_convert().UPIC_conv("in.png", "out.bmp", paper_wid, paper_hgt))
        Assert.Empty(Directory.GetFiles(".", "*tempUPIC_*"))
        Using page As Image = Image.FromFile("out.bmp")
            Return New Bitmap(page)
        End Using
    End Function

    <Fact>
    Public Sub ConvFitsThePageToThePaperAndCentresIt()
        ' 90x30 pixels make a 300x100 dot page, shrunk to about 200x67 on 200x200 paper.
        Using page As Bitmap = Convert(90, 30, 200, 200)
            Assert.Equal(New Size(200, 200), page.Size)
            Dim ink As Rectangle = InkBounds(page)
            Assert.InRange(ink.Width, 198, 200)
            Assert.InRange(ink.Height, 60, 70)
            Assert.InRange(ink.Top - (200 - ink.Bottom), -2, 2)
        End Using

        ' 10x10 pixels make a 33x33 dot page, centred on 100x100 paper and not enlarged.
        Using page As Bitmap = Convert(10, 10, 100, 100)
            Assert.Equal(New Size(100, 100), page.Size)
            Dim ink As Rectangle = InkBounds(page)
            Assert.InRange(ink.Width, 30, 33)
            Assert.InRange(ink.Left - (100 - ink.Right), -2, 2)
            Assert.InRange(ink.Top - (100 - ink.Bottom), -2, 2)
            ' Red is drawn as nine magenta dots tinted 85: (170, 170, 255).
            Assert.Equal(Color.FromArgb(170, 170, 255).ToArgb(), page.GetPixel(50, 50).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ConvOfAMissingInputFailsAndLeavesNoTemporaryFile()
        Assert.True(New UPIC_convert().UPIC_conv("missing.png", "out.bmp", 100, 100) < 0)
        Assert.Empty(Directory.GetFiles(".", "*tempUPIC_*"))
    End Sub

    ' Cells 0 to 8 are laid out bottom row first: cyan, magenta, yellow / white, cyan, magenta /
    ' yellow, white, plain CMY. Cell 9 is the tint.
    Private Shared ReadOnly cell As Integer() = {1, 2, 3, 0, 1, 2, 3, 0, -1, 85}

    ''' <summary>
    ''' The nine dots written from column offset 3, as (r, g, b) in rows top to bottom.
    ''' </summary>
    Private Shared Function Dots(ByVal output As Byte(,)) As String
        Dim rows As New List(Of String)
        For row As Integer = 0 To 2
            Dim dot As New List(Of String)
            For col As Integer = 0 To 2
                dot.Add(String.Format("{0},{1},{2}", output(row, 3 + col * 3 + 2), output(row, 3 + col * 3 + 1), output(row, 3 + col * 3)))
            Next
            rows.Add(String.Join(" ", dot))
        Next
        Return String.Join(" / ", rows)
    End Function

    <Fact>
    Public Sub MatrixToRGBTintsCyanAndMagentaDotsAndCmyMatrixToRGBWritesPureInk()
        Dim tinted(2, 11) As Byte, pure(2, 11) As Byte
        Call New UPIC_convert().MatrixToRGB(10, 20, 30, cell, tinted, 3)
        Call New UPIC_convert().CmyMatrixToRGB(10, 20, 30, cell, pure, 3)
        Assert.Equal("255,255,255 255,255,255 245,235,225 / 255,255,255 170,170,255 170,170,255 / 170,170,255 170,170,255 255,255,255", Dots(tinted))
        Assert.Equal("255,255,0 255,255,255 245,235,225 / 255,255,255 0,255,255 255,0,255 / 0,255,255 255,0,255 255,255,0", Dots(pure))
    End Sub

End Class
