Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports System.Reflection
Imports System.Xml

''' <summary>
''' Holds the culture settings and the translated menu texts looked up by numeric id.
''' </summary>
Module ModMenuIdioma

    ''' <summary>
    ''' Loaded on the first TraducirMenu call and then kept, so changing referenciaCultural
    ''' afterwards does not reload the texts.
    ''' </summary>
    Private textosMenu As Dictionary(Of Integer, String)
    Public referenciaCultural As String = "es-ES"

    ''' <summary>
    ''' Inicializa los parámetros de idioma
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub inicializarCulture()

        'Indica que es-ES es la configuración regional predeterminada. 
        Thread.CurrentThread.CurrentCulture = New CultureInfo(referenciaCultural, False)
        Thread.CurrentThread.CurrentUICulture = New CultureInfo(referenciaCultural, False)

        'now make some NFI adjustments  e.g. Currency , Separators      
        Try
            ' Keeps the culture set above but forces "." decimals and "," grouping, so numbers
            ' read and written under it use that format. Any failure is only shown in a message
            ' box.
            Dim newCulture As CultureInfo = DirectCast(Application.CurrentCulture.Clone(), CultureInfo)
            newCulture.NumberFormat.CurrencyDecimalSeparator = "."
            newCulture.NumberFormat.CurrencyGroupSeparator = ","
            newCulture.NumberFormat.NumberDecimalSeparator = "."
            newCulture.NumberFormat.NumberGroupSeparator = ","
            Application.CurrentCulture = newCulture

        Catch ex As Exception

            MsgBox(ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Carga el XML que tiene los textos del menú
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CargarXmlMenu()

        'Inicializar el diccionario de menús
        textosMenu = New Dictionary(Of Integer, String)

        'Nombre del fichero a cargar en función de la cultura
        Dim prefijoCulture As String = referenciaCultural.Substring(0, 2).ToLower()
        ' Only the first two letters of referenciaCultural choose the file. For example, "es-ES"
        ' reads menu_es.xml from the startup folder.
        Dim pathFich As String = Path.Combine(Application.StartupPath, String.Format("menu_{0}.xml", prefijoCulture))

        Dim xDoc As New XmlDocument
        ' A missing or malformed file throws here, out of TraducirMenu. The dictionary is already
        ' created by then, so later lookups find it empty and return ids.
        xDoc.Load(pathFich)

        ' Every Texto element needs a numeric id attribute; with a repeated id the last one wins.
        For Each xTextoNode As XmlNode In xDoc.SelectNodes("//Texto")

            'Recuperar parámetros clave
            Dim id As Integer = Integer.Parse(xTextoNode.Attributes("id").Value)

            'Recupera el texto traducido
            Dim traduccion As String = xTextoNode.InnerText

            'Almacena en el diccionario
            textosMenu(id) = traduccion
        Next

    End Sub

    ''' <summary>
    ''' Recupera el texto traducido correspondiente a la cultura que está en vigor
    ''' </summary>
    ''' <param name="id">Identificador del texto a recuperar</param>
    ''' <returns>Cadena traducida del identificador de texto indicado</returns>
    ''' <remarks></remarks>
    Public Function TraducirMenu(id As Integer) As String

        'Si no está inicializado el diccionario de menús
        If textosMenu Is Nothing Then CargarXmlMenu()

        'Recupera el texto del diccionario
        Dim textoTraducido As String = Nothing

        'Si existe la traducción
        If textosMenu.TryGetValue(id, textoTraducido) Then
            Return textoTraducido
        Else
            ' Unknown ids come back as their number in text, so 42 gives "42" and the menu still
            ' shows something.
            Return id.ToString
        End If

    End Function

End Module
