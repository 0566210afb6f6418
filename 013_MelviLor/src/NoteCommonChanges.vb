Imports GarmeRen

''' <summary>Text-note field changes common to every selected note.
''' <c>Nothing</c> for a field leaves the field untouched.</summary>
Public NotInheritable Class NoteCommonChanges
    ''' <summary>Opaque background used when a transparent note becomes
    ''' opaque without a given background color.</summary>
    Public Property BackgroundFallback As Integer = Drawing.Color.White.ToArgb()
    Public Property Name As String
    Public Property FontFamily As String
    Public Property FontSize As Double?
    Public Property Bold As Boolean?
    Public Property Italic As Boolean?
    Public Property ColorArgb As Integer?
    Public Property Outline As NoteOutline?
    Public Property BackgroundArgb As Integer?
    Public Property Transparent As Boolean?

    Public ReadOnly Property HasChanges As Boolean
        Get
            Return Name IsNot Nothing OrElse FontFamily IsNot Nothing OrElse
                   FontSize IsNot Nothing OrElse Bold IsNot Nothing OrElse
                   Italic IsNot Nothing OrElse ColorArgb IsNot Nothing OrElse
                   Outline IsNot Nothing OrElse BackgroundArgb IsNot Nothing OrElse
                   Transparent IsNot Nothing
        End Get
    End Property

    ''' <summary>Applies this object's non-<c>Nothing</c> values to
    ''' <paramref name="note"/> and returns it. A changed background color is
    ''' applied only to opaque notes. When <see cref="Transparent"/> is set, the
    ''' note becomes transparent, or a transparent note becomes opaque with
    ''' <see cref="BackgroundArgb"/> or else <see cref="BackgroundFallback"/>.</summary>
    Public Function ApplyTo(note As NoteEntity) As NoteEntity
        ApplyTo = note
        If FontFamily IsNot Nothing Then ApplyTo.FontFamily = FontFamily
        If FontSize IsNot Nothing Then ApplyTo.FontSize = FontSize.Value
        If Bold IsNot Nothing Then ApplyTo.Bold = Bold.Value
        If Italic IsNot Nothing Then ApplyTo.Italic = Italic.Value
        If ColorArgb IsNot Nothing Then ApplyTo.ColorArgb = ColorArgb.Value
        If Outline IsNot Nothing Then ApplyTo.Outline = Outline.Value
        Dim background = note.BackgroundArgb
        ' A new background colour only replaces an opaque background (alpha not 0), and it is
        ' forced fully opaque. For example, &H00336699 becomes &HFF336699.
        If BackgroundArgb IsNot Nothing AndAlso Drawing.Color.FromArgb(background).A <> 0 Then
            background = BackgroundArgb.Value Or &HFF000000
        End If
        ' Transparency is applied after the colour, so setting Transparent to True overrides a
        ' background colour given in the same change.
        If Transparent IsNot Nothing Then
            If Transparent.Value Then
                background = 0
            ElseIf Drawing.Color.FromArgb(background).A = 0 Then
                ' A transparent note turning opaque uses BackgroundArgb even though the colour
                ' step above skipped it, and uses BackgroundFallback otherwise.
                background = BackgroundArgb.GetValueOrDefault(BackgroundFallback) Or &HFF000000
            End If
        End If
        ApplyTo.BackgroundArgb = background
    End Function

End Class
