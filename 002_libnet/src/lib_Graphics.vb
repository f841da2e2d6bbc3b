' Shared helpers for color arithmetic and bitmap work. They interpolate, invert, clamp and
' contrast colors, and convert between RGB and HSV/HSB. They also scale, overlay, gray and recolor
' bitmaps, find a bitmap's most frequent color, and build multi-size icons. Many public functions
' catch any exception and return Nothing, Color.Empty or False instead of throwing. CreateIcon
' uses GetBestBitmap to pick the closest source bitmap for each of five sizes, resamples it, and
' passes the list to IconHelper.IconFromImages, which writes an ICO stream with PNG-encoded
' entries. BitmapChangeColor depends on RGBtoHSV and HSVtoRGB, while CreateColorGradient goes
' through the private HSB helpers.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Public Class lib_Graphics
#Region "Enums"

    ''' <summary>
    ''' Selects the corner of the combined canvas that BitmapOverlay anchors the top image to.
    ''' </summary>
    Public Enum ImageCorner
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Keeps hue and saturation but replaces the HSB brightness outright rather than scaling it, so
    ''' the result's largest channel becomes brightness times 255. The alpha is always 255 because
    ''' ColorFromHSB builds an opaque color.
    ''' </summary>
    Private Shared Function AdjustBrightness(ivColor As Color, brightness As Single) As Color
        Dim h, s, b As Single
        ColorToHSB(ivColor, h, s, b)
        b = brightness
        Return ColorFromHSB(h, s, b)
    End Function

    Private Shared Sub ColorToHSB(ivColor As Color, ByRef h As Single, ByRef s As Single, ByRef b As Single)
        Dim max As Single = Math.Max(ivColor.R, Math.Max(ivColor.G, ivColor.B))
        Dim min As Single = Math.Min(ivColor.R, Math.Min(ivColor.G, ivColor.B))

        h = ivColor.GetHue()
        ' Saturation is 1 minus min/max, so a gray (min equals max) gets 0 and black is guarded to
        ' 0 to avoid dividing by zero.
        s = If(max = 0, 0, 1F - (1F * min / max))
        b = max / 255F
    End Sub

    Private Shared Function ColorFromHSB(h As Single, s As Single, b As Single) As Color
        ' Starts as the gray of brightness b, which is the result when saturation is zero or the
        ' sector falls outside 0 to 5.
        Dim tzColor As Color = Color.FromArgb(CInt(b * 255), CInt(b * 255), CInt(b * 255))

        If s <> 0 Then
            Dim hue As Single = h / 60F
            ' Splits the hue circle into six 60-degree sectors; for example hue 90 gives sector 1
            ' with fraction 0.5.
            Dim sector As Integer = CInt(Math.Floor(hue))
            Dim fraction As Single = hue - sector
            ' p is the lowest channel, q falls and t rises across the sector; each case picks
            ' which of b, p, q, t goes to red, green and blue.
            Dim p As Single = b * (1F - s)
            Dim q As Single = b * (1F - s * fraction)
            Dim t As Single = b * (1F - s * (1F - fraction))

            Select Case sector
                Case 0
                    tzColor = Color.FromArgb(CInt(b * 255), CInt(t * 255), CInt(p * 255))
                    Exit Select
                Case 1
                    tzColor = Color.FromArgb(CInt(q * 255), CInt(b * 255), CInt(p * 255))
                    Exit Select
                Case 2
                    tzColor = Color.FromArgb(CInt(p * 255), CInt(b * 255), CInt(t * 255))
                    Exit Select
                Case 3
                    tzColor = Color.FromArgb(CInt(p * 255), CInt(q * 255), CInt(b * 255))
                    Exit Select
                Case 4
                    tzColor = Color.FromArgb(CInt(t * 255), CInt(p * 255), CInt(b * 255))
                    Exit Select
                Case 5
                    tzColor = Color.FromArgb(CInt(b * 255), CInt(p * 255), CInt(q * 255))
                    Exit Select
                Case Else
                    Exit Select
            End Select
        End If

        Return tzColor
    End Function

