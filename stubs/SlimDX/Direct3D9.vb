' Stand-in for SlimDX.Direct3D9: draws with System.Drawing into a back buffer bitmap and shows it
' in the device's window. Only the members that src/ calls.
Imports System.Diagnostics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Direct3D9

    Public Enum DeviceType
        Hardware
    End Enum

    Public Enum CreateFlags
        MixedVertexProcessing
    End Enum

    Public Enum Format
        Unknown
        D16
        X8R8G8B8
    End Enum

    Public Enum SwapEffect
        Discard
    End Enum

    Public Enum Usage
        None
    End Enum

    Public Enum Pool
        [Default]
    End Enum

    Public Enum Filter
        None
        Linear
    End Enum

    Public Enum TextureFilter
        None
    End Enum

    Public Enum SpriteFlags
        AlphaBlend
    End Enum

    Public Enum ImageFileFormat
        Png
    End Enum

    Public NotInheritable Class ResultCode
        Public Shared ReadOnly Success As New Result(0)
        Public Shared ReadOnly DeviceLost As New Result(&H88760868)
        Public Shared ReadOnly DeviceNotReset As New Result(&H88760869)
    End Class

    Public Class Direct3D
    End Class

    Public Class PresentParameters
        Public BackBufferCount As Integer
        Public BackBufferWidth As Integer
        Public BackBufferHeight As Integer
        Public BackBufferFormat As Format
        Public AutoDepthStencilFormat As Format
        Public EnableAutoDepthStencil As Boolean
        Public DeviceWindowHandle As IntPtr
        Public SwapEffect As SwapEffect
        Public FullScreenRefreshRateInHertz As Integer
        Public Windowed As Boolean
        Public PresentationInterval As Integer
    End Class

    Public Class Device
        Implements IDisposable

        Private ReadOnly window As Control
        Private ReadOnly backBuffer As Surface
        Private ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        Private frames As Long

        ''' <summary>The back buffer takes the window's client size unless the parameters set one.</summary>
        Public Sub New(ByVal direct3D As Direct3D, ByVal adapter As Integer, ByVal deviceType As DeviceType, _
                       ByVal controlHandle As IntPtr, ByVal createFlags As CreateFlags, _
                       ByVal ParamArray presentParameters() As PresentParameters)
            window = Control.FromHandle(controlHandle)
            Dim width As Integer = presentParameters(0).BackBufferWidth
            Dim height As Integer = presentParameters(0).BackBufferHeight
            If width = 0 Then width = window.ClientSize.Width
            If height = 0 Then height = window.ClientSize.Height
            backBuffer = New Surface(New Bitmap(width, height, PixelFormat.Format32bppArgb))
        End Sub

        ''' <summary>
        ''' Both indexes are ignored in this stub, and every call returns the one surface the device
        ''' made, whereas SlimDX picks the buffer by swap chain and index.
        ''' </summary>
        Public Function GetBackBuffer(ByVal swapChain As Integer, ByVal backBufferIndex As Integer) As Surface
            Return backBuffer
        End Function

        Public Function BeginScene() As Result
            Return ResultCode.Success
        End Function

        Public Function EndScene() As Result
            Return ResultCode.Success
        End Function

        ''' <summary>
        ''' Shows the back buffer in the window, then waits as a vertical blank would, so that frames
        ''' come at 60 a second. A loop that falls more than a frame behind starts counting again.
        ''' </summary>
        Public Function Present() As Result
            Using g As Graphics = window.CreateGraphics()
                g.DrawImageUnscaled(backBuffer.Bitmap, 0, 0)
            End Using
            frames += 1
            ' This stub always paces to 60 frames a second by sleeping, whatever
            ' PresentationInterval says or the display's refresh rate is; with SlimDX, any wait
            ' follows PresentationInterval and the driver's vertical sync. With a frequency of
            ' 10,000,000 ticks, frame 3 is due at 500,000: at 450,000 elapsed it sleeps 5 ms, and
            ' past 666,666 it starts counting again.
            Dim early As Long = frames * Stopwatch.Frequency \ 60 - clock.ElapsedTicks
            If early > 0 Then
                Threading.Thread.Sleep(CInt(early * 1000 \ Stopwatch.Frequency))
            ElseIf -early > Stopwatch.Frequency \ 60 Then
                frames = 0
                clock.Restart()
            End If
            Return ResultCode.Success
        End Function

        ''' <summary>
        ''' This always returns Success in this stub, so the device is never lost; SlimDX returns
        ''' DeviceLost or DeviceNotReset while the device is lost and needs a reset.
        ''' </summary>
        Public Function TestCooperativeLevel() As Result
            Return ResultCode.Success
        End Function

        Public Function StretchRectangle(ByVal source As Surface, ByVal sourceRectangle As Rectangle, _
                                         ByVal destination As Surface, ByVal destinationRectangle As Rectangle, _
                                         ByVal filter As TextureFilter) As Result
            Using g As Graphics = Graphics.FromImage(destination.Bitmap)
                g.CompositingMode = CompositingMode.SourceCopy
                g.DrawImage(source.Bitmap, destinationRectangle, sourceRectangle, GraphicsUnit.Pixel)
            End Using
            Return ResultCode.Success
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            backBuffer.Bitmap.Dispose()
        End Sub
    End Class

    Public Class Surface
        Friend ReadOnly Bitmap As Bitmap

        Friend Sub New(ByVal bitmap As Bitmap)
            Me.Bitmap = bitmap
        End Sub

        ''' <summary>Lets go of the caller's reference; the bitmap stays with the device that owns it.</summary>
        Public Sub Dispose()
        End Sub

        Public Shared Function CreateOffscreenPlain(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, _
                                                    ByVal format As Format, ByVal pool As Pool) As Surface
            Return New Surface(New Bitmap(width, height, PixelFormat.Format32bppArgb))
        End Function

        ''' <summary>Loads the image stretched over the whole surface.</summary>
        Public Shared Function FromFile(ByVal surface As Surface, ByVal fileName As String, ByVal filter As Filter, _
                                        ByVal colorKey As Integer) As Result
            Dim image As Bitmap = LoadImage(fileName, surface.Bitmap.Width, surface.Bitmap.Height, colorKey)
            Using g As Graphics = Graphics.FromImage(surface.Bitmap)
                g.CompositingMode = CompositingMode.SourceCopy
                g.DrawImageUnscaled(image, 0, 0)
            End Using
            image.Dispose()
            Return ResultCode.Success
        End Function

        ''' <summary>Writes the surface as a PNG, through a stream so that the path is the runtime's.</summary>
        Public Shared Function ToFile(ByVal surface As Surface, ByVal fileName As String, ByVal format As ImageFileFormat) As Result
            ' The format argument is ignored and a PNG is always written, whereas SlimDX writes
            ' the format asked for.
            Using stream As New FileStream(fileName, FileMode.Create)
                surface.Bitmap.Save(stream, ImageFormat.Png)
            End Using
            Return ResultCode.Success
        End Function

        ''' <summary>
        ''' Reads an image scaled to width x height; pixels of the colour key turn transparent, and a
        ''' key of 0 keys nothing out.
        ''' </summary>
        Friend Shared Function LoadImage(ByVal fileName As String, ByVal width As Integer, ByVal height As Integer, _
                                         ByVal colorKey As Integer) As Bitmap
            Dim image As New Bitmap(width, height, PixelFormat.Format32bppArgb)
            Using stream As New FileStream(fileName, FileMode.Open, FileAccess.Read), source As New Bitmap(stream)
                Using g As Graphics = Graphics.FromImage(image)
                    g.InterpolationMode = InterpolationMode.NearestNeighbor
                    g.PixelOffsetMode = PixelOffsetMode.Half
                    g.DrawImage(source, 0, 0, width, height)
                End Using
            End Using
            If colorKey <> 0 Then
                Dim pixels() As Integer = ReadPixels(image)
                For i As Integer = 0 To pixels.Length - 1
                    If pixels(i) = colorKey Then pixels(i) = 0
                Next
                WritePixels(image, pixels)
            End If
            Return image
        End Function

        Friend Shared Function ReadPixels(ByVal image As Bitmap) As Integer()
            Dim pixels(image.Width * image.Height - 1) As Integer
            Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
            image.UnlockBits(data)
            Return pixels
        End Function

        Friend Shared Sub WritePixels(ByVal image As Bitmap, ByVal pixels() As Integer)
            Dim data As BitmapData = image.LockBits(New Rectangle(0, 0, image.Width, image.Height), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(pixels, 0, data.Scan0, pixels.Length)
            image.UnlockBits(data)
        End Sub
    End Class

    Public Class BaseTexture
    End Class

    Public Class Texture
        Inherits BaseTexture

        Private ReadOnly image As Bitmap
        Private ReadOnly tinted As New Dictionary(Of Integer, Bitmap)

        Private Sub New(ByVal image As Bitmap)
            Me.image = image
        End Sub

        Public Shared Function FromFile(ByVal device As Device, ByVal fileName As String, ByVal width As Integer, ByVal height As Integer, _
                                        ByVal levelCount As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool, _
                                        ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            ' Width and height are used as given, and the level count, usage, format, pool and
            ' both filters are ignored, with scaling always by nearest neighbour. SlimDX takes a
            ' width or height of 0 from the file, but here a 0 throws when the bitmap is made.
            Return New Texture(Surface.LoadImage(fileName, width, height, colorKey))
        End Function

        Friend ReadOnly Property Size As Size
            Get
                Return image.Size
            End Get
        End Property

        ''' <summary>The image with each pixel's channels multiplied by the colour, made once a colour.</summary>
        Friend Function Tint(ByVal color As Color) As Bitmap
            Dim key As Integer = color.ToArgb()
            If key = -1 Then Return image
            Dim result As Bitmap = Nothing
            If tinted.TryGetValue(key, result) Then Return result
            Dim pixels() As Integer = Surface.ReadPixels(image)
            For i As Integer = 0 To pixels.Length - 1
                Dim p As Color = Color.FromArgb(pixels(i))
                pixels(i) = Color.FromArgb(CInt(p.A) * color.A \ 255, CInt(p.R) * color.R \ 255, CInt(p.G) * color.G \ 255, CInt(p.B) * color.B \ 255).ToArgb()
            Next
            result = New Bitmap(image.Width, image.Height, PixelFormat.Format32bppArgb)
            Surface.WritePixels(result, pixels)
            tinted(key) = result
            Return result
        End Function
    End Class

    Public Class Sprite
        Implements IDisposable

        Private ReadOnly device As Device
        Private canvas As Graphics
        Public Transform As Matrix

        Public Sub New(ByVal device As Device)
            Me.device = device
        End Sub

        Public Function Begin(ByVal flags As SpriteFlags) As Result
            canvas = Graphics.FromImage(device.GetBackBuffer(0, 0).Bitmap)
            canvas.InterpolationMode = InterpolationMode.NearestNeighbor
            canvas.PixelOffsetMode = PixelOffsetMode.Half
            Return ResultCode.Success
        End Function

        ''' <summary>
        ''' Draws the source rectangle of the texture, tinted by the colour, at the position moved by
        ''' Transform. A rectangle reaching past the texture repeats it.
        ''' </summary>
        Public Function Draw(ByVal texture As Texture, ByVal sourceRectangle As Rectangle, ByVal center As Vector3, _
                             ByVal position As Vector3, ByVal color As Color) As Result
            Dim x As Single = (position.X - center.X) * Transform.M11 + Transform.M41
            Dim y As Single = (position.Y - center.Y) * Transform.M22 + Transform.M42
            Dim target As New RectangleF(x, y, sourceRectangle.Width * Transform.M11, sourceRectangle.Height * Transform.M22)
            Dim image As Bitmap = texture.Tint(color)
            If New Rectangle(Point.Empty, texture.Size).Contains(sourceRectangle) Then
                canvas.DrawImage(image, target, sourceRectangle, GraphicsUnit.Pixel)
            Else
                Using brush As New TextureBrush(image, WrapMode.Tile)
                    brush.TranslateTransform(x, y)
                    brush.ScaleTransform(Transform.M11, Transform.M22)
                    brush.TranslateTransform(-sourceRectangle.X, -sourceRectangle.Y)
                    canvas.FillRectangle(brush, target)
                End Using
            End If
            Return ResultCode.Success
        End Function

        Public Function [End]() As Result
            canvas.Dispose()
            Return ResultCode.Success
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Made by creaFont; nothing draws with it.</summary>
    Public Class Font
        Public Sub New(ByVal device As Device, ByVal font As System.Drawing.Font)
        End Sub
    End Class

End Namespace
