''' <summary>
''' Date functions of the storage model.
''' </summary>
Public Class ExtendedDates
    ''' <summary>
    ''' Shifts date by n intervals from the start of its month and aligns the result to that
    ''' month: "beg" gives its first day, "end" its last. For example, 15 January 2024 shifted by
    ''' one month to "end" gives 29 February 2024.
    ''' </summary>
    Public Function intnx(ByVal interval As DateInterval, ByVal startdate As Date, ByVal n As Integer, ByVal alignment As String) As Date
        Dim first As Date = DateAdd(interval, n, DateSerial(Year(startdate), Month(startdate), 1))
        first = DateSerial(Year(first), Month(first), 1)
        If LCase(alignment) = "end" Then
            Return first.AddMonths(1).AddDays(-1)
        End If
        Return first
    End Function
End Class
