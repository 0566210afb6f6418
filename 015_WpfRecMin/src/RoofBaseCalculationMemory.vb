''' <summary>
''' Holds a sealed set of settable values and has no logic of its own: text identifiers, step and
''' extension sizes, integer mode and colour codes, two flags, hole names, string-keyed Boolean
''' intervals, RoofBaseRememberedGuide entries, and an upper name and type, with Version starting at
''' 1.
''' </summary>
Public NotInheritable Class RoofBaseCalculationMemory

    ''' <summary>
    ''' Initial values: StepSize 10, ShowMesh True, UpperType -1; the collections start empty, not
    ''' Nothing.
    ''' </summary>
    Public Property Version As Integer = 1

    Public Property Field As String

    Public Property Category As String

    Public Property Name As String

    Public Property StepSize As Double = 10.0

    Public Property Extension As Double

    Public Property OutputMode As Integer

    Public Property Color As Integer

    Public Property AllowEnds As Boolean

    Public Property ShowMesh As Boolean = True

    Public Property Holes As New List(Of String)

    Public Property Intervals As New Dictionary(Of String, Boolean)

    Public Property Guides As New List(Of RoofBaseRememberedGuide)

    Public Property UpperName As String

    Public Property UpperType As Integer = -1

End Class
