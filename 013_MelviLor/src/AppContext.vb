''' <summary>
''' Holds process-wide state in shared members and cannot be instantiated. The user file path is
''' built from the folder property during type initialization, which works only because the folder
''' field is declared, and so initialized, before it.
''' </summary>
Public NotInheritable Class AppContext

    Private Shared _Usuario As String

    Private Shared _CarpetaRecMin As String = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "RecMin_Files")

    Private Shared _FicheroUsuario As String =
                IO.Path.Combine(CarpetaRecMin, "USUARIO.USR")

    Public Shared Property Usuario As String
        Get
            Return _Usuario
        End Get
        Set(value As String)
            _Usuario = value
        End Set
    End Property

    Public Shared ReadOnly Property CarpetaRecMin As String
        Get
            Return _CarpetaRecMin
        End Get
    End Property

    Public Shared ReadOnly Property FicheroUsuario As String
        Get
            Return _FicheroUsuario
        End Get
    End Property

    Private Sub New()
    End Sub

End Class
