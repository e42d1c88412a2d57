''' <summary>
''' Example host of CtrMapa: a form with the control docked in it. It adds the files named on its
''' command line (.shp shapefile, .grn grid, anything else an image over the layers added before it)
''' or, with none, the samples in datos/.
''' </summary>
Public Class FrmEjemplo
    Inherits Form

    Friend Mapa As New WELTEZO.Mapa.CtrMapa
    Private mvarArchivos() As String

    Public Sub New(ByVal archivos() As String)
        Text = "WELTEZO.Mapa"
        ClientSize = New Size(800, 600)
        Mapa.Dock = DockStyle.Fill
        Controls.Add(Mapa)
        mvarArchivos = archivos
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        For Each Archivo As String In mvarArchivos
            Select Case Path.GetExtension(Archivo).ToLower()
                Case ".shp"
                    Mapa.AgregarObjeto(Path.GetFileName(Archivo), Archivo, 2, Color.DarkBlue)
                Case ".grn"
                    Mapa.AgregarObjeto(Path.GetFileName(Archivo), Archivo, Crisis.Graph2.ColorStructure.DefaultStructure)
                Case Else
                    Mapa.AgregarObjeto(Path.GetFileName(Archivo), Archivo, Mapa.LimitesDibujo)
            End Select
        Next
        Mapa.DibujarTodo()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        Mapa.Finalizar()
        MyBase.OnFormClosed(e)
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim Datos As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos")
        If args.Length = 0 Then args = {Path.Combine(Datos, "islas.shp"), Path.Combine(Datos, "marca.png"), Path.Combine(Datos, "relieve.grn")}
        Application.Run(New FrmEjemplo(args))
    End Sub
End Class
