' Loads and saves report settings objects as XML files in the user's report directory. Leer first
' creates a file holding a default-constructed instance when none exists, then reads it back with
' DTD processing prohibited and no resolver. Guardar writes to a uniquely named temporary file
' beside the target and then swaps it into place.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports RMFreeCore.Common

'10.0.15 Extrae el acceso a almacén de la clase principal
''' <summary>
''' Gestiona las plantillas de informe en disco
''' </summary>
Friend NotInheritable Class AlmacenGestor

    Friend Shared ReadOnly Property Directorio As String
        Get
            Return RecMinUserStorage.Default.ReportManagerDirectory
        End Get
    End Property

    Friend Shared Function Leer(Of T As New)(nombre As String) As T
        Dim ruta As String = Path.Combine(Directorio, nombre)
        If Not File.Exists(ruta) Then
            Dim vacio As T = New T()
            ' The callback receives a path and writes a serialized empty T into it, so the read
            ' below always finds a file.
            RecMinUserStorage.CreateIfMissing(ruta, Sub(temp)
                                                        Using fs As FileStream = File.Create(temp)
                                                            Dim ser As XmlSerializer = New XmlSerializer(GetType(T))
                                                            ser.Serialize(fs, vacio)
                                                        End Using
                                                    End Sub)
        End If
        ' With DTDs prohibited and no resolver, the reader never expands or fetches external
        ' entities.
        Dim settings As XmlReaderSettings = New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Prohibit,
            .XmlResolver = Nothing
                }
        Using fs As XmlReader = XmlReader.Create(ruta, settings)
            Dim ser As XmlSerializer = New XmlSerializer(GetType(T))
            Return DirectCast(ser.Deserialize(fs), T)
        End Using
    End Function

    Friend Shared Sub Guardar(Of T)(nombre As String, datos As T)
        Directory.CreateDirectory(Directorio)
        Dim finalPath As String = Path.Combine(Directorio, nombre)
        ' The "N" format gives 32 hex digits, so concurrent saves of the same name get different
        ' temporary files.
        Dim tempPath As String = finalPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
        Try
            Using fs As FileStream = File.Create(tempPath)
                Dim ser As XmlSerializer = New XmlSerializer(GetType(T))
                ser.Serialize(fs, datos)
            End Using

            ' File.Replace requires the destination to exist, which is why a first save falls back
            ' to File.Move.
            If File.Exists(finalPath) Then
                File.Replace(tempPath, finalPath, Nothing, True)
            Else
                File.Move(tempPath, finalPath)
            End If
        Finally
            ' After a successful Replace or Move the temporary file is gone, so this deletes only
            ' what a failed write left behind.
            If File.Exists(tempPath) Then
                File.Delete(tempPath)
            End If
        End Try
    End Sub

    Private Sub New()
    End Sub

End Class
