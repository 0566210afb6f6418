''' <summary>
''' Holds two string values, First and Second, with no behaviour.
''' </summary>
Public NotInheritable Class RoofBaseRememberedGuide

    Public Property First As String

    Public Property Second As String

End Class
