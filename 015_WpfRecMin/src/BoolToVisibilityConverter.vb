Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Converts a Boolean into a Visibility.
''' </summary>
Public Class BoolToVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Convert Boolean into Visibility.
    ''' </summary>
    ''' <param name="value">Boolean to convert</param>
    ''' <param name="targetType">No used</param>
    ''' <param name="parameter">"Invert" to invert the Boolean</param>
    ''' <param name="culture">No used</param>
    ''' <returns>Visibility type to use.</returns>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) _
        As Object Implements IValueConverter.Convert

        ' Sets boolean to false when object is not boolean.
        Dim b As Boolean = False

        ' Nothing and non-Boolean values count as False, so they collapse unless inverted.
        If TypeOf value Is Boolean Then
            b = CType(value, Boolean)
        End If

        ' This is an exact, case-sensitive match. Any other parameter leaves the value unchanged.
        If (TryCast(parameter, String) = "Invert") Then
            b = Not b
        End If

        ' False maps to Collapsed, not Hidden, so the element gives up its layout space.
        Return If(b, Visibility.Visible, Visibility.Collapsed)
    End Function

    ''' <summary>
    ''' Converts a Visibility back into a Boolean.
    ''' </summary>
    ''' <param name="value">Visibility to convert</param>
    ''' <param name="targetType">No used</param>
    ''' <param name="parameter">No used</param>
    ''' <param name="culture">No used</param>
    ''' <returns>True when the value is Visible.</returns>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) _
        As Object Implements IValueConverter.ConvertBack

        If value Is Nothing Then
            Return False
        End If

        ' Only Visible returns True. The Invert parameter is not applied here.
        Return CByte(value) = Visibility.Visible
    End Function
End Class
