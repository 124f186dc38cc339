' Stand-in for the DirectX library dx_lib32, which can't be had here. It is no renderer: it
' draws with GDI+ into a back buffer that Frame shows on the form, and reads input from the
' form's events. Only the members that the project calls.

Public Structure GFX_Rect
    Public X As Integer
    Public Y As Integer
    Public Width As Integer
    Public Height As Integer
End Structure

Public Structure Display_Mode
    Public Width As Integer
    Public Height As Integer
    Public RefreshRate As Integer
End Structure

Public Structure Mouse_State
    Public X As Integer
    Public Y As Integer
End Structure

''' <summary>
''' DirectInput scan codes.
''' </summary>
Public Enum Key_Const
    DIK_ESCAPE = 1
    DIK_UP = 200
    DIK_LEFT = 203
    DIK_RIGHT = 205
    DIK_DOWN = 208
End Enum

Public Class dx_GFX_Class
    Private Ventana As Control
    Private Buffer As Bitmap
    Private Lienzo As Graphics
    Private Modo As Display_Mode
    Private Mapas As New List(Of Image)
    Private Regiones As New List(Of Rectangle)
    Private Fuentes As New List(Of Font)
    Private Reloj As New Stopwatch
    Private Cuadros As Integer

    Public Sub Init(ByVal hWnd As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Bpp As Integer, ByVal Windowed As Boolean)
        Ventana = Control.FromHandle(New IntPtr(hWnd))
        Ventana.ClientSize = New Size(Width, Height)
        Buffer = New Bitmap(Width, Height)
        Lienzo = Graphics.FromImage(Buffer)
        Lienzo.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
        Lienzo.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
        Modo.Width = Width
        Modo.Height = Height
        Reloj.Start()
    End Sub

    ''' <summary>
    ''' RefreshRate is the number of frames presented in the last whole second.
    ''' </summary>
    Public ReadOnly Property Screen() As Display_Mode
        Get
            Return Modo
        End Get
    End Property

    ''' <summary>
    ''' Ids are given 0, 1, 2... in load order. The path comes with backslashes.
    ''' </summary>
    Public Function MAP_Load(ByVal Path As String, ByVal Color As Integer, ByVal Unused1 As Boolean, ByVal Unused2 As Boolean) As Integer
        Dim Imagen As Image = Image.FromFile(Path.Replace("\"c, IO.Path.DirectorySeparatorChar))
        Mapas.Add(Imagen)
        Regiones.Add(New Rectangle(Point.Empty, Imagen.Size))
        Return Mapas.Count - 1
    End Function

    Public Sub MAP_SetRegion(ByVal Map As Integer, ByVal Region As GFX_Rect)
        Regiones(Map) = New Rectangle(Region.X, Region.Y, Region.Width, Region.Height)
    End Sub

    ''' <summary>
    ''' Draws the map's region scaled to Width x Height, with the alpha byte of Color as opacity.
    ''' </summary>
    Public Sub DRAW_MapEx(ByVal Map As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal Z As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Unused1 As Integer, ByVal Unused2 As Integer, ByVal Color As Long, ByVal Unused3 As Integer, ByVal Unused4 As Integer, ByVal Unused5 As Boolean)
        Dim Alfa As Long = (Color >> 24) And &HFF
        Dim Destino As New Rectangle(X, Y, Width, Height)
        Dim Region As Rectangle = Regiones(Map)
        If Alfa = 255 Then
            Lienzo.DrawImage(Mapas(Map), Destino, Region, GraphicsUnit.Pixel)
        Else
            Dim Matriz As New ColorMatrix
            Matriz.Matrix33 = Alfa / 255
            Using Atributos As New ImageAttributes
                Atributos.SetColorMatrix(Matriz)
                Lienzo.DrawImage(Mapas(Map), Destino, Region.X, Region.Y, Region.Width, Region.Height, GraphicsUnit.Pixel, Atributos)
            End Using
        End If
    End Sub

    Public Function FONT_LoadSystemFont(ByVal Name As String, ByVal Size As Integer, ByVal Bold As Boolean, ByVal Italic As Boolean, ByVal Underline As Boolean) As Integer
        Dim Estilo As FontStyle = IIf(Bold, FontStyle.Bold, 0) Or IIf(Italic, FontStyle.Italic, 0) Or IIf(Underline, FontStyle.Underline, 0)
        Fuentes.Add(New Font(Name, Size, Estilo))
        Return Fuentes.Count - 1
    End Function

    Public Sub DRAW_Text(ByVal Font As Integer, ByVal Text As String, ByVal X As Integer, ByVal Y As Integer)
        Lienzo.DrawString(Text, Fuentes(Font), Brushes.White, X, Y)
    End Sub

    ''' <summary>
    ''' Presents the back buffer, clears it, lets the form process its messages and waits so that
    ''' no more than Fps frames pass in a second.
    ''' </summary>
    Public Sub Frame(ByVal Color As Integer, ByVal Fps As Integer)
        Using Pantalla As Graphics = Ventana.CreateGraphics()
            Pantalla.DrawImageUnscaled(Buffer, 0, 0)
        End Using
        Lienzo.Clear(Drawing.Color.FromArgb(255, Drawing.Color.FromArgb(Color)))
        Application.DoEvents()
        Cuadros += 1
        Dim Espera As Long = Cuadros * 1000 \ Fps - Reloj.ElapsedMilliseconds
        If Espera > 0 Then Threading.Thread.Sleep(CInt(Espera))
        If Reloj.ElapsedMilliseconds >= 1000 Then
            Modo.RefreshRate = Cuadros
            Cuadros = 0
            Reloj.Restart()
        End If
    End Sub
