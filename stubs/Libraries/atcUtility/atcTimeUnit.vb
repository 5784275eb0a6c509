' Stand-in for the time-unit and transform enumerations of atcUtility, an outside library that can't be had here.
' Only the values this project names. The time-unit numbers are the codes TIMADD takes (3 = hour).
Namespace atcUtility
    Public Enum atcTimeUnit
        TUHour = 3
        TUDay = 4
    End Enum

    ''' <summary>How values are combined when a series is aggregated to a longer time step.</summary>
    Public Enum atcTran
        TranSumDiv
        TranMax
        TranMin
    End Enum
End Namespace
