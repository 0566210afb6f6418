Imports System.IO
Imports System.Text.RegularExpressions

Namespace WpfRecMin
    ''' <summary>
    ''' Recupera los textos por id del diccionario actual.
    ''' En español se buscan los mensajes con esas ids; en otros idiomas se buscan
    ''' con las ids más 10000. Si no se encuentra se devuelve la id.
    ''' </summary>
    Public NotInheritable Class UiText
        ''' <summary>
        ''' Loaded on first use. A missing file leaves it empty, so every lookup returns the id as
        ''' text.
        ''' </summary>
        Private Shared _dict As Dictionary(Of Integer, String)

        Private Sub New()
        End Sub

        Private Shared Sub EnsureLoaded()
            If _dict Is Nothing Then
                _dict = New Dictionary(Of Integer, String)()
                Dim filePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "rmdraw.rc")
                If File.Exists(filePath) Then
                    ' líneas tipo: 1234   "texto"
                    Dim rx As New Regex("^\s*(\d+)\s+""(.*)""\s*$", RegexOptions.Compiled)
                    For Each line In File.ReadLines(filePath)
                        Dim m As Match = rx.Match(line)
                        If m.Success Then
                            ' An id too large for Integer makes Parse throw instead of skipping
                            ' the line.
                            Dim id As Integer = Integer.Parse(m.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
                            Dim txt As String = m.Groups(2).Value.Replace("""""", """")
                            ' The first text for an id wins; later duplicates are ignored.
                            If Not _dict.ContainsKey(id) Then _dict.Add(id, txt)
                        End If
                    Next
                End If
            End If
        End Sub

        Public Shared Function T(id As Integer) As String
            EnsureLoaded()
            ' A non-Spanish interface looks up id + 10000, so id 25 reads entry 10025.
            Dim key As Integer = If(System.Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.Equals("es", StringComparison.OrdinalIgnoreCase), id, id + 10000)
            Dim val As String = Nothing
            If _dict IsNot Nothing AndAlso _dict.TryGetValue(key, val) Then
                Return val
            End If
            ' The fallback is the requested id, not the shifted key.
            Return id.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
