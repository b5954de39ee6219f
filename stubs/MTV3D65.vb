' Stand-in for the MTV3D65 engine (a Windows 3D engine that can't be had here): only the members
' that the game calls. It draws with System.Drawing into the control handed to Init3DWindowed
' and reads keys from that control's window.

Namespace MTV3D65

    ' The game passes these settings as plain numbers, which the stand-in does not read.
    Public Enum CONST_TV_WATERMARKPLACE
        NotUsed
    End Enum

    Public Enum CONST_TV_TEXTUREFILTER
        NotUsed
    End Enum

    Public Enum CONST_TV_SHADEMODE
        NotUsed
    End Enum

    ''' <summary>The ARGB value of the colour that draws transparent; None keys nothing.</summary>
    Public Enum CONST_TV_COLORKEY
        None = 0
    End Enum

    Public Enum CONST_TV_KEY
        TV_KEY_Z = Keys.Z
        TV_KEY_X = Keys.X
        TV_KEY_C = Keys.C
        TV_KEY_UP = Keys.Up
        TV_KEY_DOWN = Keys.Down
        TV_KEY_LEFT = Keys.Left
        TV_KEY_RIGHT = Keys.Right
    End Enum

    Friend Module Device
        Friend Target As Control
        Friend BackBuffer As Bitmap
        Friend Canvas As Graphics
        Friend Textures As New List(Of Bitmap) From {Nothing}
        Friend Fonts As New List(Of Font) From {Nothing}
    End Module

    Public Class TVEngine
        Private ReadOnly Clock As New Diagnostics.Stopwatch
        Private Elapsed As Single

        Public Sub Init3DWindowed(ByVal handle As IntPtr)
            Device.Target = Control.FromHandle(handle)
            Device.BackBuffer = New Bitmap(Device.Target.ClientSize.Width, Device.Target.ClientSize.Height)
            Device.Canvas = Graphics.FromImage(Device.BackBuffer)
        End Sub

        Public Sub SetWatermarkParameters(ByVal place As CONST_TV_WATERMARKPLACE, ByVal alpha As Single)
        End Sub

        Public Sub DisplayFPS(ByVal show As Boolean)
        End Sub

        ''' <summary>Starts a frame; the time since the last frame started is measured here.</summary>
        Public Sub Clear()
            Elapsed = CSng(Clock.Elapsed.TotalMilliseconds)
            Clock.Restart()
            Device.Canvas.Clear(Color.Black)
        End Sub

        Public Sub RenderToScreen()
            Using g As Graphics = Device.Target.CreateGraphics()
                g.DrawImageUnscaled(Device.BackBuffer, 0, 0)
            End Using
        End Sub

        Public Function AccurateTimeElapsed() As Single
            Return Elapsed
        End Function
    End Class

    Public Class TVTextureFactory
        ''' <summary>Width and height are the file's own: Draw_Texture stretches to its box.</summary>
        Public Function LoadTexture(ByVal file As String, ByVal name As String, ByVal width As Integer, ByVal height As Integer, Optional ByVal colorKey As CONST_TV_COLORKEY = CONST_TV_COLORKEY.None) As Integer
            Dim bmp As Bitmap = Nothing
            Try
                Using fs As New IO.FileStream(file, IO.FileMode.Open, IO.FileAccess.Read)
                    bmp = New Bitmap(Image.FromStream(fs))
                End Using
                If colorKey <> CONST_TV_COLORKEY.None Then bmp.MakeTransparent(Color.FromArgb(colorKey))
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ArgumentException
            End Try
            Device.Textures.Add(bmp)
            Return Device.Textures.Count - 1
        End Function
    End Class

    Public Class TVScreen2DImmediate
        Public Sub Action_Begin2D()
        End Sub

        Public Sub Action_End2D()
        End Sub

        Public Sub Settings_SetTextureFilter(ByVal filter As CONST_TV_TEXTUREFILTER)
        End Sub

        ''' <summary>Stretches the texture over the box; x2 left of x1 draws it mirrored.</summary>
        Public Sub Draw_Texture(ByVal texture As Integer, ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single)
            If texture <= 0 OrElse texture >= Device.Textures.Count OrElse Device.Textures(texture) Is Nothing Then Exit Sub
            Device.Canvas.DrawImage(Device.Textures(texture), {New PointF(x1, y1), New PointF(x2, y1), New PointF(x1, y2)})
        End Sub

        Public Sub Draw_FilledBox(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal colour As Integer)
            Using b As New SolidBrush(Color.FromArgb(colour))
                Device.Canvas.FillRectangle(b, Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1))
            End Using
        End Sub
    End Class

    Public Class TVScreen2DText
        Public Sub Action_BeginText()
        End Sub

        Public Sub Action_EndText()
        End Sub

        Public Function NormalFont_Create(ByVal name As String, ByVal fontName As String, ByVal size As Integer, ByVal bold As Boolean, ByVal underline As Boolean, ByVal italic As Boolean) As Integer
            Dim style As FontStyle = If(bold, FontStyle.Bold, 0) Or If(underline, FontStyle.Underline, 0) Or If(italic, FontStyle.Italic, 0)
            Device.Fonts.Add(New Font(fontName, size, style, GraphicsUnit.Pixel))
            Return Device.Fonts.Count - 1
        End Function

        Public Sub NormalFont_DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal colour As Integer, ByVal font As Integer)
            Using b As New SolidBrush(Color.FromArgb(colour))
                Device.Canvas.DrawString(text, Device.Fonts(font), b, x, y)
            End Using
        End Sub
    End Class

    Public Class TVGlobals
        ''' <summary>Channels run from 0 to 1; the result is the ARGB value that the draw calls take.</summary>
        Public Function RGBA(ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal a As Single) As Integer
            Return Color.FromArgb(CInt(a * 255), CInt(r * 255), CInt(g * 255), CInt(b * 255)).ToArgb()
        End Function
    End Class

    ''' <summary>Keys held down in the game window, fed from its key down and up events.</summary>
    Public Class TVInputEngine
        Private ReadOnly Held As New HashSet(Of Keys)

        Public Sub Initialize(ByVal keyboard As Boolean, ByVal mouse As Boolean)
            Dim f As Form = Device.Target.FindForm()
            f.KeyPreview = True
            AddHandler f.KeyDown, Sub(s, e) Held.Add(e.KeyCode)
            AddHandler f.KeyUp, Sub(s, e) Held.Remove(e.KeyCode)
            AddHandler f.Deactivate, Sub(s, e) Held.Clear()
        End Sub

        Public Function IsKeyPressed(ByVal key As CONST_TV_KEY) As Boolean
            Return Held.Contains(CType(key, Keys))
        End Function
    End Class

    Public Class TVScene
        Public Sub SetShadeMode(ByVal mode As CONST_TV_SHADEMODE)
        End Sub

        Public Sub SetTextureFilter(ByVal filter As CONST_TV_TEXTUREFILTER)
        End Sub

        Public Sub SetShadowParameters(ByVal colour As Integer, ByVal enable As Boolean)
        End Sub
    End Class

    Public Class TVCamera
    End Class

End Namespace
