' Reads and writes the default note appearance (outline style, background ARGB, transparency flag)
' through a ModelColorPreferences store named NoteAppearance, passing a default value to each
' read, and copies those settings onto a note entity.
Imports System.Drawing
Imports GarmeRen

Public NotInheritable Class NoteAppearancePreferences
    Private ReadOnly _storage As ModelColorPreferences

    Public Sub New(Optional path As String = Nothing)
        _storage = New ModelColorPreferences("NoteAppearance", path)
    End Sub

    Public Function Outline() As NoteOutline
        Dim value = _storage.Read("Outline", CInt(NoteOutline.None))
        ' Stored integers that are not a defined NoteOutline member fall back to None.
        If [Enum].IsDefined(GetType(NoteOutline), value) Then Return CType(value, NoteOutline)
        Return NoteOutline.None
    End Function

    Public Function Background() As Integer
        Return _storage.Read("Background", Color.White.ToArgb())
    End Function

    Public Function Transparent() As Boolean
        Return _storage.Read("Transparent", 1) <> 0
    End Function

    Public Sub Save(outline As NoteOutline, background As Integer, transparent As Boolean)
        ' Background is forced opaque by setting the top byte, so &H00336699 is saved as
        ' &HFF336699; transparency is stored separately as 1 or 0.
        _storage.Save(New Dictionary(Of String, Integer) From {
            {"Outline", CInt(outline)},
            {"Background", background Or &HFF000000},
            {"Transparent", If(transparent, 1, 0)}})
    End Sub

    Public Function Apply(note As NoteEntity) As NoteEntity
        note.Outline = Outline()
        ' Transparency wins and gives ARGB 0. With the default flag of 1, notes start transparent
        ' whatever background is saved.
        note.BackgroundArgb = If(Transparent(), 0, Background())
        Return note
    End Function
End Class
