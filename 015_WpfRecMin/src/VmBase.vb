Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Clase base para todos los ViewModels.  Ofrece la notificación de cambio de propiedades 
''' (INotifyPropertyChanged) y un método Raise() simplificado. 
''' </summary>
Public MustInherit Class VmBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>Invoca el evento PropertyChanged de forma segura.</summary>
    Protected Sub Raise(<CallerMemberName> Optional prop As String = Nothing)
        ' CallerMemberName supplies the calling property's name. A Nothing name tells WPF bindings
        ' that all properties changed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(prop))
    End Sub

End Class
