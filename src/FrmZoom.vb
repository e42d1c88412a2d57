''' <summary>
''' The rubber band of a zoom window: a borderless frame over the map that CtrMapa places and sizes
''' in screen coordinates.
''' </summary>
Public Class FrmZoom
    Inherits Form

    Public Sub New()
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        StartPosition = FormStartPosition.Manual
        TopMost = True
        BackColor = Color.Black
        MinimumSize = New Size(1, 1)
    End Sub

    ' Only a two-pixel border is kept, so the map shows through the rectangle.
    Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
        MyBase.OnSizeChanged(e)
        Dim Marco As New Region(ClientRectangle)
        Marco.Exclude(Rectangle.Inflate(ClientRectangle, -2, -2))
        Region = Marco
    End Sub
End Class
