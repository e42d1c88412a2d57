' Stand-in for Crisis.Graph2, an outside library that can't be had here: only the members that
' WELTEZO.Mapa calls.
Namespace Crisis.Graph2

    ''' <summary>
    ''' A colour scale: colours spread evenly from the lowest value to the highest.
    ''' </summary>
    <Serializable()>
    Public Class ColorStructure
        Private mvarColores() As Color

        Public Sub New(ByVal ParamArray colores() As Color)
            mvarColores = colores
        End Sub

        Public Shared Function DefaultStructure() As ColorStructure
            Return New ColorStructure(Color.Blue, Color.Yellow, Color.Red)
        End Function

        ''' <summary>
        ''' Topographic scale: low blue-green to high brown-white.
        ''' </summary>
        Public Shared Function CapraTopoStructure() As ColorStructure
            Return New ColorStructure(Color.FromArgb(0, 128, 128), Color.FromArgb(64, 160, 64), Color.FromArgb(224, 208, 96), Color.FromArgb(150, 90, 40), Color.White)
        End Function

        ''' <summary>
        ''' Maps value linearly over zmin..zmax onto the scale; values beyond the ends take the end
        ''' colours.
        ''' </summary>
        Public Function GetColor(ByVal value As Double, ByVal zmax As Double, ByVal zmin As Double) As Color
            Dim t As Double = 0
            If zmax > zmin Then t = Math.Min(Math.Max((value - zmin) / (zmax - zmin), 0), 1)
            Dim Posicion As Double = t * (mvarColores.Length - 1)
            Dim i As Integer = Math.Min(CInt(Math.Floor(Posicion)), mvarColores.Length - 2)
            Dim f As Double = Posicion - i
            Dim c0 As Color = mvarColores(i), c1 As Color = mvarColores(i + 1)
            Return Color.FromArgb(255, CInt(c0.R + (CInt(c1.R) - c0.R) * f), CInt(c0.G + (CInt(c1.G) - c0.G) * f), CInt(c0.B + (CInt(c1.B) - c0.B) * f))
        End Function
    End Class

    Public Module Graficas
        ''' <summary>
        ''' A round spacing, 1, 2 or 5 times 10^exponente, that splits min..max into about 4 to 10
        ''' parts. An empty range gives a spacing of 1.
        ''' </summary>
        Public Sub LimGraf(ByVal min As Double, ByVal max As Double, ByRef exponente As Integer, ByRef separacion As Double)
            Dim Rango As Double = Math.Abs(max - min)
            If Rango = 0 Then
                exponente = 0 : separacion = 1 : Return
            End If
            exponente = CInt(Math.Floor(Math.Log10(Rango))) - 1
            Dim Partes As Double = Rango / Math.Pow(10, exponente)
            If Partes <= 10 Then
                separacion = 1
            ElseIf Partes <= 20 Then
                separacion = 2
            ElseIf Partes <= 50 Then
                separacion = 5
            Else
                exponente += 1 : separacion = 1
            End If
            separacion *= Math.Pow(10, exponente)
        End Sub
    End Module

End Namespace
