' Wraps one Poligono as an IDibujo drawable. The constructor chooses the colour structure and then
' calls GeneraNuevo, which stores the line style, copies the vertices into a list of PointF arrays
' and builds the bounding box. Dibujate walks that list and draws each array as a closed OpenGL
' outline. In selection mode it also pushes one GL name per outline and reports the count to
' RegSelect. IdAcum is passed ByRef so that numbering continues across objects drawn in sequence.
Imports System.ComponentModel
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports Tao.OpenGl

<Serializable()>
Friend Class DibPolygon
    Implements IDibujo

    Private mvarEstructuraColor As ColorStructure = ColorStructure.DefaultStructure
    Private mvarColorLinea As Color
    Private mvarVisible As Boolean
    Private mvarGrosorLinea As Single

    Private mvarLimites As BoundingBox
    Private mvarTipoShape As FileTypes.TiposShape
    Private mvarPoligonos As ArrayList = New ArrayList
    Private mvarKeyPolygon As String


    Public Sub New(ByVal key As String, ByVal Poligono As Crisis.Geometry.Poligono, ByVal ColorLinea As Color, ByVal GrosorLinea As Single, Optional ByVal EstructuraColor As Crisis.Graph2.ColorStructure = Nothing)
        ' Passing Nothing, or omitting the argument, falls back to the default colour structure.
        If EstructuraColor Is Nothing Then
            mvarEstructuraColor = Crisis.Graph2.ColorStructure.DefaultStructure()
        Else
            mvarEstructuraColor = EstructuraColor
        End If

        Me.mvarKeyPolygon = key
        GeneraNuevo(Poligono, ColorLinea, GrosorLinea)
    End Sub

    Private Sub GeneraNuevo(ByVal Poligono As Crisis.Geometry.Poligono, ByVal colorLinea As Color, ByVal grosorLinea As Single)
        Dim TmpMin As New Crisis.Geometry.PointType
        Dim TmpMax As New Crisis.Geometry.PointType
        ' Any exception here is shown in a message box and not rethrown. Fields assigned before
        ' the failing step keep their new values, and the rest keep their defaults.
        Try
            mvarVisible = True
            Me.mvarColorLinea = colorLinea
            Me.mvarGrosorLinea = grosorLinea
            mvarPoligonos = ObtenerPoligonos(Poligono)
            ' GetBounds takes the maximum point first and the minimum second. The BoundingBox
            ' constructor below then takes xmin, xmax, ymin, ymax in that order.
            Call Poligono.GetBounds(TmpMax, TmpMin, False)
            mvarLimites = New Crisis.Geometry.BoundingBox(TmpMin.x, TmpMax.x, TmpMin.y, TmpMax.y)
            mvarTipoShape = WELTEZO.FileTypes.TiposShape.Polygon
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error")
        End Try

    End Sub


    <Description("Color de la línea con que se dibujaran los objetos del Shape")> _
     Public Property ColorLinea() As Color Implements IDibujo.ColorLinea
        Get
            Return mvarColorLinea
        End Get
        Set(ByVal value As Color)
            mvarColorLinea = value
        End Set
    End Property


    <Description("Grosor de la línea con que se dibujaran los objetos del Shape")> _
    Public Property GrosorLinea() As Single Implements IDibujo.GrosorLinea
        Get
            Return mvarGrosorLinea
        End Get
        Set(ByVal value As Single)
            mvarGrosorLinea = value
        End Set
    End Property

    ''' <summary>
    ''' The setter discards its value, so bounds only come from the polygon. This matches
    ''' AdmiteCambioDeLimites returning False.
    ''' </summary>
    <Browsable(False)> _
    <Description("Límites gráficos del objeto")> _
     Public Property Limites() As BoundingBox Implements IDibujo.Limites
        Get
            Return mvarLimites
        End Get
        Set(ByVal value As BoundingBox)
        End Set
    End Property

    <Description("Tipo de objeto a dibujar")> _
    Public ReadOnly Property Tipo() As TipoObjeto Implements IDibujo.Tipo
        Get
            Return TipoObjeto.Shape
        End Get
    End Property

    <Description("Determina si el objeto estará visible o no")> _
     Public Property Visible() As Boolean Implements IDibujo.Visible
        Get
            Return mvarVisible
        End Get
        Set(ByVal value As Boolean)
            mvarVisible = value
        End Set
    End Property

    <Description("Determina si el objeto admite cambios en su estructura de colores")> _
   Public ReadOnly Property AdmiteCambioDeColores() As Boolean Implements IDibujo.AdmiteCambioDeColores
        Get
            Return True
        End Get
    End Property

    <Description("Determina si el objeto admite cambio de límites")> _
    Public ReadOnly Property AdmiteCambioDeLimites() As Boolean Implements IDibujo.AdmiteCambioDeLimites
        Get
            Return False
        End Get
    End Property

    <Description("La estructurea de colores que se usa para dibujar shapes calificados por atributo")> _
    <Browsable(False)> _
    Public Property EstructuraColor() As ColorStructure Implements IDibujo.EstructuraColor
        Get
            Return mvarEstructuraColor
        End Get
        Set(ByVal value As ColorStructure)
            mvarEstructuraColor = value
        End Set
    End Property

    Public Property Key() As String Implements IDibujo.Key
        Get
            Return mvarKeyPolygon
        End Get
        Set(newval As String)
            mvarKeyPolygon = newval
        End Set
    End Property



    ''' <summary>
    ''' Copies the 1-based Vertice list into a 0-based PointF array kept in slot 1 of a two-slot
    ''' jagged array; slot 0 is never used. For example, Nver = 4 gives indices 0..3 filled from
    ''' Vertice(1..4). With Nver = 0, ReDim produces an empty array.
    ''' </summary>
    Private Shared Function ObtenerPoligonos(ByVal Poligono As Crisis.Geometry.Poligono) As ArrayList
        Dim Poligonos()() As PointF
        Dim puntos() As PointF
        Dim L As Integer
        Dim arr As New ArrayList

        ReDim Poligonos(1)

        Try
            ReDim puntos(Poligono.Nver - 1)
            Poligonos(1) = puntos

            For L = 1 To Poligono.Nver
                Poligonos(1)(L - 1).X = Poligono.Vertice(L).x
                Poligonos(1)(L - 1).Y = Poligono.Vertice(L).y

            Next
        Catch ex As Exception

        End Try
        ' The returned list always holds exactly one entry, whether or not the copy loop finished,
        ' because the Catch is empty.
        arr.Add(Poligonos(1))
        Return arr

    End Function

    Sub Dibujate(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal modo As Integer, ByVal Key As String, ByRef IdAcum As Integer, ByRef _
    RegSelect As ClaseSeleccion) Implements IDibujo.Dibujate
        Dim puntos() As PointF
        Dim C2 As Integer

        Gl.glEnable(Gl.GL_BLEND)
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)
        Call Gl.glLineWidth(mvarGrosorLinea)
        ' glColor3f takes only RGB, so the Color's alpha is not applied. Each byte is scaled to
        ' 0..1, so R = 128 becomes about 0.502.
        Gl.glColor3f(mvarColorLinea.R / 255, mvarColorLinea.G / 255, mvarColorLinea.B / 255)


        For Each puntos In mvarPoligonos
            ' In selection mode each outline gets the current IdAcum as its name, and the counter
            ' then advances. For example, IdAcum = 10 on entry and one outline gives name 10 and
            ' leaves IdAcum at 11 for the next object.
            If modo = Gl.GL_SELECT Then
                Call Gl.glPushName(IdAcum)
                IdAcum += 1
            End If
            ' GL_LINE_LOOP joins the last vertex back to the first, so the array needs no repeated
            ' closing point.
            Call Gl.glBegin(Gl.GL_LINE_LOOP)
            For C2 = 0 To puntos.Length - 1
                Call Gl.glVertex2f(puntos(C2).X, puntos(C2).Y)
            Next
            Call Gl.glEnd()

            If modo = Gl.GL_SELECT Then
                Call Gl.glPopName()
            End If
        Next
        If modo = Gl.GL_SELECT Then
            ' The count reported equals the number of names pushed in the loop above, which is one
            ' for this class.
            Call RegSelect.AgregarRegistro(Key, mvarPoligonos.Count)
        End If


    End Sub

    Public Sub RegeneraColores() Implements IDibujo.RegeneraColores

    End Sub


End Class
'CLASE PRIVADA DE DIBUJO PARA MANEJAR SHAPES
