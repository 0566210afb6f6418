Imports GarmeRen

Namespace ModeloGeometria
''' <summary>
''' A section applied to the project; SectionProfiles are the profile groups it created.
''' </summary>
Public Interface ISectionHistoryCommand
    Inherits IEditCommand
    ReadOnly Property SectionProfiles As IReadOnlyCollection(Of IEntityGroup)
End Interface
End Namespace
