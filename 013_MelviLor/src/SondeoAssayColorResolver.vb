' Maps an assay value to an ARGB colour through a legend. A categorical legend matches the value's
' invariant text case-insensitively, and a numeric legend parses the value to a finite Double and
' picks an item by minimum. Every path that cannot decide returns the legend's NullColor, and a
' missing legend returns the caller's fallback instead. The private constructor leaves only the
' shared members usable.
Imports System.Globalization
Imports QuavaRex.Display

Public NotInheritable Class SondeoAssayColorResolver
    Private Sub New()
    End Sub

    Public Shared Function ResolveColor(ByVal value As Object, ByVal legend As LegendDefinition, ByVal fallbackColorArgb As Integer) As Integer
        If legend Is Nothing Then Return fallbackColorArgb
        If value Is Nothing OrElse value Is DBNull.Value Then Return legend.NullColor

        If Not legend.IsNumeric Then
            Dim svalue = Convert.ToString(value, CultureInfo.InvariantCulture)
            ' Null items are skipped and the first match in list order wins, so "au" matches an
            ' item whose ExactValue is "AU".
            Dim item = legend.Items.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso
                                                               String.Equals(candidate.ExactValue, svalue, StringComparison.OrdinalIgnoreCase))
            Return If(item Is Nothing, legend.NullColor, item.ColorArgb)
        End If

        Dim numericValue As Double = 0.0
        If Not TryConvertNumericValue(value, numericValue) Then Return legend.NullColor

        ' The first item whose MinValue is at or below the value wins, so item order matters. With
        ' items at 10, 5, 0, a value of 7 skips 10 and takes 5. Listed as 0, 5, 10, the same items
        ' give 0 for every value from 0 upward.
        Dim numericItem = legend.Items.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso
                                                  numericValue >= candidate.MinValue)
        Return If(numericItem Is Nothing, legend.NullColor, numericItem.ColorArgb)
    End Function

    ''' <summary>
    ''' Invariant parsing is tried before the current culture, and invariant thousands separators
    ''' only after both, so "1,5" is 1.5 where the comma is the decimal separator. Any conversion
    ''' exception, NaN or infinity returns False, so the caller falls back to NullColor.
    ''' </summary>
    Private Shared Function TryConvertNumericValue(ByVal value As Object, ByRef numericValue As Double) As Boolean
        numericValue = 0.0

        If value Is Nothing OrElse value Is DBNull.Value Then Return False

        Try
            ' Boxed .NET numerics of these types are converted directly; any other type, strings
            ' included, is formatted as invariant text and parsed.
            If TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse
               TypeOf value Is Long OrElse TypeOf value Is Single OrElse TypeOf value Is Double OrElse
               TypeOf value Is Decimal Then
                numericValue = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Else
                Dim svalue = Convert.ToString(value, CultureInfo.InvariantCulture)
                If Not Double.TryParse(svalue, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                                              NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or
                                              NumberStyles.AllowExponent,
                                       CultureInfo.InvariantCulture, numericValue) Then
                    ' "1,234" fails the first pass, which has no thousands flag. Where the current
                    ' culture's decimal separator is a comma, the second pass reads 1.234;
                    ' otherwise the third pass reads 1234.
                    If Not Double.TryParse(svalue, NumberStyles.Float, CultureInfo.CurrentCulture, numericValue) AndAlso
                       Not Double.TryParse(svalue, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, numericValue) Then
                        Return False
                    End If
                End If
            End If
        Catch
            Return False
        End Try

        Return Not Double.IsNaN(numericValue) AndAlso Not Double.IsInfinity(numericValue)
    End Function
End Class
