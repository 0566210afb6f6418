#Region "WpfRecMin"

Public NotInheritable Class PitNumberConverter
    Implements System.Windows.Data.IValueConverter

#Region "Convert"

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type,
                            ByVal parameter As Object,
                            ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.Convert

        ' la preferencia del usuario
#Disable Warning BC42016 ' Conversión de tipo implícita a ' de'.
        ' Input is read with the invariant culture but shown with CurrentCulture, not the
        ' binding's culture. For example, 1234.5 appears as "1234,5" under a comma-decimal region.
        ' A null value shows as "0", and non-numeric text throws.
        Return System.Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture).ToString("G", System.Globalization.CultureInfo.CurrentCulture)
#Enable Warning BC42016 ' Conversión de tipo implícita a ' de'.
    End Function ' Convert

#End Region ' Convert

#Region "ConvertBack"

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type,
                                ByVal parameter As Object,
                                ByVal culture As System.Globalization.CultureInfo) As Object _
        Implements System.Windows.Data.IValueConverter.ConvertBack

        ' LA FUENTE DE ENLACE SIEMPRE SE DEVUELVE COMO UN STRING

#Disable Warning BC42016 ' Conversión de tipo implícita a ' de'.
        ' Typed text is handed to ParseNumber as a string, whatever type the binding target holds.
        Return PitConfiguration.ParseNumber(System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture))

#Enable Warning BC42016 ' Conversión de tipo implícita a ' de'.
    End Function ' ConvertBack

#End Region ' ConvertBack

End Class

#End Region ' WpfRecMin
