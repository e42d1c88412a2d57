' Defines an image layer that draws in an OpenGL map view, plus selection bookkeeping and small
' property holders. DibImagen turns a bitmap into bottom-up RGBA bytes once, at construction. Each
' Dibujate call then records the current world window and viewport size, sets the pixel zoom for
' that window, and places the raster origin at the image's lower-left corner before drawing.
' ClaseSeleccion keeps an ordered list of EspecifSeleccion entries with running object totals, so
' one global object number can be split back into a drawing key and a local number. ClaseGenerales
' and ClaseZoom only hold or stub property values.
Imports WELTEZO.FileTypes.Enumeraciones
Imports Crisis.Geometry
Imports Tao.OpenGl
Imports System.ComponentModel

'------------------------
'Clase ClaseGenerales
'---------------------

Public Class ClaseGenerales
    ''' <summary>
    ''' Marked obsolete as an error, so any code that still reads or writes it fails to compile; the
    ''' getter always returns white and the setter discards its value.
    ''' </summary>
    <Obsolete("Reemplace este método por Me.BackColor", True)>
    Property ColorFondo()
        Get
            Return System.Drawing.Color.White
        End Get
        Set(ByVal value)

        End Set
    End Property

    ''' <summary>
    ''' Same as ColorFondo: using it is a compile-time error, the getter gives a fixed white and the
    ''' setter ignores its value.
    ''' </summary>
    <Obsolete("Reemplace este método por Me.ForeColor", True)>
    Property ColorText() As System.Drawing.Color
        Get
            Return Color.White
        End Get
        Set(ByVal value As Color)

        End Set
    End Property
End Class


