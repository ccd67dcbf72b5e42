Imports Xunit

''' <summary>
''' The intnx cases shift a date by n months, then snap it to the first ("beg") or last ("end") day
''' of that month. For example, 2024-01-31 plus one month with "end" gives 2024-02-29, since 2024 is
''' a leap year. With n = 0 the date is only aligned, and 2027-01-10 minus one month crosses back
''' into December 2026.
''' </summary>
Public Class ExtendedDatesTests
    <Theory>
    <InlineData("2024-01-31", 1, "end", "2024-02-29")>
    <InlineData("2026-03-31", 0, "end", "2026-03-31")>
    <InlineData("2026-03-31", 0, "beg", "2026-03-01")>
    <InlineData("2026-12-15", 1, "beg", "2027-01-01")>
    <InlineData("2027-01-10", -1, "end", "2026-12-31")>
    Public Sub IntnxShiftsAndAligns(start As String, n As Integer, alignment As String, expected As String)
        Assert.Equal(CDate(expected), New ExtendedDates.ExtendedDates().intnx(DateInterval.Month, CDate(start), n, alignment))
    End Sub
End Class

Public Class SimCalendarTests
    ''' <summary>
    ''' Builds a daily calendar over the given range with two holidays. It assigns range, type and
    ''' holidays before calling setLastTradeDate and setSeasons, and the tests then read the
    ''' holiday, lastTradeDay and seasonnumber fields from the day entries.
    ''' </summary>
    Private Shared Function Calendar(type As String, first As Date, last As Date) As SimCalendar.simcalendar
        Dim cal As New SimCalendar.simcalendar
        cal.firstdate = first
        cal.lastdate = last
        cal.caltype = "Daily"
        ' Tuesday 31 March 2026, the month's last weekday, is a holiday.
        cal.holiday = New CurveClass.CurveClass.holidays With {.holiday = New Date() {Nothing, #3/31/2026#, #5/25/2026#}}
        cal.commodityType = type
        cal.setLastTradeDate()
        cal.setSeasons()
        Return cal
    End Function

    ''' <summary>
    ''' Entries are indexed by whole days since firstdate, so 31 March 2026 in a calendar opening 16
    ''' March is entry 15.
    ''' </summary>
    Private Shared Function Day(cal As SimCalendar.simcalendar, d As Date) As SimCalendar.simcalendar.simday
        Return cal.m_simcal(CInt((d - cal.firstdate).TotalDays))
    End Function

    <Fact>
    Public Sub DailyEntriesWithHolidaysAndLastTradeDays()
        Dim cal = Calendar("NG", #3/16/2026#, #5/31/2026#)
        ' 16 March to 31 May is 16 + 30 + 31 = 77 days, so weekends and holidays keep an entry and
        ' are only flagged, which makes entry 16 fall on 1 April.
        Assert.Equal(77, cal.m_simcal.Length)
        Assert.Equal(#4/1/2026#, cal.m_simcal(16).transactiondate)
        Assert.Equal(1L, cal.m_simcal(16).day)
        Assert.Equal(4L, cal.m_simcal(16).month)
        Assert.Equal(2026L, cal.m_simcal(16).year)
        Assert.True(Day(cal, #3/31/2026#).holiday)
        Assert.False(Day(cal, #3/30/2026#).holiday)
        ' A month's last trade day is its last weekday that is not a holiday. 31 March is a
        ' holiday, so March ends on the 30th, and 31 May 2026 is a Sunday, so May ends on Friday
        ' the 29th.
        Dim lastdays = cal.m_simcal.Where(Function(d) d.lastTradeDay).Select(Function(d) d.transactiondate)
        Assert.Equal(New Date() {#3/30/2026#, #4/30/2026#, #5/29/2026#}, lastdays)
    End Sub

    <Theory>
    <InlineData("NG", "2026-03-31", 1)>
    <InlineData("NG", "2026-04-01", 2)>
    <InlineData("NG", "2027-03-31", 2)>
    <InlineData("NG", "2027-04-01", 3)>
    <InlineData("HO", "2026-12-31", 1)>
    <InlineData("HO", "2027-01-01", 2)>
    <InlineData("HO", "2027-04-01", 2)>
    Public Sub SeasonsStartInTheSeasonsetMonth(type As String, d As String, season As Long)
        ' From a 16 March 2026 start, NG seasons turn over on 1 April (season 2 from 2026-04-01,
        ' season 3 from 2027-04-01) and HO seasons on 1 January.
        Assert.Equal(season, Day(Calendar(type, #3/16/2026#, #4/30/2027#), CDate(d)).seasonnumber)
    End Sub

    <Fact>
    Public Sub FirstDateOpensSeasonOne()
        ' A first date that itself opens an NG season is still numbered season 1.
        Assert.Equal(1L, Calendar("NG", #4/1/2026#, #4/30/2026#).m_simcal(0).seasonnumber)
    End Sub
End Class

Public Class FileLoggerTests
    <Fact>
    Public Sub EachMessageIsOneLineOfANewFile()
        Dim dir = IO.Path.GetTempPath() & IO.Path.GetRandomFileName() & IO.Path.DirectorySeparatorChar
        IO.Directory.CreateDirectory(dir)
        ' An earlier log.txt is written first, so the two-line result shows the logger starts the
        ' file afresh instead of appending.
        IO.File.WriteAllText(dir & "log.txt", "old run")
        Dim log As New Logging.FileLogger("log.txt", dir)
        log.writelog(",Trajectory,Index,1,2", EventLogEntryType.Information)
        log.writelog(",1,03/16/2026,-5,7.5", EventLogEntryType.Warning)
        ' Each writelog call adds exactly its message as one line, with no timestamp or entry-type
        ' text, whatever the entry type.
        Assert.Equal(New String() {",Trajectory,Index,1,2", ",1,03/16/2026,-5,7.5"}, IO.File.ReadAllLines(dir & "log.txt"))
    End Sub
End Class
