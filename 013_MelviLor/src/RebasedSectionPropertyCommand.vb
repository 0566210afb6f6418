Imports MelviLor.ModeloGeometria
Imports GarmeRen

''' <summary>
''' Se utiliza para rehacer una secuencia de comandos que modifican propiedades
''' de entidades de sección. Cuando los perfiles de sección son eliminados, el
''' comando se transforma en un nuevo comando con la misma descripción.
''' </summary>
Friend NotInheritable Class RebasedSectionPropertyCommand
    Implements IEditCommand, ISectionPropertyCommand

    Private ReadOnly _create As Func(Of IEditCommand)
    Private _edit As IEditCommand
    Private _Description As String

    Public Sub New(ByVal create As Func(Of IEditCommand), ByVal description As String)
        _create = create
        _Description = description
    End Sub

    Public ReadOnly Property Description As String Implements IEditCommand.Description
        Get
            Return _Description
        End Get
    End Property

    Public ReadOnly Property CanReplayAfterSection As Boolean Implements ISectionPropertyCommand.CanReplayAfterSection
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The profiles are not used. The result is a fresh command with no edit yet, so the
    ''' factory runs again on its next Execute, against the state left by the section.
    ''' </summary>
    Public Function WithoutSectionProfiles(ByVal profiles As ISet(Of IEntityGroup)) As IEditCommand Implements ISectionPropertyCommand.WithoutSectionProfiles
        Return New RebasedSectionPropertyCommand(_create, Me.Description)
    End Function

    Public Sub Execute() Implements IEditCommand.Execute
        ' The edit is built on the first Execute and reused on redo. Undo needs Execute to
        ' have run first.
        If _edit Is Nothing Then
            _edit = _create()
        End If

        _edit.Execute()
    End Sub

    Public Sub Undo() Implements IEditCommand.Undo
        _edit.Undo()
    End Sub
End Class
