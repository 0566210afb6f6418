'9.7.2 Extrae la clase de datos en este archivo
Public Class PreferenciasEntrada
    Public Property Recordar As Boolean
    Public Property Opcion As String = "Clasico"
End Class

Public Class ColumnaInformeNuevo
    Public Property Campo As String = ""
    Public Property Titulo As String = ""
    Public Property Decimales As Integer = 2
    Public Property Agregacion As String = "Ninguna"
    Public Property NivelGrupo As Integer
    Public Property Descendente As Boolean
End Class

''' <summary>
''' Property initializers act as defaults: elements absent from an older XML file keep these
''' values when deserialized.
''' </summary>
Public Class ConfiguracionInformeNuevo

    Public Property Idioma As String = ""
    ''' <summary>
    ''' Older files have no Origen element, so they load as Access sources.
    ''' </summary>
    Public Property Origen As String = "MDB" '10.0.32 Para conservar compatibilidad hacia atrás el valor por defecto es el de Acces. Antes no había intención de permitir
    Public Property Subtotales As Boolean = True
    ''' <summary>
    ''' Created up front so a file without columns loads an empty list rather than Nothing.
    ''' </summary>
    Public Property Columnas As New ComponentModel.BindingList(Of ColumnaInformeNuevo)
    Public Property Conexion As ConexionInformeNuevo = New ConexionInformeNuevo
    Public Property Tabla As String = ""
    Public Property Esquema As String = "" '10.0.32 Nueva propiedad para los esquemas de PostgreSQL

    '10.0.23 añadimos configuración sobre el pie del informe
    Public Property Titulo As String = "Informe de recursos y reservas"
    Public Property NotaPie As String = ""
    Public Property CampoPeso As String = ""
    Public Property CampoFactor As String = ""
    Public Property UsarFactor As Boolean
    Public Property MostrarPeso As Boolean = True
    Public Property MostrarVolumen As Boolean
    Public Property VolumenBloque As Decimal

    Public Property CampoVolumenBloque As String = "" '10.0.23b
    Public Property MostrarDetalle As Boolean '10.0.32 
    Public Property PredicadoSQL As String = "" 'para el informe del BRU

    ''' <summary>
    ''' 29.7 by 21 is an A4 sheet in landscape, in centimetres.
    ''' </summary>
    Public Property AnchoPagina As Decimal = 29.7D '10.0.24
    Public Property AltoPagina As Decimal = 21D '10.0.24

    Public Property Filtros As New ComponentModel.BindingList(Of FiltroInformeNuevo) '10.0.31

End Class

'10.0.32 Extraida de nivel superior
Public Class ConexionInformeNuevo
    Public Property Archivo As String = ""
    Public Property Servidor As String = "localhost"
    ''' <summary>
    ''' 5432 is PostgreSQL's default port.
    ''' </summary>
    Public Property Puerto As Integer = 5432
    Public Property BaseDatos As String = ""
    Public Property Usuario As String = ""
    Public Property ProveedorAccess As String = "Microsoft.ACE.OLEDB.12.0" '10.0.30 Nueva propiedad. Añadimos en el último momento el proveedor en lugar del archivo directamente
    Public Property TiempoEspera As Integer = 120 '10.0.30 Nueva propiedad 
End Class

Public Class FiltroInformeNuevo
    Public Property Campo As String = ""
    Public Property Operador As String = "="
    Public Property Valor As String = ""
End Class
