''' <summary>
''' Hands out one ARGB color per group index from a fixed palette of eight pastel colors, cycling
''' through it when there are more groups than colors.
''' </summary>
Public NotInheritable Class TriangulationColors
    ' Colores pastel para diferenciar los grupos
    Private Shared ReadOnly Palette As Integer() =
    {
        Color.FromArgb(100, 170, 220).ToArgb(),
        Color.FromArgb(225, 150, 70).ToArgb(),
        Color.FromArgb(110, 190, 150).ToArgb(),
        Color.FromArgb(170, 135, 210).ToArgb(),
        Color.FromArgb(80, 185, 200).ToArgb(),
        Color.FromArgb(220, 120, 125).ToArgb(),
        Color.FromArgb(190, 175, 80).ToArgb(),
        Color.FromArgb(120, 150, 215).ToArgb()
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Color ARGB del grupo <paramref name="groupIndex"/>.
    ''' </summary>
    Public Shared Function ForGroup(groupIndex As Integer) As Integer
        If groupIndex < 0 Then Throw New ArgumentOutOfRangeException(NameOf(groupIndex))
        ' Indices wrap every eight groups: group 10 gives 10 Mod 8 = 2, the same third color as
        ' group 2.
        Return Palette(groupIndex Mod Palette.Length)
    End Function

End Class
