Imports System.Reflection

''' <summary>
''' Runs every public method of PruebasMapa as a test, each on a control shown on its own form,
''' and ends with the line "N passed, N failed".
''' </summary>
Public Module Programa

    Public Function Main() As Integer
        Dim Pasadas, Fallidas As Integer
        For Each Prueba As MethodInfo In GetType(PruebasMapa).GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
            Try
                Prueba.Invoke(Nothing, Nothing)
                Pasadas += 1
                Console.WriteLine("PASS " & Prueba.Name)
            Catch ex As TargetInvocationException
                Fallidas += 1
                Console.WriteLine("FAIL " & Prueba.Name & ": " & ex.InnerException.Message)
            End Try
            For Each Ventana As Form In Application.OpenForms.Cast(Of Form).ToList()
                Ventana.Close()
            Next
        Next
        Console.WriteLine(Pasadas & " passed, " & Fallidas & " failed")
        Return If(Fallidas = 0, 0, 1)
    End Function

    Public Sub Afirma(ByVal condicion As Boolean, ByVal mensaje As String)
        If Not condicion Then Throw New Exception(mensaje)
    End Sub

    Public Function Datos(ByVal archivo As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", archivo)
    End Function

    ''' <summary>
    ''' A CtrMapa docked in a shown form, as the example hosts it: its picture is 500 x 300.
    ''' </summary>
    Public Function NuevoMapa() As CtrMapa
        Dim Ventana As New Form With {.ClientSize = New Size(500, 350), .StartPosition = FormStartPosition.Manual, .Location = New Point(0, 0)}
        Dim Mapa As New CtrMapa With {.Dock = DockStyle.Fill}
        Ventana.Controls.Add(Mapa)
        Ventana.Show()
        Application.DoEvents()
        Return Mapa
    End Function

    ''' <summary>
    ''' Draws with the view 0..10 x 0..10, which the control fits to -3.33..13.33 x 0..10.
    ''' </summary>
    Public Sub Dibuja(ByVal mapa As CtrMapa)
        mapa.LimitesActuales = New BoundingBox(0, 10, 0, 10)
        mapa.Dibujar()
    End Sub

    Public Function Cuadro(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double) As Poligono
        Return New Poligono(New PointType(x0, y0, 0), New PointType(x0, y1, 0), New PointType(x1, y1, 0), New PointType(x1, y0, 0))
    End Function

    ''' <summary>
    ''' The pixel of the picture where the control draws map point (x, y).
    ''' </summary>
    Public Function Pixel(ByVal mapa As CtrMapa, ByVal x As Double, ByVal y As Double) As Point
        Dim v As BoundingBox = mapa.LimitesActuales
        Return New Point(CInt(Math.Floor((x - v.Xmin) / v.Ancho * mapa.TamañoImagen.Width)), CInt(Math.Floor((v.Ymax - y) / v.Alto * mapa.TamañoImagen.Height)))
    End Function

    Public Function ColorEn(ByVal mapa As CtrMapa, ByVal x As Double, ByVal y As Double) As Integer
        Dim p As Point = Pixel(mapa, x, y)
        Return CType(mapa.PictureBox1.Image, Bitmap).GetPixel(p.X, p.Y).ToArgb()
    End Function

    ''' <summary>
    ''' True when some pixel at most "radio" pixels from map point (x, y) has the colour.
    ''' </summary>
    Public Function HayColor(ByVal mapa As CtrMapa, ByVal x As Double, ByVal y As Double, ByVal c As Color, Optional ByVal radio As Integer = 2) As Boolean
        Dim p As Point = Pixel(mapa, x, y)
        Dim Imagen As Bitmap = CType(mapa.PictureBox1.Image, Bitmap)
        For i As Integer = Math.Max(p.X - radio, 0) To Math.Min(p.X + radio, Imagen.Width - 1)
            For j As Integer = Math.Max(p.Y - radio, 0) To Math.Min(p.Y + radio, Imagen.Height - 1)
                If Imagen.GetPixel(i, j).ToArgb() = c.ToArgb() Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Raises a mouse event on a control through its own On... method, as Windows Forms does.
    ''' </summary>
    Public Sub Raton(ByVal control As Control, ByVal evento As String, ByVal x As Integer, ByVal y As Integer, Optional ByVal delta As Integer = 0)
        Dim Metodo As MethodInfo = GetType(Control).GetMethod("On" & evento, BindingFlags.NonPublic Or BindingFlags.Instance)
        Metodo.Invoke(control, {New MouseEventArgs(MouseButtons.Left, 1, x, y, delta)})
    End Sub

    Public Function Cerca(ByVal a As Double, ByVal b As Double, Optional ByVal tolerancia As Double = 0.001) As Boolean
        Return Math.Abs(a - b) <= tolerancia
    End Function
End Module
