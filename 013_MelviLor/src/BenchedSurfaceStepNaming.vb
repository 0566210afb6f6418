' Builds the next step name for a benched surface by peeling any chain of step suffixes off a name
' to reach its root, while summing the steps found. NextName then checks every line and surface
' group name in the project that shares that root, and returns one step past the highest.
Imports System.Text.RegularExpressions
Imports GarmeRen

''' <summary>
''' Nombre para el siguiente paso de una superficie bancal.
''' Los pasos derivados se modelan como "Nombre - step 01", "Nombre - step 02", etc.
''' Un nombre con paso se interpreta recursivamente hasta recuperar el nombre raíz.
''' </summary>
Public NotInheritable Class BenchedSurfaceStepNaming

    ''' <summary>
    ''' Matches a trailing " - step N" in any case, and its captured digits are added to the step
    ''' count.
    ''' </summary>
    Private Shared ReadOnly StepSuffix As New Regex(
        "\s+-\s+step\s+([0-9]+)$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
    Private Shared ReadOnly LegacySuffix As New Regex(
        "\s+-\s+(?:continuación|continuation|continuação|prolongement)$",
        RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Strips suffixes from the end until neither pattern matches, so mixed chains work: "Bench -
    ''' step 02 - continuation" counts one for the legacy word, then two more, giving ("Bench", 3).
    ''' </summary>
    Private Shared Function SplitName(name As String) As (Root As String, [Step] As Integer)
        Dim root = name.Trim()
        Dim currentStep As Integer = 0
        Do
            Dim m = StepSuffix.Match(root)
            Dim parsed As Integer
            If m.Success AndAlso Integer.TryParse(
                    m.Groups(1).Value, Globalization.NumberStyles.None,
                    Globalization.CultureInfo.InvariantCulture, parsed) Then
                currentStep += parsed
                root = root.Substring(0, m.Index).TrimEnd()
                Continue Do
            End If

            Dim legacy = LegacySuffix.Match(root)
            If Not legacy.Success Then Exit Do
            currentStep += 1
            root = root.Substring(0, legacy.Index).TrimEnd()
        Loop

        Return (root, currentStep)
    End Function

    Public Shared Function NextName(project As ProyectoGeom, sourceName As String) As String
        Dim split = SplitName(sourceName)
        Dim maxStep = split.Step
        For Each existingName In project.Lineas.Groups.Select(Function(g) g.Name) _
                                   .Concat(project.Superficies.Groups.Select(Function(g) g.Name))
            Dim existing = SplitName(existingName)
            ' Roots compare without case, but the result keeps the source's casing: source "Bench
            ' - step 01" with an existing "bench - step 03" gives "Bench - step 04".
            If String.Equals(existing.Root, split.Root, StringComparison.OrdinalIgnoreCase) Then
                maxStep = Math.Max(maxStep, existing.Step)
            End If
        Next

        ' D2 pads to at least two digits, so step 7 reads "07" while 100 stays "100".
        Return $"{split.Root} - step {(maxStep + 1).ToString("D2",
                                                            Globalization.CultureInfo.InvariantCulture)}"
    End Function


End Class
