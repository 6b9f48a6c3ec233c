Imports System.IO
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6
    Partial Public Module ModGeneral
        ''' <summary>True when value lies from minimum to maximum, both included.</summary>
        <Extension>
        Public Function IsInRange(value As Double, minimum As Double, maximum As Double) As Boolean
            Return value >= minimum AndAlso value <= maximum
        End Function

        Public Function Min(a As Integer, b As Integer) As Integer
            Return Math.Min(a, b)
        End Function

        Public Function Max(a As Integer, b As Integer) As Integer
            Return Math.Max(a, b)
        End Function

        ''' <summary>The value held within minimum and maximum.</summary>
        Public Function ToRange(value As Double, minimum As Double, maximum As Double) As Double
            Return Math.Min(Math.Max(value, minimum), maximum)
        End Function

        ''' <summary>The time rounded up to a whole second, e.g. 10:00:00.2 gives 10:00:01.</summary>
        Public Function RoundUpToSecond(value As Date) As Date
            Dim ticks = value.Ticks Mod TimeSpan.TicksPerSecond
            Return If(ticks = 0, value, value.AddTicks(TimeSpan.TicksPerSecond - ticks))
        End Function

        Public Function RoundUpToSecond(value As TimeSpan) As TimeSpan
            Dim ticks = value.Ticks Mod TimeSpan.TicksPerSecond
            Return If(ticks <= 0, value - TimeSpan.FromTicks(ticks), value + TimeSpan.FromTicks(TimeSpan.TicksPerSecond - ticks))
        End Function

        ''' <summary>True when the two times are at most seconds apart.</summary>
        Public Function IsDateNear(first As Date, second As Date, seconds As Double) As Boolean
            Return Math.Abs((first - second).TotalSeconds) <= seconds
        End Function
    End Module
End Namespace
