' Holds one group's settings as plain settable values and turns the stored ARGB integer into an
' HTML colour string.
Imports GarmeRen

Public Class GrupoViewModel
    Public Property Tipo As TipoEntidad
    Public Property IndexGrupo As Integer
    Public Property Nombre As String
    Public Property Visible As Boolean
    Public Property Active As Boolean
    Public Property Deleted As Boolean
    Public Property ColorArgb As Integer
    Public Property Orden As Integer
    Public Property Thickness As Single
    Public ReadOnly Property ColorTexto As String
        Get
            ' Alpha is dropped, so the result has the form #RRGGBB.
            Return System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(ColorArgb))
        End Get
    End Property
End Class
