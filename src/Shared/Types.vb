' The project's own implementation of the shared types its callers name: the future scenario enum
' that calc_cchange2 passes to Rcp.
Namespace Global.MN8.[Shared].Types

    ''' <summary>
    ''' Emission scenario, assigned straight from scenX. 0 means no scenario.
    ''' </summary>
    Public Enum FutureScenarios
        None = 0
        RCP26 = 1
        RCP45 = 2
        RCP85 = 3
    End Enum

End Namespace
