Imports WindowsApplication1.ClsTileMap

''' <summary>
''' Tests ClsTileMap through its indexer, Flag_Screen and Draw, on graphics set up by the GDI+
''' dx_lib32 class in stubs/dx_lib32/dx_lib32.vb, so each test needs a usable window handle and, for
''' the menu maps, data files beside the test assembly.
''' </summary>
Public Class ClsTileMapTests

    ''' <summary>
    ''' A map on graphics initialised on a form of 1024 x 768, as FrmFrameWork sets it up.
    ''' </summary>
    Private Shared Function NuevoMapa(ByVal Ruta As String) As ClsTileMap
        Dim gfx As New dx_lib32.dx_GFX_ClassClass
        ' The new form is never shown. Init only needs its handle to find the control, size the
        ' client area and create the 1024 x 768 back buffer. The 16 and True arguments are ignored
        ' there.
        Call gfx.Init(New Form().Handle.ToInt32, 1024, 768, 16, True)
        Dim oTileMap As New ClsTileMap
        Call oTileMap.Init(gfx, Ruta)
        Return oTileMap
    End Function

    ''' <summary>
    ''' Layer 1, in tiles: (tile 0, tile 1, tile 10, object 0) over (empty, empty, empty, tile 1).
    ''' [col] gives tile 1 the mask 5 and tile 10, in the tileset's second row, the mask 1.
    ''' </summary>
    Private Const MapaPrueba As String = "[cabecera]" & vbCrLf & "tipo=prueba" & vbCrLf & "version=2" & vbCrLf &
        "[imagenes]" & vbCrLf & "0=.\tiles.png" & vbCrLf &
        "[tileset]" & vbCrLf & "imagen=0" & vbCrLf & "ancho=32" & vbCrLf & "alto=32" & vbCrLf &
        "mapaancho=4" & vbCrLf & "mapaalto=2" & vbCrLf & "maxancho=8" & vbCrLf & "maxalto=2" & vbCrLf &
        "[col]" & vbCrLf & "{(0,5,0,0,0,0,0,0)" & vbCrLf & "(0,0,1,0,0,0,0,0)}" & vbCrLf &
        "[obj_0]" & vbCrLf & "tipo=anim" & vbCrLf & "imagen=0" & vbCrLf & "x=0" & vbCrLf & "y=32" & vbCrLf &
        "anim=2" & vbCrLf & "tiempos=1,1" & vbCrLf & "col=1" & vbCrLf &
        "[layer_0]" & vbCrLf & "zoom=1" & vbCrLf & "deltax=1" & vbCrLf & "deltay=1" & vbCrLf &
        "[map_0]" & vbCrLf & "{(1,1,1,1)}" & vbCrLf &
        "[layer_1]" & vbCrLf & "zoom=1" & vbCrLf & "deltax=1" & vbCrLf & "deltay=1" & vbCrLf &
        "[map_1]" & vbCrLf & "{(1,2,11,10000)" & vbCrLf & "(0,0,0,2)}"

    ''' <summary>
    ''' For each menu map, the two cells on layer 1 are one that must be solid and one that must be
    ''' empty. The header must read tipo "tilemap" and version "1".
    ''' </summary>
    <Theory>
    <InlineData("test3.dtm", 0, 0, 1, 1)>
    <InlineData("test2.dtm", 8, 0, 0, 0)>
    <InlineData("test1.dtm", 12, 16, 0, 0)>
    <InlineData("test4.dtm", 10, 14, 0, 0)>
    Public Sub Los_mapas_del_menu_cargan(ByVal Mapa As String, ByVal SolidoX As Integer, ByVal SolidoY As Integer, ByVal VacioX As Integer, ByVal VacioY As Integer)
        Dim oTileMap As ClsTileMap = NuevoMapa(My.Application.Info.DirectoryPath & "\" & Mapa)
        Assert.Equal("tilemap", oTileMap.Tipo)
        Assert.Equal("1", oTileMap.Version)
        Assert.Equal(1, oTileMap(EnumFlag.Colision, 1, SolidoX, SolidoY))
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 1, VacioX, VacioY))
    End Sub

    <Fact>
    Public Sub Los_flags_siguen_col_por_posicion_en_el_tileset()
        ' MapaPrueba is passed to the same Init that takes the menu map paths above.
        Dim oTileMap As ClsTileMap = NuevoMapa(MapaPrueba)
        Assert.Equal("prueba", oTileMap.Tipo)
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 1, 0, 0))
        Assert.Equal(1, oTileMap(EnumFlag.Colision, 1, 1, 0))
        Assert.Equal(0, oTileMap(EnumFlag.Dir_Up, 1, 1, 0))
        ' Mask 5 sets Dir_Right but not Dir_Up, so the flags are separate bits rather than one
        ' yes/no value.
        Assert.Equal(1, oTileMap(EnumFlag.Dir_Right, 1, 1, 0))
        ' Map value 11 is tile 10. With maxancho=8 it sits at row 1, column 2 (10 = 1 * 8 + 2),
        ' where the second [col] row holds 1.
        Assert.Equal(1, oTileMap(EnumFlag.Colision, 1, 2, 0))
        ' Value 10000 is object 0, whose col=1 makes the cell solid.
        Assert.Equal(1, oTileMap(EnumFlag.Colision, 1, 3, 0))
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 1, 0, 1))
        ' Outside the map
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 1, -1, 0))
        ' Column 4 is one past the last of mapaancho=4. These out-of-range cells must read 0, as
        ' the empty cells do.
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 1, 4, 1))
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 1, 99, 0))
        ' Layer 7 does not exist, so the lookup gives 0.
        Assert.Equal(0, oTileMap(EnumFlag.Colision, 7, 1, 0))
    End Sub

    <Fact>
    Public Sub Flag_Screen_sigue_la_camara_y_el_ultimo_Draw()
        Dim oTileMap As ClsTileMap = NuevoMapa(MapaPrueba)
        oTileMap.CamaraX = -32
        oTileMap.CamaraY = -32
        Call oTileMap.Draw(10, 10)
        ' Screen x and y give tile Int((x + 32 - 10) / 32)
        Assert.Equal(0, oTileMap.Flag_Screen(EnumFlag.Colision, 1, 5, 5))
        ' x=20 gives Int((20 + 32 - 10) / 32) = Int(42 / 32) = 1, which is tile 1 with mask 5.
        Assert.Equal(1, oTileMap.Flag_Screen(EnumFlag.Colision, 1, 20, 5))
        ' y=20 also moves to row 1, whose cell at column 1 is empty.
        Assert.Equal(0, oTileMap.Flag_Screen(EnumFlag.Colision, 1, 20, 20))
    End Sub

    <Fact>
    Public Sub Cargar_lee_la_imagen_de_la_capa_y_secciones_de_dos_cifras()
        Const Tileset As String = "[tileset]" & vbCrLf & "ancho=32" & vbCrLf & "alto=32" & vbCrLf &
            "mapaancho=1" & vbCrLf & "mapaalto=1" & vbCrLf & "maxancho=8" & vbCrLf & "maxalto=2" & vbCrLf
        ' Image 1 is the only one loaded, so its handle is 0
        Dim oTileMap As ClsTileMap = NuevoMapa("[imagenes]" & vbCrLf & "1=.\tiles.png" & vbCrLf & Tileset &
            "[layer_0]" & vbCrLf & "imagen=1" & vbCrLf & "zoom=1" & vbCrLf & "[map_0]" & vbCrLf & "{(1)}")
        Call oTileMap.Draw()
        ' A two-digit section name [obj_10] must be found for map value 10010.
        oTileMap = NuevoMapa(Tileset & "[obj_10]" & vbCrLf & "col=1" & vbCrLf &
            "[layer_0]" & vbCrLf & "zoom=1" & vbCrLf & "[map_0]" & vbCrLf & "{(10010)}")
        Assert.Equal(1, oTileMap(EnumFlag.Colision, 0, 0, 0))
    End Sub

    <Fact>
    Public Sub La_camara_fuera_del_mapa_no_falla()
        Dim oTileMap As ClsTileMap = NuevoMapa(MapaPrueba)
        ' Camera positions far to both sides of the map. The test passes as long as Draw does not
        ' throw.
        For Each Posicion As Integer In New Integer() {-5000, 5000}
            oTileMap.CamaraX = Posicion
            oTileMap.CamaraY = Posicion
            Call oTileMap.Draw()
        Next
    End Sub
End Class
