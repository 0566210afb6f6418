' Keeps drill grid planning options, an optional surface, and a stack of saved batches.
Imports GalvaRo.Boreholes
Imports RMFreeCore.Data.Factory
Imports GarmeRen

Public NotInheritable Class SondeoGridPlanningSession

    Public Property Options As New DrillGridOptions()

    Public Property Surface As EntityRef?

    Public ReadOnly History As New Stack(Of (SavedSondeoGridBatch, DrillGridOptions, EntityRef?))()

End Class
