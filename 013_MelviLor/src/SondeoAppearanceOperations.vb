' Copies the stored default collar radius, collar colour and lithology width onto a SondeoGroup.
Imports RMFreeCore.Configuration
Imports GarmeRen

Public NotInheritable Class SondeoAppearanceOperations

    Public Shared Sub ApplyDefaults(group As SondeoGroup, Optional preferences As SondeoAppearancePreferences = Nothing)
        Dim defaults = If(preferences, New SondeoAppearancePreferences(Nothing)).Read()
        ' A setting is applied only when it has a value, so an undefined preference leaves the
        ' group's current value in place.
        If defaults.CollarRadius.HasValue Then group.CollarRadius = defaults.CollarRadius.Value
        If defaults.CollarColorArgb.HasValue Then group.ColorArgbInicio = defaults.CollarColorArgb.Value
        If defaults.LithologyWidth.HasValue Then group.LithologyWidth = defaults.LithologyWidth.Value
    End Sub

End Class
