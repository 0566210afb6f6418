''' <summary>
''' Prepares toolbar icon pixels (32-bit BGRA, four bytes a pixel) for the current theme. In dark
''' mode the grey parts of an icon (its black outlines and fills) are turned to their light
''' counterpart so they stay visible; coloured pixels and transparency are kept. In light mode the
''' pixels are returned as they are. The array is changed in place and returned.
''' </summary>
Public NotInheritable Class ToolbarIconPixels
    Private Const GreyTolerance As Integer = 24

    Public Shared Function Prepare(pixels As Byte(), width As Integer, height As Integer, dark As Boolean) As Byte()
        If pixels Is Nothing OrElse Not dark Then Return pixels
        Dim count = Math.Min(pixels.Length \ 4, Math.Max(0, width) * Math.Max(0, height))
        For i = 0 To count - 1
            Dim o = i * 4
            If pixels(o + 3) = 0 Then Continue For
            Dim b = CInt(pixels(o)), g = CInt(pixels(o + 1)), r = CInt(pixels(o + 2))
            If Math.Max(r, Math.Max(g, b)) - Math.Min(r, Math.Min(g, b)) > GreyTolerance Then Continue For
            pixels(o) = CByte(255 - b)
            pixels(o + 1) = CByte(255 - g)
            pixels(o + 2) = CByte(255 - r)
        Next
        Return pixels
    End Function
End Class
