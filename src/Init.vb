' Sets up a Direct3D9 device, a sprite, and DirectInput keyboard, mouse and up to four joysticks
' through SlimDX, and keeps them in module fields shared with the rest of the program. SetScreen
' fills the present parameters, creates the device and then calls SetDevice, which creates the
' sprite and asks Game to load graphics and sounds. The device must therefore exist before any
' texture, font or sprite work here. PutSprite clips each draw against the Limite bounds. EndProg
' disposes the sprite, device, form and keyboard in turn, then ends the process.
Imports SlimDX
Imports SlimDX.DirectInput
Imports SlimDX.Windows

Public Module Init
    Public Perc0 As String
    Public Perc1 As String
    Public Perc2 As String
    Public Perc3 As String
    Public Perc4 As String
    Public Perc5 As String
    Public Perc6 As String
    Public Perc7 As String

    Public Const ScreenWidth As Integer = 1024
    Public Const ScreenHeight As Integer = 768

    ''' <summary>
    ''' Screen-space clip rectangle used by PutSprite; a sprite part outside these bounds is cut
    ''' away before drawing.
    ''' </summary>
    Public LimiteLeft As Short
    Public LimiteRight As Short
    Public LimiteUp As Short
    Public LimiteDown As Short

    Public device As Direct3D9.Device
    Public settaggio As Direct3D9.PresentParameters
    Public sprite As Direct3D9.Sprite

    Public Tastiera As Keyboard
    ''' <summary>
    ''' Four joystick slots, indexes 0 to 3; JoyAttivo marks filled slots and statej receives each
    ''' stick's state in Joystick1Data.
    ''' </summary>
    Public Joysticks(3) As Joystick
    Public JoyAttivo(3) As Boolean
    Public statej(3) As JoystickState
    Public IlMouse As Mouse
    Public InvertKeyJoy As Boolean

    Public KeyboardStateNow(255) As Boolean
    Public KeyboardStateOld(255) As Boolean
    Public MouseButtonNow(2) As Boolean
    Public MouseButtonOld(2) As Boolean

    Public DRZ(2, 2) As Integer

    Public JoyOld(2) As Integer
    Public JoyX(2) As Integer

    Public FireOld(2) As Integer
    Public FireX(2) As Integer

    Public lastFrameUpdate As Integer

    Public Sub SetScreen(ByVal width As Integer, ByVal height As Integer, _
                         ByVal bpp As Integer, ByVal fhWnd As IntPtr, _
                         ByVal finestra As Boolean, _
                         Optional ByVal debugMode As Boolean = False, Optional ByVal Hz As Integer = 0, _
                         Optional ByVal hardW As Boolean = True)

        ' some settings
        SlimDX.Configuration.AddResultWatch(SlimDX.Direct3D9.ResultCode.DeviceLost, ResultWatchFlags.AlwaysIgnore)
        ' Together with the line above, this makes device-lost and not-reset results come back as
        ' plain results instead of being raised as exceptions.
        SlimDX.Configuration.AddResultWatch(SlimDX.Direct3D9.ResultCode.DeviceNotReset, ResultWatchFlags.AlwaysIgnore)

        Init.settaggio = New Direct3D9.PresentParameters()
        ' BackBufferCount indicates the number of backbuffers into swapchain.
        Init.settaggio.BackBufferCount = 1
        ' A 16-bit depth buffer is created and managed along with the back buffer.
        Init.settaggio.AutoDepthStencilFormat = Direct3D9.Format.D16
        Init.settaggio.EnableAutoDepthStencil = True
        Init.settaggio.DeviceWindowHandle = fhWnd
        Init.settaggio.SwapEffect = Direct3D9.SwapEffect.Discard

        ' A Hz of 0 leaves the refresh rate at its default; any other value is requested as the
        ' full-screen refresh rate.
        If Hz = 0 Then
        Else
            Init.settaggio.FullScreenRefreshRateInHertz = Hz
        End If

        If finestra Then
            Init.settaggio.Windowed = True
        Else
            ' In windowed mode the back buffer size stays 0, so Direct3D takes it from the
            ' window's client area.
            Init.settaggio.Windowed = False
            ' In full screen the BackBuffer size and format set the display mode.
            Init.settaggio.BackBufferWidth = width
            Init.settaggio.BackBufferHeight = height
            Init.settaggio.BackBufferFormat = Direct3D9.Format.X8R8G8B8
        End If

        ' Interval of refresh
        Init.settaggio.PresentationInterval = 0

        ' Adapter 0 with a hardware device and mixed vertex processing; SetDevice must follow
        ' because the sprite needs this device.
        Init.device = New Direct3D9.Device(Game.direct3D, 0, Direct3D9.DeviceType.Hardware, Form1.Handle, _
                                      Direct3D9.CreateFlags.MixedVertexProcessing, _
                                       {Init.settaggio})
        SetDevice()
    End Sub

    Public Sub SetDevice()

        'Initialize the sprite object to draw the textures.
        Init.sprite = New Direct3D9.Sprite(Init.device)
        Game.LoadGraphics()
        Game.LoadSounds()
    End Sub

    Sub SetKeyboard(ByVal fhWnd As Control, Optional ByVal esclusiva As Boolean = False)
        Tastiera = New Keyboard(Game.dinput)
        Tastiera.SetCooperativeLevel(Form1.Handle, Game.cooperativeLevel)
    End Sub

    Sub SetMouse(ByVal fhWnd As Control, Optional ByVal esclusiva As Boolean = False)
        Init.IlMouse = New Mouse(Game.dinput)
        Init.IlMouse.SetCooperativeLevel(Form1.Handle, Game.cooperativeLevel)
    End Sub

    Sub SetJoysticks(ByVal fhWnd As Control)
        Dim contat As Short = 0
        ' Only game controllers that are attached at this moment are enumerated.
        For Each infod As DeviceInstance In Game.dinput.GetDevices(DeviceClass.GameControl, DeviceEnumerationFlags.AttachedOnly)
            Init.Joysticks(contat) = New Joystick(Game.dinput, infod.InstanceGuid)
            Init.Joysticks(contat).SetCooperativeLevel(Form1.Handle, CooperativeLevel.Exclusive Or CooperativeLevel.Foreground)
            ' Set range on all axes thanks to the SetRange
            For Each d As DeviceObjectInstance In Init.Joysticks(contat).GetObjects
                ' The low two bits of a DirectInput object type flag relative and absolute axes,
                ' so only axes get the range. A centred stick then reads near 0, and full travel
                ' reads -5000 or +5000.
                If (CInt(d.ObjectType) And 3) <> 0 Then
                    Init.Joysticks(contat).GetObjectPropertiesById(d.ObjectType).SetRange(-5000, +5000)
                End If
            Next

            Init.Joysticks(contat).Acquire()
            If (Init.Joysticks(contat) Is Nothing) Then
                Init.JoyAttivo(contat) = False
            Else
                Init.statej(contat) = New JoystickState
                Init.JoyAttivo(contat) = True
            End If
            ' Stops after the fourth controller, so with five attached, slots 0 to 3 are filled
            ' and the fifth is ignored.
            contat += 1
            If contat > 3 Then Exit For
        Next
    End Sub