End Class

Public Class dx_GFX_ClassClass
    Inherits dx_GFX_Class
End Class

''' <summary>
''' Follows the form's key and mouse events. Keys without a Key_Const are not seen.
''' </summary>
Public Class dx_Input_Class
    Private Pulsadas As New List(Of Integer)
    Private Golpes As New List(Of Integer)
    Private Raton As Mouse_State

    Public Sub Init(ByVal hWnd As Integer)
        Dim Ventana As Control = Control.FromHandle(New IntPtr(hWnd))
        AddHandler Ventana.KeyDown, AddressOf Tecla_Abajo
        AddHandler Ventana.KeyUp, AddressOf Tecla_Arriba
        AddHandler Ventana.MouseMove, AddressOf Raton_Movido
    End Sub

    Private Shared Function Codigo(ByVal Tecla As Keys) As Integer
        Select Case Tecla
            Case Keys.Escape : Return Key_Const.DIK_ESCAPE
            Case Keys.Up : Return Key_Const.DIK_UP
            Case Keys.Left : Return Key_Const.DIK_LEFT
            Case Keys.Right : Return Key_Const.DIK_RIGHT
            Case Keys.Down : Return Key_Const.DIK_DOWN
        End Select
        Return 0
    End Function

    Private Sub Tecla_Abajo(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim Tecla As Integer = Codigo(e.KeyCode)
        If Tecla <> 0 AndAlso Not Pulsadas.Contains(Tecla) Then
            Pulsadas.Add(Tecla)
            Golpes.Add(Tecla)
        End If
    End Sub

    Private Sub Tecla_Arriba(ByVal sender As Object, ByVal e As KeyEventArgs)
        Pulsadas.Remove(Codigo(e.KeyCode))
    End Sub

    Private Sub Raton_Movido(ByVal sender As Object, ByVal e As MouseEventArgs)
        Raton.X = e.X
        Raton.Y = e.Y
    End Sub

    ''' <summary>
    ''' True once for each press of the key.
    ''' </summary>
    Public Function Key_Hit(ByVal Key As Key_Const) As Boolean
        Return Golpes.Remove(Key)
    End Function

    ''' <summary>
    ''' The key held down last, 0 when none is.
    ''' </summary>
    Public Function Key_Press() As Integer
        If Pulsadas.Count = 0 Then Return 0
        Return Pulsadas(Pulsadas.Count - 1)
    End Function

    Public ReadOnly Property Mouse() As Mouse_State
        Get
            Return Raton
        End Get
    End Property
End Class

Public Class dx_Input_ClassClass
    Inherits dx_Input_Class
End Class

Public Class dx_System_Class
End Class

Public Class dx_System_ClassClass
    Inherits dx_System_Class
End Class
