' Stand-in for the vendor library SKAddInGlobals (stubs/README.md): the unit enums the project's values use.
Namespace TORTERIO

    Public Class SKAddInGlobals
        Public Enum SpeedUnits
            speed_kmh = 0
            speed_ms = 1
        End Enum

        Public Enum DistanceUnits
            dist_meter = 0
            dist_steps = 1
        End Enum
    End Class

End Namespace