#Region "Graphic"
    'Qui vednono crati i FONT
    Function creaFont(ByVal f As System.Drawing.Font) As SlimDX.Direct3D9.Font
        Return New SlimDX.Direct3D9.Font(Device, f)
    End Function

    Function creaTexture(ByVal filesrc As String, _
                         ByVal larg As Integer, ByVal altz As Integer, _
                         Optional ByVal colore As Integer = 0) As SlimDX.Direct3D9.BaseTexture

        ' Loads the image scaled to larg by altz with a single mip level in the default pool,
        ' using linear filtering. colore is the colour key, and a key of 0 turns colour keying
        ' off.
        Return SlimDX.Direct3D9.Texture.FromFile(Init.device, filesrc, larg, altz, _
                                1, SlimDX.Direct3D9.Usage.None, SlimDX.Direct3D9.Format.Unknown, SlimDX.Direct3D9.Pool.Default, _
                                SlimDX.Direct3D9.Filter.Linear, SlimDX.Direct3D9.Filter.Linear, _
                                colore)

    End Function
#End Region

    Public Sub SaveScreenShot()
        ' Screenshots go into a ScreenShots folder under the startup path; if it cannot be
        ' created, nothing is saved.
        If System.IO.Directory.Exists(Application.StartupPath & "\ScreenShots") = False Then
            Try
                System.IO.Directory.CreateDirectory(Application.StartupPath & "\ScreenShots")
            Catch
                Exit Sub
            End Try
        End If
        Dim bs As SlimDX.Direct3D9.Surface = Init.device.GetBackBuffer(0, 0)

        ' The name encodes the time to the second, so two shots in the same second share one name
        ' and the older file is deleted first.
        Dim cls As String = Application.StartupPath & "\ScreenShots\" & Format(Now, "ddMMMyyyy-HH_mm_ss") & ".png"
        If System.IO.File.Exists(cls) Then
            Try
                System.IO.File.Delete(cls)
            Catch
                bs.Dispose()
                Exit Sub
            End Try
        End If
        Try
            ' A failed save is ignored; the back buffer surface is still released below.
            SlimDX.Direct3D9.Surface.ToFile(bs, cls, SlimDX.Direct3D9.ImageFileFormat.Png)
        Catch
        End Try
        bs.Dispose()
        lastFrameUpdate = Environment.TickCount
    End Sub

    Public Sub PutSprite(ByVal tx As SlimDX.Direct3D9.Texture, ByVal x As Short, ByVal y As Short, _
                           ByVal xa As Short, ByVal ya As Short, _
                           ByVal xb As Short, ByVal yb As Short)
        'X,Y indica la posizione di partenza
        'XA,YA indica la regione dell'immagine di partenza
        'xb,yb regione dell'immagine di arrivo
        If x < Init.LimiteLeft Then
            ' Clipping on the left moves the source start right by the overhang. With LimiteLeft
            ' 0, x -10, xa 0 and xb 64, xa becomes 10 and x becomes 0.
            xa = xa - (x - Init.LimiteLeft)
            x = LimiteLeft
        End If

        If y < Init.LimiteUp Then
            ya = ya - (y - Init.LimiteUp)
            y = LimiteUp
        End If

        Dim c As Short = CShort(xb - xa)
        Dim r As Short = CShort(yb - ya)

        ' Clipping on the right pulls the source end back. In the example, with width 54 and
        ' LimiteRight 40, xb becomes 64 + (40 - 54) = 50, drawing 40 pixels.
        If (x + c) > Init.LimiteRight Then
            xb = xb + (Init.LimiteRight - (x + c))
        End If
        If (y + r) > Init.LimiteDown Then
            yb = yb + (Init.LimiteDown - (y + r))
        End If

        Dim xx As Short = CShort(xb - xa)
        If xx < 0 Then xx = 0
        Dim yy As Short = CShort(yb - ya)
        If yy < 0 Then yy = 0

        ' Fully clipped sprites are skipped, since a zero or negative width or height leaves
        ' nothing to draw.
        If xx > 0 And yy > 0 Then
            ' With scale 1 and angle 0, this transform only translates the sprite to x,y.
            Init.sprite.Transform = SlimDX.Matrix.Transformation2D(New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1, 1), New SlimDX.Vector2(64, 64), 0, New SlimDX.Vector2(x, y))
            Init.sprite.Draw(tx, New System.Drawing.Rectangle(xa, ya, xx, yy), New SlimDX.Vector3(0, 0, 0), _
                            New SlimDX.Vector3(0, 0, 0), System.Drawing.Color.FromArgb(255, 255, 255, 255))

        End If

    End Sub

    Public Sub PutSprite2(ByVal tx As SlimDX.Direct3D9.Texture, ByVal x As Short, ByVal y As Short)
        'X,Y indica la posizione di partenza
        'XA,YA indica la regione dell'immagine di partenza
        'xb,yb regione dell'immagine di arrivo
        Init.sprite.Transform = SlimDX.Matrix.Transformation2D(New SlimDX.Vector2(0, 0), 0, New SlimDX.Vector2(1.2, 1.2), New SlimDX.Vector2(64, 64), 0, New SlimDX.Vector2(x, y))
        Init.sprite.Draw(tx, New System.Drawing.Rectangle(0, 0, 348, 527), New SlimDX.Vector3(0, 0, 0), _
                        New SlimDX.Vector3(0, 0, 0), System.Drawing.Color.FromArgb(255, 255, 255, 255))

    End Sub

    Public Sub Joystick1Data(ByVal N)
        ' The stick is reacquired on every read, because an exclusive foreground device loses
        ' acquisition when the window loses focus. Only slots with JoyAttivo set hold a joystick
        ' to read.
        Init.Joysticks(N).Acquire()
        Init.Joysticks(N).Poll()
        Init.Joysticks(N).GetCurrentState(Init.statej(N))
    End Sub

    Public Sub EndProg()
        ' The sprite is released before the device it was created from, and DoEvents lets pending
        ' window messages run between steps.
        Init.sprite.Dispose()
        Application.DoEvents()
        Init.device.Dispose()
        Application.DoEvents()
        Form1.Dispose()
        Application.DoEvents()
        Init.Tastiera.Dispose()
        Application.DoEvents()
        End
    End Sub

End Module
