' Test hooks for interval measurement and output values. Every method here has an empty body, so
' calling any of them has no effect.
Imports System
Imports System.Globalization.CultureInfo
Imports System.Threading.Thread

Public Module Test

    Public Sub Test_MeasureInterval1()

    End Sub

    Public Sub Test_MeasureInterval2()

    End Sub

    Public Sub Test_MeasureIntervalAvg1()

    End Sub

    Public Sub Test_MeasureIntervalAvg2()

    End Sub

    Public Sub Test_Output(ByVal Value As Object)

    End Sub

End Module
