' Stand-in for WELTEZO.FileTypes, an outside library that can't be had here: an ESRI shapefile
' (.shp) reader and Surfer ASCII grids (.grn), with only the members that WELTEZO.Mapa calls.
Imports System.IO
Imports Crisis.Geometry

Namespace WELTEZO.FileTypes

    Public Module Enumeraciones
        ''' <summary>
        ''' Shapefile type codes.
        ''' </summary>
        Public Enum TiposShape
            Point = 1
            Polyline = 3
            Polygon = 5
            PolylineZM = 13
        End Enum
    End Module

    ''' <summary>
    ''' One record of a shapefile: its parts, each a list of points.
    ''' </summary>
    Public Class RegistroSHP
        Friend Partes As New List(Of PointType())

        Public ReadOnly Property NumParts As Integer
            Get
                Return Partes.Count
            End Get
        End Property

        Public ReadOnly Property NumPoints As Integer
            Get
                Return Partes.Sum(Function(p) p.Length)
            End Get
        End Property

        ''' <summary>
        ''' Point and part are numbered from 1.
        ''' </summary>
        Public Function GetPoint(ByVal point As Integer, ByVal part As Integer) As PointType
            Return Partes(part - 1)(point - 1)
        End Function
    End Class

    ''' <summary>
    ''' Reads the main file of an ESRI shapefile: a 100-byte header, then records with a big-endian
    ''' number and length and little-endian content.
    ''' </summary>
    Public Class Shape
        Private mvarDatos() As Byte
        Private mvarInicios As New List(Of Integer)
        Private mvarRegistroActual As Integer

        Public Property ShapeType As TiposShape
        Public Property Bounds As BoundingBox
        Public Property RecordSHP As New RegistroSHP

        Public ReadOnly Property NumRecords As Integer
            Get
                Return mvarInicios.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns False, with no exception, when the file can't be opened or read.
        ''' </summary>
        Public Function OpenRead(ByVal path As String) As Boolean
            Try
                mvarDatos = File.ReadAllBytes(path)
                If EnteroBE(0) <> 9994 Then Return False
                ShapeType = CType(BitConverter.ToInt32(mvarDatos, 32), TiposShape)
                Bounds = New BoundingBox(Real(36), Real(52), Real(44), Real(60))
                mvarInicios.Clear()
                Dim Posicion As Integer = 100
                Dim Fin As Integer = Math.Min(EnteroBE(24) * 2, mvarDatos.Length)
                While Posicion + 8 <= Fin
                    mvarInicios.Add(Posicion + 8)
                    Posicion += 8 + EnteroBE(Posicion + 4) * 2
                End While
                mvarRegistroActual = 0
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Loads record i (from 1) into RecordSHP. Z and M values are read past.
        ''' </summary>
        Public Sub LeeRecord(ByVal i As Integer)
            Dim p As Integer = mvarInicios(i - 1)
            RecordSHP = New RegistroSHP
            mvarRegistroActual = i
            Select Case BitConverter.ToInt32(mvarDatos, p)
                Case TiposShape.Point
                    RecordSHP.Partes.Add({New PointType(Real(p + 4), Real(p + 12), 0)})
                Case TiposShape.Polyline, TiposShape.Polygon, TiposShape.PolylineZM
                    Dim NumPartes As Integer = BitConverter.ToInt32(mvarDatos, p + 36)
                    Dim NumPuntos As Integer = BitConverter.ToInt32(mvarDatos, p + 40)
                    Dim Puntos As Integer = p + 44 + 4 * NumPartes
                    For k As Integer = 0 To NumPartes - 1
                        Dim Desde As Integer = BitConverter.ToInt32(mvarDatos, p + 44 + 4 * k)
                        Dim Hasta As Integer = If(k = NumPartes - 1, NumPuntos, BitConverter.ToInt32(mvarDatos, p + 48 + 4 * k))
                        Dim Parte(Hasta - Desde - 1) As PointType
                        For n As Integer = Desde To Hasta - 1
                            Parte(n - Desde) = New PointType(Real(Puntos + 16 * n), Real(Puntos + 16 * n + 8), 0)
                        Next
                        RecordSHP.Partes.Add(Parte)
                    Next
            End Select
        End Sub

        ''' <summary>
        ''' Element 1 of the result is a polygon with the vertices of part "part" of record "record".
        ''' </summary>
        Public Function ConvertToPolygons(ByVal record As Integer, ByVal part As Integer) As Poligono()
            If record <> mvarRegistroActual Then LeeRecord(record)
            Return {Nothing, New Poligono(RecordSHP.Partes(part - 1))}
        End Function

        Private Function EnteroBE(ByVal p As Integer) As Integer
            Return (CInt(mvarDatos(p)) << 24) Or (CInt(mvarDatos(p + 1)) << 16) Or (CInt(mvarDatos(p + 2)) << 8) Or mvarDatos(p + 3)
        End Function

        Private Function Real(ByVal p As Integer) As Double
            Return BitConverter.ToDouble(mvarDatos, p)
        End Function
    End Class

    ''' <summary>
    ''' Extent of a grid of nx by ny cells; nx cells of Dx cover xlo..xhi exactly.
    ''' </summary>
    <Serializable()>
    Public Class GridHeader
        Public Property Nx As Integer
        Public Property Ny As Integer
        Public Property Xlo As Double
        Public Property Xhi As Double
        Public Property Ylo As Double
        Public Property Yhi As Double

        Public Sub New()
        End Sub

        Public Sub New(ByVal nx As Integer, ByVal ny As Integer, ByVal xmin As Double, ByVal xmax As Double, ByVal ymin As Double, ByVal ymax As Double)
            Me.Nx = nx : Me.Ny = ny : Xlo = xmin : Xhi = xmax : Ylo = ymin : Yhi = ymax
        End Sub

        Public Sub New(ByVal nx As Integer, ByVal ny As Integer, ByVal limites As BoundingBox)
            Me.New(nx, ny, limites.Xmin, limites.Xmax, limites.Ymin, limites.Ymax)
        End Sub

        Public ReadOnly Property Dx As Double
            Get
                Return (Xhi - Xlo) / Nx
            End Get
        End Property

        Public ReadOnly Property Dy As Double
            Get
                Return (Yhi - Ylo) / Ny
            End Get
        End Property

        Public Function ToBoundingBox() As BoundingBox
            Return New BoundingBox(Xlo, Xhi, Ylo, Yhi)
        End Function

        Public Function SuperClon() As GridHeader
            Return New GridHeader(Nx, Ny, Xlo, Xhi, Ylo, Yhi)
        End Function
    End Class

    ''' <summary>
    ''' A grid of values read from a Surfer ASCII grid ("DSAA"). Columns and rows are numbered from 1,
    ''' row 1 at ylo.
    ''' </summary>
    <Serializable()>
    Public Class ModGRN
        Private mvarZ() As Double
        Public Property MyGridHeader As GridHeader
        Public Property Zlo As Double
        Public Property Zhi As Double

        Public Sub New()
            Me.New(0)
        End Sub

        Public Sub New(ByVal n As Integer)
            MyGridHeader = New GridHeader(n, n, 0, 0, 0, 0)
            ReDim mvarZ(n * n - 1)
        End Sub

        Public ReadOnly Property Nx As Integer
            Get
                Return MyGridHeader.Nx
            End Get
        End Property

        Public ReadOnly Property Ny As Integer
            Get
                Return MyGridHeader.Ny
            End Get
        End Property

        Public Function GetZ(ByVal i As Integer, ByVal j As Integer) As Double
            Return mvarZ((j - 1) * Nx + i - 1)
        End Function

        Public Sub ReadGRNFromFile(ByVal path As String)
            Dim t() As String = File.ReadAllText(path).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If t(0) <> "DSAA" Then Throw New InvalidDataException(path & ": no es una malla DSAA")
            Dim v() As Double = t.Skip(1).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
            MyGridHeader = New GridHeader(CInt(v(0)), CInt(v(1)), v(2), v(3), v(4), v(5))
            Zlo = v(6) : Zhi = v(7)
            mvarZ = v.Skip(8).Take(Nx * Ny).ToArray()
        End Sub
    End Class

End Namespace
