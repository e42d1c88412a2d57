' Turns an ESRI shapefile, opened from a path or passed in as a Shape, into an IDibujo drawable.
' Both constructors end in GeneraNuevo, which stores the line style, flattens every record through
' AbrirShape into mvarPoligonos, and takes bounds and shape type from the file. Dibujate branches
' on that type to draw strips, points or closed loops with OpenGL. In selection mode it pushes GL
' names from the shared IdAcum counter and reports to RegSelect how many names the key used. A
' shape type outside the four handled cases sets line state but draws nothing.
Imports System.ComponentModel
Imports Crisis.Geometry
Imports Crisis.Graph2
Imports Tao.OpenGl


<Serializable()>
Friend Class DibShape
    Implements IDibujo

    Private mvarEstructuraColor As ColorStructure = ColorStructure.DefaultStructure
    Private mvarColorLinea As Color
    Private mvarVisible As Boolean
    Private mvarGrosorLinea As Single

    Private mvarLimites As BoundingBox
    Private mvarTipoShape As FileTypes.TiposShape
    Private mvarPoligonos As ArrayList = New ArrayList
    Private mvarKeyShape As String
    ''' <summary>
    ''' OpenRead runs outside GeneraNuevo's Try, so an error while opening the file propagates to
    ''' the caller instead of producing a message box.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal PathShape As String, ByVal ColorLinea As Color, ByVal GrosorLinea As Single, Optional ByVal EstructuraColor As Crisis.Graph2.ColorStructure = Nothing)
        If EstructuraColor Is Nothing Then
            mvarEstructuraColor = Crisis.Graph2.ColorStructure.DefaultStructure()
        Else
            mvarEstructuraColor = EstructuraColor
        End If
        Dim newShape As New FileTypes.Shape
        newShape.OpenRead(PathShape)
        Me.mvarKeyShape = key
        GeneraNuevo(newShape, ColorLinea, GrosorLinea)
    End Sub
    ''' <summary>
    ''' The Shape must already be open, because AbrirShape reads its records with LeeRecord.
    ''' </summary>
    Public Sub New(ByVal keyShape As String, ByVal newShape As FileTypes.Shape, ByVal colorLinea As Color, ByVal grosorLinea As Single, Optional ByVal EstructuraColor As ColorStructure = Nothing)
        If EstructuraColor Is Nothing Then
            mvarEstructuraColor = ColorStructure.DefaultStructure()
        Else
            mvarEstructuraColor = EstructuraColor
        End If
        Me.mvarKeyShape = keyShape
        GeneraNuevo(newShape, colorLinea, grosorLinea)
    End Sub

    ''' <summary>
    ''' AbrirShape runs before Bounds and ShapeType are read. If it throws, those two fields keep
    ''' their defaults and only a message box reports the failure.
    ''' </summary>
    Private Sub GeneraNuevo(ByVal newshape As FileTypes.Shape, ByVal colorLinea As Color, ByVal grosorLinea As Single)
        Try
            mvarVisible = True
            Me.mvarColorLinea = colorLinea
            Me.mvarGrosorLinea = grosorLinea
            mvarPoligonos = AbrirShape(newshape)
            mvarLimites = newshape.Bounds
            mvarTipoShape = newshape.ShapeType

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

    <Browsable(False)> _
    <Description("La estructurea de colores que se usa para dibujar shapes calificados por atributo")> _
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
            Return mvarKeyShape
        End Get
        Set(newval As String)
            mvarKeyShape = newval
        End Set
    End Property

    Sub Dibujate(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal modo As Integer, ByVal Key As String, ByRef IdAcum As Integer, ByRef _
    RegSelect As ClaseSeleccion) Implements IDibujo.Dibujate
        Dim puntos() As PointF
        Dim S1 As PointF
        Dim C2 As Integer

        Gl.glEnable(Gl.GL_BLEND)
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)

        Call Gl.glLineWidth(mvarGrosorLinea)
        Gl.glColor3f(mvarColorLinea.R / 255, mvarColorLinea.G / 255, mvarColorLinea.B / 255)

        ' The branch must agree with what AbrirShape stored: PointF entries for Point, PointF
        ' arrays for the other types.
        Select Case mvarTipoShape
            ' Every part of every record goes into a single GL_LINE_STRIP, so consecutive parts
            ' are joined. For example, parts [A,B] and [C,D] draw A-B-C-D, including a segment
            ' B-C. The whole layer therefore gets one name, and the count reported is 1.
            Case WELTEZO.FileTypes.TiposShape.Polyline

                If modo = Gl.GL_SELECT Then
                    Call Gl.glPushName(IdAcum)
                    IdAcum += 1
                End If

                Call Gl.glBegin(Gl.GL_LINE_STRIP)
                For Each puntos In mvarPoligonos
                    For C2 = 0 To puntos.Length - 1
                        Call Gl.glVertex2f(puntos(C2).X, puntos(C2).Y)
                    Next
                Next
                Call Gl.glEnd()

                If modo = Gl.GL_SELECT Then
                    Call Gl.glPopName()
                End If

                If modo = Gl.GL_SELECT Then
                    Call RegSelect.AgregarRegistro(Key, 1)
                End If

            Case WELTEZO.FileTypes.TiposShape.Point

                ' For points, GrosorLinea is reused as the point size in pixels.
                Call Gl.glPointSize(Me.GrosorLinea)
                Dim pol As Object
                ' Each entry is a single PointF. Each one gets its own name and its own
                ' glBegin/glEnd so a selection hit identifies one point.
                For Each pol In mvarPoligonos
                    S1 = CType(pol, PointF)


                    If modo = Gl.GL_SELECT Then
                        Call Gl.glPushName(IdAcum)
                        IdAcum += 1
                    End If

                    Call Gl.glBegin(Gl.GL_POINTS)
                    Call Gl.glVertex2f(S1.X, S1.Y)
                    Call Gl.glEnd()

                    If modo = Gl.GL_SELECT Then
                        Call Gl.glPopName()
                    End If

                Next


                If modo = Gl.GL_SELECT Then
                    ' This count equals the number of names pushed in the loop, one per point.
                    Call RegSelect.AgregarRegistro(Key, mvarPoligonos.Count)

                End If

            ' Each part becomes its own closed loop with its own name.
            Case WELTEZO.FileTypes.TiposShape.Polygon
                For Each puntos In mvarPoligonos


                    If modo = Gl.GL_SELECT Then
                        Call Gl.glPushName(IdAcum)
                        IdAcum += 1
                    End If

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
                    Call RegSelect.AgregarRegistro(Key, mvarPoligonos.Count)
                End If

            ' Unlike the Polyline case, each part here is a separate strip with its own name, so
            ' parts are not joined. Only X and Y are drawn, because AbrirShape copies only those
            ' coordinates.
            Case WELTEZO.FileTypes.TiposShape.PolylineZM
                For Each puntos In mvarPoligonos


                    If modo = Gl.GL_SELECT Then
                        Call Gl.glPushName(IdAcum)
                        IdAcum += 1

                    End If

                    Call Gl.glBegin(Gl.GL_LINE_STRIP)
                    For C2 = 0 To puntos.Length - 1
                        Call Gl.glVertex2f(puntos(C2).X, puntos(C2).Y)
                    Next
                    Call Gl.glEnd()

                    If modo = Gl.GL_SELECT Then
                        Call Gl.glPopName()
                    End If

                Next


                If modo = Gl.GL_SELECT Then
                    Call RegSelect.AgregarRegistro(Key, mvarPoligonos.Count)
                End If

        End Select

    End Sub

    ''' <summary>
    ''' Returns one entry per part, over all records; a part whose polygon can't be read is left
    ''' out. For point shapes each entry is a PointF; for other types it is a PointF array.
    ''' Dibujate relies on this split.
    ''' </summary>
    Private Shared Function AbrirShape(ByVal ShapeCompleto As FileTypes.Shape) As ArrayList
        Dim I As Integer
        Dim NParts As Integer
        Dim Polis()() As Crisis.Geometry.Poligono
        Dim J As Integer
        Dim K As Integer
        Dim NumPoints As Integer
        Dim Poligonos()() As PointF
        Dim puntos() As PointF
        Dim L As Integer
        Dim pointShape As PointType
        Dim tipoShape As Integer
        Dim NumRegistros As Integer

        Dim arr As New ArrayList

        NumRegistros = ShapeCompleto.NumRecords

        pointShape = New PointType
        tipoShape = ShapeCompleto.ShapeType

        For I = 1 To NumRegistros

            ShapeCompleto.LeeRecord(I)
            NParts = ShapeCompleto.RecordSHP.NumParts
            ' Sized NParts + 1 so that parts can be indexed 1..NParts; index 0 stays empty.
            ReDim Polis(NParts)

            For J = 1 To NParts
                If ShapeCompleto.ShapeType = WELTEZO.FileTypes.TiposShape.Point Then
                    ' Every pass makes the same GetPoint(1, J) call, so one PointF is added per
                    ' part. If NumPoints is 0, the value added is whatever pointShape held from
                    ' the previous part, or the new PointType for the first part.
                    For K = 1 To ShapeCompleto.RecordSHP.NumPoints
                        pointShape = ShapeCompleto.RecordSHP.GetPoint(1, J)
                    Next

                    arr.Add(New PointF(pointShape.x, pointShape.y))
                Else
                    ' ConvertToPolygons returns an array of Poligono, and only element 1 of it is
                    ' used below.
                    Polis(J) = ShapeCompleto.ConvertToPolygons(I, J)
                End If

            Next

            If ShapeCompleto.ShapeType <> WELTEZO.FileTypes.TiposShape.Point Then
                ReDim Poligonos(NParts)


                For K = 1 To NParts
                    Try
                        ' Vertice is 1-based and the PointF array is 0-based. For example, Nver =
                        ' 5 fills puntos(0..4) from Vertice(1..5).
                        NumPoints = Polis(K)(1).Nver
                        ReDim puntos(NumPoints - 1)
                        Poligonos(K) = puntos


                        For L = 1 To NumPoints
                            Poligonos(K)(L - 1).X = Polis(K)(1).Vertice(L).x
                            Poligonos(K)(L - 1).Y = Polis(K)(1).Vertice(L).Y
                        Next
                        arr.Add(Poligonos(K))

                    Catch ex As Exception

                    End Try

                Next

            End If


        Next

        ' All records are concatenated into one flat list, so the boundary between records is not
        ' kept.
        Return arr

    End Function

    Public Sub RegeneraColores() Implements IDibujo.RegeneraColores

    End Sub


End Class

'CLASE PRIVADA DE DIBUJO PARA MANEJAR SHAPES
