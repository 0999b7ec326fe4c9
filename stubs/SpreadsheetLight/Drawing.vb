' Stand-in for SpreadsheetLight.Drawing: pictures placed by cell position and the solid fills of
' charts; SLDocument hands them on to EPPlus drawings.
Imports System.Drawing

Namespace SpreadsheetLight.Drawing

    Public Enum SLGradientPresetValues
        Gold
        Silver
        Ocean
        Rainbow
    End Enum

    Public Enum SLGradientDirectionValues
        LinearDiagonalTopLeftToBottomRight
        LinearDiagonalTopRightToBottomLeft
        LinearDown
        LinearUp
    End Enum

    Public Class SLPicture
        Friend FileName As String
        Friend Top, Left As Double

        Public Sub New(fileName As String)
            If Not IO.File.Exists(fileName) Then Throw New IO.FileNotFoundException("Picture file not found.", fileName)
            Me.FileName = fileName
        End Sub

        ''' <summary>Top-left corner at 0-based row and column positions; fractions reach into the cell.</summary>
        Public Sub SetPosition(top As Double, left As Double)
            Me.Top = top
            Me.Left = left
        End Sub
    End Class

    Public Class SLFill
        Friend Color As Color = Color.Empty
        Friend Transparency As Double

        ''' <summary>Transparency is a percentage: 0 opaque, 100 fully transparent.</summary>
        Public Sub SetSolidFill(c As Color, transparency As Double)
            Me.Color = c
            Me.Transparency = Math.Max(0, Math.Min(100, transparency))
        End Sub
    End Class

End Namespace
