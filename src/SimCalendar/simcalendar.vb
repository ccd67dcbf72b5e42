''' <summary>
''' The simulation calendar: one entry a day from firstdate to lastdate. Set the dates, then
''' caltype, holiday and commodityType, then call setLastTradeDate and setSeasons.
''' </summary>
Public Class simcalendar

    Public Structure simday
        Public transactiondate As Date
        Public day As Long
        Public month As Long
        Public year As Long
        ''' <summary>The date is in the holiday list.</summary>
        Public holiday As Boolean
        ''' <summary>The last business day of the month: not a Saturday, Sunday or holiday.</summary>
        Public lastTradeDay As Boolean
        Public seasonnumber As Long
    End Structure

    Public m_simcal() As simday
    Public firstdate As Date
    Public lastdate As Date
    Public commodityType As String
    ''' <summary>
    ''' What CurveClass.holiday returns, handed back as it is; its holiday member lists the dates.
    ''' </summary>
    Public holiday As Object
    Private m_caltype As String

    ''' <summary>
    ''' "Daily" builds one entry per calendar day, entry i being firstdate plus i days.
    ''' </summary>
    Public Property caltype() As String
        Get
            Return m_caltype
        End Get
        Set(ByVal value As String)
            m_caltype = value
            If LCase(value) = "daily" Then
                ReDim m_simcal(CInt(DateDiff(DateInterval.Day, firstdate, lastdate)))
                For i As Integer = 0 To m_simcal.GetUpperBound(0)
                    m_simcal(i).transactiondate = firstdate.AddDays(i)
                    m_simcal(i).day = m_simcal(i).transactiondate.Day
                    m_simcal(i).month = m_simcal(i).transactiondate.Month
                    m_simcal(i).year = m_simcal(i).transactiondate.Year
                Next
            End If
        End Set
    End Property

    Public Sub setLastTradeDate()
        Dim lastday As Date
        For i As Integer = 0 To m_simcal.GetUpperBound(0)
            m_simcal(i).holiday = isholiday(m_simcal(i).transactiondate)
            lastday = DateSerial(CInt(m_simcal(i).year), CInt(m_simcal(i).month) + 1, 0)
            While Weekday(lastday, FirstDayOfWeek.Monday) > 5 Or isholiday(lastday)
                lastday = lastday.AddDays(-1)
            End While
            m_simcal(i).lastTradeDay = (m_simcal(i).transactiondate = lastday)
        Next
    End Sub

    ''' <summary>
    ''' Numbers the seasons as CurveClass numbers the curve's: 1 from firstdate, one more at each
    ''' later start of the month that seasonset names.
    ''' </summary>
    Public Sub setSeasons()
        Dim startmonth As Long = CurveClass.CurveClass.seasonset(commodityType, True)
        For i As Integer = 0 To m_simcal.GetUpperBound(0)
            If i = 0 Then
                m_simcal(i).seasonnumber = 1
            ElseIf m_simcal(i).day = 1 And m_simcal(i).month = startmonth Then
                m_simcal(i).seasonnumber = m_simcal(i - 1).seasonnumber + 1
            Else
                m_simcal(i).seasonnumber = m_simcal(i - 1).seasonnumber
            End If
        Next
    End Sub

    Private Function isholiday(ByVal d As Date) As Boolean
        Return Array.IndexOf(holiday.holiday, d) <> -1
    End Function
End Class
