''' <summary>
''' Loads a text tile-map description, keeps its layers, tile rectangles, animated objects and
''' per-tile flag bitmasks, and draws the visible part of each layer through the dx_lib32 graphics
''' object. Init must run first, because it stores the graphics object and screen size that loading
''' and culling use; LoadData then parses the text with Cargar and calls Plot. Setting CamaraX or
''' CamaraY also calls Plot, which turns the camera position into a clamped range of visible cells
''' for each layer, and Draw paints only those cells and then advances the animation frames.
''' Flag_Screen maps a screen point back to a cell using the offsets remembered by the last Draw,
''' and reads that cell's flags through Flag_Tile.
''' </summary>
Public Class ClsTileMap
    Private cuadros(9, 9) As dx_lib32.GFX_Rect
    Private p_gfx As dx_lib32.dx_GFX_Class
    Private p_System As dx_lib32.dx_System_Class
    Private pHeader As TypeHeader
    Private pTileMap As TypeTileMap
    ''' <summary>
    ''' Starts with one slot, and each [layer_] section adds one more, so the highest slot never
    ''' receives a tile grid; Plot and Draw stop one below UBound for this reason. Cargar never
    ''' clears this array, so a second load appends layers after the existing ones.
    ''' </summary>
    Private pLayers(0) As TypeLayer
    Private pTile As TypeScreen
    ''' <summary>
    ''' Each value is a bit position inside a collision value: Flag_Tile tests bit 2^value, so
    ''' Dir_Right (2) checks mask 4.
    ''' </summary>
    Enum EnumFlag
        Colision = 0
        Dir_Up = 1
        Dir_Right = 2
        Dir_Down = 3
        Dir_Left = 4
        Dir_UP_Right = 5
        Dir_Down_Right = 6
        Dir_Down_Left = 7
        Dir_UP_Left = 8
        ZBuffer1 = 9
        ZBuffer2 = 10
        Flag_1 = 11
        Flag_2 = 12
        Flag_3 = 13
        Flag_4 = 14
    End Enum
    ''' <summary>
    ''' Camera offset in pixels plus the screen size captured in Init; Plot uses both to work out
    ''' which cells can be visible.
    ''' </summary>
    Private Structure TypeScreen
        Public pPosX As Integer
        Public pPosY As Integer
        Public ScreenWith As Long
        Public ScreenHeight As Long
    End Structure

    ''' <summary>
    ''' Animated objects indexed by the number in their [obj_N] header; map cells refer to them as
    ''' 10000 + N.
    ''' </summary>
    Dim oAnim(0) As TypeObjAnim
    ''' <summary>
    ''' Image handles returned by MAP_Load, indexed by the number on the left of each line in the
    ''' [imagenes] section.
    ''' </summary>
    Private pImagenes(0) As Long
    ''' <summary>
    ''' Extra draw offset passed to the last Draw call, kept so Flag_Screen can undo it when
    ''' converting screen points.
    ''' </summary>
    Private pLastPosXDraw As Long
    Private pLastPosYDraw As Long
    ''' <summary>
    ''' True once any [obj_] section has been read; only then does Draw advance the animation
    ''' counters.
    ''' </summary>
    Private ConAnimacion As Boolean
    Private Structure TypeHeader
        Public Tipo As String
        Public Version As Byte
    End Structure

    Private Structure TypeTileMap
        Public img As Long
        Public PixHeight As Integer
        Public PixWidth As Integer
        Public Columns As Integer
        Public Files As Integer
        ''' <summary>
        ''' Width of the tileset image counted in tiles; it turns a tile index into a source X and Y
        ''' and sizes the col table.
        ''' </summary>
        Public MaxWidth As Integer
        Public MaxHeight As Integer
        Public DivColX As Integer
        Public DivColY As Integer
        ''' <summary>
        ''' Flag bitmask for each tile of the tileset, indexed by (tileset column, tileset row), and
        ''' filled from the [col] section.
        ''' </summary>
        Public col(,) As Integer
    End Structure

    Private Structure TypeLayer
        Public img As Long
        Public Zoom As Double
        Public deltaX As Double
        Public deltaY As Double
        ''' <summary>
        ''' Fixed pixel offset added to the layer's screen position, on top of the camera position
        ''' scaled by deltaX.
        ''' </summary>
        Public centroX As Long
        Public centroY As Long
        Public Z As Long
        Public SubColX As Byte
        Public SubColY As Byte
        ''' <summary>
        ''' Grid of cells indexed (column, row). Height 0 marks an empty cell, a normal tile holds
        ''' its source rectangle in the tileset, and Height 10000 or more stores 10000 plus an
        ''' animated object index instead of a real height.
        ''' </summary>
        Public TileD(,) As dx_lib32.GFX_Rect
        ''' <summary>
        ''' Visible cell range written by Plot and read by Draw; Draw loops from ini to fin
        ''' inclusive.
        ''' </summary>
        Public iniX As Integer
        Public iniY As Integer
        Public finX As Integer
        Public finY As Integer
        ''' <summary>
        ''' Passed to DRAW_MapEx as its colour argument; Cargar replaces a missing or zero value
        ''' with -1.
        ''' </summary>
        Public Alpha As Long
    End Structure

    Private Structure TypeObjAnim
        Public img As Long
        Public X As Integer
        Public Y As Integer
        ''' <summary>
        ''' Number of Draw calls the current frame has been shown so far; it is compared against
        ''' Tiempos(AnimCurso).
        ''' </summary>
        Public Cont As Integer
        Public AnimCurso As Integer
        Public AnimMax As Integer
        ''' <summary>
        ''' Frame durations counted in Draw calls, one for each frame, taken from the comma list on
        ''' the tiempos line.
        ''' </summary>
        Public Tiempos() As Integer
        Public TileD() As dx_lib32.GFX_Rect
        Public Tipo As Integer
        Public col As Integer
    End Structure

    ''' <summary>
    ''' Default property, so an instance can be indexed as map(flag, layer, x, y). For a normal
    ''' tile, the tileset cell comes from the source rectangle: X 32 and Y 16 with 16-pixel tiles
    ''' give col(2, 1). With a mask of 4 and a col value of 5, And gives 4, so the result is 1.
    ''' Animated cells use their object's col value instead, and empty cells always give 0.
    ''' </summary>
    Default ReadOnly Property Flag_Tile(NumFlag As EnumFlag, Layer As Integer, PosX As Integer, PosY As Integer) As Integer
        Get
            Dim p As Integer
            ' Lookup errors, such as a cell outside the grid, are not raised to the caller.
            On Error Resume Next
            If pLayers(Layer).TileD(PosX, PosY).Height < 10000 Then
                p = Int(2 ^ NumFlag) And pTileMap.col(CInt(pLayers(Layer).TileD(PosX, PosY).X / pTileMap.PixWidth), CInt(pLayers(Layer).TileD(PosX, PosY).Y / pTileMap.PixHeight))
            Else
                p = Int(2 ^ NumFlag) And oAnim(pLayers(Layer).TileD(PosX, PosY).Height - 10000).col
            End If
            If pLayers(Layer).TileD(PosX, PosY).Height = 0 Then p = 0
            If p > 0 Then
                Return 1
            Else
                Return 0
            End If
        End Get
    End Property

    ReadOnly Property Flag_Screen(NumFlag As EnumFlag, Layer As Integer, PosX As Long, PosY As Long) As Integer
        Get
            Dim PX, PY As Integer

            ' Reverses the X2 formula in Draw: it removes the camera term, the last draw offset
            ' and centroX, then divides by the zoomed tile size. Example: PixWidth 16, Zoom 2,
            ' camera -100, deltaX 1, with no other offsets; screen X 50 gives Int(150 / 32) = 4.
            ' The Zoom argument of Draw does not take part, because it changes only tile size and
            ' not tile position.
            PX = Int(((PosX - (pTile.pPosX * pLayers(Layer).deltaX) - pLastPosXDraw) - pLayers(Layer).centroX) / (pTileMap.PixWidth * pLayers(Layer).Zoom))
            PY = Int(((PosY - (pTile.pPosY * pLayers(Layer).deltaY) - pLastPosYDraw) - pLayers(Layer).centroY) / (pTileMap.PixHeight * pLayers(Layer).Zoom))
            Return Me.Flag_Tile(NumFlag, Layer, PX, PY)
        End Get
    End Property
    Public ReadOnly Property Tipo() As String
        Get
            Return pHeader.Tipo
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            Return pHeader.Version
        End Get
    End Property

    ''' <summary>
    ''' Stores the camera offset and immediately recomputes the visible ranges. The offset is added
    ''' to tile positions, so a negative value scrolls the map left.
    ''' </summary>
    Property CamaraX() As Integer
        Set(ByVal value As Integer)
            pTile.pPosX = value
            Me.Plot()
        End Set
        Get
            Return pTile.pPosX
        End Get
    End Property
    Property CamaraY() As Integer
        Set(ByVal value As Integer)
            pTile.pPosY = value
            Me.Plot()
        End Set
        Get
            Return pTile.pPosY
        End Get
    End Property
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Clamps Valor to Min..Max. Max is tested last, so when Min exceeds Max (for a map with zero
    ''' columns), values above Max come out as Max.
    ''' </summary>
    Private Function Saturar(Valor As Integer, Min As Integer, Max As Integer) As Integer
        Dim Result As Integer = Valor
        If Valor < Min Then Result = Min
        If Valor > Max Then Result = Max
        Return Result
    End Function

    ''' <summary>
    ''' Parses the map text line by line. Each line is trimmed and lowercased; lines starting with #
    ''' and blank lines are skipped. A line starting with [ switches the current section, and other
    ''' lines are read as key = value or as map data for that section. [imagenes] and [tileset] must
    ''' come before the sections that use their images and sizes.
    ''' </summary>
    Private Sub Cargar(Cadena As String)
        Dim Z As Integer
        Dim Palabras() As String
        Dim p, contadorx, contadory As Integer
        Dim Capa, NumMapa, Valor As Integer
        Dim Bloque, Identificador As String
        Dim Cadenas() As String = Split(Cadena, vbCrLf)
        ConAnimacion = False

        Dim pos As Integer
        Dim BufferMemoria As String = ""

        Dim sal As Integer
        For p = 0 To UBound(Cadenas)
            Identificador = Trim(LCase(Cadenas(p)))
            If Left(Identificador, 1) <> "#" And Identificador <> "" Then
                If Left(Identificador, 1) = "[" Then
                    If InStr(Identificador, "[cabecera]") Then
                        Bloque = "cabecera"
                    End If
                    If InStr(Identificador, "[imagenes]") Then
                        Bloque = "imagenes"
                    End If
                    If InStr(Identificador, "[tileset]") Then
                        Bloque = "tileset"
                    End If
                    If InStr(Identificador, "[obj_") Then
                        Bloque = "obj"
                        ' For "[obj_3]" the number starts at character 6 and runs up to the ],
                        ' giving 3. ReDim Preserve sets the upper bound to exactly Z, so entries
                        ' above Z are discarded.
                        Z = CInt(Mid(Identificador, 6, InStr(Identificador, "]") - 6))
                        ReDim Preserve oAnim(Z)
                        ConAnimacion = True
                    End If
                    If InStr(Identificador, "[layer_") Then
                        Bloque = "layer"
                        ' The number parsed here decides which slot later keys write to, while the
                        ' tile grid below goes to the slot that was last before the array grew:
                        ' the first [layer_] header gets grid slot 0, the second gets slot 1, and
                        ' so on.
                        Capa = CInt(Mid(Identificador, 8, InStr(Identificador, "]") - 8))
                        contadorx = UBound(pLayers)
                        ReDim Preserve pLayers(contadorx + 1)
                        ' Sized from the tileset's mapaancho and mapaalto, which must already be
                        ' parsed; the bounds are inclusive, so the grid holds one extra column and
                        ' one extra row.
                        ReDim pLayers(contadorx).TileD(pTileMap.Columns, pTileMap.Files)
                    End If
                    If InStr(Identificador, "[map_") Then
                        Bloque = "map"
                        NumMapa = CInt(Mid(Identificador, 6, InStr(Identificador, "]") - 6))
                    End If
                    If InStr(Identificador, "[col]") Then
                        Bloque = "col"
                        ' Sized from maxancho and maxalto, so those keys must appear before [col].
                        ReDim pTileMap.col(pTileMap.MaxWidth, pTileMap.MaxHeight)
                    End If
                Else
                    pos = InStr(Identificador, "=")
                    Select Case Bloque
                        Case "cabecera"
                            If pos > 0 Then
                                Select Case Trim(Mid(Identificador, 1, pos - 1))
                                    Case "tipo"
                                        pHeader.Tipo = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "version"
                                        pHeader.Version = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                End Select
                            End If
                        Case "imagenes"
                            If pos > 0 Then
                                ReDim Preserve pImagenes(CInt(Trim(Mid(Identificador, 1, pos - 1))))
                                ' A leading .\ in the path is replaced with the program's folder
                                ' before loading. ReDim Preserve grows the array to the given
                                ' index, so gaps hold 0.
                                pImagenes(CInt(Trim(Mid(Identificador, 1, pos - 1)))) = p_gfx.MAP_Load(Replace(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)), ".\", My.Application.Info.DirectoryPath & "\"), 0, True, False)
                            End If
                        Case "tileset"
                            If pos > 0 Then
                                Select Case Trim(Mid(Identificador, 1, pos - 1))
                                    Case "imagen"
                                        pTileMap.img = pImagenes(CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))))
                                    Case "ancho"
                                        pTileMap.PixWidth = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "alto"
                                        pTileMap.PixHeight = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "mapaancho"
                                        pTileMap.Columns = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "mapaalto"
                                        pTileMap.Files = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "maxancho"
                                        pTileMap.MaxWidth = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "maxalto"
                                        pTileMap.MaxHeight = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "subdivx"
                                        pTileMap.DivColX = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "subdivy"
                                        pTileMap.DivColY = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                End Select
                            End If
                        Case "obj"
                            If pos > 0 Then
                                Select Case Trim(Mid(Identificador, 1, pos - 1))
                                    Case "tipo"
                                        If Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)) = "anim" Then oAnim(Z).Tipo = 0
                                        If Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)) = "autotile" Then oAnim(Z).Tipo = 1
                                        If Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)) = "autotileanim" Then oAnim(Z).Tipo = 2
                                    Case "col"
                                        ' The value text is converted implicitly to the Integer
                                        ' bitmask that Flag_Tile tests for this object's cells.
                                        oAnim(Z).col = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "imagen"
                                        oAnim(Z).img = pImagenes(CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))))
                                    Case "x"
                                        oAnim(Z).X = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "y"
                                        oAnim(Z).Y = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "anim"
                                        oAnim(Z).AnimMax = CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)))
                                    Case "tiempos"
                                        Palabras = Split(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos)), ",")
                                        ReDim oAnim(Z).Tiempos(UBound(Palabras))
                                        For sal = 0 To UBound(Palabras)
                                            oAnim(Z).Tiempos(sal) = CInt(Palabras(sal))
                                        Next
                                End Select
                            End If
                        Case "layer"
                            If pos > 0 Then
                                Select Case Trim(Mid(Identificador, 1, pos - 1))
                                    Case "imagen"
                                        pLayers(Capa).img = pImagenes(CInt(Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))))
                                    Case "zoom"
                                        pLayers(Capa).Zoom = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "deltax"
                                        pLayers(Capa).deltaX = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "deltay"
                                        pLayers(Capa).deltaY = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "centrox"
                                        pLayers(Capa).centroX = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "centroy"
                                        pLayers(Capa).centroY = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "z"
                                        pLayers(Capa).Z = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                    Case "alpha"
                                        pLayers(Capa).Alpha = Trim(Mid(Identificador, pos + 1, Len(Identificador) - pos))
                                End Select
                            End If
                        Case "map"
                            ' Lines are joined with no separator until one contains }, so a map
                            ' may span several lines; rows are written as (a,b,...) groups.
                            BufferMemoria = BufferMemoria & Identificador
                            If InStr(Identificador, "}") Then
                                BufferMemoria = Trim(Replace(Replace(Replace(Replace(BufferMemoria, vbCrLf, ""), "{", ""), "}", ""), "(", ""))
                                ' "{(1,2)(3,4)}" becomes "1,2)3,4)", and splitting on ) leaves a
                                ' trailing empty piece, which the loop bound skips. contadorx is
                                ' the row and contadory the column.
                                Palabras = Split(BufferMemoria, ")")
                                For contadorx = 0 To UBound(Palabras) - 1
                                    Dim numeritos() As String = Split(Palabras(contadorx), ",")
                                    For contadory = 0 To UBound(numeritos)
                                        ' File values are 1-based: 0 becomes -1 and leaves the
                                        ' cell empty. 1 to 9999 become tile indexes 0 to 9998.
                                        ' From 10000 upward, the +1 step restores the file value,
                                        ' so 10003 is stored as Height 10003, meaning object 3.
                                        Valor = CInt(numeritos(contadory)) - 1
                                        If Valor >= 9999 Then Valor = Valor + 1
                                        If Valor >= 0 And Valor < 10000 Then
                                            ' Tile index to source rectangle, with MaxWidth 8 and
                                            ' 16-pixel tiles: index 10 gives X = (10 Mod 8) * 16 =
                                            ' 32 and Y = Int(10 / 8) * 16 = 16.
                                            pLayers(NumMapa).TileD(contadory, contadorx).X = (Valor Mod pTileMap.MaxWidth) * pTileMap.PixWidth
                                            pLayers(NumMapa).TileD(contadory, contadorx).Y = Int(Valor / pTileMap.MaxWidth) * pTileMap.PixHeight
                                            pLayers(NumMapa).TileD(contadory, contadorx).Width = pTileMap.PixWidth
                                            pLayers(NumMapa).TileD(contadory, contadorx).Height = pTileMap.PixHeight
                                        ElseIf Valor >= 10000 Then
                                            pLayers(NumMapa).TileD(contadory, contadorx).Height = Valor
                                        End If

                                    Next
                                Next
                                BufferMemoria = ""
                            End If
                        Case "col"
                            BufferMemoria = BufferMemoria & Identificador
                            If InStr(Identificador, "}") Then
                                BufferMemoria = Trim(Replace(Replace(Replace(Replace(BufferMemoria, vbCrLf, ""), "{", ""), "}", ""), "(", ""))
                                Palabras = Split(BufferMemoria, ")")
                                For contadorx = 0 To UBound(Palabras) - 1

                                    Dim numeritos() As String = Split(Palabras(contadorx), ",")
                                    For contadory = 0 To UBound(numeritos)
                                        ' Same row-group format as the map data, but values are
                                        ' stored directly as flag bitmasks for each tileset tile.
                                        pTileMap.col(contadory, contadorx) = Int(numeritos(contadory))
                                    Next
                                Next
                                BufferMemoria = ""
                            End If
                    End Select
                End If
            End If
        Next

        'Control vectores de animacion'
        For p = 0 To UBound(oAnim)
            ' Frames are laid out side by side starting at the object's X and Y in its image: X 64
            ' with 16-pixel tiles and 3 frames gives frames at 64, 80 and 96.
            If oAnim(p).AnimMax > 0 Then ReDim oAnim(p).TileD(oAnim(p).AnimMax - 1)
            For pos = 0 To oAnim(p).AnimMax - 1
                oAnim(p).TileD(pos).X = pos * pTileMap.PixWidth + oAnim(p).X
                oAnim(p).TileD(pos).Y = oAnim(p).Y
                oAnim(p).TileD(pos).Height = pTileMap.PixHeight
                oAnim(p).TileD(pos).Width = pTileMap.PixWidth
            Next
        Next

        'Control vectores de layers'
        For p = 0 To UBound(pLayers)
            ' Zero is treated as "not given", so layers without an alpha line are drawn with -1.
            If pLayers(p).Alpha = 0 Then
                pLayers(p).Alpha = -1
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each layer, this converts the camera position, scaled by deltaX and deltaY and shifted
    ''' by the layer centre, into the first and last cells that fall on screen. Example: camera X
    ''' -100, deltaX 1, 16-pixel tiles, zoom 1 and a 640-wide screen give iniX = Int(100 / 16) = 6
    ''' and finX = Int(740 / 16) = 46, both clamped to 0..Columns-1.
    ''' </summary>
    Private Sub Plot()
        Dim p As Integer
        Dim PosX, PosY As Integer
        For p = 0 To UBound(pLayers) - 1
            PosX = (pTile.pPosX * pLayers(p).deltaX) + pLayers(p).centroX
            PosY = (pTile.pPosY * pLayers(p).deltaY) + pLayers(p).centroY
            pLayers(p).iniX = Saturar(Int((0 - PosX) / (pTileMap.PixWidth * pLayers(p).Zoom)), 0, pTileMap.Columns - 1)
            pLayers(p).iniY = Saturar(Int((0 - PosY) / (pTileMap.PixHeight * pLayers(p).Zoom)), 0, pTileMap.Files - 1)

            pLayers(p).finX = Saturar(Int((pTile.ScreenWith - PosX) / (pTileMap.PixWidth * pLayers(p).Zoom)), 0, pTileMap.Columns - 1)
            pLayers(p).finY = Saturar(Int((pTile.ScreenHeight - PosY) / (pTileMap.PixHeight * pLayers(p).Zoom)), 0, pTileMap.Files - 1)
        Next
    End Sub

    ''' <summary>
    ''' Must run before LoadData, because Cargar loads images through p_gfx and Plot needs the
    ''' screen size read here.
    ''' </summary>
    Public Sub Init(nGFX As dx_lib32.dx_GFX_Class, Optional RutaTileMap As String = "")
        Dim nVideo As dx_lib32.Display_Mode
        p_gfx = nGFX
        nVideo = p_gfx.Screen
        pTile.ScreenWith = nVideo.Width
        pTile.ScreenHeight = nVideo.Height
        If RutaTileMap <> "" Then
            LoadData(RutaTileMap)
        End If

    End Sub

    ''' <summary>
    ''' Paints every layer's visible range at its position plus PosX and PosY, at depth Z plus the
    ''' layer's Z. Zoom is added to the layer zoom for tile size only. Cells with Height 0 are
    ''' skipped.
    ''' </summary>
    Public Sub Draw(Optional ByVal PosX As Long = 0, Optional ByVal PosY As Long = 0, Optional ByVal Z As Long = 0, Optional ByVal Transparencia As Long = 0, Optional ByVal Zoom As Long = 0)
        Dim X2, Y2 As Long
        Dim p, contadorx, contadory As Integer
        ' Remembered so Flag_Screen can account for this offset when converting screen points to
        ' cells.
        pLastPosXDraw = PosX
        pLastPosYDraw = PosY
        For p = 0 To UBound(pLayers) - 1
            For contadory = pLayers(p).iniY To pLayers(p).finY
                Y2 = ((contadory * pTileMap.PixHeight) * pLayers(p).Zoom) + (pTile.pPosY * pLayers(p).deltaY) + PosY + pLayers(p).centroY
                For contadorx = pLayers(p).iniX To pLayers(p).finX
                    If pLayers(p).TileD(contadorx, contadory).Height > 0 And pLayers(p).TileD(contadorx, contadory).Height < 10000 Then
                        X2 = ((contadorx * pTileMap.PixWidth) * pLayers(p).Zoom) + (pTile.pPosX * pLayers(p).deltaX) + PosX + pLayers(p).centroX
                        p_gfx.MAP_SetRegion(pLayers(p).img, pLayers(p).TileD(contadorx, contadory))
                        p_gfx.DRAW_MapEx(pLayers(p).img, X2, Y2, Z + pLayers(p).Z, pTileMap.PixWidth * (pLayers(p).Zoom + Zoom), pTileMap.PixHeight * (pLayers(p).Zoom + Zoom), 0, 0, pLayers(p).Alpha, 0, 0, False)
                    ElseIf pLayers(p).TileD(contadorx, contadory).Height >= 10000 Then
                        Dim Indice As Integer = pLayers(p).TileD(contadorx, contadory).Height - 10000
                        X2 = ((contadorx * pTileMap.PixWidth) * pLayers(p).Zoom) + (pTile.pPosX * pLayers(p).deltaX) + PosX + pLayers(p).centroX
                        ' Animated cells show the object's current frame rectangle, and they take
                        ' their image from the object, not from the layer.
                        p_gfx.MAP_SetRegion(oAnim(Indice).img, oAnim(Indice).TileD(oAnim(Indice).AnimCurso))

                        p_gfx.DRAW_MapEx(oAnim(Indice).img, X2, Y2, Z + pLayers(p).Z, pTileMap.PixWidth * (pLayers(p).Zoom + Zoom), pTileMap.PixHeight * (pLayers(p).Zoom + Zoom), 0, 0, pLayers(p).Alpha, 0, 0, False)
                    End If
                Next
            Next
        Next
        ' Animation advances once per Draw call. With Tiempos 5,10 and AnimMax 2, frame 0 stays
        ' for 5 calls and frame 1 for 10, then the cycle repeats. Every index up to UBound(oAnim)
        ' is stepped, so each must have Tiempos and a nonzero AnimMax.
        If ConAnimacion Then
            For contadorx = 0 To UBound(oAnim)
                oAnim(contadorx).Cont += 1
                If oAnim(contadorx).Cont >= oAnim(contadorx).Tiempos(oAnim(contadorx).AnimCurso) Then
                    oAnim(contadorx).Cont = 0
                    oAnim(contadorx).AnimCurso = (oAnim(contadorx).AnimCurso + 1) Mod oAnim(contadorx).AnimMax
                End If

            Next
        End If
    End Sub
    ''' <summary>
    ''' A path ending in .dtm is read as a file, with a leading .\ resolved to the program folder;
    ''' any other string is parsed directly as map text. Plot runs in both cases, even when the file
    ''' is not found.
    ''' </summary>
    Public Sub LoadData(Ruta As String)
        Dim ms As String
        If Right(Ruta, 4) = ".dtm" Then
            If InStr(Ruta, ".\") Then Ruta = Replace(Ruta, ".\", My.Application.Info.DirectoryPath & "\")
            If Dir(Ruta) <> "" Then
                Dim TextReaderB As System.IO.StreamReader
                TextReaderB = New System.IO.StreamReader(Ruta)
                ms = TextReaderB.ReadToEnd()
                TextReaderB.Close()
                TextReaderB = Nothing
                Cargar(ms)
            End If
            Plot()
        Else
            Cargar(Ruta)
            Plot()
        End If
    End Sub
End Class
