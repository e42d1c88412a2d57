Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Friend Module Clonar
    ''' <summary>
    ''' An independent deep copy of a serializable object.
    ''' </summary>
    Public Function ClonaObjeto(Of T)(ByVal objeto As T) As T
        Using Flujo As New MemoryStream
            Dim Formato As New BinaryFormatter
            Formato.Serialize(Flujo, objeto)
            Flujo.Position = 0
            Return CType(Formato.Deserialize(Flujo), T)
        End Using
    End Function
End Module
