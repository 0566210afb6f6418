' Adds to the window class a private enumeration of thirteen left-toolbar kinds, usable only
' inside MainWindow.
Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private Enum LeftToolbarKind
        ''' <summary>
        ''' Being first, Principal has value zero, so it is the default for any unassigned variable
        ''' of this enum.
        ''' </summary>
        Principal
        Abrir
        Encajes
        Edicion
        SeleccionElementos
        Lineas
        Superficies
        Puntos
        Triangulos
        Bloques
        Sondeos
        Notas
        Pentaedros
    End Enum

End Class
