Imports Crisis.Graph2

''' <summary>
''' One test a job of the control, run through CtrMapa on a shown form.
''' </summary>
Public Module PruebasMapa

    ''' <summary>
    ''' The picture keeps 500 x 300 of the form's 500 x 350 client area, so the tool strip and
    ''' status bar are expected to take the other 50 rows; the status label starts at "(X= 0, Y=0)"
    ''' before any mouse move.
    ''' </summary>
    Public Sub ElControlMuestraBarraMapaYEstado()
        Dim m As CtrMapa = NuevoMapa()
        Afirma(m.ToolStrip2.Visible AndAlso m.ToolStrip2.Items.OfType(Of ToolStripButton).Count(Function(b) b.Image IsNot Nothing) = 6, "barra de seis botones")
        Afirma(m.StatusStrip1.Visible AndAlso m.Label_XY.Text = "(X= 0, Y=0)", "barra de estado")
        Afirma(m.PictureBox1.Visible AndAlso m.TamañoImagen = New Size(500, 300), "área del mapa " & m.TamañoImagen.ToString())
    End Sub

    Public Sub UnPoligonoSeDibujaComoContornoCerrado()
        Dim m As CtrMapa = NuevoMapa()
        ' Cuadro lists its corners as (x0,y0), (x0,y1), (x1,y1), (x1,y0), so the bottom side at y
        ' = 2.5 is drawn only if the outline closes from the last vertex back to the first.
        m.AgregarObjeto("p", Cuadro(2.5, 2.5, 7.5, 7.5), 1, Color.Red)
        ' Reuses key "p": the check at the end expects this blue square to be dropped, not to
        ' replace the red one.
        m.AgregarObjeto("p", Cuadro(0.5, 0.5, 1.5, 1.5), 1, Color.Blue)
        Dibuja(m)
        Afirma(HayColor(m, 2.5, 5.5, Color.Red) And HayColor(m, 5.3, 7.5, Color.Red) And HayColor(m, 7.5, 5.5, Color.Red), "tres lados")
        Afirma(HayColor(m, 5.3, 2.5, Color.Red), "el lado que cierra el contorno")
        Afirma(Not HayColor(m, 5.3, 5.5, Color.Red), "sin relleno")
        Afirma(Not HayColor(m, 0.5, 1.3, Color.Blue), "una clave usada se ignora")
    End Sub

    Public Sub LosShapesSeDibujanDondeVan()
        Dim m As CtrMapa = NuevoMapa()
        Dim Archivo As New WELTEZO.FileTypes.Shape
        Afirma(Archivo.OpenRead(Datos("poligonos.shp")), "abre el shape")
        ' A Shape already opened by the caller is accepted as well as a path; a path that can't be
        ' opened adds nothing and raises no error, unlike the image case below.
        m.AgregarObjeto("pol", Archivo, 1, Color.Red)
        m.AgregarObjeto("no", Datos("noexiste.shp"), 1, Color.Red)
        Afirma(m.ObjetosADibujar.Count = 1, "una ruta que no abre no agrega nada")
        Dibuja(m)
        Afirma(HayColor(m, 0.5, 2.3, Color.Red) And HayColor(m, 8.3, 9.5, Color.Red) And Not HayColor(m, 5.3, 5.5, Color.Red), "polígonos")
        ' Each case is "file x y": a point where that layer must show blue, while (4.3, 8.5) must
        ' stay free of it, so a layer drawn everywhere fails too.
        For Each Caso As String In {"puntos.shp 5.5 5.5", "lineas.shp 3.3 3.3", "lineasz.shp 1.7 8.3"}
            Dim c() As String = Caso.Split(" "c)
            m.Clear()
            m.AgregarObjeto(c(0), Datos(c(0)), 3, Color.Blue)
            Dibuja(m)
            Afirma(HayColor(m, Val(c(1)), Val(c(2)), Color.Blue) And Not HayColor(m, 4.3, 8.5, Color.Blue), c(0))
        Next
    End Sub

    Public Sub UnaImagenSeEstiraSobreSuCajaYDejaVerLoTransparente()
        Dim m As CtrMapa = NuevoMapa()
        Dim Imagen As New Bitmap(2, 2)
        ' A new Bitmap starts fully transparent, so only the top row is blue and the bottom row
        ' must let the background through.
        Imagen.SetPixel(0, 0, Color.Blue) : Imagen.SetPixel(1, 0, Color.Blue)
        m.AgregarObjeto("img", Imagen, New BoundingBox(2, 8, 2, 8))
        Dibuja(m)
        ' The box 2..8 is split into two rows of 3 units: (7.3, 7.5) lies in the upper half, so it
        ' must show the bitmap's row 0, i.e. the image is not drawn upside down.
        Afirma(ColorEn(m, 7.3, 7.5) = Color.Blue.ToArgb(), "la fila de arriba, arriba")
        Afirma(ColorEn(m, 7.3, 2.5) = m.BackColor.ToArgb() And ColorEn(m, 8.7, 7.5) = m.BackColor.ToArgb(), "lo transparente y lo de fuera dejan ver el fondo")
        Dim Ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "mapa_prueba.png")
        Imagen.Save(Ruta, Imaging.ImageFormat.Png)
        m.Clear()
        m.AgregarObjeto("ruta", Ruta, New BoundingBox(-2, 2, 2, 8))
        Dibuja(m)
        Afirma(ColorEn(m, -1.7, 7.5) = Color.Blue.ToArgb() And ColorEn(m, 2.3, 7.5) = m.BackColor.ToArgb(), "imagen desde su ruta")
        Dim Fallo As Exception = Nothing
        ' The timer runs the whole time the blocking AgregarObjeto call is waiting, so its Tick
        ' handler can close the modal box from inside that call.
        Using Reloj As New Timer With {.Interval = 300}
            ' Closes the message box that the failed load shows.
            AddHandler Reloj.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.Close())
            Reloj.Start()
            Try
                m.AgregarObjeto("no", Datos("noexiste.png"), New BoundingBox(0, 1, 0, 1))
            Catch ex As Exception
                Fallo = ex
            End Try
        End Using
        ' Unlike a missing shapefile, a missing image is expected to throw, and the count stays at
        ' 1 from the "ruta" layer.
        Afirma(Fallo IsNot Nothing And m.ObjetosADibujar.Count = 1, "una ruta que no abre da error y no agrega nada")
        m.DibujarTodo()
    End Sub

    Public Sub UnaMallaSeColoreaPorSusValoresYSeRecolorea()
        Dim m As CtrMapa = NuevoMapa()
        Dim Colores As ColorStructure = ColorStructure.DefaultStructure
        m.AgregarObjeto("g", Datos("malla.grn"), Colores)
        Dibuja(m)
        ' Expected colours come from the same scale over 0..30, so (3.5, 3.5) and (6.5, 3.5) hold
        ' the first row's values 0 and 10, which puts grid row 1 at the bottom.
        Afirma(ColorEn(m, 3.5, 3.5) = Colores.GetColor(0, 30, 0).ToArgb() And ColorEn(m, 6.5, 3.5) = Colores.GetColor(10, 30, 0).ToArgb(), "la primera fila abajo")
        Afirma(ColorEn(m, 6.5, 6.5) = Colores.GetColor(30, 30, 0).ToArgb(), "la última fila arriba")
        ' Changing EstructuraColor alone is not enough; RegeneraColores must run before the next
        ' draw for the new colours to show.
        m("g").EstructuraColor = ColorStructure.CapraTopoStructure
        m("g").RegeneraColores()
        Dibuja(m)
        Afirma(ColorEn(m, 6.5, 6.5) = ColorStructure.CapraTopoStructure.GetColor(30, 30, 0).ToArgb(), "recoloreada")
        Dim Malla As New WELTEZO.FileTypes.ModGRN
        Malla.ReadGRNFromFile(Datos("malla.grn"))
        m.Clear()
        ' The same grid passed as an already read ModGRN object instead of a path.
        m.AgregarObjeto("modgrn", Malla, Colores)
        Dibuja(m)
        Afirma(ColorEn(m, 3.5, 6.5) = Colores.GetColor(20, 30, 0).ToArgb(), "malla ya leída")
    End Sub

    Public Sub DibujarPoneImagenesMallasYShapesEnOrdenYLosEjes()
        Dim m As CtrMapa = NuevoMapa()
        Dim Azul As New Bitmap(1, 1)
        Azul.SetPixel(0, 0, Color.Blue)
        ' Layers are added as shape, grid, image, yet the checks expect image under grid under
        ' shape, so the draw order follows the layer type, not the order of adding.
        m.AgregarObjeto("pol", Cuadro(2.5, 2.5, 7.5, 7.5), 1, Color.Red)
        m.AgregarObjeto("g", Datos("malla.grn"), ColorStructure.DefaultStructure)
        m.AgregarObjeto("img", Azul, New BoundingBox(0, 10, 0, 10))
        Dibuja(m)
        Afirma(ColorEn(m, 3.5, 3.5) = ColorStructure.DefaultStructure.GetColor(0, 30, 0).ToArgb() And ColorEn(m, 9.3, 3.5) = Color.Blue.ToArgb(), "la malla sobre la imagen")
        Afirma(HayColor(m, 2.5, 3.5, Color.Red), "el shape sobre la malla")
        ' The fitted view is 16.67 wide and 10 high; LimGraf gives exponent 0 with 16.67 parts,
        ' hence spacing 2 in x, and exactly 10 parts, hence spacing 1 in y: a grey line at x = 12
        ' but none at x = 11.
        Afirma(HayColor(m, 12, 9.5, Color.Gray) And HayColor(m, 11.5, 9, Color.Gray) And Not HayColor(m, 11, 9.5, Color.Gray), "ejes cada 2 en x y cada 1 en y")
        Afirma(HayColor(m, 12.5, 0.4, m.ForeColor, 6) And HayColor(m, -3, 9.2, m.ForeColor, 6), "etiquetas de los ejes")
    End Sub

    Public Sub DibujarTodoMuestraLasCapasVisibles()
        Dim m As CtrMapa = NuevoMapa()
        ' Visible boxes 0..3 x 0..1 and 5..6 x 2..4 join to 0..6 x 0..4; at 5/3 the width 6 is
        ' short of 4 x 5/3 = 6.67, so x widens about 3 to -0.333..6.333.
        m.AgregarObjeto("a", Cuadro(0, 0, 3, 1), 1, Color.Red)
        m.AgregarObjeto("b", Cuadro(5, 2, 6, 4), 1, Color.Red)
        m.AgregarObjeto("c", Cuadro(20, 20, 30, 30), 1, Color.Red)
        m.SetVisibleTo("c", False)
        m.DibujarTodo()
        Dim v As BoundingBox = m.LimitesActuales
        Afirma(Cerca(v.Xmin, -0.333) And Cerca(v.Xmax, 6.333) And Cerca(v.Ymin, 0) And Cerca(v.Ymax, 4), "las capas visibles, ajustadas a la imagen")
        ' Draws with no visible layer at all, which must not throw.
        m.SetAllVisibleTo(False)
        m.DibujarTodo()
    End Sub

    Public Sub LasCapasSeManejanPorSuClave()
        Dim m As CtrMapa = NuevoMapa()
        m.AgregarObjeto("a", Cuadro(0, 0, 1, 1), 1, Color.Red)
        m.AgregarObjeto("b", Datos("puntos.shp"), 1, Color.Red)
        m.AgregarObjeto("c", New Bitmap(1, 1), New BoundingBox(0, 1, 0, 1))
        m.AgregarObjeto("d", Datos("malla.grn"), ColorStructure.DefaultStructure)
        m.SetVisibleTo("b", False)
        ' An unknown key is ignored, and indexing by it returns Nothing rather than throwing.
        m.SetVisibleTo("x", False)
        Afirma(Not m("b").Visible And m("a").Visible And m("x") Is Nothing, "visibilidad por clave")
        m.SetAllVisibleTo(True)
        Afirma(m("b").Visible, "todas visibles")
        Dim Otro As CtrMapa = NuevoMapa()
        ' The check below expects Otro to hold its own layers: recolouring Otro("a") must leave
        ' m("a") red, and m.Clear later must leave Otro's four.
        Otro.ObjetosADibujar = m.ObjetosADibujar
        Otro("a").ColorLinea = Color.Blue
        Afirma(m("a").ColorLinea = Color.Red And Otro.ObjetosADibujar.Count = 4, "el otro control guarda su copia")
        m.EliminarObjeto("a")
        ' A list of keys is accepted too, and "x", which names no layer, is skipped.
        m.EliminarObjeto(New ArrayList From {"b", "x"})
        Afirma(m.ObjetosADibujar.Keys.Cast(Of String).OrderBy(Function(k) k).SequenceEqual({"c", "d"}), "eliminar por clave y por lista")
        m.Clear()
        Afirma(m.ObjetosADibujar.Count = 0 And Otro.ObjetosADibujar.Count = 4, "Clear")
    End Sub

    Public Sub ZoomVentanaLlevaAlRectanguloYZoomPrevioRegresa()
        Dim m As CtrMapa = NuevoMapa()
        m.AgregarObjeto("p", Cuadro(0, 0, 10, 10), 1, Color.Red)
        m.DibujarTodo()
        m.Ico_ZoomWindow.PerformClick()
        Raton(m.PictureBox1, "MouseDown", 349, 50)
        Raton(m.PictureBox1, "MouseMove", 200, 200)
        Raton(m.PictureBox1, "MouseUp", 200, 200)
        ' The rectangle is 3.347..8.324 x 3.311..8.328; fitted to 5/3 its width 4.98 grows to
        ' 5.017 x 5/3 = 8.36 about the centre 5.836, giving 1.655..10.016.
        Dim v As BoundingBox = m.LimitesActuales
        ' Pixels 200..349 and rows 50..200 of the view -3.33..13.33 x 0..10 fitted to 500 x 300.
        Afirma(Cerca(v.Xmin, 1.655) And Cerca(v.Xmax, 10.016) And Cerca(v.Ymin, 3.311) And Cerca(v.Ymax, 8.328), "la ventana ajustada")
        m.Ico_ZoomPrevious.PerformClick()
        v = m.LimitesActuales
        Afirma(Cerca(v.Xmin, -3.333) And Cerca(v.Xmax, 13.333) And Cerca(v.Ymin, 0) And Cerca(v.Ymax, 10), "la vista anterior")
    End Sub

    Public Sub ZoomTodoMuestraLasCapasYEntraEnLaHistoria()
        Dim m As CtrMapa = NuevoMapa()
        m.AgregarObjeto("p", Cuadro(0, 0, 10, 10), 1, Color.Red)
        m.LimitesActuales = New BoundingBox(100, 200, 100, 200)
        ' The view is first set far from every layer so that the result shows the zoom really went
        ' to the layers' extent.
        m.Ico_ZoomExtend.PerformClick()
        Afirma(Cerca(m.LimitesActuales.Xmin, -3.333) And Cerca(m.LimitesActuales.Ymax, 10), "todas las capas")
        m.Ico_ZoomWindow.PerformClick()
        ' MouseDown then MouseUp with no move in between; Zoom previous must then return to the
        ' Zoom extend view, so that view is expected in the history.
        Raton(m.PictureBox1, "MouseDown", 0, 0)
        Raton(m.PictureBox1, "MouseUp", 100, 100)
        m.Ico_ZoomPrevious.PerformClick()
        Afirma(Cerca(m.LimitesActuales.Xmin, -3.333) And Cerca(m.LimitesActuales.Ymax, 10), "zoom previo vuelve a zoom todo")
    End Sub

    Public Sub PanMueveLaVistaConElRaton()
        Dim m As CtrMapa = NuevoMapa()
        m.AgregarObjeto("p", Cuadro(0, 0, 10, 10), 1, Color.Red)
        Dibuja(m)
        m.Ico_Pan.PerformClick()
        Raton(m.PictureBox1, "MouseDown", 100, 100)
        Raton(m.PictureBox1, "MouseMove", 160, 130)
        Raton(m.PictureBox1, "MouseUp", 160, 130)
        Dim v As BoundingBox = m.LimitesActuales
        ' 60 pixels of 16.67 / 499 to the right and 30 of 10 / 299 down.
        Afirma(Cerca(v.Xmin, -5.337) And Cerca(v.Xmax, 11.329) And Cerca(v.Ymin, 1.003) And Cerca(v.Ymax, 11.003), "el mapa sigue al ratón")
    End Sub

    Public Sub LaRuedaAcercaYAlejaSobreElCentro()
        Dim m As CtrMapa = NuevoMapa()
        Dibuja(m)
        ' Delta 120 divides both sides by 1.2 keeping the centre at (5, 5); delta -120 then
        ' divides the width by 0.8, giving 17.36, not the starting 16.67.
        Raton(m, "MouseWheel", 10, 10, 120)
        Dim v As BoundingBox = m.LimitesActuales
        Afirma(Cerca(v.Ancho, 16.667 / 1.2) And Cerca(v.Alto, 10 / 1.2) And Cerca(v.Xmin + v.Xmax, 10) And Cerca(v.Ymin + v.Ymax, 10), "acerca")
        Raton(m, "MouseWheel", 10, 10, -120)
        Afirma(Cerca(m.LimitesActuales.Ancho, 16.667 / 1.2 / 0.8), "aleja")
    End Sub

    Public Sub SeleccionarDaLaCapaYElObjetoBajoElRaton()
        Dim m As CtrMapa = NuevoMapa()
        Dim Eventos As Integer = 0
        AddHandler m.SeleccionarClick, Sub() Eventos += 1
        m.AgregarObjeto("pol", Datos("poligonos.shp"), 1, Color.Red)
        m.AgregarObjeto("pun", Datos("puntos.shp"), 5, Color.Blue)
        Dibuja(m)
        m.Ico_Seleccion.PerformClick()
        Dim p As Point = Pixel(m, 8.5, 2.5)
        ' The point layer, drawn with size 5 over the polygons, must win the pick; IdObjeto counts
        ' the items of a layer from 1.
        Raton(m.PictureBox1, "MouseClick", p.X, p.Y)
        Dim s() As CtrMapa.ObjetosSelec = m.ObjetosSeleccionados
        Afirma(s.Length = 1 AndAlso s(0).Archivo = "pun" AndAlso s(0).IdObjeto = 3 AndAlso Cerca(s(0).Coordenadas.X, 8.5, 0.1) AndAlso Cerca(s(0).Coordenadas.Y, 2.5, 0.1), "el tercer punto")
        p = Pixel(m, 9.5, 8.3)
        Raton(m.PictureBox1, "MouseClick", p.X, p.Y)
        s = m.ObjetosSeleccionados
        Afirma(s.Length = 1 AndAlso s(0).Archivo = "pol" AndAlso s(0).IdObjeto = 2, "el segundo polígono")
        p = Pixel(m, 5, 8)
        Raton(m.PictureBox1, "MouseClick", p.X, p.Y)
        ' SeleccionarClick is expected on each of the three clicks, including the one over
        ' nothing.
        Afirma(m.ObjetosSeleccionados.Length = 0 And Eventos = 3, "nada bajo el ratón")
    End Sub

    Public Sub PunteroAvisaElClic()
        Dim m As CtrMapa = NuevoMapa()
        Dim Clics As Integer = 0
        AddHandler m.PuntoClick, Sub() Clics += 1
        Dibuja(m)
        m.Ico_Puntero.PerformClick()
        ' Only this click, in pointer mode, may raise PuntoClick; the click in selection mode must
        ' not.
        Raton(m.PictureBox1, "MouseClick", 10, 10)
        m.Ico_Seleccion.PerformClick()
        Raton(m.PictureBox1, "MouseClick", 10, 10)
        Afirma(Clics = 1, "PuntoClick solo con el puntero")
    End Sub

    Public Sub MoverElRatonMuestraSusCoordenadas()
        Dim m As CtrMapa = NuevoMapa()
        Dibuja(m)
        ' Pixel (499, 0) is the top-right corner and maps to exactly Xmax and Ymax, so the scale
        ' spans width - 1 and height - 1 pixels.
        Raton(m.PictureBox1, "MouseMove", 499, 0)
        Dim c As PointF = m.CoordenadasLogicas
        Afirma(Cerca(c.X, 13.333) And Cerca(c.Y, 10), "CoordenadasLogicas")
        Afirma(m.Label_XY.Text = "(X= " & c.X & ", Y=" & c.Y & ")", "barra de estado: " & m.Label_XY.Text)
    End Sub

    Public Sub LaVistaSeAjustaALaImagenYAlCambiarDeTamaño()
        Dim m As CtrMapa = NuevoMapa()
        m.AgregarObjeto("p", Cuadro(9.5, 0.5, 13, 9.5), 1, Color.Red)
        Dibuja(m)
        Afirma(Cerca(m.LimitesActuales.Xmin, -3.333) And Cerca(m.LimitesActuales.Xmax, 13.333), "ajustada a 500 x 300")
        ' Client 700 x 550 leaves a 700 x 500 picture; the view must refit to 1.4 and the image be
        ' rebuilt at the new size.
        m.ParentForm.ClientSize = New Size(700, 550)
        Application.DoEvents()
        Dim v As BoundingBox = m.LimitesActuales
        Afirma(m.TamañoImagen = New Size(700, 500) AndAlso Cerca(v.Ancho / v.Alto, 1.4) AndAlso m.PictureBox1.Image.Size = m.TamañoImagen, "reajustada y redibujada")
        m.Dibujar()
        ' The polygon's right side at x = 13 lies in the widened view, so pixels beyond the old
        ' 500 x 300 area must be drawn.
        Afirma(HayColor(m, 13, 5, Color.Red) And HayColor(m, 11, 0.5, Color.Red), "dibuja en toda la imagen nueva")
    End Sub

    Public Sub FinalizarSueltaElContextoYVersion()
        Dim m As CtrMapa = NuevoMapa()
        Dibuja(m)
        m.Finalizar()
        ' After Finalizar, no GLX context may be current.
        Afirma(Tao.Platform.X11.Glx.glXGetCurrentContext() = IntPtr.Zero, "sin contexto")
        Afirma(m.Version = "1.0.0.0", "versión " & m.Version)
    End Sub

End Module