#End Region

    Public Class IconHelper

        Public Shared Function IconFromImages(ivBitmaps As List(Of Bitmap)) As Icon
            Dim iconStream As New MemoryStream()

            ' The writer is created with leaveOpen True so iconStream can be rewound and read
            ' after the Using block disposes the writer.
            Using writer = New BinaryWriter(iconStream, Encoding.Default, True)
                ' ICO Header
                writer.Write(CUShort(0))
                ' The first header field is reserved and stays zero; type 1 marks the file as an
                ' icon rather than a cursor.
                writer.Write(CUShort(1))
                writer.Write(CUShort(ivBitmaps.Count))

                ' Image data begins after the 6-byte header and one 16-byte directory entry per
                ' image; with 5 images the first PNG starts at byte 86.
                Dim dataPos As UInteger = 6 + 16 * ivBitmaps.Count
                Dim bitmapsBytes = New List(Of Byte())()
                Dim entryInfoList = New List(Of IconEntryInfo)()

                ' All images are encoded before any directory entry is written, because each entry
                ' needs its image's byte length and running offset.
                For Each bmp As Bitmap In ivBitmaps
                    Using bmpStream = New MemoryStream()
                        bmp.Save(bmpStream, ImageFormat.Png)
                        Dim bytes = bmpStream.ToArray()
                        bitmapsBytes.Add(bytes)

                        ' The ICO directory stores sizes in one byte, where 0 stands for 256, so
                        ' any side of 256 or more is written as 0.
                        Dim width As Byte = CByte(If(bmp.Width >= 256, 0, bmp.Width))
                        Dim height As Byte = CByte(If(bmp.Height >= 256, 0, bmp.Height))
                        Dim colorCount As Byte = 0
                        Dim reserved As Byte = 0
                        Dim planes As UShort = 1
                        Dim bitCount As UShort = 32
                        Dim bytesInRes As UInteger = CUInt(bytes.Length)

                        entryInfoList.Add(New IconEntryInfo(width, height, colorCount, reserved, planes, bitCount, bytesInRes, dataPos))
                        dataPos += bytesInRes
                    End Using
                Next

                ' Each entry writes four bytes, two UShorts and two UIntegers, 16 bytes in all,
                ' matching the size reserved in dataPos.
                For Each info In entryInfoList
                    writer.Write(info.Width)
                    writer.Write(info.Height)
                    writer.Write(info.ColorCount)
                    writer.Write(info.Reserved)
                    writer.Write(info.Planes)
                    writer.Write(info.BitCount)
                    writer.Write(info.BytesInRes)
                    writer.Write(info.ImageOffset)
                Next

                ' PNG blobs are appended in the same order as their entries so each ImageOffset
                ' points at its own data.
                For Each bytes In bitmapsBytes
                    writer.Write(bytes)
                Next
            End Using

            ' The stream must be rewound, otherwise the Icon constructor would read from the end
            ' of the written data.
            iconStream.Position = 0
            Return New Icon(iconStream)
        End Function

        Private Structure IconEntryInfo
            Public Width, Height, ColorCount, Reserved As Byte
            Public Planes, BitCount As UShort
            Public BytesInRes, ImageOffset As UInteger

            Public Sub New(ivWidth As Byte, ivHeight As Byte, ivColorCount As Byte, ivReserved As Byte, ivPlanes As UShort, ivBitCount As UShort, ivBytesInRes As UInteger, ivImageOffset As UInteger)
                Me.Width = ivWidth
                Me.Height = ivHeight
                Me.ColorCount = ivColorCount
                Me.Reserved = ivReserved
                Me.Planes = ivPlanes
                Me.BitCount = ivBitCount
                Me.BytesInRes = ivBytesInRes
                Me.ImageOffset = ivImageOffset
            End Sub
        End Structure
    End Class

