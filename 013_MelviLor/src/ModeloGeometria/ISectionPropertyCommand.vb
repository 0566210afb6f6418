' Lets a command report whether it can be replayed after sectioning, and return an edit command
' built without the given section profiles.
Imports GarmeRen

Namespace ModeloGeometria
Public Interface ISectionPropertyCommand
    ReadOnly Property CanReplayAfterSection As Boolean
    Function WithoutSectionProfiles(profiles As ISet(Of IEntityGroup)) As IEditCommand
End Interface
End Namespace
