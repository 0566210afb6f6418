' Helper types for a WPF drawing-view control: three parameterless delegate signatures for change
' notifications, a private enum that picks one of three numeric assay settings, and private
' structures that group slider range and step values or a field and legend name pair.
Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    Public Delegate Sub ActiveViewportChangedEventHandler()
    Public Delegate Sub ProyectoModificadoEventHandler()
    Public Delegate Sub OrdenDibujoModificadoEventHandler()

    Private Enum SondeoAssayNumericProperty
        SubtractValue
        UpperCutoff
        ScaleValueForTenMetres
    End Enum

    Private Structure AssayScaleSliderParameters
        Public Minimum As Double
        Public Maximum As Double
        Public SliderStep As Double
        Public LargeStep As Double
        Public WheelStep As Double
    End Structure

    Private Structure BlockColourSelection
        Public FieldName As String
        Public LegendName As String
    End Structure

End Class