''' <summary>
''' Image layer whose pixels are fixed at construction; the colour structure, line colour and line
''' width are fixed values whose setters do nothing.
''' </summary>
<Serializable()>
Friend Class DibImagen : Implements IDibujo

    Private mvarKey As String
    Private mvarHeight As Integer
    Private mvarWidth As Integer
    ''' <summary>
    ''' Holds the pixel counts Nx and Ny and the world box the image covers; Dibujate reads Xlo and
    ''' Ylo as the lower-left anchor and Dx and Dy as the cell size.
    ''' </summary>
    Private mvarLimites As WELTEZO.FileTypes.GridHeader
    Private mvarVisible As Boolean = True
    ''' <summary>
    ''' RGBA bytes, four per pixel, with rows ordered bottom to top as glDrawPixels reads them.
    ''' </summary>
    Private mvarColores() As Byte
    ''' <summary>
    ''' Window from the latest Dibujate call; SetRasterPosition, LogToPix and PixToLog read it, so
    ''' they only give meaningful results after a draw.
    ''' </summary>
    Private mvarLimitesActuales As Crisis.Geometry.BoundingBox

    ''' <summary>
    ''' Any failure while loading or converting is shown in a message box and then rethrown, so no
    ''' object without pixels or limits is created.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal pathArchivo As String, ByVal Limites As BoundingBox)
        Try
            Dim bm As Bitmap

            bm = New Bitmap(pathArchivo)
            mvarColores = BMPToByteArray(bm)
            mvarKey = key
            ' Nx and Ny come from the bitmap size, so the grid size always matches the pixel count
            ' in mvarColores.
            mvarLimites = New WELTEZO.FileTypes.GridHeader(bm.Width, bm.Height, Limites.Xmin, Limites.Xmax, Limites.Ymin, Limites.Ymax)
            bm.Dispose()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The caller's bitmap is converted but not disposed here, so the caller still owns it.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal bm As System.Drawing.Bitmap, ByVal Limites As BoundingBox)
        Try
            mvarColores = BMPToByteArray(bm)
            mvarLimites = New WELTEZO.FileTypes.GridHeader(bm.Width, bm.Height, Limites.Xmin, Limites.Xmax, Limites.Ymin, Limites.Ymax)
            mvarKey = key
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    <Description("Determina si el objeto admite cambios en su estructura de colores")>
    ReadOnly Property AdmiteCambioDeColores() As Boolean Implements IDibujo.AdmiteCambioDeColores
        Get

            Return False

        End Get
    End Property

    <Browsable(False)>
    Property ColorLinea() As System.Drawing.Color Implements IDibujo.ColorLinea
        Get
            Return Color.Black
        End Get
        Set(ByVal value As Color)

        End Set
    End Property

    Public Sub Dibujate(ByVal width As Integer, ByVal height As Integer, ByVal zoom As Crisis.Geometry.BoundingBox, ByVal modo As Integer, ByVal Key As String, ByRef IdAcum As Integer, ByRef RegSelect As WELTEZO.Mapa.ClaseSeleccion) Implements IDibujo.Dibujate
        Dim myPixelZoomX As Single
        Dim myPixelZoomY As Single

        ' Records the current window and viewport size, because SetRasterPosition and LogToPix use
        ' them later in this same call.
        mvarLimitesActuales = New BoundingBox()
        mvarLimitesActuales.Iguala(zoom)

        mvarHeight = height
        mvarWidth = width

        ' Blending uses each pixel's alpha byte, so transparent pixels leave what is already drawn
        ' visible underneath.
        Gl.glEnable(Gl.GL_BLEND)
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)
        ' Rows are read byte-packed, with no padding expected between them.
        Gl.glPixelStorei(Gl.GL_UNPACK_ALIGNMENT, 1)

        ' Screen pixels per image pixel are the cell size times viewport pixels per world unit;
        ' for example Dx = 10, width = 800 and Ancho = 4000 give 10 * 800 / 4000 = 2.
        myPixelZoomX = mvarLimites.Dx * width / zoom.Ancho
        myPixelZoomY = mvarLimites.Dy * height / zoom.Alto


        Gl.glPixelZoom(myPixelZoomX, myPixelZoomY)
        ' Must run after glPixelZoom and before glDrawPixels; it sets the lower-left corner from
        ' which the image grows up and to the right.
        SetRasterPosition(mvarLimites.Xlo, mvarLimites.Ylo)
        Gl.glDrawPixels(mvarLimites.Nx, mvarLimites.Ny, Gl.GL_RGBA, Gl.GL_UNSIGNED_BYTE, mvarColores)
        Gl.glEnd()

        Gl.glDisable(Gl.GL_BLEND)

    End Sub

    <Browsable(False)>
    Property EstructuraColor() As Crisis.Graph2.ColorStructure Implements IDibujo.EstructuraColor
        Get
            Return Crisis.Graph2.ColorStructure.CapraTopoStructure
        End Get
        Set(ByVal value As Crisis.Graph2.ColorStructure)

        End Set
    End Property

    <Browsable(False)>
    Property GrosorLinea() As Single Implements IDibujo.GrosorLinea
        Get
            Return 1
        End Get
        Set(ByVal value As Single)

        End Set
    End Property

    <Browsable(False)>
    <Description("Límites del dibujo")>
    Property Limites() As Crisis.Geometry.BoundingBox Implements IDibujo.Limites
        Get
            Return mvarLimites.ToBoundingBox
        End Get
        Set(ByVal newVal As Crisis.Geometry.BoundingBox)
            ' Keeps the pixel counts and replaces only the world box, so the same pixels are
            ' stretched over the new area on the next draw.
            mvarLimites = New WELTEZO.FileTypes.GridHeader(mvarLimites.Nx, mvarLimites.Ny, newVal)
        End Set
    End Property

    Public Sub RegeneraColores() Implements IDibujo.RegeneraColores

    End Sub

    <Description("Tipo de objeto a dibujar")>
    ReadOnly Property Tipo() As WELTEZO.Mapa.TipoObjeto Implements IDibujo.Tipo
        Get
            Return TipoObjeto.Imagen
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

    <Description("Determina si el objeto admite cambio de límites")>
    ReadOnly Property AdmiteCambioDeLimites() As Boolean Implements IDibujo.AdmiteCambioDeLimites
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Walks bitmap rows from last to first because Bitmap row 0 is the top, while glDrawPixels
    ''' fills from the bottom. For a 2x2 bitmap the byte order is pixel (0,1), (1,1), (0,0), (1,0),
    ''' each written as R, G, B, A.
    ''' </summary>
    Private Function BMPToByteArray(ByVal bm As Bitmap) As Byte()
        Dim vectColores() As Byte
        Dim longitud As Int32

        longitud = bm.Width * bm.Height * 4
        ReDim vectColores(longitud - 1)

        Dim apos As Integer = 0
        Dim fila As Integer
        Dim columna As Integer
        Dim unColor As Color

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

    ''' <summary>
    ''' A glRasterPos outside the window makes the raster position invalid, and glDrawPixels then
    ''' draws nothing. For an outside anchor, the position is therefore first set at the window
    ''' centre, where it is valid, and then moved by the pixel distance to the anchor.
    ''' </summary>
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


        If Not mvarLimitesActuales.Inside(New PointType(X, Y, 0.0#)) Then

            'Debemos poner el raster posistion dentro del viewport
            centroPantalla = New PointF
            centroPantalla.X = (mvarLimitesActuales.Xmin + mvarLimitesActuales.Xmax) / 2
            centroPantalla.Y = (mvarLimitesActuales.Ymin + mvarLimitesActuales.Ymax) / 2
            Gl.glRasterPos2d(centroPantalla.X, centroPantalla.Y)

            ReDim offsets(3)
            ' Reads the centre in window pixels; only elements 0 and 1 are used.
            Gl.glGetFloatv(Gl.GL_CURRENT_RASTER_POSITION, offsets)
            punto = LogToPix(X, Y)
            offsetInPix = New PointF
            offsetInPix.X = punto.X - offsets(0)
            ' LogToPix counts Y down from the top, so subtracting it from mvarHeight gives GL's
            ' bottom-up window Y.
            offsetInPix.Y = mvarHeight - punto.Y - offsets(1)

            ReDim bitmap(0)
            ' A zero-size bitmap draws nothing, but its move arguments shift the raster position,
            ' which stays valid even when it lands off screen.
            Gl.glBitmap(0, 0, 0, 0, offsetInPix.X, offsetInPix.Y, bitmap)
            Gl.glGetFloatv(Gl.GL_CURRENT_RASTER_POSITION, offsets)
            horizontalOffsetPix = offsets(0) - punto.X
            verticalOffsetPix = offsets(1) - (mvarHeight - punto.Y)

        Else

            Gl.glRasterPos2d(X, Y)

        End If

    End Sub

    ''' <summary>
    ''' Inverse of LogToPix: pixel (0,0) is the top-left corner at (Xmin, Ymax). With width 101 and
    ''' X running from 0 to 1000, column 50 maps to X = 500.
    ''' </summary>
    Private Function PixToLog(ByVal i As Integer, ByVal j As Integer) As PointF

        PixToLog = New PointF
        PixToLog.X = CSng(mvarLimitesActuales.Xmin + i / (mvarWidth - 1) * (mvarLimitesActuales.Xmax - mvarLimitesActuales.Xmin))
        PixToLog.Y = CSng(mvarLimitesActuales.Ymin + (mvarHeight - j - 1) / (mvarHeight - 1) * (mvarLimitesActuales.Ymax - mvarLimitesActuales.Ymin))

    End Function

    ''' <summary>
    ''' (Xmin, Ymax) maps to pixel (0, 0) and (Xmax, Ymin) to (width-1, height-1); points outside
    ''' the window give negative or larger values and are not clipped.
    ''' </summary>
    Private Function LogToPix(ByVal X As Single, ByVal Y As Single) As PointF
        LogToPix = New PointF
        LogToPix.X = (X - mvarLimitesActuales.Xmin) / (mvarLimitesActuales.Xmax - mvarLimitesActuales.Xmin) * (mvarWidth - 1)
        LogToPix.Y = (mvarLimitesActuales.Ymax - Y) / (mvarLimitesActuales.Ymax - mvarLimitesActuales.Ymin) * (mvarHeight - 1)
    End Function

    Public Property Key() As String Implements IDibujo.Key
        Get
            Return mvarKey
        End Get
        Set(ByVal value As String)
            mvarKey = value
        End Set
    End Property

End Class

''' <summary>
''' Maps one running selection number, counted across all registered drawings, back to a drawing key
''' and a number local to that drawing.
''' </summary>
Public Class ClaseSeleccion

    Private mvar_Reg As New ArrayList

    Public Sub New()
        ' Sentinel entry with zero objects at index 0; ObtenerDatos relies on it, because a
        ' positive number can never match this entry, so Reg(i - 2) never goes below index 0.
        mvar_Reg.Add(New EspecifSeleccion)
    End Sub

    Private ReadOnly Property Reg(ByVal Id As Integer) As EspecifSeleccion
        Get
            Return CType(mvar_Reg(Id), EspecifSeleccion)
        End Get
    End Property

    Private Property Reg() As ArrayList
        Get
            Return mvar_Reg
        End Get
        Set(ByVal Value As ArrayList)
            mvar_Reg = Value
        End Set
    End Property

    Public Sub AgregarRegistro(ByVal Key As String, ByVal NumObjetos As Integer)
        'Parámetros:
        '   Key (string): Identificador del dibujo (la key que identifica al dibujo agregado)
        '   NumOblejtos : Número de objetos selecionables que contiene ese dibujo
        ' ( para cada objeto debe haber un AgregarRegistro, la coincidencia de las keys del dibujo y del registro
        '  es responsabilidad del desarrollador)

        Dim regAux As EspecifSeleccion
        Dim i As Integer

        regAux = New EspecifSeleccion
        regAux.Key = Key
        regAux.NumObjetos = NumObjetos
        mvar_Reg.Add(regAux)

        ' The new entry is already appended, so this sums NumObjetos over every entry including
        ' itself, making AcumObjetos the total through this drawing; registering A with 3 and then
        ' B with 5 gives totals 3 and 8.
        For i = 1 To Me.Reg.Count
            mvar_Reg.Item(mvar_Reg.Count - 1).AcumObjetos += Me.Reg(i - 1).NumObjetos
        Next

    End Sub

    Public Sub ObtenerDatos(ByVal Id_Gral As Integer, ByRef Key As String, ByRef Id_Particular As Integer)
        'Parametros:
        '   Id_Gral: Identificador absoluto del objeto seleccionado (entra)
        '   Key: Identificador del objeto al cual pertenece el objeto seleccionado (sale)
        '   Id_particular: Identificador específico del objeto seleccionado dentro de la clase a la que pertenece (sale)

        Dim i As Integer

        ' Scans the entries in order for the first total at or above Id_Gral and subtracts the
        ' previous total. With totals 0, 3 and 8, Id_Gral 5 stops at the third entry and gives 5 -
        ' 3 = 2. A number above the last total matches nothing and leaves Key and Id_Particular as
        ' the caller passed them.
        If Id_Gral > 0 Then
            For i = 1 To Reg.Count
                If Id_Gral <= Reg(i - 1).AcumObjetos Then
                    Key = Reg(i - 1).Key
                    Id_Particular = Id_Gral - Reg(i - 2).AcumObjetos
                    Exit For
                End If
            Next
        Else
            ' Zero or a negative number is treated as no selection.
            Key = ""
            Id_Particular = 0
        End If

    End Sub

End Class

Public Class EspecifSeleccion
    Private mvar_Key As String
    Private mvar_NumObjetos As Int32 = 0
    ''' <summary>
    ''' Running total of NumObjetos from the first registered entry through this one, filled in by
    ''' AgregarRegistro.
    ''' </summary>
    Private mvar_AcumObjetos As Int32 = 0

    Public Property Key() As String
        Get
            Return mvar_Key
        End Get
        Set(ByVal Value As String)
            mvar_Key = Value
        End Set
    End Property

    Public Property NumObjetos() As Integer
        Get
            Return mvar_NumObjetos
        End Get
        Set(ByVal Value As Integer)
            mvar_NumObjetos = Value
        End Set
    End Property

    Public Property AcumObjetos() As Integer
        Get
            Return mvar_AcumObjetos
        End Get
        Set(ByVal Value As Integer)
            mvar_AcumObjetos = Value
        End Set
    End Property

End Class


''' <summary>
''' Only stores an enable flag and the current interaction mode; no method here acts on them.
''' </summary>
Public Class ClaseZoom
    Private mvar_Habilitar As Boolean
    Private mvar_PictureBox As New PictureBox

    Public Enum Val_EstadoZoom
        Ninguno
        Window
        Pan
        ScrollRoll
        Seleccion
    End Enum
    Private mvar_EstadoZoom As Val_EstadoZoom

    Private HistoriaZoom As New ArrayList

    Public Property Habilitar() As Boolean
        Get
            Return mvar_Habilitar
        End Get
        Set(ByVal Value As Boolean)
            mvar_Habilitar = Value
        End Set
    End Property

    Public Property EstadoZoom() As Val_EstadoZoom
        Get
            Return mvar_EstadoZoom
        End Get
        Set(ByVal Value As Val_EstadoZoom)
            mvar_EstadoZoom = Value
        End Set
    End Property

End Class
