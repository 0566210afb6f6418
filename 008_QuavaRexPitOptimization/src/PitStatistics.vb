''' <summary>
''' Holds totals recorded against a Price. Benefit is recomputed as Income minus Cost on each read.
''' Grade is Metal over OreTonnes (50 over 1000 gives 0.05), and 0 when OreTonnes is zero, negative
''' or NaN.
''' </summary>
Public Class PitStatistics
    Public Property Price As Single
    Public Property Blocks As Integer
    Public Property EconomicValue As Long
    Public Property OreTonnes As Double
    Public Property WasteTonnes As Double
    Public Property Metal As Double
    Public Property Income As Double
    Public Property Cost As Double
    Public ReadOnly Property Benefit As Double
        Get
            Return Income - Cost
        End Get
    End Property
    Public ReadOnly Property Grade As Double
        Get
            If Not (OreTonnes > 0R) Then Return 0R
            Return Metal / OreTonnes
        End Get
    End Property
End Class
