' convert -> Ver.1.00 27.Jun.2006
'
Imports System.Math
Imports System.Drawing

''' <summary>
''' Turns an image into a dot-pattern BMP through three temporary files in the TEMP folder. Step one
''' is a 24-bit copy, step two triples every pixel into a three-by-three cell, step three adds a
''' white margin and crop marks, and step four fits the page to the paper.
''' </summary>
Public Class UPIC_convert
    ' BMPͥ
    Private Const LEN_BMP_HEADER As Integer = 54
    ' BMPFILEHEADER Offset
    Private Const OFFSET_BMP_FHED_TYPE As Integer = &H0
    ''' <summary>
    ''' File header fields after the two-byte type: total file size at byte 2, two reserved words at
    ''' 6 and 8, and the offset of the pixel data at 10.
    ''' </summary>
    Private Const OFFSET_BMP_FHED_SIZE As Integer = &H2
    Private Const OFFSET_BMP_FHED_RSV1 As Integer = &H6
    Private Const OFFSET_BMP_FHED_RSV2 As Integer = &H8
    Private Const OFFSET_BMP_FHED_DPOS As Integer = &HA

    ' BMPINFOHEADER Offset
    Private Const OFFSET_BMP_IHED_HSIZE As Integer = &HE
    ''' <summary>
    ''' Info header fields: width at byte 18 and height at byte 22, each four bytes little-endian,
    ''' then planes at 26, bits per pixel at 28, compression at 30 and image data size at 34.
    ''' </summary>
    Private Const OFFSET_BMP_IHED_WIDTH As Integer = &H12
    Private Const OFFSET_BMP_IHED_HEIGHT As Integer = &H16
    Private Const OFFSET_BMP_IHED_PLANES As Integer = &H1A
    Private Const OFFSET_BMP_IHED_BITCOUNT As Integer = &H1C
    Private Const OFFSET_BMP_IHED_CMPKIND As Integer = &H1E
    Private Const OFFSET_BMP_IHED_DSIZE As Integer = &H22

    '--------------------------------------------------------------------------------
    ' Color thing
    '--------------------------------------------------------------------------------
    Private Const COLOR_CMY As Integer = -1
    ''' <summary>
    ''' Dot codes that CMYtoMatrix writes into the first nine slots of the cell array, and that
    ''' MatrixToRGB and CmyMatrixToRGB turn back into pixels. The -1 code above selects the pixel's
    ''' own colour through CMYtoRGB.
    ''' </summary>
    Private Const COLOR_CMY_WHITE As Integer = 0
    Private Const COLOR_CMY_C As Integer = 1
    Private Const COLOR_CMY_M As Integer = 2
    Private Const COLOR_CMY_Y As Integer = 3

    ''' <summary>
    ''' COLOR_RGB_WHITE is used by CmyMatrixToRGB as the zero value of the ink channel of a pure
    ''' cyan, magenta or yellow dot.
    ''' </summary>
    Private Const COLOR_RGB_FLAG As Integer = 1
    Private Const COLOR_RGB_WHITE As Integer = 0
    Private Const COLOR_RGB_R As Integer = 1
    Private Const COLOR_RGB_G As Integer = 2
    Private Const COLOR_RGB_B As Integer = 3

    ''' <summary>
    ''' Scale on the per-channel percentages in CMYtoMatrix; at 1 each channel rate stays in 0 to
    ''' 100.
    ''' </summary>
    Private Const DIP As Double = 1

    ''' <summary>
    ''' Bytes per 24-bit pixel, the output dots per side of a cell (one source pixel becomes 3 by 3
    ''' pixels), and the dots per cell.
    ''' </summary>
    Private Const LEN_RGB As Integer = 3
    Private Const MAX_OUTPUT_DOT As Integer = 3
    Private Const MAX_MATRIX As Integer = 9
    '--------------------------------------------------------------------------------
    ' Paper size + PrintImage thing
    '--------------------------------------------------------------------------------
    Private Const SIZE_PRINT_EXT As Single = 1.1
    ''' <summary>
    ''' convUPIC uses these as fractions of its canvas: a 5% offset for the image and the crop
    ''' marks, and marks 10% of the canvas long.
    ''' </summary>
    Private Const POINT_PRINT As Single = 0.05
    Private Const LEN_PRINT_MARK As Single = 0.1
    ''' <summary>
    ''' Pen width of the crop marks; it is also subtracted from the left and top mark positions so
    ''' those lines sit just outside the image.
    ''' </summary>
    Private Const SIZE_PEN_PRINT_MARK As Integer = 1
    ''' <summary>
    ''' Appended to the TEMP folder path in the constructor.
    ''' </summary>
    Private Const FILENAME_TEMP0 As String = "\tempUPIC_0.bmp"
    Private Const FILENAME_TEMP1 As String = "\tempUPIC_1.bmp"
    Private Const FILENAME_TEMP2 As String = "\tempUPIC_2.bmp"
    ''' <summary>
    ''' Start of the shrink search in convPrintOut, in thousandths, so the first scale tried is
    ''' 0.999.
    ''' </summary>
    Private Const MAX_PER As Integer = 999
    ''' <summary>
    ''' Every instance builds the same three paths, so each conversion writes over and then deletes
    ''' the same files.
    ''' </summary>
    Private FILEPATH_TEMP0 As String
    Private FILEPATH_TEMP1 As String
    Private FILEPATH_TEMP2 As String

    Public Sub New()
        FILEPATH_TEMP0 = Environment.GetEnvironmentVariable("temp") & FILENAME_TEMP0
        FILEPATH_TEMP1 = Environment.GetEnvironmentVariable("temp") & FILENAME_TEMP1
        FILEPATH_TEMP2 = Environment.GetEnvironmentVariable("temp") & FILENAME_TEMP2
    End Sub

    ''' <summary>
    ''' Returns 0 on success and a negative code on failure. Any exception gives -10. A failed
    ''' temp-file delete replaces the result with -13, -14 or -15.
    ''' </summary>
    Function UPIC_conv(ByVal inputFile As String, ByVal outputFile As String, ByVal paper_wid As Integer, ByVal paper_hgt As Integer) As Integer
        UPIC_conv = RET_NG

        Try
            Dim red As Long = 0, green As Long = 0, blue As Long = 0
            Dim cyan As Long = 0, magenta As Long = 0, yorrow As Long = 0
            Dim iLoop1 As Integer

            ' Ten slots. Indexes 0 to 8 hold the colour code of each dot in the cell, and index
            ' 9 holds the tint depth that CMYtoMatrix computes for every pixel.
            Dim mat_cmy(MAX_MATRIX) As Integer
            mat_cmy(0) = 0
            mat_cmy(1) = 0
            mat_cmy(2) = 0
            mat_cmy(3) = 0
            mat_cmy(4) = 0
            mat_cmy(5) = 0
            mat_cmy(6) = 0
            mat_cmy(7) = 0
            mat_cmy(8) = 0
            mat_cmy(9) = -2
            Dim pixelInRow As Integer = 0
            Dim jLoop As Integer = 0

            ' Step one writes a 24-bit copy of the input to temp0; all later steps run only when
            ' it reports RET_OK.
            UPIC_conv = convBitmap24(inputFile, FILEPATH_TEMP0)

            If UPIC_conv = RET_OK Then

                Dim read As Integer
                Dim bufBmp(16) As Byte

                Dim bufRow As Byte()
                ' Opened for reading only; it must be closed before temp0 can be deleted at the
                ' end.
                Dim fs1 As System.IO.FileStream = New System.IO.FileStream(FILEPATH_TEMP0, System.IO.FileMode.Open, IO.FileAccess.Read)
                Dim fs2 As System.IO.FileStream
                Dim ReadBuff(LEN_BMP_HEADER) As Byte
                Dim srcImgWidth As UInteger
                Dim srcImgSize As UInteger
                Dim srcImgHeight As UInteger
                Dim srcBitCount As Integer, dstPadding As UInteger
                Dim dstImgSize As UInteger
                Dim dstImgHeight As UInteger
                Dim dstImgWidth As UInteger
                Dim bmpBuff(,) As Byte
                Dim cpCnt As Integer
                Dim srcPadding As Integer

                '-----------------------------------------------
                ' 24bitBMPǤ¤ꥵ
                '-----------------------------------------------
                read = fs1.Read(ReadBuff, 0, LEN_BMP_HEADER)
                ' جͤSrcCAlc
                srcImgWidth = ReadBuff(&H15)
                ' Each four-byte field is rebuilt from its most significant byte down, shifting
                ' left 8 bits per step; bytes 18 to 21 holding 0x90, 0x01, 0, 0 give a width of
                ' 400.
                srcImgWidth = srcImgWidth << 8 Or ReadBuff(&H14)
                srcImgWidth = srcImgWidth << 8 Or ReadBuff(&H13)
                srcImgWidth = srcImgWidth << 8 Or ReadBuff(OFFSET_BMP_IHED_WIDTH)
                ' For 24-bit rows, width Mod 4 equals the zero bytes that pad a row to a multiple
                ' of four: width 5 gives 15 bytes plus 1 pad, width 2 gives 6 bytes plus 2.
                srcPadding = srcImgWidth Mod 4
                srcImgHeight = ReadBuff(&H19)
                srcImgHeight = srcImgHeight << 8 Or ReadBuff(&H18)
                srcImgHeight = srcImgHeight << 8 Or ReadBuff(&H17)
                srcImgHeight = srcImgHeight << 8 Or ReadBuff(OFFSET_BMP_IHED_HEIGHT)
                srcImgSize = ReadBuff(&H25)
                srcImgSize = srcImgSize << 8 Or ReadBuff(&H24)
                srcImgSize = srcImgSize << 8 Or ReadBuff(&H23)
                srcImgSize = srcImgSize << 8 Or ReadBuff(OFFSET_BMP_IHED_DSIZE)
                srcBitCount = ReadBuff(&H1D)
                ' Bits per pixel is assembled from bytes 28 and 29 in the same little-endian way.
                srcBitCount = srcBitCount << 8 Or ReadBuff(OFFSET_BMP_IHED_BITCOUNT)
                ' 뵡ɤSrcCAlc
                fs2 = New System.IO.FileStream(FILEPATH_TEMP1, System.IO.FileMode.Create, IO.FileAccess.Write)
                ' Width and height triple; a 5 by 2 source becomes 15 by 6.
                dstImgWidth = srcImgWidth * MAX_OUTPUT_DOT
                ' Each value is split back into four little-endian bytes by masking one byte and
                ' dividing by its place value.
                ReadBuff(OFFSET_BMP_IHED_WIDTH) = (dstImgWidth And &HFF)
                ReadBuff(&H13) = (dstImgWidth And &HFF00) / 256
                ReadBuff(&H14) = (dstImgWidth And &HFF0000) / 65536
                ReadBuff(&H15) = (dstImgWidth And &HFF000000) / &H1000000

                dstImgHeight = srcImgHeight * MAX_OUTPUT_DOT
                ReadBuff(OFFSET_BMP_IHED_HEIGHT) = (dstImgHeight And &HFF&)
                ReadBuff(&H17) = (dstImgHeight And &HFF00) / 256
                ReadBuff(&H18) = (dstImgHeight And &HFF0000) / 65536
                ReadBuff(&H19) = (dstImgHeight And &HFF000000) / &H1000000

                ' Same padding rule for the tripled width: 15 pixels is 45 bytes plus 3 pad bytes.
                dstPadding = dstImgWidth Mod 4
                ' For the 15 by 6 example each row is 45 + 3 = 48 bytes and the data size is 288.
                dstImgSize = (dstImgWidth * LEN_RGB + dstPadding) * dstImgHeight
                ReadBuff(OFFSET_BMP_IHED_DSIZE) = (dstImgSize And &HFF&)
                ReadBuff(&H23) = (dstImgSize And &HFF00) / 256
                ReadBuff(&H24) = (dstImgSize And &HFF0000) / 65536
                ReadBuff(&H25) = (dstImgSize And &HFF000000) / &H1000000

                ' The file-size field counts the 54 header bytes too, giving 342 in the example.
                ' Pixel data is then read straight after byte 54, so the layout relies on the
                ' 24-bit copy having no extra header or palette bytes.
                dstImgSize = dstImgSize + LEN_BMP_HEADER
                ReadBuff(OFFSET_BMP_FHED_SIZE) = (dstImgSize And &HFF&)
                ReadBuff(&H3) = (dstImgSize And &HFF00) / 256
                ReadBuff(&H4) = (dstImgSize And &HFF0000) / 65536
                ReadBuff(&H5) = (dstImgSize And &HFF000000) / &H1000000

                ' krVT VL[hf[^s؀
                fs2.Write(ReadBuff, 0, LEN_BMP_HEADER)

                '-----------------------------------------------
                ' CMYKϊ
                '-----------------------------------------------
                ReDim bmpBuff(MAX_OUTPUT_DOT, (dstImgWidth * 4))
                ' bmpBuff collects the three dot rows of one source row, with 9 bytes per source
                ' pixel in each row. bufRow stages one of those rows plus its zero padding for
                ' writing.
                ReDim bufRow(dstImgWidth * 4)
                ' Each pass reads one source pixel. After srcImgWidth pixels it skips the row
                ' padding and sets read to -1, which writes the three finished output rows. A read
                ' of zero at the start of a row ends the loop.
                While (True)
                    mat_cmy(9) = -2
                    If (pixelInRow < srcImgWidth) Then
                        ' RGBŶݰ(Bitmap)
                        read = fs1.Read(bufBmp, 0, LEN_RGB)
                    Else
                        ' CyanThingLOr
                        If (srcPadding <> 0) Then
                            ' twق
                            read = fs1.Read(bufBmp, 0, srcPadding)
                        End If
                        ' foΉޏ
                        read = -1
                    End If

                    If read > 0 Then
                        ' A 24-bit BMP stores each pixel as blue, green, red.
                        blue = bufBmp(0)
                        ' Bytes arrive in file order, so source rows are handled bottom row first,
                        ' exactly as the BMP stores them.
                        green = bufBmp(1)
                        red = bufBmp(2)
                        ' Blue is fixed at 255, so its yellow share is 0 and the cells hold only
                        ' cyan and magenta dots.
                        blue = 255

                        ' mWl(cyan, magenta, yorrow, mat_cmy, red, green, blue, Key)
                        RGBtoCMY_Matrix(red, green, blue, cyan, magenta, yorrow, mat_cmy)
                        ' }gbNX(cyan, magenta, yorrow, bmpBuff, MAX_MATRIX * totalData)
                        MatrixToRGB(cyan, magenta, yorrow, mat_cmy, bmpBuff, MAX_MATRIX * pixelInRow)
                        ' Each source pixel fills bytes 9*pixelInRow to 9*pixelInRow+8 of all
                        ' three bmpBuff rows, three BGR dots per row; pixel 2 fills bytes 18 to
                        ' 26.
                        pixelInRow = pixelInRow + 1
                    Else
                        ' Zero bytes read means the source data is used up; only the -1 marker
                        ' from the end of a row falls through to the write below.
                        If (read >= 0) Then
                            Exit While
                        End If

                        ' Bitmapf[^(increaseۗp̓܃fBOݒ)
                        cpCnt = dstImgWidth * LEN_RGB + dstPadding
                        ' bmpBuff row 0 is written first, so it becomes the lowest file row of the
                        ' three produced from this source row.
                        For jLoop = 0 To MAX_OUTPUT_DOT - 1
                            For iLoop1 = 0 To cpCnt - 1
                                ' Bytes past the pixel data are the BMP row padding and are
                                ' written as zero.
                                If iLoop1 < (cpCnt - dstPadding) Then
                                    bufRow(iLoop1) = bmpBuff(jLoop, iLoop1)
                                Else
                                    bufRow(iLoop1) = &H0
                                End If
                            Next
                            fs2.Write(bufRow, 0, cpCnt)
                        Next
                        ' bmpBuff is not cleared; the next row's pixels overwrite every pixel byte
                        ' before it is written again.
                        pixelInRow = 0
                    End If
                End While

                ' BMP Bitmap 脷^t@Cϊ
                fs1.Close()
                ' Both streams must be closed before convUPIC opens temp1 and before the temp
                ' files can be deleted below.
                fs2.Close()

                ' Convert UPIC 
                UPIC_conv = convUPIC(FILEPATH_TEMP1, FILEPATH_TEMP2)
                ' Step three adds the margin and crop marks into temp2; step four scales that onto
                ' the page only if step three reports RET_OK.
                If UPIC_conv = RET_OK Then
                    UPIC_conv = convPrintOut(FILEPATH_TEMP2, outputFile, paper_wid, paper_hgt)
                End If

            End If
        Catch ex As Exception
            ' An exception in the pixel loop leaves the result at this code unless a delete below
            ' replaces it.
            UPIC_conv = RET_NG_UPIC_conv
        End Try

        ' temp
        Try
            ' Kill throws when a file is missing, so when an earlier step stopped before creating
            ' a temp file, the delete code replaces that step's code. The deletes run in order, so
            ' the last one that fails decides the result.
            Kill(FILEPATH_TEMP0)
        Catch ex As Exception
            UPIC_conv = RET_NG_deleteTEMP0
        End Try
        Try
            Kill(FILEPATH_TEMP1)
        Catch ex As Exception
            UPIC_conv = RET_NG_deleteTEMP1
        End Try
        Try
            Kill(FILEPATH_TEMP2)
        Catch ex As Exception
            UPIC_conv = RET_NG_deleteTEMP2
        End Try

    End Function

    '--------------------------------------------------------------------------------
    ' Funciton : 24bitBMP̔zu
    ' Argument : inputFile  ́IBMPt@C
    '            outputFile Ϋo̓IBMPt@C
    ' Ret Val  : 0-Normal End    0 ` negitive -Ubv
    '--------------------------------------------------------------------------------
    Private Function convBitmap24(ByVal inputFile As String, ByVal outputFile As String) As Integer
        ' The result stays RET_OK unless an exception reaches the Catch.
        convBitmap24 = RET_OK
        Try
            Dim pBmp0 As Image, pBmp1 As Bitmap, pBmp2 As Bitmap
            Dim gr As Graphics
            Dim wid1 As Integer, hgt1 As Integer
            ' Image.FromFile keeps the input file open until pBmp0 is disposed below.
            pBmp0 = Image.FromFile(inputFile)
            wid1 = pBmp0.Width
            hgt1 = pBmp0.Height

            pBmp2 = New Bitmap(pBmp0, wid1, hgt1)
            ' Drawing into a Format24bppRgb bitmap forces three bytes per pixel whatever the
            ' source format, which is the layout the pixel loop in UPIC_conv reads.
            pBmp1 = New Bitmap(wid1, hgt1, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            gr = Graphics.FromImage(pBmp1)
            ' Passing the width and height makes the draw use pixel size and ignore the source
            ' resolution.
            gr.DrawImage(pBmp2, 0, 0, wid1, hgt1)
            pBmp1.Save(outputFile, System.Drawing.Imaging.ImageFormat.Bmp)

            gr.Dispose()
            pBmp1.Dispose()
            pBmp2.Dispose()
            pBmp0.Dispose()
        Catch ex As Exception
            ' A literal code, distinct from the named codes used by the other steps.
            convBitmap24 = -12
        End Try
    End Function

    '--------------------------------------------------------------------------------
    ' Funciton : BMP UPIC 
    ' Argument : inputFile  ́IBMPt@C
    '            outputFile Ϋo̓IBMPt@C
    ' Ret Val  : 0-Normal End    0 ` negitive -Ubv
    '--------------------------------------------------------------------------------
    Private Function convUPIC(ByVal inputFile As String, ByVal outputFile As String) As Integer
        ' The result stays RET_OK unless an exception reaches the Catch.
        convUPIC = RET_OK
        Try
            Dim pBmp0 As Image, pBmp1 As Bitmap, pBmp2 As Bitmap
            Dim gr As Graphics
            Dim wid1 As Integer, hgt1 As Integer, wid2 As Integer, hgt2 As Integer

            ' Load
            pBmp0 = Image.FromFile(inputFile)
            wid1 = pBmp0.Width
            hgt1 = pBmp0.Height
            pBmp2 = New Bitmap(pBmp0, wid1, hgt1)
            ' The canvas is the image size divided by 9 and times 10, so the image covers 90% of
            ' it; a 900-pixel width gives a 1000-pixel canvas.
            wid2 = pBmp0.Width / 9 * 10
            hgt2 = pBmp0.Height / 9 * 10
            pBmp1 = New Bitmap(wid2, hgt2, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
            gr = Graphics.FromImage(pBmp1)

            ' A new bitmap starts transparent black, so the canvas is filled white before drawing.
            gr.FillRectangle(Brushes.White, gr.VisibleClipBounds)

            ' Image̶݂
            Dim offsetX As Integer = CInt(wid2 * POINT_PRINT)
            ' The image is drawn at its own size 5% in from the top-left, leaving an equal 5%
            ' margin at the right and bottom; with a 1000-pixel canvas it spans pixels 50 to 949.
            Dim offsetY As Integer = CInt(hgt2 * POINT_PRINT)
            ' ߐؐ̍ݒ
            gr.DrawImage(pBmp2, offsetX, offsetY, pBmp0.Width, pBmp0.Height)
            ' 
            Dim pen As New Pen(Color.Black, SIZE_PEN_PRINT_MARK)
            gr.DrawLine(pen, wid2 * POINT_PRINT - SIZE_PEN_PRINT_MARK, 0, wid2 * POINT_PRINT - SIZE_PEN_PRINT_MARK, hgt2 * LEN_PRINT_MARK)
            gr.DrawLine(pen, 0, hgt2 * POINT_PRINT - SIZE_PEN_PRINT_MARK, wid2 * LEN_PRINT_MARK, hgt2 * POINT_PRINT - SIZE_PEN_PRINT_MARK)
            gr.DrawLine(pen, wid2 * POINT_PRINT - SIZE_PEN_PRINT_MARK, hgt2 * 0.9F, wid2 * POINT_PRINT - SIZE_PEN_PRINT_MARK, hgt2)
            gr.DrawLine(pen, 0, hgt2 * 0.95F, wid2 * LEN_PRINT_MARK, hgt2 * 0.95F)
            gr.DrawLine(pen, wid2 * 0.95F, 0, wid2 * 0.95F, hgt2 * LEN_PRINT_MARK)
            gr.DrawLine(pen, wid2 * 0.9F, hgt2 * POINT_PRINT - SIZE_PEN_PRINT_MARK, wid2, hgt2 * POINT_PRINT - SIZE_PEN_PRINT_MARK)
            gr.DrawLine(pen, wid2 * 0.95F, hgt2 * 0.9F, wid2 * 0.95F, hgt2)
            gr.DrawLine(pen, wid2 * 0.9F, hgt2 * 0.95F, wid2, hgt2 * 0.95F)
            ' 
            pBmp1.Save(outputFile, System.Drawing.Imaging.ImageFormat.Bmp)

            ' 
            pen.Dispose()
            ' Disposing releases the lock Image.FromFile holds on temp1.
            gr.Dispose()
            pBmp1.Dispose()
            pBmp2.Dispose()
            pBmp0.Dispose()
        Catch ex As Exception
            convUPIC = RET_NG_convUPIC
        End Try
    End Function

    '--------------------------------------------------------------------------------
    ' Funciton : BMP Printable BMP 
    ' Argument : inputFile  ́IBMPt@C
    '            outputFile Ϋo̓IBMPt@C
    '            paper_wid  yʕwdiv10mmP
    '            paper_high  yʕwdiv10mmP
    ' Ret Val  : 0-Normal End    0 ` negitive -Ubv
    '--------------------------------------------------------------------------------
    Private Function convPrintOut(ByVal inputFile As String, ByVal outputFile As String, ByVal paper_wid As Integer, ByVal paper_hgt As Integer) As Integer
        ' The result stays RET_OK unless an exception reaches the Catch.
        convPrintOut = RET_OK
        Try
            Dim pBmp0 As Image, pBmp1 As Bitmap, pBmp2 As Bitmap
            Dim gr As Graphics
            Dim wid1 As Integer, hgt1 As Integer, dx As Integer, dy As Integer
            Dim per As Integer, ratio_per As Single = 1.0

            ' BMP̃[h 
            pBmp0 = Image.FromFile(inputFile)
            wid1 = pBmp0.Width
            hgt1 = pBmp0.Height

            ' 獬߂
            If wid1 > paper_wid Or hgt1 > paper_hgt Then
                ' The scale steps down by 0.1% from 99.9% until the rounded size fits the page. If
                ' nothing fits, the last size tried is the 0.1% one.
                per = MAX_PER
                Do
                    ' ߗ߂
                    ratio_per = per * 0.001
                    ' Sizes are rounded to the nearest integer. A 1200 by 800 image on a 1000 by
                    ' 1000 page fails at 0.834 (1001 wide) and fits at 0.833 (999.6 rounds to
                    ' 1000, and 666).
                    wid1 = pBmp0.Width * ratio_per
                    hgt1 = pBmp0.Height * ratio_per
                    If wid1 <= paper_wid And hgt1 <= paper_hgt Then
                        ' o
                        Exit Do
                    End If
                    per = per - 1
                Loop While per >= 1
            End If

            ' 
            dx = (paper_wid - wid1) / 2
            ' Centres the image on the page; in the example dx is 0 and dy is (1000 - 666) / 2 =
            ' 167. An image that already fits keeps its own size.
            dy = (paper_hgt - hgt1) / 2

            ' w
            pBmp2 = New Bitmap(pBmp0, pBmp0.Width, pBmp0.Height)
            ' œ}ppbg
            pBmp1 = New Bitmap(paper_wid, paper_hgt) 'RGB
            ' The page bitmap is paper_wid by paper_hgt pixels, so the paper size is taken in
            ' pixels here.
            gr = Graphics.FromImage(pBmp1)

            ' Greese̔wiF
            gr.FillRectangle(Brushes.White, gr.VisibleClipBounds)
            ' Image̶݂
            gr.DrawImage(pBmp2, dx, dy, wid1, hgt1)

            ' ̉摜
            pBmp1.Save(outputFile, System.Drawing.Imaging.ImageFormat.Bmp)

            ' 
            gr.Dispose()
            ' Disposing releases the lock on temp2 so UPIC_conv can delete it.
            pBmp1.Dispose()
            pBmp2.Dispose()
            pBmp0.Dispose()
        Catch ex As Exception
            convPrintOut = RET_NG_convPrintOut
        End Try
    End Function

    '--------------------------------------------------------------------------------
    ' Funciton : RGBL}WJÂرؕϊ
    ' Argument : rgb_r - R``l
    '          : rgb_g - G``l
    '          : rgb_b - B``l
    '          : cmy_c - C``l
    '          : cmy_m - M``l
    '          : cmy_y - Y``l
    ' Ret Val  : mat - Cell Matrix 
    '--------------------------------------------------------------------------------
    Private Sub RGBtoCMY_Matrix(ByVal rgb_r As Long, ByVal rgb_g As Long, ByVal rgb_b As Long, ByRef cmy_c As Long, ByRef cmy_m As Long, ByRef cmy_y As Long, ByRef mat As Integer())
        ' RGBtoCMYK's results stay in these locals. The caller's cyan, magenta and yellow come
        ' from RGBtoCMY, the plain 255-minus inversion, and only those feed CMYtoMatrix.
        Dim cc As Long = 0
        Dim mm As Long = 0
        Dim yy As Long = 0
        Dim kk As Long = 0
        RGBtoCMYK(rgb_r, rgb_g, rgb_b, cc, mm, yy, kk)
        RGBtoCMY(rgb_r, rgb_g, rgb_b, cmy_c, cmy_m, cmy_y)
        CMYtoMatrix(cmy_c, cmy_m, cmy_y, mat)
    End Sub

    'RGB}gbNX
    Public Sub CmyMatrixToRGB(ByVal cmy_c As Long, ByVal cmy_m As Long, ByVal cmy_y As Long, ByVal mat As Integer(), ByRef output As Byte(,), ByVal topData As Integer)
        ' Turns a 3 by 3 cell of dot codes into pure-ink pixels: cyan (0,255,255), magenta
        ' (255,0,255), yellow (255,255,0), white for any other code, and the pixel's own colour
        ' for the -1 code.
        Dim r_icnt As Integer
        Dim c_icnt As Integer
        Dim mat_val(2, 2) As Integer
        Dim rr As Long = 0, gg As Long = 0, bb As Long = 0

        ' Matrix t@Cɂ
        mat_val(0, 0) = mat(6)
        ' Cell slots 6 to 8 become output row 0, slots 3 to 5 row 1 and slots 0 to 2 row 2; within
        ' a row the slot order is kept.
        mat_val(0, 1) = mat(7)
        mat_val(0, 2) = mat(8)
        mat_val(1, 0) = mat(3)
        mat_val(1, 1) = mat(4)
        mat_val(1, 2) = mat(5)
        mat_val(2, 0) = mat(0)
        mat_val(2, 1) = mat(1)
        mat_val(2, 2) = mat(2)

        For c_icnt = 0 To 2
            For r_icnt = 0 To 2
                If mat_val(c_icnt, r_icnt) = COLOR_CMY Then
                    CMYtoRGB(cmy_c, cmy_m, cmy_y, rr, gg, bb)
                ElseIf mat_val(c_icnt, r_icnt) = COLOR_CMY_C Then
                    rr = COLOR_RGB_WHITE
                    gg = 255
                    bb = 255
                ElseIf mat_val(c_icnt, r_icnt) = COLOR_CMY_M Then
                    rr = 255
                    gg = COLOR_RGB_WHITE
                    bb = 255
                ElseIf mat_val(c_icnt, r_icnt) = COLOR_CMY_Y Then
                    rr = 255
                    gg = 255
                    bb = COLOR_RGB_WHITE
                Else
                    rr = 255
                    gg = 255
                    bb = 255
                End If
                ' Each dot takes three bytes in blue, green, red order, starting at topData plus
                ' three per column.
                output(c_icnt, r_icnt * 3 + topData + 0) = bb
                output(c_icnt, r_icnt * 3 + topData + 1) = gg
                output(c_icnt, r_icnt * 3 + topData + 2) = rr
            Next
        Next
    End Sub
    ''' <summary>
    ''' Writes one 3 by 3 cell into rows 0 to 2 of output from byte topData, mapping slots to rows
    ''' as CmyMatrixToRGB does. Cyan and magenta dots both become (255 - depth, 255 - depth, 255),
    ''' using the depth in slot 9; yellow and white dots become white. With magenta 255 and cyan 0
    ''' the depth is 85, so every dot is (170, 170, 255).
    ''' </summary>
    Public Sub MatrixToRGB(ByVal cmy_c As Long, ByVal cmy_m As Long, ByVal cmy_y As Long, ByVal mat As Integer(), ByRef output As Byte(,), ByVal topData As Integer)
        Dim r_icnt As Integer
        Dim c_icnt As Integer
        Dim mat_val(2, 2) As Integer
        Dim rr As Long = 0, gg As Long = 0, bb As Long = 0

        ' Matrix t@Cɂ
        mat_val(0, 0) = mat(6)
        mat_val(0, 1) = mat(7)
        mat_val(0, 2) = mat(8)
        mat_val(1, 0) = mat(3)
        mat_val(1, 1) = mat(4)
        mat_val(1, 2) = mat(5)
        mat_val(2, 0) = mat(0)
        mat_val(2, 1) = mat(1)
        mat_val(2, 2) = mat(2)

        For c_icnt = 0 To 2
            For r_icnt = 0 To 2
                If mat_val(c_icnt, r_icnt) = COLOR_CMY Then
                    CMYtoRGB(cmy_c, cmy_m, cmy_y, rr, gg, bb)
                ElseIf mat_val(c_icnt, r_icnt) = COLOR_CMY_C Then
                    rr = 255 - mat(9)
                    gg = 255 - mat(9)
                    bb = 255
                ElseIf mat_val(c_icnt, r_icnt) = COLOR_CMY_M Then
                    rr = 255 - mat(9)
                    gg = 255 - mat(9)
                    bb = 255
                ElseIf mat_val(c_icnt, r_icnt) = COLOR_CMY_Y Then
                    rr = 255
                    gg = 255
                    bb = 255
                Else
                    rr = 255
                    gg = 255
                    bb = 255
                End If
                output(c_icnt, r_icnt * 3 + topData + 0) = bb
                output(c_icnt, r_icnt * 3 + topData + 1) = gg
                output(c_icnt, r_icnt * 3 + topData + 2) = rr
            Next
        Next
    End Sub
    ''' <summary>
    ''' Gray component replacement: black is the smallest of the three inverted channels and is
    ''' removed from each, and the rest is rescaled to 0 to 255. For red 100, green 150, blue 200
    ''' the inverted values are 155, 105, 55, black is 55, and cyan becomes 100 * 255 / 200 = 127.5,
    ''' which rounds to 128.
    ''' </summary>
    Private Sub RGBtoCMYK(ByVal rr As Long, ByVal gg As Long, ByVal bb As Long, ByRef cc As Long, ByRef mm As Long, ByRef yy As Long, ByRef kk As Long)

        Dim cc1 As Long = 255 - rr
        Dim mm1 As Long = 255 - gg
        Dim yy1 As Long = 255 - bb
        Dim kk1 As Long = min3(cc1, mm1, yy1)
        ' Pure black makes 255 - kk1 zero, so the three inks are set to zero here instead of
        ' dividing by it.
        If (kk1 = 255) Then
            cc = COLOR_CMY_WHITE
            mm = COLOR_CMY_WHITE
            yy = COLOR_CMY_WHITE
        Else
            cc = (cc1 - kk1) * 255 / (255 - kk1)
            mm = (mm1 - kk1) * 255 / (255 - kk1)
            yy = (yy1 - kk1) * 255 / (255 - kk1)
        End If
        kk = kk1
    End Sub

    ''' <summary>
    ''' Inverse of RGBtoCMYK: cyan 128 with black 55 gives (32640 - 7040 + 14025) / 255, about 155,
    ''' so red comes back as 100. min2 caps each ink at 255.
    ''' </summary>
    Private Sub CMYKtoRGB(ByVal cc As Integer, ByVal mm As Integer, ByVal yy As Integer, ByVal kk As Integer, ByRef rr As Integer, ByRef gg As Integer, ByRef bb As Integer)
        rr = (255 - min2(255, (255 * cc - kk * cc + 255 * kk) / 255))
        gg = (255 - min2(255, (255 * mm - kk * mm + 255 * kk) / 255))
        bb = (255 - min2(255, (255 * yy - kk * yy + 255 * kk) / 255))
    End Sub

    ''' <summary>
    ''' Plain inversion, each channel 255 minus its colour; CMYtoRGB below undoes it exactly.
    ''' </summary>
    Private Sub RGBtoCMY(ByVal rr As Long, ByVal gg As Long, ByVal bb As Long, ByRef cc As Long, ByRef mm As Long, ByRef yy As Long)
        cc = (255 - rr)
        mm = (255 - gg)
        yy = (255 - bb)
    End Sub

    Private Sub CMYtoRGB(ByVal cc As Long, ByVal mm As Long, ByVal yy As Long, ByRef rr As Long, ByRef gg As Long, ByRef bb As Long)
        rr = (255 - cc)
        gg = (255 - mm)
        bb = (255 - yy)
    End Sub

    '--------------------------------------------------------------------------------
    ' Funciton : cmy順(0-255)を0-9Matrix情報に変換
    ' Argument : cc : -cy
    '            mm : -magenta
    '            yy : -yorrow
    ' Ret Val  : mat : 変換後Matrix pMatrix[9] : 
    '--------------------------------------------------------------------------------
    Private Sub CMYtoMatrix(ByVal cc As Long, ByVal mm As Long, ByVal yy As Long, ByRef mat As Integer())
        ' Turns the three inks into dot counts out of nine and places them into cell slots, cyan
        ' first, then magenta, then yellow, the rest white, in the order MatrixIndex gives. Slot 9
        ' gets the depth, 255 times the summed percentage over 300.
        Dim f_cnt_c As Single = 0
        Dim f_cnt_m As Single = 0
        Dim f_cnt_y As Single = 0
        Dim cnt_c As Integer = 0
        Dim cnt_m As Integer = 0
        Dim cnt_y As Integer = 0
        '----------------------------------------
        ' COLOR_CMYƽ(100%)
        '----------------------------------------
        Dim rate_c As Single = CSng(cc / 255 * 100 * DIP)
        ' Each ink becomes a percentage of full strength: 127 gives about 49.8.
        Dim rate_m As Single = CSng(mm / 255 * 100 * DIP)
        Dim rate_y As Single = CSng(yy / 255 * 100 * DIP)
        Dim rate_per As Single
        '----------------------------------------
        ' COLOR_CMY㽧(100%)
        '----------------------------------------
        rate_per = rate_c + rate_m + rate_y
        ' No ink gives an all-white cell. Up to 100% in total, each ink gets its share of nine
        ' dots; above 100%, the shares are scaled so they fill all nine.
        If (rate_per = 0) Then
            cnt_c = 0
            cnt_m = 0
            cnt_y = 0
        ElseIf (rate_per <= 100) Then
            ' 成分で算出
            f_cnt_c = MatrixCount(rate_c, 100)
            ' Red 128, green 128 gives cyan and magenta of about 49.8% each, so 9 * 49.8 / 100 is
            ' about 4.48 dots each.
            f_cnt_m = MatrixCount(rate_m, 100)
            f_cnt_y = MatrixCount(rate_y, 100)
            ' Assigning a Single to an Integer rounds to the nearest integer, with halves going to
            ' the even one: 4.48 gives 4, and 4.5 from pure blue-black input also gives 4.
            cnt_c = f_cnt_c
            cnt_m = f_cnt_m
            cnt_y = f_cnt_y
        Else
            ' 100%に調整して算出
            f_cnt_c = MatrixCount(rate_c, rate_per)
            f_cnt_m = MatrixCount(rate_m, rate_per)
            f_cnt_y = MatrixCount(rate_y, rate_per)
            cnt_c = f_cnt_c
            cnt_m = f_cnt_m
            cnt_y = f_cnt_y
        End If
        '----------------------------------------
        ' 計算したIndex数分設定
        '----------------------------------------
        ' 255*100%/300で明度を計算
        mat(9) = CInt(255.0F * rate_per / 300)
        ' In the 4.48 example the depth is CInt(255 * 99.6 / 300) = 85; at most 300% total gives
        ' 255.
        Dim index As Integer
        ' Every call writes all nine slots, so no codes carry over from the previous pixel. If
        ' rounding makes the counts sum to more than nine, the colours handled last lose the
        ' surplus.
        For loop_icnt = 0 To MAX_MATRIX - 1
            ' Slot k+1 maps to its position in MatrixIndex's table, so the fill order is slots 0,
            ' 5, 7, 1, 3, 8, 2, 4, 6. With four cyan and four magenta, slots 0, 5, 7, 1 are cyan,
            ' 3, 8, 2, 4 magenta and 6 white.
            index = MatrixIndex(loop_icnt + 1)
            ' Only numbers outside 1 to 9 map to -1, and such slots are skipped.
            If (index < 0) Then
                Continue For
            End If
            If (cnt_c > 0) Then
                mat(index) = COLOR_CMY_C
                cnt_c = cnt_c - 1
            ElseIf (cnt_m > 0) Then
                mat(index) = COLOR_CMY_M
                cnt_m = cnt_m - 1
            ElseIf (cnt_y > 0) Then
                mat(index) = COLOR_CMY_Y
                cnt_y = cnt_y - 1
            Else
                mat(index) = COLOR_CMY_WHITE
            End If
        Next
    End Sub

    '--------------------------------------------------------------------------------
    ' Funciton     : Matrix
    ' Argument   : (
    '                     f_in  - 
    '                     f_div -  
    '                 )
    ' Ret Val       : notes  - Matrix 
    '--------------------------------------------------------------------------------
    Private Function MatrixCount(ByVal f_in As Single, ByVal div As Single) As Single
        MatrixCount = 0
        ' Share of nine dots: 9 times f_in over div; f_in equal to div gives all nine.
        MatrixCount = MAX_MATRIX * f_in / div
    End Function

    '--------------------------------------------------------------------------------
    ' Funciton     : Matrix
    ' Argument   : (
    '                     f_cnt_c - (Cyan)
    '                     f_cnt_m - (Magenta)
    '                     f_cnt_y - (Yorrow)
    '                 )
    ' Ret Val       : cnt_c - (Cyan)
    '                 cnt_m - (Magenta)
    '                 cnt_y - (Yorrow)
    '--------------------------------------------------------------------------------
    Private Sub MatrixCountModify(ByVal f_cnt_c As Single, ByVal f_cnt_m As Single, ByVal f_cnt_y As Single, ByRef cnt_c As Integer, ByRef cnt_m As Integer, ByRef cnt_y As Integer)

        ' Rounds three fractional dot counts so they sum to nine if it can. It first rounds all
        ' three normally, then in turn re-rounds cyan, magenta and yellow upward with +0.5,
        ' stopping once the sum is nine. Whatever the sum is after yellow is returned.
        Dim sumVal As Integer
        Dim dCnt_c As Integer
        Dim dCnt_m As Integer
        Dim dCnt_y As Integer

        ' 丸め時の調整
        dCnt_c = f_cnt_c
        ' Nearest-integer rounding, halves to even: 4.5 and 4.5 give 4 and 4.
        dCnt_m = f_cnt_m
        dCnt_y = f_cnt_y
        sumVal = dCnt_c + dCnt_m + dCnt_y
        If (sumVal = MAX_MATRIX) Then
            GoTo MOK
        End If
        ' 四捨五入
        dCnt_c = f_cnt_c + 0.5
        ' For 4.5, 4.5 and 0 the first sum is 8; cyan re-rounded as 5.0 gives 5, the sum reaches
        ' 9, and the result is 5, 4, 0.
        sumVal = dCnt_c + dCnt_m + dCnt_y
        If (sumVal = MAX_MATRIX) Then
            GoTo MOK
        End If
        ' 四捨五入
        dCnt_m = f_cnt_m + 0.5
        sumVal = dCnt_c + dCnt_m + dCnt_y
        If (sumVal = MAX_MATRIX) Then
            GoTo MOK
        End If
        ' 四捨五入
        dCnt_y = f_cnt_y + 0.5
        sumVal = dCnt_c + dCnt_m + dCnt_y
' Every path reaches here with the last counts computed, whether or not they sum to nine.
MOK:
        cnt_c = dCnt_c
        cnt_m = dCnt_m
        cnt_y = dCnt_y
    End Sub

    '--------------------------------------------------------------------------------
    ' Funciton : Č’uNX@擾
    ' Argument : num - Č’uNXԍ
    ' Ret Val  : mindex - Č’uNXhԍ  -1-UbvԍtH[}bg
    '--------------------------------------------------------------------------------
    Private Function MatrixIndex(ByVal num As Integer) As Integer
        ' Returns the position of num in the table, or -1 when num is not in it.
        Dim iStep As Integer
        Dim mindex As Integer = -1
        ' Holds each of 1 to 9 exactly once, so every number from 1 to 9 has one position: 1 gives
        ' 0, 2 gives 5, 9 gives 6.
        Dim idx As Integer() = {1, 4, 7, 5, 8, 2, 9, 3, 6}
        For iStep = 0 To MAX_MATRIX - 1
            If (num = idx(iStep)) Then
                mindex = iStep
                Exit For
            End If
        Next
        MatrixIndex = mindex
    End Function

    '--------------------------------------------------------------------------------
    ' Funciton : 2ȑĞs
    ' Argument : x  1r
    '          : y  2r
    ' Ret Val  : 2rŏ
    '--------------------------------------------------------------------------------
    Private Function min2(ByVal x As Integer, ByVal y As Integer) As Integer
        ' Ties return y, which has the same value.
        If (x < y) Then
            min2 = x
        Else
            min2 = y
        End If
    End Function

    '--------------------------------------------------------------------------------
    ' Funciton : `3ȑĞs
    ' Argument : x  1r
    '          : y  2r
    '          : z 3r
    ' Ret Val  : 3rŏl
    '--------------------------------------------------------------------------------
    Private Function min3(ByVal x As Integer, ByVal y As Integer, ByVal z As Integer) As Integer
        ' Keeps the first smallest value found; only a strictly smaller y or z replaces it.
        Dim val As Integer = x
        If (y < val) Then
            val = y
        End If
        If (z < val) Then
            val = z
        End If
        min3 = val
    End Function

End Class
