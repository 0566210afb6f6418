''' <summary>
''' Tree-node view model whose properties carry changes back to a model through optional callbacks.
''' Each change-checked setter stores the value and calls Raise with the property name. For
''' visibility, active state, color and name, it also invokes the matching ApplyToModel delegate
''' unless _suppressModelUpdate is set, so code copying values in from the model can set that flag
''' to avoid writing them straight back. The integer ColorArgb is the stored color, and setting it
''' rebuilds the Color brush. User renames go through CommitTitle, because the Title setter never
''' calls back.
''' </summary>
Public Class NodeVM
    Inherits VmBase

    Public Property Tipo As GarmeRen.TipoEntidad
    Public Property GroupIndex As Integer
    Private _title As String
    Private _infoText As String = ""
    Private _isSelected As Boolean
    Private _isExpanded As Boolean
    Private _isVisible As Boolean
    Private _isActive As Boolean
    Private _showActiveInTree As Boolean
    Private _color As System.Windows.Media.Brush
    ' Color ARGB por nodo (fuente de verdad)
    Private _colorArgb As Integer
    Public Property Icon As System.Windows.Media.ImageSource
    ''' <summary>
    ''' Typed as Object, so nothing here restricts children to NodeVM instances.
    ''' </summary>
    Public ReadOnly Property Children As New System.Collections.ObjectModel.ObservableCollection(Of Object)()
    Friend Property ApplyToModelVisible As Action(Of NodeVM, Boolean)
    Friend Property ApplyToModelActive As Action(Of NodeVM, Boolean)
    Friend Property ApplyToModelColor As Action(Of NodeVM, Integer)

    ''' <summary>
    ''' While True, the visible, active, color and name paths still store and raise but skip their
    ''' ApplyToModel callbacks; nothing in this class resets it, so whoever sets it must clear it
    ''' afterwards.
    ''' </summary>
    Friend Property _suppressModelUpdate As Boolean = False

    Public Property InfoText As String
        Get
            Return _infoText
        End Get
        Set(value As String)
            If _infoText <> value Then
                _infoText = value
                Raise(NameOf(InfoText))
            End If
        End Set
    End Property

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If _isSelected <> value Then
                _isSelected = value
                Raise(NameOf(IsSelected))
            End If
        End Set
    End Property

    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            If _isExpanded <> value Then
                _isExpanded = value
                Raise(NameOf(IsExpanded))
            End If
        End Set
    End Property

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Unlike the other setters, this raises even when the value is unchanged and never
            ' reaches the model.
            _title = value
            Raise(NameOf(Title))
        End Set
    End Property


    Public Property IsVisible As Boolean
        Get
            Return _isVisible
        End Get
        Set(value As Boolean)
            If _isVisible <> value Then
                _isVisible = value
                ' Here the model callback runs before Raise, whereas IsActive raises first and
                ' calls the model afterwards.
                If Not _suppressModelUpdate Then
                    ApplyToModelVisible?.Invoke(Me, value)
                End If

                Raise(NameOf(IsVisible))
            End If

        End Set
    End Property

    Public Property ShowActiveInTree As Boolean
        Get
            Return _showActiveInTree
        End Get
        Set(value As Boolean)
            If _showActiveInTree <> value Then
                _showActiveInTree = value
                Raise(NameOf(ShowActiveInTree))
            End If
        End Set
    End Property


    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            If _isActive <> value Then
                _isActive = value
                Raise(NameOf(IsActive))

                If Not _suppressModelUpdate Then
                    ApplyToModelActive?.Invoke(Me, value)
                End If
            End If
        End Set
    End Property


    ' El Brush solo para la UI; se deriva automáticamente del ARGB
    Public Property Color As System.Windows.Media.Brush
        Get
            Return _color
        End Get
        Set(value As System.Windows.Media.Brush)
            _color = value
            Raise(NameOf(Color))
        End Set
    End Property

    ' ARGB numérico — fuente de verdad para la persistencia
    Public Property ColorArgb As Integer
        Get
            Return _colorArgb
        End Get
        Set(value As Integer)

            ' On a new node _colorArgb is 0 and _color is Nothing, so assigning 0 first is not a
            ' change and leaves Color unset.
            If _colorArgb <> value Then
                _colorArgb = value
                ' mantenemos el brush sincronizado
                Color = New System.Windows.Media.SolidColorBrush(ArgbToMediaColor(value))

                ' Color was assigned just above, so Color is raised before ColorArgb; assigning
                ' Color directly never changes _colorArgb.
                Raise(NameOf(ColorArgb))

                If Not _suppressModelUpdate Then
                    ApplyToModelColor?.Invoke(Me, value)
                End If

            End If
        End Set
    End Property

    ''' <summary>Convierte un entero ARGB (AARRGGBB) a System.Windows.Media.Color.</summary>
    Private Shared Function ArgbToMediaColor(argb As Integer) As System.Windows.Media.Color
        ' Shifting then masking keeps each byte in 0..255 even for negative values: &HFF336699
        ' gives a=255, r=51, g=102, b=153.
        Dim a = CByte((argb >> 24) And &HFF)
        Dim r = CByte((argb >> 16) And &HFF)
        Dim g = CByte((argb >> 8) And &HFF)
        Dim b = CByte(argb And &HFF)
        Return System.Windows.Media.Color.FromArgb(a, r, g, b)
    End Function


    Friend Property ApplyToModelName As Action(Of NodeVM, String)

    Private _isEditing As Boolean
    Public Property IsEditing As Boolean
        Get
            Return _isEditing
        End Get
        Set(value As Boolean)
            If _isEditing <> value Then
                _isEditing = value
                Raise(NameOf(IsEditing))
            End If
        End Set
    End Property

    Public Sub CommitTitle(newTitle As String)
        ' Null, empty or whitespace-only names are ignored without notification, so the previous
        ' title stays.
        If String.IsNullOrWhiteSpace(newTitle) Then Return

        If _title <> newTitle Then
            _title = newTitle
            Raise(NameOf(Title))

            If Not _suppressModelUpdate Then
                ApplyToModelName?.Invoke(Me, newTitle)
            End If
        End If
    End Sub


End Class
