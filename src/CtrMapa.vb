' Draws a map of layered objects (images, rasters, shapes and polygons) with OpenGL straight onto
' the picture's window, then copies that screen area into a bitmap that becomes PictureBox1.Image.
' Callers add layers by key with AgregarObjeto, set LimitesActuales or call DibujarTodo, and then
' call Dibujar; Dibujar runs Inicializar first, so a device context and GL context exist before
' any GL call. The tool picked with the toolbar icons is kept in mvar_Zoom and decides what the
' mouse handlers do: window zoom, pan, GL select-mode picking, or raising PuntoClick.
' mvar_LimitesActuales is the logical view shared by drawing, picking, PixToLog and the zoom
' history, and Finalizar releases the GL context.
Imports System.Drawing.Drawing2D
Imports WELTEZO.FileTypes
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports Crisis.Geometry
Imports Tao.OpenGl
Imports Tao.Platform.Windows
Imports Tao.FreeGlut
Imports System.IO.Directory
Imports Crisis.Graph2


Public Class CtrMapa

    ''' <summary>
    ''' Raised on a click when no tool is active; the MouseEventArgs of the click are passed on as
    ''' the EventArgs.
    ''' </summary>
    Public Event PuntoClick As EventHandler
    ''' <summary>
    ''' Raised after pickDibujos has refreshed ObjetosSeleccionados, so handlers can read the new
    ''' selection.
    ''' </summary>
    Public Event SeleccionarClick As EventHandler

    ''' <summary>
    ''' Device context of PictureBox1, taken again on every Inicializar; the previous one is
    ''' released once the new context is enabled.
    ''' </summary>
    Private hDC As IntPtr
    Private ContextoGL As New OpenGL
    Private mvar_Malla As New ClaseCuadricula

    ''' <summary>
    ''' Layers keyed by string with IDibujo values; Hashtable enumeration order is not defined, so
    ''' objects of the same type are drawn in no set order.
    ''' </summary>
    Private mvar_ObjectsToDraw As New Hashtable
    ''' <summary>
    ''' Logical view box read by Dibujar, pickDibujos and PixToLog; Iguala and the pan branch change
    ''' it in place rather than replacing it.
    ''' </summary>
    Private mvar_LimitesActuales As New BoundingBox
    ''' <summary>
    ''' Screen coordinates of the drag, used only to place and size FrmZoom as the rubber band.
    ''' </summary>
    Private mvar_MouseInicial As New Point, mvar_MouseFinal As New Point
    ''' <summary>
    ''' Picture-local coordinates; the start point is converted to logical units on MouseUp for
    ''' window zoom and pan.
    ''' </summary>
    Private mvar_MouseInicialLocal As New Point, mvar_MouseFinalLocal As New Point
    ''' <summary>
    ''' EstadoZoom holds the active tool, set by the icon handlers and read by the click, down, move
    ''' and up handlers.
    ''' </summary>
    Private mvar_Zoom As New ClaseZoom
    ''' <summary>
    ''' BoundingBox entries, newest last; the last entry is the view on screen, and
    ''' LLenarHistoriaZoom keeps at most 10.
    ''' </summary>
    Private mvar_HistoriaZoom As New ArrayList
    ''' <summary>
    ''' Set between MouseDown and MouseUp; MouseMove stretches the rubber band only while it is set.
    ''' </summary>
    Private mvar_Down As Boolean

    Private mvar_CoordenadasReales As PointF

    ''' <summary>
    ''' Capacity passed to glSelectBuffer for hit records.
    ''' </summary>
    Private Const pickBuffSize As Integer = 1000
    ''' <summary>
    ''' Rebuilt on every DibujarObjetos pass, so names in a hit can only be resolved against the
    ''' pass that produced them, the select pass in pickDibujos.
    ''' </summary>
    Private RegSelect As ClaseSeleccion

    Private mvar_MostrarInfo_ObjSel As Boolean = False

    ''' <summary>
    ''' Nothing until the first pick, then replaced by a new array on each pick, empty when nothing
    ''' was hit.
    ''' </summary>
    Private mvar_ObjetosSeleccionados() As ObjetosSelec

    ''' <summary>
    ''' These four overrides only forward to the base class; the attributes hide them from the
    ''' designer and from IntelliSense.
    ''' </summary>
    <System.ComponentModel.Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Property BackgroundImage() As Image
        Get
            Return MyBase.BackgroundImage
        End Get
        Set(ByVal value As Image)
            MyBase.BackgroundImage = value
        End Set
    End Property
    <System.ComponentModel.Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Property AutoScroll() As Boolean
        Get
            Return MyBase.AutoScroll
        End Get
        Set(ByVal value As Boolean)
            MyBase.AutoScroll = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Property AutoScrollOffset() As Point
        Get
            Return MyBase.AutoScrollOffset
        End Get
        Set(ByVal value As Point)
            MyBase.AutoScrollOffset = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False), EditorBrowsable(EditorBrowsableState.Never)> _
    Public Overrides Property BackgroundImageLayout() As ImageLayout
        Get
            Return MyBase.BackgroundImageLayout
        End Get
        Set(ByVal value As ImageLayout)
            MyBase.BackgroundImageLayout = value
        End Set
    End Property

    <CategoryAttribute("Mapa"), DescriptionAttribute("Devuelve el BoundingBox que incluye a todos los objetos a dibujar actualmente cargados y visibles")> _
    Public ReadOnly Property LimitesDibujo() As BoundingBox
        ''Devuelve el BoundingBox que incluye a todos los objetos a dibujar actualmente cargados y visibles
        Get
            ' Starting from BoundingBox.Null lets each visible object widen the box through
            ' JoinWith; if no object is visible, the Null box is returned as is.
            Dim Entrada As DictionaryEntry, Resultado As BoundingBox = BoundingBox.Null()
            For Each Entrada In mvar_ObjectsToDraw
                Dim ObjetoADibujar As IDibujo = Entrada.Value
                If ObjetoADibujar.Visible Then
                    Resultado.JoinWith(ObjetoADibujar.Limites)
                End If
            Next
            Return Resultado
        End Get
    End Property

    <CategoryAttribute("Mapa"), _
     DescriptionAttribute(" Pone o devuelve las coordenadas lógicas actuales del visor")> _
    Public Property LimitesActuales() As BoundingBox
        ''Para esta propiedad se ajustan las coordenadas a pasar al tamaño del buffer
        ''así que la escala no debe de cambiarse, y las que se pondrán serán las que se recuperen a lo sumo despues de dibujar
        Get
            Return mvar_LimitesActuales
        End Get
        Set(ByVal value As BoundingBox)
            ' The new box is fitted to the picture's width and height, then written into the
            ' stored instance through Iguala instead of replacing the reference.
            Dim BNewAjustada = value.AjustaZoom(Me.PictureBox1.Width, Me.PictureBox1.Height)
            Me.mvar_LimitesActuales.Iguala(BNewAjustada)
        End Set
    End Property

    <CategoryAttribute("Mapa"), _
     DescriptionAttribute("Pone o devuelve la cuadrícula de ejes que se dibujará en el visor")> _
    Public Property Cuadricula() As ClaseCuadricula
        Get
            Return Me.mvar_Malla
        End Get
        Set(ByVal value As ClaseCuadricula)
            ' Stored by reference; PonMallaAutomatica overwrites Limites, SepX, SepY, ColorL and
            ' Grosor on every draw, so values set by the caller do not survive a Dibujar.
            Me.mvar_Malla = value
        End Set
    End Property

    <CategoryAttribute("Mapa"), _
    DescriptionAttribute("Esta propiedad da acceso a la collección de objetos a dibujar. Las propiedades de estos objetos pueden entonces ser modificadas. Por ejemplo, pueden agregarse o quitarse objetos y modificar sus propiedades.")> _
    Public Property ObjetosADibujar() As Hashtable
        Get
            ' The live table is returned, so adding, removing or editing entries through it
            ' changes the next draw.
            Return mvar_ObjectsToDraw
        End Get
        Set(ByVal value As Hashtable)
            mvar_ObjectsToDraw = ClonaObjeto(Of Hashtable)(value)
        End Set
    End Property

    <CategoryAttribute("Mapa"), _
      DescriptionAttribute("Devuelve uno de los objetos a dibujar actualmente cargados, indicado por su clave")> _
    Default Public ReadOnly Property ObjetoADibujar(ByVal key As String) As IDibujo
        Get
            ' An unknown key gives Nothing rather than an exception, so callers must test the
            ' result.
            If mvar_ObjectsToDraw.ContainsKey(key) Then
                Return DirectCast(mvar_ObjectsToDraw(key), IDibujo)
            Else
                Return Nothing
            End If
        End Get
    End Property

    <CategoryAttribute("Mapa"), _
    DescriptionAttribute(" Devuelve las coordenadas lógicas (en grados, por ejemplo) de la última posición que ha tomado el mouse en el control")> _
    Public ReadOnly Property CoordenadasLogicas() As PointF
        Get
            Return mvar_CoordenadasReales
        End Get
    End Property

    <CategoryAttribute("Mapa"), _
    DescriptionAttribute("Devuelve el tamaño del PictureBox del control")> _
    Public ReadOnly Property TamañoImagen() As Size
        Get
            Return PictureBox1.Size
        End Get
    End Property

    <CategoryAttribute("Mapa"), _
    DescriptionAttribute("Devuelve una lista con los objetos seleccionados en pantalla")> _
    Public ReadOnly Property ObjetosSeleccionados() As ObjetosSelec()
        Get
            Return mvar_ObjetosSeleccionados
        End Get
    End Property

    ''' <summary>
    ''' One entry per name in a hit record; Coordenadas is the logical click point and is the same
    ''' for every entry of one pick.
    ''' </summary>
    Public Structure ObjetosSelec
        Public Archivo As String
        Public IdObjeto As Integer
        Public Coordenadas As PointF
    End Structure

    Public Property MostrarInfo_ObjSelec() As Boolean
        Get
            Return mvar_MostrarInfo_ObjSel
        End Get
        Set(ByVal value As Boolean)
            mvar_MostrarInfo_ObjSel = value
        End Set
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return My.Application.Info.Version.ToString()
        End Get
    End Property


    ''esta funciones resetean todas las variables del control y limpian las colecciones
    Public Sub Clear()
        ' The view box, the active tool and the last selection are kept; the new grid is
        ' recomputed anyway on the next draw.
        Me.mvar_Malla = New ClaseCuadricula
        mvar_ObjectsToDraw.Clear()
        mvar_HistoriaZoom.Clear()
        Me.PictureBox1.Image = Nothing
    End Sub


    Public Sub AgregarObjeto(ByVal key As String, _
                                 ByVal newPoligono As Poligono, _
                                 ByVal grosorLinea As Single, _
                                 ByVal colorLinea As Color)
        ''esta funciones permite agregar nuevos objetos a la collección
        Dim newObj As New DibPolygon(key, newPoligono, colorLinea, grosorLinea, Nothing)
        ' On a duplicate key the new object is dropped and the existing one kept, as in every
        ' overload; call EliminarObjeto first to replace a layer.
        If Not mvar_ObjectsToDraw.ContainsKey(key) Then
            Me.mvar_ObjectsToDraw.Add(key, newObj)
        End If
    End Sub

    Public Sub AgregarObjeto(ByVal key As String, _
                                 ByVal newShape As WELTEZO.FileTypes.Shape, _
                                 ByVal grosorLinea As Single, _
                                 ByVal colorLinea As Color)
        ''esta funciones permite agregar nuevos objetos a la collección
        Dim newObj As New DibShape(key, newShape, colorLinea, grosorLinea, Nothing)
        If Not mvar_ObjectsToDraw.ContainsKey(key) Then
            Me.mvar_ObjectsToDraw.Add(key, newObj)
        End If
    End Sub
    Public Sub AgregarObjeto(ByVal key As String, _
                             ByVal pathShape As String, _
                             ByVal grosorLinea As Single, _
                             ByVal colorLinea As Color)
        ''esta funcion permite agregar nuevos objetos a la collección
        Dim newShape As New WELTEZO.FileTypes.Shape
        Dim newObj As DibShape
        ' If OpenRead fails, nothing is added and no error reaches the caller.
        If newShape.OpenRead(pathShape) Then
            newObj = New DibShape(key, newShape, colorLinea, grosorLinea, Nothing)
            If Not mvar_ObjectsToDraw.ContainsKey(key) Then
                Me.mvar_ObjectsToDraw.Add(key, newObj)
            End If
        End If
    End Sub

    Public Sub AgregarObjeto(ByVal key As String, _
                                    ByVal newBm As Bitmap, _
                                    ByVal Limites As BoundingBox)
        ''esta funciones permite agregar nuevos objetos a la collección
        Dim newObj As New DibImagen(key, newBm, Limites)
        If Not mvar_ObjectsToDraw.ContainsKey(key) Then
            Me.mvar_ObjectsToDraw.Add(key, newObj)
        End If
    End Sub

    Public Sub AgregarObjeto(ByVal key As String, _
                           ByVal pathImagen As String, _
                           ByVal Limites As BoundingBox)
        ''esta funciones permite agregar nuevos objetos a la collección
        Dim newObj As New DibImagen(key, pathImagen, Limites)
        If Not mvar_ObjectsToDraw.ContainsKey(key) Then
            Me.mvar_ObjectsToDraw.Add(key, newObj)
        End If
    End Sub

    Public Sub AgregarObjeto(ByVal key As String, _
                            ByVal newGRN As ModGRN, _
                            ByVal newColors As ColorStructure)
        ''esta funciones permite agregar nuevos objetos a la collección
        Dim newObj As New DibRaster(key, newGRN, newColors)
        If Not mvar_ObjectsToDraw.ContainsKey(key) Then
            Me.mvar_ObjectsToDraw.Add(key, newObj)
        End If
    End Sub

    Public Sub AgregarObjeto(ByVal key As String, _
                       ByVal pathGRN As String, _
                       ByVal newColors As ColorStructure)
        ''esta funciones permite agregar nuevos objetos a la collección
        Dim newObj As New DibRaster(key, pathGRN, newColors)
        If Not mvar_ObjectsToDraw.ContainsKey(key) Then
            Me.mvar_ObjectsToDraw.Add(key, newObj)
        End If
    End Sub

    ''' <summary>
    ''' Unknown keys are ignored; the change shows on the next Dibujar.
    ''' </summary>
    Public Sub SetVisibleTo(ByVal key As String, ByVal newValue As Boolean)
        If Me.mvar_ObjectsToDraw.ContainsKey(key) Then
            DirectCast(Me.mvar_ObjectsToDraw(key), IDibujo).Visible = newValue
        End If
    End Sub

    Public Sub SetAllVisibleTo(ByVal value As Boolean)
        Dim Entrada As DictionaryEntry
        Dim ObjetoADibujar As IDibujo

        For Each Entrada In mvar_ObjectsToDraw
            ObjetoADibujar = Entrada.Value
            ObjetoADibujar.Visible = value
        Next
    End Sub

    Public Sub Dibujar()
        Dim myBitMap As Bitmap
        Dim gr As Graphics
        Dim Origen As System.Drawing.Point
        ' Inicializar must run before the GL calls so a context is current on the picture's device
        ' context; it also brings the picture forward and hides FrmZoom.
        Inicializar()
        Me.Cursor = Cursors.WaitCursor

        Me.mvar_LimitesActuales.AjustaZoom(Me.PictureBox1.Width, Me.PictureBox1.Height)

        ' Color bytes of 0 to 255 are scaled to the 0 to 1 range glClearColor expects; for example
        ' R = 128 gives about 0.502.
        Gl.glClearColor(CSng(Me.BackColor.R / 255), CSng(Me.BackColor.G / 255), CSng(Me.BackColor.B / 255), CSng(Me.BackColor.A / 255))
        Gl.glClear(Gl.GL_COLOR_BUFFER_BIT)
        Gl.glMatrixMode(Gl.GL_PROJECTION)
        Gl.glLoadIdentity()
        ' The projection maps the logical box onto the viewport, so objects and grid give vertices
        ' in map units; pickDibujos rebuilds the same projection.
        Glu.gluOrtho2D(Me.mvar_LimitesActuales.Xmin, Me.mvar_LimitesActuales.Xmax, Me.mvar_LimitesActuales.Ymin, Me.mvar_LimitesActuales.Ymax)

        Gl.glMatrixMode(Gl.GL_MODELVIEW)
        ' Objects go first and the grid after, so grid lines and labels lie on top of the map.
        DibujarObjetos(Gl.GL_RENDER)
        DibujarMalla()


        ' Shows the back buffer in the picture's window, which the screen copy below then reads.
        Gdi.SwapBuffers(hDC)


        Gl.glFlush()
        Gl.glFinish()


        ' If the copy fails, the exception is swallowed and the previous image stays in place.
        Try
            ' CopyFromScreen takes whatever is visible over the picture, so any window covering it
            ' at this moment ends up in the bitmap.
            myBitMap = New Bitmap(PictureBox1.Width, PictureBox1.Height)
            gr = Graphics.FromImage(myBitMap)
            Origen = PictureBox1.PointToScreen(New Point(0, 0))
            gr.CopyFromScreen(Origen.X, Origen.Y, 0, 0, Me.PictureBox1.Size, CopyPixelOperation.SourceCopy)
            gr.Dispose()

            ' The old image is disposed only after the new one is assigned, so the PictureBox
            ' never shows a disposed image.
            Dim ImagenAnterior As Image = PictureBox1.Image
            PictureBox1.Image = myBitMap
            If ImagenAnterior IsNot Nothing Then ImagenAnterior.Dispose()
        Catch ex As Exception
        End Try
        Me.Cursor = Cursors.Arrow
    End Sub

    Public Sub DibujarTodo()
        ' Same path as the zoom-extend icon: fits the view to all visible objects, records it in
        ' the history and draws.
        Me.Ico_ZoomExtend_Click(Nothing, Nothing)
    End Sub

    Public Sub Finalizar()
        ContextoGL.EliminarOpenGL()
    End Sub

    Public Sub EliminarObjeto(ByVal key As String)
        If mvar_ObjectsToDraw.ContainsKey(key) Then
            mvar_ObjectsToDraw.Remove(key)
        End If
    End Sub

    Public Sub EliminarObjeto(ByVal keys As ArrayList)
        Dim eachkey As String
        ' Each key is turned into a string with ToString; keys not in the table are skipped.
        For Each key1 In keys
            eachkey = key1.ToString
            If mvar_ObjectsToDraw.ContainsKey(eachkey) Then
                mvar_ObjectsToDraw.Remove(eachkey)
            End If
        Next
    End Sub

    Private Sub Inicializar()
        Dim hDCAnterior As IntPtr = hDC
        ' A fresh device context is taken on every call, which happens on each Dibujar and each
        ' resize.
        hDC = User.GetDC(PictureBox1.Handle)
        ''::::: Iniciamos   el OPEGL::::
        ContextoGL.EnableOpenGL(hDC)
        ' EnableOpenGL has deleted the old context, so its device context can be released.
        If hDCAnterior <> IntPtr.Zero Then User.ReleaseDC(PictureBox1.Handle, hDCAnterior)
        Me.BringToFront()
        FrmZoom.Visible = False
        PictureBox1.BringToFront()
        Me.Show()
    End Sub

    Private Sub DibujarMalla()
        PonMallaAutomatica()
        Gl.glLineWidth(Me.Cuadricula.Grosor)

        ' A zero step would make the For loops below never end, so no grid is drawn in that case.
        If Me.Cuadricula.SepX = 0 Or Me.Cuadricula.SepY = 0 Then
            Exit Sub
        End If
        ' Limits from PonMallaAutomatica are whole multiples of SepX, so lines fall on round
        ' values and may lie beyond the view, where the projection clips them.
        For X As Double = Me.Cuadricula.Limites.Xmin To Me.Cuadricula.Limites.Xmax Step Me.Cuadricula.SepX

            Gl.glColor3f(Me.Cuadricula.ColorL.R / 255, Me.Cuadricula.ColorL.G / 255, Me.Cuadricula.ColorL.B / 255)
            Gl.glBegin(Gl.GL_LINE_LOOP)
            Gl.glVertex2f(X, Me.Cuadricula.Limites.Ymin)
            Gl.glVertex2f(X, Me.Cuadricula.Limites.Ymax)
            Gl.glEnd()
            Dim NCaracteres As String = ""
            ' Values above 1000 in absolute size are shown in scientific format to keep labels
            ' short; the degree sign is added in either case.
            If Math.Abs(X) > 1000 Then
                NCaracteres = Format(Math.Round(X, 3), "scientific") & "°"
            Else
                NCaracteres = Math.Round(X, 3).ToString & "°"
            End If
            ' X labels sit 2% of the view height above the bottom edge; with Ymin 10 and Alto 50
            ' they are placed at y = 11.
            ColocarTexto(NCaracteres, X, LimitesActuales.Ymin + LimitesActuales.Alto * 0.02)
        Next

        For Y As Double = Me.Cuadricula.Limites.Ymin To Me.Cuadricula.Limites.Ymax Step Me.Cuadricula.SepY

            Gl.glColor3f(Me.Cuadricula.ColorL.R / 255, Me.Cuadricula.ColorL.G / 255, Me.Cuadricula.ColorL.B / 255)
            Gl.glBegin(Gl.GL_LINE_LOOP)
            Gl.glVertex2f(Me.Cuadricula.Limites.Xmin, Y)
            Gl.glVertex2f(Me.Cuadricula.Limites.Xmax, Y)
            Gl.glEnd()
            Dim NCaracteres As String = ""
            If Math.Abs(Y) > 1000 Then
                NCaracteres = Format(Math.Round(Y, 3), "scientific") & "°"
            Else
                NCaracteres = Math.Round(Y, 3).ToString & "°"
            End If
            ' Y labels sit 2% of the view width right of the left edge, at the height of their
            ' line.
            ColocarTexto(NCaracteres, LimitesActuales.Xmin + LimitesActuales.Ancho * 0.02, Y)
        Next

    End Sub

    ''' <summary>
    ''' The raster position goes through the current projection, so labels are placed in map units;
    ''' a position outside the view is invalid in GL and its text is not drawn.
    ''' </summary>
    Private Sub ColocarTexto(ByVal Texto As String, ByVal xText As Single, ByVal yText As Single)
        Dim Caracteres() As Integer


        Caracteres = RegresaCaracter(Texto)
        Gl.glColor3f(CSng(Me.ForeColor.R / 255), CSng(Me.ForeColor.G / 255), CSng(Me.ForeColor.B / 255))
        Gl.glRasterPos2f(xText, yText)

        ' glutBitmapCharacter moves the raster position after each character, so the codes are
        ' drawn one after another along the line.
        For i As Integer = 1 To Caracteres.Length
            Glut.glutBitmapCharacter(Glut.GLUT_BITMAP_HELVETICA_12, Caracteres(i - 1))
        Next
    End Sub

    ''' <summary>
    ''' Asc gives each character's code in the current ANSI code page; an empty string yields an
    ''' empty array and no text.
    ''' </summary>
    Private Function RegresaCaracter(ByVal Texto As String) As Integer()
        Dim CArray() As Char = Texto.ToCharArray()
        Dim Enteros(Texto.Length - 1) As Integer
        Dim Contador As Integer = 0
        For Each Elemento As Char In CArray
            Enteros(Contador) = Asc(Elemento)
            Contador += 1
        Next
        Return Enteros
    End Function

    Private Sub DibujarObjetos(ByVal modoDibujo As Integer)

        ' Only shapes receive i, and it stays 1; images and rasters receive 0.
        Dim i As Integer = 1
        Dim Entrada As DictionaryEntry, ObjetoADibujar As IDibujo
        RegSelect = New ClaseSeleccion()
        ' Three passes by type put images at the bottom, rasters over them and shapes on top; an
        ' object of any other type is not drawn, and hidden objects are skipped in every pass.
        For Each Entrada In mvar_ObjectsToDraw
            ObjetoADibujar = Entrada.Value
            If ObjetoADibujar.Tipo = TipoObjeto.Imagen And ObjetoADibujar.Visible Then
                ObjetoADibujar.Dibujate(PictureBox1.Width, PictureBox1.Height, LimitesActuales, modoDibujo, Entrada.Key, 0, RegSelect)
            End If   ''Dibuja Imagenes
        Next
        For Each Entrada In mvar_ObjectsToDraw
            ObjetoADibujar = Entrada.Value
            If ObjetoADibujar.Tipo = TipoObjeto.Raster And ObjetoADibujar.Visible Then
                ObjetoADibujar.Dibujate(PictureBox1.Width, PictureBox1.Height, LimitesActuales, modoDibujo, Entrada.Key, 0, RegSelect)
            End If  ''Dibuja raster
        Next
        For Each Entrada In mvar_ObjectsToDraw
            ObjetoADibujar = Entrada.Value
            If ObjetoADibujar.Tipo = TipoObjeto.Shape And ObjetoADibujar.Visible Then
                ObjetoADibujar.Dibujate(PictureBox1.Width, PictureBox1.Height, LimitesActuales, modoDibujo, Entrada.Key, i, RegSelect)
            End If  ''Dibuja shapes
        Next

    End Sub


    Private Sub PonMallaAutomatica()
        Dim xMin, xMax, yMin, yMax As Double
        Dim SepX, SepY As Double, ExpX, ExpY As Integer
        Dim XInicial, XFinal, YInicial, YFinal As Integer
        ' The range is shifted to start at zero, so the spacing chosen by LimGraf depends only on
        ' the width and height of the view.
        xMin = 0 : xMax = LimitesActuales.Xmax - LimitesActuales.Xmin
        yMin = 0 : yMax = LimitesActuales.Ymax - LimitesActuales.Ymin
        Graficas.LimGraf(xMin, xMax, ExpX, SepX)
        Graficas.LimGraf(yMin, yMax, ExpY, SepY)

        'Estos dos, para encontrar la malla automática
        XInicial = CInt(Int(LimitesActuales.Xmin / SepX))
        XFinal = CInt(Int(LimitesActuales.Xmax / SepX)) + 1
        xMin = XInicial * SepX
        xMax = XFinal * SepX

        YInicial = CInt(Int(LimitesActuales.Ymin / SepY))
        ' CInt rounds to the nearest integer here; with Ymax 5.1 and SepY 2, CInt(2.55) is 3,
        ' YFinal is 4 and yMax is 8.
        YFinal = CInt(LimitesActuales.Ymax / SepY) + 1
        yMin = YInicial * SepY
        yMax = YFinal * SepY

        ''hay que definir las nuevas coordenadas del mapa, nadamas para ponerle color

        mvar_Malla.Limites = New BoundingBox(xMin, xMax, yMin, yMax)
        mvar_Malla.SepX = CSng(SepX)
        mvar_Malla.SepY = CSng(SepY)
        ' Color and width are fixed here, overriding anything set through Cuadricula.
        mvar_Malla.ColorL = Color.Gray
        mvar_Malla.Grosor = 1
    End Sub

    Private Sub pickDibujos(ByVal xMouse As Integer, ByVal yMouse As Integer)
        ' glGetIntegerv fills x, y, width and height of the viewport; viewport(3) is its height.
        Dim viewport(0 To 4) As Integer
        Dim nHits As Integer, pickBuff(0 To pickBuffSize) As Integer
        ' The buffer must be registered before entering GL_SELECT, or select mode has nowhere to
        ' store hits.
        Gl.glSelectBuffer(pickBuffSize, pickBuff)
        Gl.glRenderMode(Gl.GL_SELECT)

        Gl.glInitNames()
        Gl.glMatrixMode(Gl.GL_PROJECTION)
        Gl.glPushMatrix()
        Gl.glLoadIdentity()
        Gl.glGetIntegerv(Gl.GL_VIEWPORT, viewport)
        ' Window y grows downward and GL y upward, so y is flipped with the viewport height; the
        ' pick region is 5 by 5 pixels around the click.
        Glu.gluPickMatrix(xMouse, viewport(3) - yMouse, 5, 5, viewport)

        ' Multiplied after the pick matrix, the usual projection is narrowed to the small region
        ' around the click.
        Glu.gluOrtho2D(mvar_LimitesActuales.Xmin, mvar_LimitesActuales.Xmax, mvar_LimitesActuales.Ymin, mvar_LimitesActuales.Ymax)

        ' In select mode nothing is drawn; each object passes names that RegSelect can later turn
        ' back into a layer and item.
        DibujarObjetos(Gl.GL_SELECT)

        Gl.glMatrixMode(Gl.GL_PROJECTION)
        Gl.glPopMatrix()

        Gl.glFlush()

        ' Going back to GL_RENDER returns the hit count; GL returns a negative count when the
        ' buffer overflows, and ProcessPick then reads no records.
        nHits = Gl.glRenderMode(Gl.GL_RENDER)
        ' The y given here is already flipped to GL orientation; ProcessPick flips it back.
        ProcessPick(nHits, pickBuff, xMouse, viewport(3) - yMouse)
    End Sub

    ''' <summary>
    ''' Each hit record is the number of names, the minimum and maximum depth, then the names. Every
    ''' name becomes a layer key and item id through RegSelect; records without names, as images and
    ''' grids leave, add nothing. x and y are window coordinates with y growing upward.
    ''' </summary>
    Private Sub ProcessPick(ByVal nHits As Integer, ByVal pickBuff() As Integer, ByVal x As Integer, ByVal y As Integer)
        Dim Seleccion As New List(Of ObjetosSelec)
        Dim Posicion As Integer = 0
        Dim Objeto As ObjetosSelec
        Dim Texto As String = ""
        ' Height - y undoes the GL flip, so PixToLog receives window coordinates and returns the
        ' logical point of the click.
        Dim Punto As PointF = PixToLog(x, PictureBox1.Height - y)
        For Hit As Integer = 1 To nHits
            For Nombre As Integer = 1 To pickBuff(Posicion)
                Objeto = New ObjetosSelec
                ' Names start three integers after the record's start; with Nombre from 1,
                ' Posicion + 2 + Nombre is the first name.
                RegSelect.ObtenerDatos(pickBuff(Posicion + 2 + Nombre), Objeto.Archivo, Objeto.IdObjeto)
                Objeto.Coordenadas = Punto
                Seleccion.Add(Objeto)
                Texto &= Objeto.Archivo & ": " & Objeto.IdObjeto & vbCrLf
            Next
            ' Skips the three header integers plus all names to reach the next record.
            Posicion += 3 + pickBuff(Posicion)
        Next
        mvar_ObjetosSeleccionados = Seleccion.ToArray()
        ' The box is shown only when MostrarInfo_ObjSelec is on and at least one name was hit.
        If mvar_MostrarInfo_ObjSel And Seleccion.Count > 0 Then
            MsgBox(Texto, MsgBoxStyle.Information, "Objetos seleccionados")
        End If
    End Sub

    Private Sub CtrMapa_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' The device context and GL context are rebuilt for the new size even when there is
        ' nothing to draw.
        Inicializar()
        If Me.mvar_ObjectsToDraw.Count > 0 Then
            Me.mvar_HistoriaZoom.Clear()
            ' Boxes in the history were fitted to the old picture size, so the history is cleared.
            Me.mvar_LimitesActuales.AjustaZoom(Me.PictureBox1.Width, Me.PictureBox1.Height)
            ' Assigning through the property fits the box to the new picture size again.
            Me.LimitesActuales = Me.mvar_LimitesActuales
            Dibujar()
        End If
    End Sub

    Private Sub PictureBox1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseClick
        ' The Window and Pan tools do nothing on click; MouseDown and MouseUp handle them.
        Select Case mvar_Zoom.EstadoZoom
            Case ClaseZoom.Val_EstadoZoom.Ninguno
                RaiseEvent PuntoClick(Me, e)
            Case ClaseZoom.Val_EstadoZoom.Seleccion
                pickDibujos(e.X, e.Y)
                RaiseEvent SeleccionarClick(Me, e)
        End Select
    End Sub


    Private Sub PictureBox1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseDown
        mvar_Down = True
        mvar_MouseInicialLocal = e.Location
        mvar_MouseInicial = PictureBox1.PointToScreen(e.Location)
        mvar_MouseFinal = mvar_MouseInicial
        ' The cursor stays on the picture until MouseUp lifts the confinement.
        Cursor.Clip = PictureBox1.RectangleToScreen(PictureBox1.ClientRectangle)
        ' The rubber band starts with zero size at the press point and grows on MouseMove.
        If mvar_Zoom.EstadoZoom = ClaseZoom.Val_EstadoZoom.Window Then
            Draw_WindowZoom()
            FrmZoom.Show()
        End If
    End Sub

    Private Sub PictureBox1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseMove
        ' Runs on every move whatever the tool, so CoordenadasLogicas always holds the last
        ' position over the picture.
        mvar_CoordenadasReales = PixToLog(e.X, e.Y)
        Label_XY.Text = "(X= " & mvar_CoordenadasReales.X & ", Y=" & mvar_CoordenadasReales.Y & ")"
        If mvar_Down And mvar_Zoom.EstadoZoom = ClaseZoom.Val_EstadoZoom.Window Then
            mvar_MouseFinal = PictureBox1.PointToScreen(e.Location)
            Draw_WindowZoom()
        End If
    End Sub

    Private Sub PictureBox1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseUp
        mvar_Down = False
        Dim EsquinaFinal As PointF, EsquinaInicial As PointF
        Dim MaxLon As Double, MinLon As Double, MaxLat As Double, MinLat As Double
        Dim Inicio As PointF
        Dim Fin As PointF
        Dim DX, DY As Double

        ' An empty rectangle lifts the confinement set in MouseDown.
        Cursor.Clip = New Rectangle()
        Select Case mvar_Zoom.EstadoZoom
            Case ClaseZoom.Val_EstadoZoom.Window
                ' The two corners can be dragged in any direction; Min and Max put them in order.
                EsquinaFinal = PixToLog(e.X, e.Y)
                EsquinaInicial = PixToLog(mvar_MouseInicialLocal.X, mvar_MouseInicialLocal.Y)
                MinLon = Math.Min(EsquinaInicial.X, EsquinaFinal.X)
                MaxLon = Math.Max(EsquinaInicial.X, EsquinaFinal.X)
                MinLat = Math.Min(EsquinaInicial.Y, EsquinaFinal.Y)
                MaxLat = Math.Max(EsquinaInicial.Y, EsquinaFinal.Y)

                ' Assigned through the property so the box is fitted to the picture's aspect
                ' before drawing.
                Me.LimitesActuales = New BoundingBox(MinLon, MaxLon, MinLat, MaxLat)
                FrmZoom.Close()
                Dibujar()
                ' The view is recorded through ClonaObjeto because the pan branch changes
                ' mvar_LimitesActuales in place.
                Me.LLenarHistoriaZoom(ClonaObjeto(Of BoundingBox)(Me.mvar_LimitesActuales))
            Case ClaseZoom.Val_EstadoZoom.Pan
                Fin = PixToLog(e.X, e.Y)
                Inicio = PixToLog(mvar_MouseInicialLocal.X, mvar_MouseInicialLocal.Y)
                ' DX and DY are the drag length in map units; subtracting them makes the map
                ' follow the mouse, for example dragging right by 2 units moves Xmin from 0 to -2.
                ' Pan adds no history entry.
                DX = Fin.X - Inicio.X
                DY = Fin.Y - Inicio.Y

                ''this is used to drag the map with the mouse
                Me.mvar_LimitesActuales.Xmin -= DX
                Me.mvar_LimitesActuales.Ymax -= DY
                Me.mvar_LimitesActuales.Xmax -= DX
                Me.mvar_LimitesActuales.Ymin -= DY
                Dibujar()
        End Select

    End Sub

    Private Sub LLenarHistoriaZoom(ByVal Valor As BoundingBox)
        mvar_HistoriaZoom.Add(Valor)
        Try
            ' Only the last 10 views are kept; the newest, now on screen, stays last.
            If mvar_HistoriaZoom.Count > 10 Then mvar_HistoriaZoom.RemoveRange(0, mvar_HistoriaZoom.Count - 10)
        Catch ex As Exception
        End Try
    End Sub

    '' PRUEBA
    Private Sub CtrMapa_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseWheel
        Dim Factor As Double
        ' The center is rounded to Single; dividing the width by 1.2 turns a width of 10 into
        ' about 8.33, and dividing by 0.8 turns it into 12.5.
        Dim Centro As New PointF(CSng(mvar_LimitesActuales.Xmin + mvar_LimitesActuales.Xmax) / 2, _
                                          CSng(mvar_LimitesActuales.Ymin + mvar_LimitesActuales.Ymax) / 2)
        ' Any positive delta zooms in by 1.2 and anything else, including 0, zooms out.
        If e.Delta > 0 Then Factor = 1.2 Else Factor = 0.8
        Dim Xmin As Double = Centro.X - mvar_LimitesActuales.Ancho / Factor / 2
        Dim Xmax As Double = Centro.X + mvar_LimitesActuales.Ancho / Factor / 2
        Dim Ymin As Double = Centro.Y - mvar_LimitesActuales.Alto / Factor / 2
        Dim Ymax As Double = Centro.Y + mvar_LimitesActuales.Alto / Factor / 2
        ' Set through the property so the box is refitted; wheel zoom adds no history entry.
        Me.LimitesActuales = New BoundingBox(Xmin, Xmax, Ymin, Ymax)

        Me.Dibujar()
    End Sub

    ''' <summary>
    ''' Same behavior as the control-level wheel handler, for wheel events raised on the picture
    ''' itself.
    ''' </summary>
    Private Sub PictureBox1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBox1.MouseWheel
        Dim Factor As Double
        Dim Centro As New PointF(CSng(mvar_LimitesActuales.Xmin + mvar_LimitesActuales.Xmax) / 2, _
                                          CSng(mvar_LimitesActuales.Ymin + mvar_LimitesActuales.Ymax) / 2)
        If e.Delta > 0 Then Factor = 1.2 Else Factor = 0.8
        Dim Xmin As Double = Centro.X - mvar_LimitesActuales.Ancho / Factor / 2
        Dim Xmax As Double = Centro.X + mvar_LimitesActuales.Ancho / Factor / 2
        Dim Ymin As Double = Centro.Y - mvar_LimitesActuales.Alto / Factor / 2
        Dim Ymax As Double = Centro.Y + mvar_LimitesActuales.Alto / Factor / 2
        Me.LimitesActuales = New BoundingBox(Xmin, Xmax, Ymin, Ymax)

        Me.Dibujar()
    End Sub
    ''' <summary>
    ''' Works in screen coordinates; FrmZoom is placed at the top-left corner of the drag and sized
    ''' to it in either direction.
    ''' </summary>
    Private Sub Draw_WindowZoom()
        Dim P1 As Point, P2 As Point
        P2.X = Math.Min(mvar_MouseInicial.X, mvar_MouseFinal.X)
        P2.Y = Math.Min(mvar_MouseInicial.Y, mvar_MouseFinal.Y)
        P1.X = Math.Max(mvar_MouseInicial.X, mvar_MouseFinal.X)
        P1.Y = Math.Max(mvar_MouseInicial.Y, mvar_MouseFinal.Y)
        FrmZoom.Location = P2
        FrmZoom.Width = Math.Abs(mvar_MouseFinal.X - mvar_MouseInicial.X)
        FrmZoom.Height = Math.Abs(mvar_MouseFinal.Y - mvar_MouseInicial.Y)
        FrmZoom.BringToFront()
    End Sub

    Private Sub Ico_ZoomWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ico_ZoomWindow.Click
        mvar_Zoom.EstadoZoom = ClaseZoom.Val_EstadoZoom.Window
        PictureBox1.Cursor = Cursors.Default
    End Sub
    Private Sub Ico_ZoomPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ico_ZoomPrevious.Click
        Dim n As Integer
        n = mvar_HistoriaZoom.Count
        If n > 1 Then
            ' The last history entry is the current view, so n - 2 is the previous one; with [A,
            ' B, C] the view becomes B and the list becomes [A, B].
            Me.mvar_LimitesActuales.Iguala(DirectCast(mvar_HistoriaZoom.Item(n - 2), BoundingBox))
            Me.mvar_HistoriaZoom.RemoveAt(mvar_HistoriaZoom.Count - 1)
            Dibujar()
        End If
    End Sub

    Private Sub Ico_ZoomExtend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ico_ZoomExtend.Click
        ' If no object is visible, the Null box from LimitesDibujo is what gets fitted and drawn.
        Me.LimitesActuales = Me.LimitesDibujo
        Me.LLenarHistoriaZoom(ClonaObjeto(Of BoundingBox)(mvar_LimitesActuales))
        Dibujar()
    End Sub

    Private Sub Ico_Pan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ico_Pan.Click
        mvar_Zoom.EstadoZoom = ClaseZoom.Val_EstadoZoom.Pan
        Dim myCursor As New Cursor(My.Resources.Pan.Handle)
        PictureBox1.Cursor = Cursors.SizeAll
    End Sub

    Private Sub Ico_Puntero_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ico_Puntero.Click
        mvar_Zoom.EstadoZoom = ClaseZoom.Val_EstadoZoom.Ninguno
        PictureBox1.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Linear pixel-to-map conversion; using Width - 1 maps pixel 0 to Xmin and the last pixel to
    ''' Xmax, so with Width 101 and X from 0 to 10, pixel 50 gives 5.
    ''' </summary>
    Private Function PixToLog(ByVal i As Integer, ByVal j As Integer) As PointF
        Dim p0 As New PointF

        p0.X = CSng(mvar_LimitesActuales.Xmin + i / (PictureBox1.Width - 1) * (mvar_LimitesActuales.Xmax - mvar_LimitesActuales.Xmin))
        ' j is flipped because window y grows downward: j = 0 gives Ymax and j = Height - 1 gives
        ' Ymin.
        p0.Y = CSng(mvar_LimitesActuales.Ymin + ((PictureBox1.Height - j - 1) / (PictureBox1.Height - 1)) * (mvar_LimitesActuales.Ymax - mvar_LimitesActuales.Ymin))
        Return p0
    End Function

    Private Sub Ico_Seleccion_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Ico_Seleccion.Click
        Dim myCursor As New Cursor(My.Resources.HandCursor.Handle)
        ' In this state a click runs pickDibujos and then raises SeleccionarClick instead of
        ' PuntoClick.
        mvar_Zoom.EstadoZoom = ClaseZoom.Val_EstadoZoom.Seleccion
        PictureBox1.Cursor = Cursors.Hand
    End Sub

End Class
