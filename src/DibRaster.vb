' Draws a gridded data set as a coloured raster in the OpenGL map view. A ColorStructure turns
' each cell's Z value into an RGBA colour, using the grid's own low-to-high Z range, and the bytes
' are kept in mvarColores. Drawing then scales and places those pixels the same way as the image
' layer, using the current zoom box. Colours are computed only in GeneraNuevoDeGRN, which both
' constructors call, so a structure set through EstructuraColor takes effect only after
' RegeneraColores.
Imports WELTEZO.FileTypes.Enumeraciones
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports System
Imports Tao.OpenGl
Imports System.ComponentModel

<Serializable()>
Friend Class DibRaster
    Implements IDibujo

    ''' <summary>
    ''' Kept so RegeneraColores can recolour the same grid; both constructors replace this initial
    ''' value.
    ''' </summary>
    Private mvarGRN As FileTypes.ModGRN = New FileTypes.ModGRN(0)
    Private mvarVisible As Boolean = True
    Private mvarLimites As FileTypes.GridHeader = New FileTypes.GridHeader
    Private mvarColores() As Byte
    Private mvarLimitesActuales As BoundingBox
    Private mvarHeight As Integer
    Private mvarWidth As Integer
    ''' <summary>
    ''' Set to True by GeneraNuevoDeGRN, which every constructor calls; it gates both the getter and
    ''' the setter of EstructuraColor.
    ''' </summary>
    Private mvarAdmiteCambioColores As Boolean = False
    Private mvarEstructuraDeColor As Crisis.Graph2.ColorStructure = Crisis.Graph2.ColorStructure.DefaultStructure()
    Private mvarKey As String

    Public Sub New(ByVal key As String, ByVal PathGRN As String, ByVal cs As ColorStructure)
        mvarVisible = True
        mvarKey = key
        mvarGRN = New FileTypes.ModGRN()
        mvarGRN.ReadGRNFromFile(PathGRN)
        GeneraNuevoDeGRN(mvarGRN, cs)
    End Sub


    Public Sub New(ByVal key As String, ByVal newGRN As FileTypes.ModGRN, ByVal cs As ColorStructure)
        mvarVisible = True
        mvarKey = key
        mvarGRN = newGRN
        GeneraNuevoDeGRN(newGRN, cs)
    End Sub

    ''' <summary>
    ''' Failures are shown in a message box and not rethrown; the flag and colour structure are
    ''' assigned before the steps that can fail.
    ''' </summary>
    Private Sub GeneraNuevoDeGRN(ByVal newGRN As FileTypes.ModGRN, ByVal cs As ColorStructure)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim longitud As Integer
        Dim valor As Double
        Dim unColor As Color

        Try
            mvarAdmiteCambioColores = True
            mvarEstructuraDeColor = cs
            ' Nx, Ny and the world box used for drawing come from the grid's own header.
            mvarLimites = newGRN.MyGridHeader.SuperClon
            longitud = 4 * newGRN.Nx * newGRN.Ny
            ReDim mvarColores(longitud - 1)
            i = 0
            ' Rows j = 1..Ny are written in order, with columns k = 1..Nx inside each row. Row 1
            ' therefore becomes the first row glDrawPixels draws, at the bottom next to Ylo. For
            ' Nx = 3, cell (k = 2, j = 2) starts at byte 4 * (3 + 1) = 16.
            For j = 1 To newGRN.Ny
                For k = 1 To newGRN.Nx
                    valor = CDbl(newGRN.GetZ(k, j))
                    ' The grid's high Z and then its low Z are passed, so each cell is coloured by
                    ' its place within the grid's own range.
                    unColor = cs.GetColor(valor, newGRN.Zhi, newGRN.Zlo)
                    mvarColores(i) = unColor.R
                    mvarColores(i + 1) = unColor.G
                    mvarColores(i + 2) = unColor.B
                    mvarColores(i + 3) = unColor.A
                    i += 4
                Next k
            Next j

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds every byte from the kept grid using the current structure; call it after setting
    ''' EstructuraColor.
    ''' </summary>
    Public Sub RegeneraColores() Implements IDibujo.RegeneraColores
        GeneraNuevoDeGRN(mvarGRN, mvarEstructuraDeColor)
    End Sub

    <Browsable(False)>
    Property ColorLinea() As System.Drawing.Color Implements IDibujo.ColorLinea
        Get
            Return Color.Transparent
        End Get
        Set(ByVal value As Color)

        End Set
    End Property

    Public Sub Dibujate(ByVal width As Integer, ByVal height As Integer, ByVal zoom As Crisis.Geometry.BoundingBox, ByVal modo As Integer, ByVal Key As String, ByRef IdAcum As Integer, ByRef RegSelect As WELTEZO.Mapa.ClaseSeleccion) Implements IDibujo.Dibujate
        Dim myPixelZoomX As Single
        Dim myPixelZoomY As Single

        mvarLimitesActuales = New BoundingBox()
        mvarLimitesActuales.Iguala(zoom)
        mvarHeight = height
        mvarWidth = width

        Gl.glEnable(Gl.GL_BLEND)
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)
        Gl.glPixelStorei(Gl.GL_UNPACK_ALIGNMENT, 1)

        ' Cell size times viewport pixels per world unit; for instance Dx = 25, width = 1000 and
        ' Ancho = 5000 give 5 screen pixels per cell.
        myPixelZoomX = mvarLimites.Dx * width / zoom.Ancho
        myPixelZoomY = mvarLimites.Dy * height / zoom.Alto

        Gl.glPixelZoom(myPixelZoomX, myPixelZoomY)
        ' The raster origin is the grid's lower-left corner, moved in from off screen when it lies
        ' outside the window.
        SetRasterPosition(mvarLimites.Xlo, mvarLimites.Ylo)
        Gl.glDrawPixels(mvarLimites.Nx, mvarLimites.Ny, Gl.GL_RGBA, Gl.GL_UNSIGNED_BYTE, mvarColores)
        Gl.glEnd()

        Gl.glDisable(Gl.GL_BLEND)
    End Sub

    <Browsable(False)>
    Property GrosorLinea() As Single Implements IDibujo.GrosorLinea
        Get
            Return 0.0
        End Get
        Set(ByVal value As Single)

        End Set
    End Property

    <Description("Límites del dibujo")>
    <Browsable(False)>
    Property Limites() As Crisis.Geometry.BoundingBox Implements IDibujo.Limites
        Get
            ' Bounds always come from the grid header; the setter ignores its value, in line with
            ' AdmiteCambioDeLimites returning False.
            Return mvarLimites.ToBoundingBox
        End Get
        Set(ByVal value As Crisis.Geometry.BoundingBox)

        End Set
    End Property

    <Description("Tipo de objeto a dibujar")>
    ReadOnly Property Tipo() As WELTEZO.Mapa.TipoObjeto Implements IDibujo.Tipo
        Get
            Return TipoObjeto.Raster
        End Get
    End Property

    <Description("Determina si el objeto estará visible o no")>
    Property Visible() As Boolean Implements IDibujo.Visible
        Get
            Return mvarVisible
        End Get
        Set(ByVal value As Boolean)
            mvarVisible = value
        End Set
    End Property

    Private Sub SetRasterPosition(ByVal X As Double, ByVal Y As Double)
        'Si el punto esta dentro del viewPort, simplemente hace un Gl.glRasterPos2d
        'En caso contrario lo coloca fuera de la pantalla desplazándolo con Gl.glBitmap

        Dim offsets As Single()
        Dim bitmap() As Byte
        Dim verticalOffsetPix As Single
        Dim horizontalOffsetPix As Single
        Dim punto As PointF
        Dim offsetInPix As PointF
        Dim centroPantalla As PointF


        ' A glRasterPos outside the window would invalidate the position, so it starts at the
        ' window centre and glBitmap shifts it by the pixel offset to the anchor.
        If Not mvarLimitesActuales.Inside(New PointType(X, Y, 0.0#)) Then

            'Debemos poner el raster posistion dentro del viewport
            centroPantalla = New PointF
            centroPantalla.X = (mvarLimitesActuales.Xmin + mvarLimitesActuales.Xmax) / 2
            centroPantalla.Y = (mvarLimitesActuales.Ymin + mvarLimitesActuales.Ymax) / 2
            Gl.glRasterPos2d(centroPantalla.X, centroPantalla.Y)

            ReDim offsets(3)
            Gl.glGetFloatv(Gl.GL_CURRENT_RASTER_POSITION, offsets)
            punto = LogToPix(X, Y)
            offsetInPix = New PointF
            offsetInPix.X = punto.X - offsets(0)
            ' Y from LogToPix grows downward, so it is flipped against mvarHeight into GL window
            ' coordinates.
            offsetInPix.Y = mvarHeight - punto.Y - offsets(1)

            ReDim bitmap(0)
            Gl.glBitmap(0, 0, 0, 0, offsetInPix.X, offsetInPix.Y, bitmap)
            Gl.glGetFloatv(Gl.GL_CURRENT_RASTER_POSITION, offsets)
            horizontalOffsetPix = offsets(0) - punto.X
            verticalOffsetPix = offsets(1) - (mvarHeight - punto.Y)

        Else

            Gl.glRasterPos2d(X, Y)

        End If

    End Sub

    ''' <summary>
    ''' Needs a viewport of at least 2 pixels in each direction, because the divisors are mvarWidth
    ''' - 1 and mvarHeight - 1.
    ''' </summary>
    Private Function PixToLog(ByVal i As Integer, ByVal j As Integer) As PointF

        PixToLog = New PointF
        PixToLog.X = CSng(mvarLimitesActuales.Xmin + i / (mvarWidth - 1) * (mvarLimitesActuales.Xmax - mvarLimitesActuales.Xmin))
        PixToLog.Y = CSng(mvarLimitesActuales.Ymin + (mvarHeight - j - 1) / (mvarHeight - 1) * (mvarLimitesActuales.Ymax - mvarLimitesActuales.Ymin))

    End Function

    ''' <summary>
    ''' Maps a world point to pixels with Y counted from the top; (Xmax, Ymin) gives (width-1,
    ''' height-1).
    ''' </summary>
    Private Function LogToPix(ByVal X As Single, ByVal Y As Single) As PointF
        LogToPix = New PointF
        LogToPix.X = (X - mvarLimitesActuales.Xmin) / (mvarLimitesActuales.Xmax - mvarLimitesActuales.Xmin) * (mvarWidth - 1)
        LogToPix.Y = (mvarLimitesActuales.Ymax - Y) / (mvarLimitesActuales.Ymax - mvarLimitesActuales.Ymin) * (mvarHeight - 1)
    End Function

    Private Function BMPToByteArray(ByVal bm As Bitmap) As Byte()
        Dim vectColores() As Byte
        Dim longitud As Int32

        longitud = bm.Width * bm.Height * 4
        ReDim vectColores(longitud - 1)

        Dim apos As Integer = 0
        Dim fila As Integer
        Dim columna As Integer
        Dim unColor As Color

        ' The bitmap's bottom row comes first, matching the bottom-up row order of glDrawPixels.
        For fila = bm.Height - 1 To 0 Step -1
            For columna = 0 To bm.Width - 1
                unColor = bm.GetPixel(columna, fila)
                vectColores(apos) = unColor.R
                vectColores(apos + 1) = unColor.G
                vectColores(apos + 2) = unColor.B
                vectColores(apos + 3) = unColor.A
                apos += 4
            Next
        Next

        Return vectColores

    End Function

    <Description("Determina si el objeto admite cambios en su estructura de colores")>
    ReadOnly Property AdmiteCambioDeColores() As Boolean Implements IDibujo.AdmiteCambioDeColores
        Get
            Return mvarAdmiteCambioColores
        End Get
    End Property

    <Browsable(False)>
    <Description("Estructura de colores para dibujar el mapa")>
    Property EstructuraColor() As Crisis.Graph2.ColorStructure Implements IDibujo.EstructuraColor
        Get
            ' Gives Nothing whenever colour changes are disabled.
            If mvarAdmiteCambioColores Then
                Return mvarEstructuraDeColor
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal value As Crisis.Graph2.ColorStructure)
            If mvarAdmiteCambioColores Then
                ' Only stores the structure; the drawn colours stay as they were until
                ' RegeneraColores runs.
                mvarEstructuraDeColor = value
            End If
        End Set
    End Property
#Region "Propiedades replicadas"

    <Description("Determina si el objeto admite cambio de límites")>
    ReadOnly Property AdmiteCambioDeLimites() As Boolean Implements IDibujo.AdmiteCambioDeLimites
        Get
            Return False
        End Get
    End Property

#End Region

    Public Property Key() As String Implements IDibujo.Key
        Get
            Return mvarKey
        End Get
        Set(ByVal value As String)
            mvarKey = value
        End Set
    End Property
End Class
