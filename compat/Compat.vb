' Shared by every VB project: the few .NET helpers that net48 lacks (VB can't see C# extension members).
' A call site that used the newer API calls the helper of the same name here instead.
Friend Module RecMinCompat

    Friend Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Module
