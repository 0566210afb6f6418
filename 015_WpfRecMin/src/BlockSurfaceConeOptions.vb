''' <summary>
''' Carries the cone slope angle in degrees as the JSON shape for stored preferences.
''' </summary>
Public Class BlockSurfaceConeOptions
    ''' <summary>
    ''' Preferences fall back to 45 and accept only values strictly between 0 and 90.
    ''' </summary>
    Public Property SlopeDegrees As Double = 45.0
End Class
