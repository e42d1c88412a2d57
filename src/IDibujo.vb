Imports Crisis.Geometry

Public Enum TipoObjeto
    Imagen
    Raster
    Shape
End Enum

''' <summary>
''' A map layer that CtrMapa can draw and select: an image, a grid or a set of shapes.
''' </summary>
Public Interface IDibujo
    ReadOnly Property AdmiteCambioDeColores() As Boolean
    ReadOnly Property AdmiteCambioDeLimites() As Boolean
    Property ColorLinea() As Color
    Property GrosorLinea() As Single
    Property EstructuraColor() As Crisis.Graph2.ColorStructure
    Property Limites() As BoundingBox
    ReadOnly Property Tipo() As TipoObjeto
    Property Visible() As Boolean
    Property Key() As String

    ''' <summary>
    ''' Draws the layer in the current GL projection. In GL_SELECT mode each selectable item pushes
    ''' the next IdAcum as its name and the layer registers its count in RegSelect.
    ''' </summary>
    Sub Dibujate(ByVal width As Integer, ByVal height As Integer, ByVal zoom As BoundingBox, ByVal modo As Integer, ByVal Key As String, ByRef IdAcum As Integer, ByRef RegSelect As ClaseSeleccion)

    ''' <summary>
    ''' Rebuilds the cached colours from EstructuraColor.
    ''' </summary>
    Sub RegeneraColores()
End Interface
