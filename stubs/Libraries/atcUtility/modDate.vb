' Stand-in for the date helpers of atcUtility, an outside library that can't be had here.
' Written from this project's calls only. Julian dates are OLE Automation dates (days since 1899-12-30).
' Date arrays hold year, month, day, hour, minute, second; as in UCI files, midnight is written as
' hour 24 of the day before (2000/01/10 24:00 rather than 2000/01/11 00:00).
Namespace atcUtility
    Public Module modDate
        Public Const JulianHour As Double = 1 / 24
        Public Const JulianSecond As Double = 1 / 86400

        ''' <summary>Fills aDate with the date array of a Julian date (to the nearest second).</summary>
        Public Sub J2Date(ByVal aJulianDate As Double, ByRef aDate() As Integer)
            Dim lDate As Date = Date.FromOADate(aJulianDate)
            aDate = DateArray(New Date(CLng(Math.Round(lDate.Ticks / TimeSpan.TicksPerSecond)) * TimeSpan.TicksPerSecond))
        End Sub

        ''' <summary>The date as text, e.g. "2000/01/01 24:00:00".</summary>
        Public Function DumpDate(ByVal aJulianDate As Double) As String
            Dim lDate(5) As Integer
            J2Date(aJulianDate, lDate)
            Return String.Format("{0:0000}/{1:00}/{2:00} {3:00}:{4:00}:{5:00}", lDate(0), lDate(1), lDate(2), lDate(3), lDate(4), lDate(5))
        End Function

        ''' <summary>Sets aEndDate to aStartDate plus aNumSteps steps of aTimeStep units (atcTimeUnit codes: 3 hour, 4 day).</summary>
        Public Sub TIMADD(ByVal aStartDate() As Integer, ByVal aTimeUnit As Integer, ByVal aTimeStep As Integer, ByVal aNumSteps As Integer, ByRef aEndDate() As Integer)
            Dim lDate As Date = New Date(aStartDate(0), aStartDate(1), aStartDate(2)).AddHours(aStartDate(3)).AddMinutes(aStartDate(4)).AddSeconds(aStartDate(5))
            Select Case aTimeUnit
                Case atcTimeUnit.TUHour : lDate = lDate.AddHours(aTimeStep * aNumSteps)
                Case atcTimeUnit.TUDay : lDate = lDate.AddDays(aTimeStep * aNumSteps)
                Case Else : Throw New ArgumentException("Time unit " & aTimeUnit & " is not handled")
            End Select
            aEndDate = DateArray(lDate)
        End Sub

        Private Function DateArray(ByVal aDate As Date) As Integer()
            If aDate.TimeOfDay.Ticks = 0 Then
                aDate = aDate.AddDays(-1)
                Return {aDate.Year, aDate.Month, aDate.Day, 24, 0, 0}
            End If
            Return {aDate.Year, aDate.Month, aDate.Day, aDate.Hour, aDate.Minute, aDate.Second}
        End Function
    End Module
End Namespace
