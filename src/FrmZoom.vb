''' <summary>
''' The rubber band of a zoom window: a borderless form over the map that CtrMapa places and sizes
''' in screen coordinates. It shows the dragged rectangle's outline over a copy of the screen taken
''' when it appears, as the map does not change during the drag.
''' </summary>
Public Class FrmZoom
    Inherits Form

    Private mvarFondo As Bitmap

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        MinimumSize = New Size(1, 1)
        SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        If Visible Then
            mvarFondo = New Bitmap(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
            Using Copia As Graphics = Graphics.FromImage(mvarFondo)
                Copia.CopyFromScreen(0, 0, 0, 0, mvarFondo.Size)
            End Using
        End If
        MyBase.OnVisibleChanged(e)
    End Sub

    Protected Overrides Sub OnLocationChanged(ByVal e As EventArgs)
        MyBase.OnLocationChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If mvarFondo IsNot Nothing Then e.Graphics.DrawImage(mvarFondo, 0, 0, Bounds, GraphicsUnit.Pixel)
        e.Graphics.DrawRectangle(Pens.Black, 0, 0, Width - 1, Height - 1)
    End Sub
End Class
