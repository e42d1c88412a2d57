' Stand-in for Crisis.Geometry, an outside library that can't be had here: only the members that
' WELTEZO.Mapa and the other stand-ins call.
Namespace Crisis.Geometry

    <Serializable()>
    Public Class PointType
        Public x, y, z As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.x = x : Me.y = y : Me.z = z
        End Sub
    End Class

    ''' <summary>
    ''' A box in map units. A box made by Null() is empty: the first JoinWith makes it the other box.
    ''' </summary>
    <Serializable()>
    Public Class BoundingBox
        Public Property Xmin As Double
        Public Property Xmax As Double
        Public Property Ymin As Double
        Public Property Ymax As Double
        Private mvarNula As Boolean

        Public Sub New()
        End Sub

        Public Sub New(ByVal xmin As Double, ByVal xmax As Double, ByVal ymin As Double, ByVal ymax As Double)
            Me.Xmin = xmin : Me.Xmax = xmax : Me.Ymin = ymin : Me.Ymax = ymax
        End Sub

        Public ReadOnly Property Ancho As Double
            Get
                Return Xmax - Xmin
            End Get
        End Property

        Public ReadOnly Property Alto As Double
            Get
                Return Ymax - Ymin
            End Get
        End Property

        Public Shared Function Null() As BoundingBox
            Return New BoundingBox With {.mvarNula = True}
        End Function

        Public Sub Iguala(ByVal otra As BoundingBox)
            Xmin = otra.Xmin : Xmax = otra.Xmax : Ymin = otra.Ymin : Ymax = otra.Ymax
            mvarNula = otra.mvarNula
        End Sub

        ''' <summary>
        ''' Widens this box in place so that it takes in the other one.
        ''' </summary>
        Public Sub JoinWith(ByVal otra As BoundingBox)
            If mvarNula Then
                Iguala(otra)
            ElseIf Not otra.mvarNula Then
                Xmin = Math.Min(Xmin, otra.Xmin) : Xmax = Math.Max(Xmax, otra.Xmax)
                Ymin = Math.Min(Ymin, otra.Ymin) : Ymax = Math.Max(Ymax, otra.Ymax)
            End If
        End Sub

        Public Function Inside(ByVal p As PointType) As Boolean
            Return p.x >= Xmin AndAlso p.x <= Xmax AndAlso p.y >= Ymin AndAlso p.y <= Ymax
        End Function

        ''' <summary>
        ''' Widens the shorter side about the centre so that Ancho / Alto = width / height; the box
        ''' itself changes and is returned.
        ''' </summary>
        Public Function AjustaZoom(ByVal width As Integer, ByVal height As Integer) As BoundingBox
            Dim Razon As Double = width / height
            If Ancho < Alto * Razon Then
                Dim Centro As Double = (Xmin + Xmax) / 2
                Xmin = Centro - Alto * Razon / 2 : Xmax = Centro + Alto * Razon / 2
            ElseIf Ancho > Alto * Razon Then
                Dim Centro As Double = (Ymin + Ymax) / 2
                Ymin = Centro - Ancho / Razon / 2 : Ymax = Centro + Ancho / Razon / 2
            End If
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' A polygon whose vertices are numbered from 1.
    ''' </summary>
    Public Class Poligono
        Private mvarVertices() As PointType

        Public Sub New(ByVal ParamArray vertices() As PointType)
            mvarVertices = vertices
        End Sub

        Public ReadOnly Property Nver As Integer
            Get
                Return mvarVertices.Length
            End Get
        End Property

        Public ReadOnly Property Vertice(ByVal i As Integer) As PointType
            Get
                Return mvarVertices(i - 1)
            End Get
        End Property

        ''' <summary>
        ''' Fills max and min with the largest and smallest x and y of the vertices. Every caller
        ''' passes conZ False, so z is left at 0.
        ''' </summary>
        Public Sub GetBounds(ByRef max As PointType, ByRef min As PointType, ByVal conZ As Boolean)
            max = New PointType(Double.MinValue, Double.MinValue, 0) : min = New PointType(Double.MaxValue, Double.MaxValue, 0)
            For Each v As PointType In mvarVertices
                max.x = Math.Max(max.x, v.x) : max.y = Math.Max(max.y, v.y)
                min.x = Math.Min(min.x, v.x) : min.y = Math.Min(min.y, v.y)
            Next
        End Sub
    End Class

End Namespace
