''' <summary>
''' Holds the settings for drawing a grid: X and Y spacing, line thickness, line colour and a
''' bounding box. It has no drawing logic of its own.
''' </summary>
Public Class ClaseCuadricula

    ''' <summary>
    ''' This box is created with the instance and never replaced. The getter hands out this same
    ''' object, so changes a caller makes to it alter the grid's limits.
    ''' </summary>
    Private mvar_Limites As New Crisis.Geometry.BoundingBox
    Private mvar_SepX As Single
    Private mvar_SepY As Single
    Private mvar_Grosor As Single
    Private mvar_Color As Color

    Public Property SepX() As Single
        Get
            Return mvar_SepX
        End Get
        Set(value As Single)
            mvar_SepX = value
        End Set
    End Property
    Public Property SepY() As Single
        Get
            Return mvar_SepY
        End Get
        Set(value As Single)
            mvar_SepY = value
        End Set
    End Property
    Public Property Grosor() As Single
        Get
            Return mvar_Grosor
        End Get
        Set(value As Single)
            mvar_Grosor = value
        End Set
    End Property

    Public Property ColorL() As Color
        Get
            Return mvar_Color
        End Get
        Set(value As Color)
            mvar_Color = value
        End Set
    End Property


    Public Property Limites() As Crisis.Geometry.BoundingBox
        Get
            Return mvar_Limites
        End Get
        Set(ByVal value As Crisis.Geometry.BoundingBox)
            ' The incoming box is passed to Iguala on the existing object instead of being
            ' assigned, so the field keeps pointing at the object created with the instance.
            mvar_Limites.Iguala(value)
        End Set
    End Property


End Class