#Region "Public Functions"

    Public Shared Function BitmapToGrayScale(ivBitmap As Bitmap) As Bitmap
        Try
            ' Returns a grayed, disabled-looking copy produced by the ToolStrip renderer, or
            ' Nothing if that call throws.
            Return ToolStripRenderer.CreateDisabledImage(ivBitmap)
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function BlinkColor(ivColor1 As Color, ivColor2 As Color, ivFadeValue As Double) As Color
        Try
            ' The fade value is clamped to 0..1; the endpoints return the input colors unchanged,
            ' keeping their own alpha.
            If ivFadeValue > 1 Then ivFadeValue = 1
            If ivFadeValue < 0 Then ivFadeValue = 0
            If ivFadeValue = 0 Then Return ivColor1
            If ivFadeValue = 1 Then Return ivColor2

            Dim R1 As Integer = ivColor1.R
            Dim R2 As Integer = ivColor2.R
            Dim G1 As Integer = ivColor1.G
            Dim G2 As Integer = ivColor2.G
            Dim B1 As Integer = ivColor1.B
            Dim B2 As Integer = ivColor2.B

            ' Each delta is the channel difference scaled by the fade, so R1 minus dR moves
            ' linearly from color 1 toward color 2. For example R1 200, R2 100 and fade 0.25 give
            ' dR 25 and fR 175.
            Dim dR = (R1 - R2) * ivFadeValue
            Dim dG = (G1 - G2) * ivFadeValue
            Dim dB = (B1 - B2) * ivFadeValue
            Dim fR, fG, fB As Integer

            If dR < 0 Then
                fR = CInt(R1 - dR)
            Else
                fR = CInt(R1 - dR)
            End If
            If dG < 0 Then
                fG = CInt(G1 - dG)
            Else
                fG = CInt(G1 - dG)
            End If
            If dB < 0 Then
                fB = CInt(B1 - dB)
            Else
                fB = CInt(B1 - dB)
            End If

            ' Alpha always comes from the first color; only red, green and blue are blended.
            Return Color.FromArgb(ivColor1.A, fR, fG, fB)

        Catch ex As Exception

        End Try
        Return Color.Empty
    End Function

    Public Shared Function BitmapOverlay(ivTopImage As Bitmap, ivTopSize As Size, ivBackgroundImage As Bitmap, ivBackgroundSize As Size, ivImageCorner As ImageCorner) As Bitmap
        Try
            ' Any missing image or empty size leaves the Try block and returns Nothing.
            If ivTopImage Is Nothing Then Exit Try
            If ivTopSize.IsEmpty Then Exit Try
            If ivBackgroundImage Is Nothing Then Exit Try
            If ivBackgroundSize.IsEmpty Then Exit Try

            ' Both images are first resampled to their requested sizes, so the sizes passed in,
            ' not the source sizes, decide the layout.
            Dim topImage As New Bitmap(ivTopImage, ivTopSize)
            Dim backgroundImage As New Bitmap(ivBackgroundImage, ivBackgroundSize)

            ' The canvas spans the larger width and larger height of the two; if the top image is
            ' bigger, the background occupies only the top-left part.
            Dim width = Math.Max(ivTopSize.Width, ivBackgroundSize.Width)
            Dim height = Math.Max(ivTopSize.Height, ivBackgroundSize.Height)

            ' Create a new bitmap to draw the combined image
            Dim combinedImage As New Bitmap(width, height)

            ' Draw the backgroundImage and topImage onto the combinedImage
            Using g = Graphics.FromImage(combinedImage)
                g.Clear(Color.Transparent)
                g.DrawImage(backgroundImage, 0, 0)

                Dim x As Integer = 0
                Dim y As Integer = 0

                Select Case ivImageCorner
                    Case ImageCorner.TopLeft
                        x = 0
                        y = 0
                    Case ImageCorner.TopRight
                        ' Offsets align the top image's far edge with the canvas edge; a 16x16 top
                        ' on a 48x48 background at BottomRight lands at 32,32.
                        x = width - ivTopSize.Width
                        y = 0
                    Case ImageCorner.BottomLeft
                        x = 0
                        y = height - ivTopSize.Height
                    Case ImageCorner.BottomRight
                        x = width - ivTopSize.Width
                        y = height - ivTopSize.Height
                End Select

                g.DrawImage(topImage, x, y)
            End Using

            Return combinedImage

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function RandomColor() As Color
        Try
            ' Seeded on the first call only: reseeding with the same millisecond on each call
            ' would repeat the same colors.
            Static aSeeded As Boolean = False
            If aSeeded = False Then
                Randomize(Now.Millisecond)
                aSeeded = True
            End If
            ' Rnd returns values from 0 up to but not including 1, so each scaled and rounded
            ' channel stays within 0..255; the color is fully opaque.
            Dim R = CByte(255 * Rnd())
            Dim G = CByte(255 * Rnd())
            Dim B = CByte(255 * Rnd())
            Return Color.FromArgb(R, G, B)
        Catch ex As Exception

        End Try
        Return Color.Empty
    End Function

    Public Shared Function BitmapScale(ivBitmap As Bitmap, ivWidth As Integer, ivHeight As Integer) As Bitmap
        ' Stretches to exactly the requested size without keeping the aspect ratio, using bicubic
        ' interpolation for smoother results.
        Dim tzBitmap = New Bitmap(ivWidth, ivHeight)
        Using g = Graphics.FromImage(tzBitmap)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.DrawImage(ivBitmap, 0, 0, ivWidth, ivHeight)
        End Using
        Return tzBitmap
    End Function

    Public Shared Function BitmapMainColor(ivBitmap As Bitmap) As Color
        ' Reihenfolge der Farben absteigend... 
        ' -> Dictionary<Color, Anzahl>
        Dim tzColors As New Dictionary(Of Color, Integer)

        ' Farbinhalte ermitteln
        For tzX As Integer = 0 To ivBitmap.Width - 1
            ' Reads every pixel with GetPixel, scanning column by column, so the cost grows with
            ' width times height.
            For tzY As Integer = 0 To ivBitmap.Height - 1
                Dim tzColor = ivBitmap.GetPixel(tzX, tzY)
                If tzColor.A = 0 Then
                    ' Transparent -> nicht berücksichtigen
                Else
                    If tzColors.ContainsKey(tzColor) Then
                        tzColors(tzColor) += 1
                    Else
                        tzColors.Add(tzColor, 1)
                    End If
                End If
            Next
        Next

        ' Prüfen, ob Farben vorhanden sind...
        If tzColors.Count = 0 Then
            ' Transparentes Array, es sind keine Farben darin enthalten (alle Pixel waren alphaChannel = 0)
            Return Color.Transparent
        End If

        ' Reihenfolge nach Anzahl der Farben sortieren
        ' -> ergibt sortierte Liste der häufigsten Farben
        Dim tzSorted = tzColors.OrderByDescending(Function(c) c.Value)
        ' OrderByDescending is stable, so when counts tie, the color first met in the
        ' column-by-column scan wins.
        Dim tzKVP = tzSorted.First
        Dim tzMainColor = tzKVP.Key
        Return tzMainColor
    End Function

    Public Shared Function BitmapChangeColor(ivBitmap As Bitmap, ivBaseColor As Color, ivNewColor As Color) As Bitmap
        Dim tzBitmap = New Bitmap(ivBitmap.Width, ivBitmap.Height)

        Dim area = New Rectangle(0, 0, ivBitmap.Width, ivBitmap.Height)
        ' Both bitmaps are locked as 32 bits per pixel ARGB, so the stride is width times 4 with
        ' no row padding and one flat loop covers every pixel.
        Dim intSourceInfo = ivBitmap.LockBits(area, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim intTargetInfo = tzBitmap.LockBits(area, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Dim PIXEL_INFO_BYTE_COUNT = 4
        Dim intNumBytes = intSourceInfo.Stride * intSourceInfo.Height
        Dim arRGB = New Byte(intNumBytes - 1) {}
        Dim cbRGB = New Byte(intNumBytes - 1) {}
        Marshal.Copy(intSourceInfo.Scan0, arRGB, 0, intNumBytes)
        ' blueIndex is the start of the last pixel, so the loop visits each 4-byte pixel exactly
        ' once.
        Dim blueIndex = intNumBytes - PIXEL_INFO_BYTE_COUNT

        For colorComponentIndex = 0 To blueIndex Step PIXEL_INFO_BYTE_COUNT
            ' In memory the 32bppArgb layout is little-endian, so each pixel's bytes run blue,
            ' green, red, alpha.
            Dim B = arRGB(colorComponentIndex) '0 blue value
            Dim G = arRGB(colorComponentIndex + 1) ' 1 green value
            Dim R = arRGB(colorComponentIndex + 2) ' 2 red value
            Dim A = arRGB(colorComponentIndex + 3) ' 3 alpha channel value

            If A = 0 Then
                ' Transparent -> Original übernehmen
                Array.Copy(arRGB, colorComponentIndex, cbRGB, colorComponentIndex, PIXEL_INFO_BYTE_COUNT)
            Else
                ' Farben in HSV-Daten umrechnen
                Dim hueMain, saturationMain, valueMain As Double
                RGBtoHSV(Color.FromArgb(A, R, G, B), hueMain, saturationMain, valueMain)

                Dim hueBase, saturationBase, valueBase As Double
                RGBtoHSV(ivBaseColor, hueBase, saturationBase, valueBase)

                ' The hue difference is taken directly, without wrapping around 360, so hues 355
                ' and 5 differ by 350 here. A gray pixel has hue 0 and matches a red base, but
                ' keeps saturation 0 and so stays gray after the shift.
                If Math.Abs(hueMain - hueBase) < 20 Then
                    ' Farb-Verschiebung
                    Dim hueNew, saturationNew, valueNew As Double
                    RGBtoHSV(ivNewColor, hueNew, saturationNew, valueNew)
                    ' Only the hue is replaced; the pixel's own saturation and value are kept, so
                    ' shading survives while the tint changes.
                    Dim c = HSVtoRGB(hueNew, saturationMain, valueMain)
                    cbRGB(colorComponentIndex) = c.B
                    cbRGB(colorComponentIndex + 1) = c.G
                    cbRGB(colorComponentIndex + 2) = c.R
                    cbRGB(colorComponentIndex + 3) = A
                Else
                    ' Farbe unverändert übernehmen
                    Array.Copy(arRGB, colorComponentIndex, cbRGB, colorComponentIndex, PIXEL_INFO_BYTE_COUNT)
                End If
            End If
        Next

        ' The result is written back in one block before both bitmaps are unlocked; the source is
        ' only read.
        Marshal.Copy(cbRGB, 0, intTargetInfo.Scan0, intNumBytes)
        ivBitmap.UnlockBits(intSourceInfo)
        tzBitmap.UnlockBits(intTargetInfo)

        Return tzBitmap

    End Function

    Public Shared Sub RGBtoHSV(ivColor As Color, ByRef hue As Double, ByRef saturation As Double, ByRef value As Double)
        ' Channels are scaled to 0..1; hue comes out in degrees 0 to below 360 and saturation and
        ' value in 0..1.
        Dim r = ivColor.R / 255.0
        Dim g = ivColor.G / 255.0
        Dim b = ivColor.B / 255.0
        Dim max = Math.Max(r, Math.Max(g, b))
        Dim min = Math.Min(r, Math.Min(g, b))
        Dim delta = max - min

        value = max
        ' Black has max 0 and gets saturation 0 to avoid dividing by zero.
        saturation = If(max = 0, 0, delta / max)

        If delta = 0 Then
            ' Grays have no hue and are given 0, which is the same hue as pure red.
            hue = 0
        Else
            If max = r Then
                ' The hue is measured from whichever channel is largest. For (255,128,0) red is
                ' the maximum, (g-b)/delta is about 0.502, and times 60 this gives about 30
                ' degrees.
                hue = (g - b) / delta
            ElseIf max = g Then
                hue = 2 + (b - r) / delta
            Else
                hue = 4 + (r - g) / delta
            End If

            hue *= 60

            ' The red branch can go negative when blue exceeds green; adding 360 brings it back
            ' into range.
            If hue < 0 Then hue += 360
        End If
    End Sub

    Public Shared Function HSVtoRGB(hue As Double, saturation As Double, value As Double) As Color
        ' c is the chroma, x the middle channel and m the offset added to all three so the largest
        ' channel equals value.
        Dim c = value * saturation
        Dim x = c * (1 - Math.Abs((hue / 60) Mod 2 - 1))
        Dim m = value - c
        Dim r As Double, g As Double, b As Double

        ' Sectors are chosen by upper bounds; at a boundary such as 60 both neighbors agree
        ' because x equals c there. For example hue 30 with saturation and value 1 gives c 1, x
        ' 0.5 and color (255,128,0).
        Select Case hue
            Case Is <= 60
                r = c
                g = x
                b = 0
            Case Is <= 120
                r = x
                g = c
                b = 0
            Case Is <= 180
                r = 0
                g = c
                b = x
            Case Is <= 240
                r = 0
                g = x
                b = c
            Case Is <= 300
                r = x
                g = 0
                b = c
            Case Else
                r = c
                g = 0
                b = x
        End Select

        ' The result is always fully opaque, so callers that need the source alpha must set it
        ' afterwards, as BitmapChangeColor does.
        Return Color.FromArgb(255, CInt((r + m) * 255), CInt((g + m) * 255), CInt((b + m) * 255))
    End Function

    Public Shared Function CreateIcon(ivBitmaps As List(Of Bitmap)) As Icon
        Try

            ' A null or empty list returns Nothing.
            If ivBitmaps Is Nothing OrElse ivBitmaps.Count = 0 Then Exit Try

            Dim tzSizes = {
                New Size(16, 16),
                New Size(24, 24),
                New Size(32, 32),
                New Size(48, 48),
                New Size(64, 64)
            }

            Dim tzBitmaps = New List(Of Bitmap)()
            ' One frame is built for each of the five standard sizes, even when only one source
            ' bitmap exists, which is then resampled to every size.
            For Each tzSize In tzSizes
                Dim tzBestBitmap = GetBestBitmap(ivBitmaps, tzSize)
                Dim tzBitmap = New Bitmap(tzBestBitmap, tzSize)
                tzBitmaps.Add(tzBitmap)
            Next
            Return IconHelper.IconFromImages(tzBitmaps)

        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function GetBestBitmap(ivBitmaps As List(Of Bitmap), ivSize As Size) As Bitmap
        Try
            ' Finden Sie das Bitmap mit der besten Übereinstimmung
            Dim bestBitmap As Bitmap = Nothing
            ' Starts at the largest Integer so the first bitmap always wins. Because the
            ' comparison is strict, ties keep the earlier bitmap: for a 24x24 target, 16x16 and
            ' 32x32 both differ by 16 and the 16x16 one is kept.
            Dim smallestDifference = Integer.MaxValue
            For Each tzBmp In ivBitmaps
                Dim s = tzBmp.Size
                ' The distance is the sum of the width and height gaps, so a wide or tall bitmap
                ' can lose to a smaller square one.
                Dim difference = Math.Abs(s.Width - ivSize.Width) + Math.Abs(s.Height - ivSize.Height)
                If difference < smallestDifference Then
                    smallestDifference = difference
                    bestBitmap = tzBmp
                End If
            Next
            ' An empty list leaves bestBitmap as Nothing.
            Return bestBitmap
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function ConvertToBitmapList(resources As Dictionary(Of String, Object)) As List(Of Bitmap)
        Try
            Dim tzList = New List(Of Bitmap)()
            For Each kvp In resources
                ' Bitmap values are added as the same instances, while other Image types are drawn
                ' into new Bitmap objects; any other value is skipped.
                If TypeOf kvp.Value Is Bitmap Then
                    tzList.Add(DirectCast(kvp.Value, Bitmap))
                ElseIf TypeOf kvp.Value Is Image Then
                    tzList.Add(New Bitmap(DirectCast(kvp.Value, Image)))
                End If
            Next
            Return tzList
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Shared Function IsColorEqual(ivColorA As Color, ivColorB As Color) As Boolean
        Try
            ' Compares only the four channel bytes, so colors with the same ARGB values count as
            ' equal however they were created.
            If Not ivColorA.A = ivColorB.A Then Exit Try
            If Not ivColorA.R = ivColorB.R Then Exit Try
            If Not ivColorA.G = ivColorB.G Then Exit Try
            If Not ivColorA.B = ivColorB.B Then Exit Try
            Return True
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Shared Function InvertColor(ivColor As Color) As Color
        Try
            ' Each channel is mirrored around 255, so (10,200,255) becomes (245,55,0); the input
            ' alpha is dropped and the result is opaque.
            Return Color.FromArgb(255 - ivColor.R, 255 - ivColor.G, 255 - ivColor.B)
        Catch ex As Exception

        End Try
        Return Color.Empty
    End Function

    Public Shared Function ContrastColor(ivColor As Color) As Color
        ' Weighted luminance on a 0..1 scale. Pure yellow scores about 0.886 and gets black; pure
        ' blue scores 0.114 and gets white. Alpha is ignored.
        Dim luminance As Double = (0.299 * ivColor.R + 0.587 * ivColor.G + 0.114 * ivColor.B) / 255
        If luminance > 0.5 Then
            Return Color.Black
        Else
            Return Color.White
        End If
    End Function

    Public Shared Function ColorAddArgb(ivBaseColor As Color, a As Integer, r As Integer, g As Integer, b As Integer) As Color
        Try
            ' Color.Empty is passed straight back as Empty rather than treated as transparent
            ' black.
            If ivBaseColor = Color.Empty Then Exit Try

            ' Each channel is widened before adding the signed offset and then clamped to 0..255.
            ' For example alpha 200 plus 100 gives 255, and red 10 minus 50 gives 0.
            Dim tzColorA As Integer = Convert.ToInt16(ivBaseColor.A) + a
            If tzColorA > 255 Then tzColorA = 255
            If tzColorA < 0 Then tzColorA = 0

            Dim tzColorR As Integer = Convert.ToInt16(ivBaseColor.R) + r
            If tzColorR > 255 Then tzColorR = 255
            If tzColorR < 0 Then tzColorR = 0

            Dim tzColorG As Integer = Convert.ToInt16(ivBaseColor.G) + g
            If tzColorG > 255 Then tzColorG = 255
            If tzColorG < 0 Then tzColorG = 0

            Dim tzColorB As Integer = Convert.ToInt16(ivBaseColor.B) + b
            If tzColorB > 255 Then tzColorB = 255
            If tzColorB < 0 Then tzColorB = 0

            Return Color.FromArgb(tzColorA, tzColorR, tzColorG, tzColorB)

        Catch ex As Exception
            ' Any exception breaks into the debugger before Color.Empty is returned, including an
            ' offset large enough to overflow Integer.
            Debugger.Break()
        End Try
        Return Color.Empty
    End Function

#End Region

    Public Shared Function CreateColorGradient(ivBaseColor As Color, ivSteps As Integer) As List(Of Color)
        Dim colors As List(Of Color) = New List(Of Color)()
        ' The gradient always ends at HSB brightness 0.3, however bright or dark the base color
        ' is.
        Dim minBrightness As Single = 0.3F
        ' AdjustBrightness sets the HSB brightness, so the start is the base color's own HSB
        ' brightness, not its HSL lightness.
        Dim brightnessStart As Single = Math.Max(ivBaseColor.R, Math.Max(ivBaseColor.G, ivBaseColor.B)) / 255F
        ' The brightness range is split into ivSteps minus 1 equal steps. For base (200,100,50)
        ' the start is about 0.784, so 3 steps give about 0.784, 0.542 and 0.3.
        Dim stepSize As Single = (brightnessStart - minBrightness) / (ivSteps - 1)

        For i As Integer = 0 To ivSteps - 1
            Dim brightness As Single = brightnessStart - stepSize * i
            ' Each color keeps the base hue and saturation but comes out opaque, since
            ' ColorFromHSB sets alpha 255.
            Dim newColor As Color = AdjustBrightness(ivBaseColor, brightness)
            colors.Add(newColor)
        Next

        Return colors
    End Function

End Class
