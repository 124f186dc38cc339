' Runs a blocking render loop over a tile map with dx_lib32 graphics and input objects. DrawLoop
' calls Inicializar once, then repeats reading keys, drawing the scene and calling Frame. The
' MainLoop flag is shared: Escape or closing the form clears it, after which Detener releases the
' objects and End terminates the process.
Imports System.Runtime.InteropServices
Imports dx_lib32

Public Class FrmFrameWork

    Public m_gfx As dx_GFX_Class
    Public m_Input As dx_Input_Class
    Public m_System As dx_System_Class

    Private oTileMap As ClsTileMap

    Private MainLoop As Boolean
    Private Impact As Long

    Private Sub Inicializar(ByVal RutaMapa As String)
        m_gfx = New dx_GFX_ClassClass

        m_Input = New dx_Input_ClassClass

        m_System = New dx_System_ClassClass

        oTileMap = New ClsTileMap

        ' The graphics object must be initialised before it is handed to the tile map and used to
        ' load the font.
        Call m_gfx.Init(Me.Handle.ToInt32, 1024, 768, 16, True)

        Call m_Input.Init(Me.Handle.ToInt32)


        ' The map path is built from the executable's folder, so RutaMapa is a bare file name such
        ' as "test3.dtm".
        Call oTileMap.Init(m_gfx, My.Application.Info.DirectoryPath & "\" & RutaMapa)

        MainLoop = True

        ' The returned font handle is kept in Impact and passed to DRAW_Text on every frame.
        Impact = m_gfx.FONT_LoadSystemFont("Lucida Console", 12, False, False, False)
    End Sub

    Public Sub DrawLoop(ByVal RutaMapa As String)
        Inicializar(RutaMapa)

        Do While MainLoop 'Program Loop

            Call UpDateInput()

            Call Dib_escena()

            Call m_gfx.Frame(0, 60)
        Loop

        Call Detener()
        End       ' End program
    End Sub

    Private Sub Detener()
        oTileMap = Nothing
        m_Input = Nothing
        m_System = Nothing
        m_gfx = Nothing
    End Sub

    Private Sub Form_QueryUnload(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Clearing the flag lets the current pass finish before the loop exits.
        MainLoop = False
    End Sub

    Private Sub Dib_escena()
        oTileMap.Draw(0, 0, 0, 0, 0)

        ' The text overlay is drawn after the map so that it appears on top.
        Call m_gfx.DRAW_Text(Impact, "FPS:" & m_gfx.Screen.RefreshRate & vbCrLf & _
                                "Camara:" & oTileMap.CamaraX & "," & oTileMap.CamaraY & vbCrLf & _
                                "Mouse:" & m_Input.Mouse.X & "," & m_Input.Mouse.Y & vbCrLf & _
                                "Flag Colision:" & oTileMap.Flag_Screen(ClsTileMap.EnumFlag.Colision, 1, m_Input.Mouse.X, m_Input.Mouse.Y), 10, 10)
    End Sub

    Private Sub UpDateInput()
        If m_Input.Key_Hit(Key_Const.DIK_ESCAPE) Then
            MainLoop = False
        End If
        ' Each pass moves the camera one unit, so the scrolling speed depends on the frame rate.
        If m_Input.Key_Press() = Key_Const.DIK_DOWN Then
            oTileMap.CamaraY = oTileMap.CamaraY + 1
        End If
        If m_Input.Key_Press() = Key_Const.DIK_UP Then
            oTileMap.CamaraY = oTileMap.CamaraY - 1
        End If

        If m_Input.Key_Press() = Key_Const.DIK_LEFT Then
            oTileMap.CamaraX = oTileMap.CamaraX - 1
        End If
        If m_Input.Key_Press() = Key_Const.DIK_RIGHT Then
            oTileMap.CamaraX = oTileMap.CamaraX + 1
        End If
    End Sub
End Class
