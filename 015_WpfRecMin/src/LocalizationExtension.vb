' Provides WPF binding support for localized text. One shared TranslationSource turns the
' localization service's CultureChanged event into a PropertyChanged notification for Culture.
' TranslationConverter ignores the bound value and returns the translation for its fixed section,
' key and arguments. A binding to Culture through the converter therefore re-reads the text on
' each culture change.
Imports System.ComponentModel
Imports System.Windows.Data

Friend NotInheritable Class TranslationSource
    Implements INotifyPropertyChanged

    Public Shared ReadOnly Instance As New TranslationSource()

    ' Evento para binding dinámico
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Private, so Instance is the only object and the shared-event subscription is made once.
    ''' </summary>
    Private Sub New()
        AddHandler RMFreeCore.Localization.LocalizationService.CultureChanged,
            Sub(sender, e)
                ' Naming Culture makes every binding on that property re-run its converter.
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Culture)))
            End Sub
    End Sub

    ' Propiedad que devuelve el idioma actual
    Public ReadOnly Property Culture As String
        Get
            Return RMFreeCore.Localization.LocalizationService.CurrentCulture
        End Get
    End Property
End Class
Friend NotInheritable Class TranslationConverter
    Implements System.Windows.Data.IValueConverter

    Private ReadOnly _section As String
    Private ReadOnly _key As String
    Private ReadOnly _args As Object()

    Public Sub New(section As String, key As String, args As Object())
        _section = section
        _key = key
        _args = args
    End Sub

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The value, parameter and culture arguments are unused; only the stored section, key and
        ' arguments reach T.
        Return RMFreeCore.Localization.LocalizationService.T(_section, _key, _args)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' Translations bind one way only.
        Throw New NotSupportedException()
    End Function

End Class
