' Turns icon sources (raw ICO bytes, SVG bytes, Icon objects or Bitmaps) into bitmaps of a
' requested size and visual variant, and keeps each result in a process-wide shared cache. Every
' GetIcon and Add overload funnels into GetIconFromCache. It builds a composite key from the
' caller key, size and variant, and returns the cached bitmap on a hit. Otherwise it renders the
' source, then chains the grayscale, blur and opacity filters in that order. Cached bitmaps belong
' to the cache: callers get the shared instance, and only ClearCache disposes them. Rendering or
' filter exceptions are swallowed and surface as Nothing, or as False from Add.
Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Forms
Imports Svg

Public Class IconFactory
    ''' <summary>
    ''' Flag values combine with Or, and Regular (0) means no filter is applied; for example
    ''' GrayScale Or SemiTransparent is 5 and gets the grayscale and opacity passes but no blur.
    ''' </summary>
    <Flags>
    Public Enum eIconVariant
        Regular = 0
        GrayScale = 1
        Blurred = 2
        SemiTransparent = 4
    End Enum

    ''' <summary>
    ''' Keyed by the composite "{key}_{width}x{height}_{variant}" string built in GetIconFromCache;
    ''' ConcurrentDictionary lets several threads look up and add entries without an external lock,
    ''' and bitmaps stay here until ClearCache.
    ''' </summary>
    Private Shared cache As New ConcurrentDictionary(Of String, Bitmap)

    ''' <summary>
    ''' Retrieves a specific icon variant of a specific size. The icon is rendered once and cached for
    ''' later use (i.e. dont dispose it yourself).
    ''' </summary>
    Public Shared Function GetIcon(ByVal ivBitmap As Bitmap,
                                   ByVal ivKey As String,
                                   ByVal ivSize As Size,
                                   Optional ByVal optVariant As eIconVariant = eIconVariant.Regular) As Bitmap
        Return GetIconFromCache(ivBitmap, ivKey, ivSize, optVariant)
    End Function

    ''' <summary>
    ''' Retrieves a specific icon variant of a specific size. The icon is rendered once and cached for
    ''' later use (i.e. dont dispose it yourself).
    ''' </summary>
    Public Shared Function GetIcon(ByVal ivResource As Byte(),
                                   ByVal ivKey As String,
                                   ByVal ivSize As Size,
                                   Optional ByVal optVariant As eIconVariant = eIconVariant.Regular) As Bitmap
        Return GetIconFromCache(ivResource, ivKey, ivSize, optVariant)
    End Function

    ''' <summary>
    ''' Retrieves a specific icon variant of a specific size. The icon is rendered once and cached for
    ''' later use (i.e. dont dispose it yourself).
    ''' </summary>
    Public Shared Function GetIcon(ByVal ivIcon As Icon,
                                   ByVal ivKey As String,
                                   ByVal ivSize As Size,
                                   Optional ByVal optVariant As eIconVariant = eIconVariant.Regular) As Bitmap
        Return GetIconFromCache(ivIcon, ivKey, ivSize, optVariant)
    End Function

    ''' <summary>
    ''' Adds an icon of a specific variant to an ImageList.
    ''' </summary>
    Public Shared Function Add(ByVal ivImageList As ImageList.ImageCollection,
                               ByVal ivResource As Byte(),
                               ByVal ivKey As String,
                               ByVal ivSize As Size,
                               Optional ByVal optVariant As eIconVariant = eIconVariant.Regular) As Boolean
        Try
            ' In a Boolean function Return Nothing yields False, so a missing image list reports
            ' False.
            If ivImageList Is Nothing Then
                Return Nothing
            End If

            ' The key is passed ByRef into GetIconFromCache, so after this call ivKey holds the
            ' composite key, e.g. "save_16x16_Regular", and that composite string becomes the
            ' ImageList key.
            Dim lovImage As Bitmap = GetIconFromCache(ivResource, ivKey, ivSize, optVariant)
            If lovImage IsNot Nothing Then
                ivImageList.Add(ivKey, lovImage)
                Return True
            End If
        Catch ex As Exception
        End Try
        ' Reached when the icon could not be produced or any exception was swallowed; the result
        ' is False.
        Return Nothing

    End Function

    ''' <summary>
    ''' Adds an icon of a specific variant to an ImageList.
    ''' </summary>
    Public Shared Function Add(ByVal ivImageList As ImageList.ImageCollection,
                               ByVal ivBitmap As Bitmap,
                               ByVal ivKey As String,
                               ByVal ivSize As Size,
                               Optional ByVal optVariant As eIconVariant = eIconVariant.Regular) As Boolean
        Try
            If ivImageList Is Nothing Then
                Return Nothing
            End If

            ' As in the byte overload, ivKey is rewritten to the composite cache key before it is
            ' used as the ImageList key.
            Dim lovImage As Bitmap = GetIconFromCache(ivBitmap, ivKey, ivSize, optVariant)
            If lovImage IsNot Nothing Then
                ivImageList.Add(ivKey, lovImage)
                Return True
            End If
        Catch ex As Exception
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Clears the cache. All icons are disposed and removed.
    ''' </summary>
    Public Shared Sub ClearCache()
        ' Disposes every cached bitmap, including ones already returned to callers, so earlier
        ' results must not be drawn after this runs.
        For Each lovImage In cache.Values
            lovImage.Dispose()
        Next
        cache.Clear()
    End Sub

    Private Shared Function GetIconFromCache(ByVal ivObject As Object,
                                              ByRef iovKey As String,
                                              ByVal ivSize As Size,
                                              ByVal optVariant As eIconVariant) As Bitmap
        Try
            ' Overwrites the caller's key through ByRef. For key "x", size 32x32 and GrayScale Or
            ' Blurred, the Flags enum formats as "GrayScale, Blurred", giving "x_32x32_GrayScale,
            ' Blurred"; a plain Regular request gives "x_32x32_Regular".
            iovKey = String.Format("{0}_{1}x{2}_{3}",
                                   iovKey,
                                   ivSize.Width,
                                   ivSize.Height,
                                   optVariant)

            ' A cache hit returns the shared bitmap without rendering or filtering again.
            If cache.ContainsKey(iovKey) Then
                Return cache(iovKey)
            End If

            Dim lovResult As Bitmap = Nothing

            ' Byte arrays are dispatched by content rather than type: an ICO header selects the
            ' icon decoder, and anything else is parsed as SVG. Sources of any other type leave
            ' the result Nothing.
            If TypeOf ivObject Is Byte() Then
                Dim lovBytes As Byte() = CType(ivObject, Byte())
                If IsIcoFormat(lovBytes) Then
                    lovResult = RenderIcoBytes(lovBytes, ivSize)
                Else
                    lovResult = RenderSvg(lovBytes, ivSize)
                End If
            ElseIf TypeOf ivObject Is Icon Then
                lovResult = RenderIcon(CType(ivObject, Icon), ivSize)
            ElseIf TypeOf ivObject Is Bitmap Then
                lovResult = ResizeBitmap(CType(ivObject, Bitmap), ivSize)
            End If

            ' Failed or unsupported sources are not cached, so a later call with the same key
            ' tries to render again.
            If lovResult Is Nothing Then
                Return Nothing
            End If


            ' Variants apply in a fixed order: grayscale, then blur, then opacity. Each step draws
            ' into a new bitmap and frees the one before.
            If (optVariant And eIconVariant.GrayScale) = eIconVariant.GrayScale Then
                ' The Using block disposes the previous bitmap only after the filter has drawn it
                ' into a new one, so each stage holds at most two bitmaps.
                Using lovPrevious As Bitmap = lovResult
                    lovResult = ApplyGrayScale(lovPrevious)
                End Using
            End If

            If (optVariant And eIconVariant.Blurred) = eIconVariant.Blurred Then
                Using lovPrevious As Bitmap = lovResult
                    lovResult = ApplyBlur(lovPrevious, 3)
                End Using
            End If

            If (optVariant And eIconVariant.SemiTransparent) = eIconVariant.SemiTransparent Then
                Using lovPrevious As Bitmap = lovResult
                    lovResult = ApplyOpacity(lovPrevious, 0.4F)
                End Using
            End If

            ' If another thread stored this key first, its bitmap is returned and this one freed.
            Dim lovCached As Bitmap = cache.GetOrAdd(iovKey, lovResult)
            If lovCached IsNot lovResult Then lovResult.Dispose()

            Return lovCached
        Catch ex As Exception
        End Try
        ' Any exception while rendering or filtering lands here and yields Nothing, with nothing
        ' stored under the key.
        Return Nothing
    End Function


    ''' <summary>
    ''' This function checks if the resource starts with the standard ico-format-bytes.
    ''' If not, then it is a SVG-Resource which needs different format rendering.
    ''' </summary>
    Private Shared Function IsIcoFormat(ByVal bytes As Byte()) As Boolean
        ' Null or too-short input counts as not ICO, so GetIconFromCache sends it to the SVG path.
        If bytes Is Nothing OrElse bytes.Length < 4 Then
            Return False
        End If

        ' Matches the ICO header: a zero reserved word followed by image type 1, both
        ' little-endian; cursor files (type 2) do not match.
        Return bytes(0) = 0 AndAlso bytes(1) = 0 AndAlso bytes(2) = 1 AndAlso bytes(3) = 0
    End Function


    Private Shared Function RenderIcoBytes(ByVal icoBytes As Byte(), ByVal ivSize As Size) As Bitmap
        ' The Icon constructor with a size picks the embedded image closest to the request, and
        ' ToBitmap yields a bitmap that outlives the disposed icon and stream.
        Using stream As New MemoryStream(icoBytes)
            Using ico As New Icon(stream, ivSize)
                Return ico.ToBitmap()
            End Using
        End Using
    End Function

    Private Shared Function RenderIcon(ByVal ico As Icon, ByVal ivSize As Size) As Bitmap
        Using lovIcon As New Icon(ico, ivSize)
            Return lovIcon.ToBitmap
        End Using
    End Function

    Private Shared Function ResizeBitmap(ByVal ivBitmap As Bitmap, ByVal ivSize As Size) As Bitmap
        ' The new bitmap uses the default 32-bit ARGB format, so transparency is kept; the source
        ' is stretched to the exact size without keeping aspect ratio, so a 64x32 image drawn at
        ' 16x16 is squashed.
        Dim lovResult As New Bitmap(ivSize.Width, ivSize.Height)

        Using g As Graphics = Graphics.FromImage(lovResult)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.SmoothingMode = SmoothingMode.HighQuality
            g.DrawImage(ivBitmap, 0, 0, ivSize.Width, ivSize.Height)
        End Using

        Return lovResult
    End Function

    Private Shared Function RenderSvg(ByVal svgBytes As Byte(), ByVal ivSize As Size) As Bitmap
        Using stream As New MemoryStream(svgBytes)
            ' The SVG document is rasterized directly at the target width and height, so vector
            ' sources stay sharp at any requested size.
            Dim svg As SvgDocument = SvgDocument.Open(Of SvgDocument)(stream)
            Return svg.Draw(ivSize.Width, ivSize.Height)
        End Using
    End Function

    Private Shared Function ApplyGrayScale(ByVal original As Bitmap) As Bitmap
        Dim result As New Bitmap(original.Width, original.Height)

        Using g As Graphics = Graphics.FromImage(result)
            ' Each colour output is 0.3R + 0.59G + 0.11B, the common luminance weights, while the
            ' fourth row keeps alpha unchanged; pure red (255,0,0) becomes about (76,76,76).
            Dim colorMatrix As New ColorMatrix(New Single()() {
            New Single() {0.3F, 0.3F, 0.3F, 0, 0},
            New Single() {0.59F, 0.59F, 0.59F, 0, 0},
            New Single() {0.11F, 0.11F, 0.11F, 0, 0},
            New Single() {0, 0, 0, 1, 0},
            New Single() {0, 0, 0, 0, 1}})

            Using ia As New ImageAttributes()
                ia.SetColorMatrix(colorMatrix)
                g.DrawImage(original, New Rectangle(0, 0, original.Width, original.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using

        Return result
    End Function

    Private Shared Function ApplyOpacity(ByVal original As Bitmap, ByVal opacity As Single) As Bitmap
        Dim result As New Bitmap(original.Width, original.Height)

        Using g As Graphics = Graphics.FromImage(result)
            ' A new ColorMatrix starts as identity, so only alpha is scaled; with opacity 0.4 a
            ' fully opaque pixel (alpha 255) becomes alpha 102.
            Dim colorMatrix As New ColorMatrix() With {
                .Matrix33 = opacity
            }

            Using ia As New ImageAttributes()
                ia.SetColorMatrix(colorMatrix)
                g.DrawImage(original, New Rectangle(0, 0, original.Width, original.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel, ia)
            End Using
        End Using

        Return result
    End Function

    Private Shared Function ApplyBlur(ByVal original As Bitmap, ByVal radius As Integer) As Bitmap
        Dim result As New Bitmap(original.Width, original.Height)

        Using g As Graphics = Graphics.FromImage(result)
            Dim weight As Single = 1.0F / (radius * 2 + 1)
            Using ia As New ImageAttributes()
                ' Every blur pass is drawn at 20% alpha, so overlapping passes add up instead of
                ' one covering the others.
                Dim colorMatrix As New ColorMatrix() With {
                    .Matrix33 = 0.2F
                }
                ia.SetColorMatrix(colorMatrix)

                ' With radius 3 and Step radius, x and y each take -3, 0 and 3, giving nine
                ' shifted draws; pixels near the edges receive fewer overlapping passes and end up
                ' more transparent.
                For x As Integer = -radius To radius Step radius
                    For y As Integer = -radius To radius Step radius
                        g.DrawImage(original, New Rectangle(x, y, original.Width, original.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel, ia)
                    Next
                Next
            End Using
        End Using

        Return result
    End Function

End Class
