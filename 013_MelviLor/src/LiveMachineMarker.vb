' Holds the display state of a live machine marker: an identifier, position, labels, symbol,
' material state and a trail of past points. The symbol size defaults to 40 and is bounded by the
' two constants.
Imports RMFreeCore.Integrations.Minetrack
Imports GarmeRen

Public NotInheritable Class LiveMachineMarker
    Public Const MinimumSymbolSize As Integer = 16
    Public Const MaximumSymbolSize As Integer = 96

    Private _symbolSize As Integer = 40

    Public Property SymbolSize As Integer
        Get
            Return _symbolSize
        End Get
        Set(value As Integer)
            ' Each assignment passes through Clamp with the two constants as bounds; the getter
            ' returns the stored value unchanged.
            _symbolSize = Clamp(value, MinimumSymbolSize, MaximumSymbolSize)
        End Set
    End Property

    Public Property MachineryId As Integer
    Public Property Position As Point3D
    Public Property Name As String
    Public Property TypeId As Integer
    Public Property Information As String
    Public Property Symbol As MinetrackSymbol
    Public Property MaterialState As MinetrackMaterialState
    ''' <summary>
    ''' Starts as a shared empty array, not Nothing, so readers can enumerate the trail without a
    ''' null check.
    ''' </summary>
    Public Property Trail As IReadOnlyList(Of Point3D) = Array.Empty(Of Point3D)()
End Class
