' Chooses the report language from the configuration and supplies the few localized strings and
' sort-order mappings used when building definitions.
Imports System.Globalization

''' <summary>
''' Resolución mínima de idioma para definiciones generadas fuera de ConstructorInformes.
''' Idioma vacío = cultura del sistema.
''' </summary>
Public NotInheritable Class IdiomaInformes

    Private Sub New()
    End Sub

    ''' <summary>
    ''' A blank Idioma falls back to the current culture. An unknown culture name makes
    ''' GetCultureInfo throw.
    ''' </summary>
    Public Shared Function Cultura(config As ConfiguracionInformeNuevo) As CultureInfo
        If Not String.IsNullOrWhiteSpace(config.Idioma) Then
            Return CultureInfo.GetCultureInfo(config.Idioma)
        End If
        Return CultureInfo.CurrentCulture
    End Function

    Public Shared Function Texto(config As ConfiguracionInformeNuevo, espanol As String, ingles As String) As String
        ' Any language other than Spanish gets the English text.
        Return If(Cultura(config).TwoLetterISOLanguageName = "es", espanol, ingles)
    End Function

    Public Shared Function TituloMedida(config As ConfiguracionInformeNuevo, campo As String, titulo As String) As String
        Select Case campo
            Case "Peso" : Return Texto(config, "Peso", "Weight")
            Case "Volumen" : Return Texto(config, "Volumen", "Volume")
            Case Else : Return titulo
        End Select
    End Function

    Public Shared Function IndiceOrden(texto As String) As Integer
        ' Returns 1 when DESC appears anywhere in the text, in any case, and 0 otherwise; Nothing
        ' gives 0.
        Return If(If(texto, "").IndexOf("DESC", StringComparison.OrdinalIgnoreCase) >= 0, 1, 0)
    End Function

    Public Shared Function OrdenPlantilla(indice As Integer) As String
        ' Maps 1 back to Descendente and any other value to Ascendente.
        Return If(indice = 1, "Descendente", "Ascendente")
    End Function

End Class
