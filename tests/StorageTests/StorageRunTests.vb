Imports System.IO
Imports Xunit

''' <summary>
''' Runs Storage.Main on the sample workbook through the Excel and lp_solve stand-ins, each run
''' with its own data folder holding the sample's simulated prices.
''' </summary>
Public Class StorageRunTests
    ''' <summary>
    ''' Walks up from the test binaries' folder until it reaches the one holding Storage.slnx, under
    ''' which the sample workbook and price data sit.
    ''' </summary>
    Private Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    ''' <summary>
    ''' xUnit creates a new instance for every test, so each test opens its own workbook copy and
    ''' gets its own data folder, and one test's edits never reach another.
    ''' </summary>
    Private ReadOnly book As Excel.Workbook = Excel.Workbook.Open(Path.Combine(Root, "sample", "Storage"))
    ''' <summary>
    ''' Ends with a separator because file names are appended to it directly, and Main writes its
    ''' log, dumps and saved workbook into this folder.
    ''' </summary>
    Private ReadOnly data As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()) & Path.DirectorySeparatorChar
    Private ReadOnly storage As New CommodityStorage.Storage.Storage
    ''' <summary>
    ''' Dates besides weekends that the run's calendar must skip; the trading-day list below is
    ''' built by excluding exactly these.
    ''' </summary>
    Private Shared ReadOnly Holidays As Date() = {#4/3/2026#, #5/25/2026#, #7/3/2026#}

    Private Shared Function FindRoot(ByVal dir As String) As String
        While Not File.Exists(Path.Combine(dir, "Storage.slnx"))
            dir = Path.GetDirectoryName(dir)
        End While
        Return dir
    End Function

    Public Sub New()
        Directory.CreateDirectory(data)
        File.Copy(Path.Combine(Root, "sample", "data", "simprices.csv"), data & "simprices.csv")
        ' Pointing dataloc at the fresh folder makes Main read the copied prices from it and write
        ' its output files there, which the folder listing in the NA-flag test depends on.
        Cell("static parameters", "dataloc").Value = data
    End Sub

    Private Function Cell(ByVal sheet As String, ByVal name As String) As Excel.Range
        Return book.Worksheets(sheet).Range(name)
    End Function

    Private Function Value(ByVal name As String) As Double
        Return CDbl(Cell("Value Output", name).Value)
    End Function

    ''' <summary>
    ''' Reads down from firstrow until the first empty cell and keeps the raw values, so assertions
    ''' compare types too: the text "80" is not 80.0.
    ''' </summary>
    Private Function Column(ByVal sheet As String, ByVal c As Integer, ByVal firstrow As Integer) As List(Of Object)
        Dim values As New List(Of Object)
        While book.Worksheets(sheet).Cells(firstrow + values.Count, c).Value IsNot Nothing
            values.Add(book.Worksheets(sheet).Cells(firstrow + values.Count, c).Value)
        End While
        Return values
    End Function

    ''' <summary>
    ''' Sets the four output switches on the Main sheet to one value, either True or the text "NA".
    ''' </summary>
    Private Sub SetFlags(ByVal flag As Object)
        For Each name In {"Log", "Volumes", "Profits", "debug"}
            Cell("Main", name).Value = flag
        Next
    End Sub

    ''' <summary>Adds monthly contracts from August 2026 to July 2028 to the curve.</summary>
    Private Sub ExtendCurve()
        ' Fills rows 8 to 31 with 24 monthly contracts after the sample's rows. Each row holds the
        ' contract month, a date five days before it, the month's last day, a price swinging
        ' around 3.0 (3.0 for k = 0, about 3.19 for k = 1) and fixed values for the remaining five
        ' columns.
        Dim sheet = book.Worksheets("Financial Arrays")
        For k As Integer = 0 To 23
            Dim contract As Date = #8/1/2026#.AddMonths(k)
            Dim row As Object() = {contract, contract.AddDays(-5), contract.AddMonths(1).AddDays(-1), 3.0 + 0.4 * Math.Sin(k / 2.0), 0, 0.5, 0.03, 1, 0.02}
            For c As Integer = 0 To 8
                sheet.Cells(8 + k, c + 1).Value = row(c)
            Next
        Next
    End Sub

    <Fact>
    Public Sub IntrinsicRunMatchesTheHandValue()
        ' Zero trajectories values only path 0, the intrinsic. Zeroing column 7 of the six curve
        ' rows removes discounting, as the price-bounds test also relies on, so the result can be
        ' matched by plain arithmetic.
        Cell("Main", "trajectories").Value = 0
        For r As Integer = 2 To 7
            book.Worksheets("Financial Arrays").Cells(r, 7).Value = 0
        Next
        storage.Main(book)
        ' Buy 80 April at 2.90 + 0.01 and sell 100 July at 3.40 - 0.01, 10000 MMBtu a contract:
        ' revenue 3,390,000, expenses -2,328,000, costs -80 * (0.02 + 0.0291) + 100 * (0.02 + 0.0339).
        Dim expected As Double = 3390000 - 2328000 - (-80 * 0.0491 + 100 * 0.0539) * 10000
        ' The expected value works out to 1,062,000 − (−3.928 + 5.39) × 10000 = 1,047,380.
        Assert.Equal(expected, Value("INTRINSICMEAN"), 6)
        Assert.Equal(expected, Value("TotalValueMEAN"), 6)
        ' The MMBTU figure divides the same value by 10000 and by 100, here giving 1.04738.
        Assert.Equal(expected / 10000 / 100, Value("INTRINSICMEANMMBTU"), 9)
        ' The book sheet lists one position per curve row as text, with "-0" where nothing trades,
        ' the purchase positive and the sale negative.
        Assert.Equal(New Object() {"-0", "-0", "80", "-0", "-0", "-100"}, Column("book", 3, 2))
        Assert.Equal("80", CStr(book.Worksheets("Data Output").Cells(4, 4).Value))
        Assert.Equal("-100", CStr(book.Worksheets("Data Output Combined").Cells(4, 8).Value))
        ' Main also saves a copy of the workbook in the data folder, and the reopened copy carries
        ' the same value.
        Dim saved = Excel.Workbook.Open(data & "Sample_03-16.xls")
        Assert.Equal(expected, CDbl(saved.Worksheets("Value Output").Range("INTRINSICMEAN").Value), 6)
    End Sub

    ''' <summary>Sets one curve point's simulated price on the given dates of a trajectory.</summary>
    Private Sub SetSimPrice(ByVal trajectory As String, ByVal point As String, ByVal dates As String(), ByVal price As String)
        ' Replaces the fifth field of each row whose trajectory, curve point and date all match,
        ' keeping its first four fields. Every other row is written back unchanged, all joined
        ' with CRLF.
        Dim lines = File.ReadAllLines(data & "simprices.csv").Select(Function(l) l.Split(","c)).
            Select(Function(f) If(f(0) = trajectory And f(1) = point And dates.Contains(f(2)), String.Join(",", f.Take(4)) & "," & price, String.Join(",", f)))
        File.WriteAllText(data & "simprices.csv", String.Join(vbCrLf, lines) & vbCrLf)
    End Sub

    ''' <summary>The Delta Price Bounds cells of every trading day, both sides.</summary>
    Private Function PriceBounds() As List(Of Object)
        ' Starts at row 3 and stops at the first row with no label in column 2. Each row adds
        ' columns 3 to 14 (buy side 3 to 8, sell side 9 to 14), and each trading day has an Upper
        ' and a Lower row.
        Dim sheet = book.Worksheets("Delta Price Bounds")
        Dim cells As New List(Of Object)
        Dim r As Integer = 3
        While sheet.Cells(r, 2).Value IsNot Nothing
            cells.AddRange(Enumerable.Range(3, 12).Select(Function(c) sheet.Cells(r, c).Value))
            r += 1
        End While
        Return cells
    End Function

    <Fact>
    Public Sub StochasticRunSummarisesTheTrajectories()
        ' With Profits on, Main writes dumpvalue.csv, read below with its header skipped and path
        ' 0 excluded.
        Cell("Main", "Profits").Value = True
        storage.Main(book)
        ' Each path's value is its days' revenue plus expenses less costs, as for the intrinsic.
        Dim days = File.ReadLines(data & "dumpvalue.csv").Skip(1).Select(Function(l) l.Split(","c)).Where(Function(f) f(1) <> "0")
        ' Field 1 is the path number, and each path's days sum to one value; the sample prices
        ' hold two simulated paths.
        Dim paths = days.GroupBy(Function(f) f(1)).Select(Function(g) g.Sum(Function(f) CDbl(f(4)) + CDbl(f(5)) - CDbl(f(6))))
        Assert.Equal(2, paths.Count())
        Assert.Equal(paths.Average(), Value("EXTRINSICMEAN"), 6)
        Assert.Equal(Value("EXTRINSICMEAN") + Value("INTRINSICMEAN"), Value("TotalValueMEAN"), 6)
        Assert.InRange(Value("EXTRINSICMEAN"), Value("EXTRINSICMIN"), Value("EXTRINSICMAX"))
        Assert.InRange(Value("TotalValueMEAN"), Value("TotalValueMIN"), Value("TotalValueMAX"))
        Assert.True(Value("EXTRINSICMAX") > Value("EXTRINSICMIN"))
        ' Total value is extrinsic plus the same intrinsic on every path, which shifts all paths
        ' equally and leaves the standard deviation unchanged.
        Assert.Equal(Value("EXTRINSICSTD"), Value("TotalValueSTD"))
        ' Every MMBTU figure, spread measures included, is its value divided by 10000 and by 100.
        For Each name In {"TotalValueMEAN", "TotalValueSTD", "TotalValueMAX", "TotalValueMIN", "EXTRINSICMEAN", "EXTRINSICSTD", "EXTRINSICMAX", "EXTRINSICMIN"}
            Assert.Equal(Value(name) / 10000 / 100, Value(name & "MMBTU"), 9)
        Next
    End Sub

    <Fact>
    Public Sub VolumeReportsHaveAMonthEach()
        storage.Main(book)
        Dim months As Object() = {"2026-03", "2026-04", "2026-05", "2026-06", "2026-07"}
        ' Positions has one row per deal month, March to July 2026, with months as yyyy-MM text.
        Assert.Equal(months, Column("Positions", 1, 2))
        ' Inventory 20 at the start, filled in April by the April purchase, emptied in July.
        Assert.Equal(New Object() {20.0, 100.0, 100.0, 100.0, 0.0}, Column("Positions", 2, 2))
        Assert.Equal(New Object() {"Flat", "Sold", "Flat", "Flat", "Flat"}, Column("Positions", 6, 2))
        Dim physical = book.Worksheets("Physical Output")
        ' Physical Output is laid out around volumetitle: month headers run to its right and row
        ' labels sit one column left, with Average Bought one row below and Average EOM Inv. 23
        ' rows below.
        Assert.Equal("Average Bought", CStr(physical.Range("volumetitle").Offset(1, -1).Value))
        Assert.Equal("Average EOM Inv.", CStr(physical.Range("volumetitle").Offset(23, -1).Value))
        Assert.Equal(months, Enumerable.Range(0, 5).Select(Function(i) physical.Range("volumetitle").Offset(0, i).Value))
        Assert.Equal(100.0, CDbl(physical.Range("volumetitle").Offset(23, 1).Value))
        ' Data Output's month column may run past the five months, so only its first five entries
        ' are compared, while Data Output Combined has exactly five.
        Assert.Equal(months, Column("Data Output", 2, 7).Take(5))
        Assert.Equal(months, Column("Data Output Combined", 1, 7))
        Assert.Equal("Average Sold", CStr(book.Worksheets("Data Output").Range("volumetitlefin").Offset(12, -1).Value))
    End Sub

    <Fact>
    Public Sub PhysicalOutputShowsEveryFigureWithOneSign()
        ' Path 1 sells spot on two June days at 9.
        SetSimPrice("1", "SPOT", {"2026-06-10", "2026-06-11"}, "9.0")
        storage.Main(book)
        Dim title = book.Worksheets("Physical Output").Range("volumetitle")
        ' Four blocks sit at offsets 1, 6, 11 and 16, each with its average first, its high three
        ' rows down and its low four rows down. For every month the average must lie between them,
        ' which fails if the three carry different signs.
        For month As Integer = 0 To 4
            For Each block In {1, 6, 11, 16}
                Dim average = CDbl(title.Offset(block, month).Value)
                Assert.InRange(average, CDbl(title.Offset(block + 4, month).Value), CDbl(title.Offset(block + 3, month).Value))
            Next
        Next
        ' June is column offset 3, and its average in the offset-6 block is negative, the sign
        ' sales carry in the book sheet.
        Assert.Equal(-2.5, CDbl(title.Offset(6, 3).Value))
    End Sub

    <Fact>
    Public Sub PriceBoundsFollowTheCostsThatPriceTheLp()
        ' Without discounting, a spread 0.02 wider with the injection tariff 1.01 * 0.01 lower and
        ' the withdrawal tariff as much higher (fuel 0.01 each way) leaves every LP as it was, so
        ' every bound in price terms stays too.
        For r As Integer = 2 To 7
            book.Worksheets("Financial Arrays").Cells(r, 7).Value = 0
        Next
        storage.Main(book)
        ' Both runs write to the same sheet, so the first run's bounds are copied out before the
        ' second overwrites them.
        Dim before = PriceBounds()
        For r As Integer = 2 To 7
            book.Worksheets("Financial Arrays").Cells(r, 9).Value = 0.04
        Next
        Cell("static parameters", "Injection_tariff").Value = 0.0099
        Cell("static parameters", "Withdrawal_tariff").Value = 0.0301
        ' The second run uses a new Storage object, so nothing held by the first run carries into
        ' it.
        Dim again As New CommodityStorage.Storage.Storage
        again.Main(book)
        Dim after = PriceBounds()
        Assert.Equal(before.Count, after.Count)
        ' Guards against a pass with nothing compared: at least one sell-side cell of the first
        ' row must be a number.
        Assert.Contains(before.Skip(6).Take(6), Function(v) TypeOf v Is Double)
        For i As Integer = 0 To before.Count - 1
            ' Numbers need only match to six places, while text and empty cells must match
            ' exactly.
            If TypeOf before(i) Is Double Then Assert.Equal(CDbl(before(i)), CDbl(after(i)), 6) Else Assert.Equal(before(i), after(i))
        Next
    End Sub

    <Fact>
    Public Sub DeltaReportsHaveARowEachTradingDay()
        storage.Main(book)
        Dim tradingdays As New List(Of Object)
        ' The 138 days from 16 March to 31 July 2026 (16 + 30 + 31 + 30 + 31) span the deal. Dates
        ' are compared as short-date strings, the form the sheets hold.
        For i As Integer = 0 To 137
            Dim d As Date = #3/16/2026#.AddDays(i)
            If d.DayOfWeek <> DayOfWeek.Saturday And d.DayOfWeek <> DayOfWeek.Sunday And Not Holidays.Contains(d) Then tradingdays.Add(d.ToShortDateString)
        Next
        Assert.Equal(tradingdays, Column("Delta Summary", 1, 3))
        Assert.Equal(tradingdays, Column("Monthly Delta", 1, 3))
        Dim bounds = book.Worksheets("Delta Price Bounds")
        Assert.Equal("Upper", CStr(bounds.Cells(3, 2).Value))
        Assert.Equal("Lower", CStr(bounds.Cells(4, 2).Value))
        ' Two rows per trading day starting at row 3 put the last day's Upper row at 3 + 2(n − 1)
        ' = 1 + 2n, with its date in column 1.
        Assert.Equal(CStr(tradingdays.Last()), CStr(bounds.Cells(1 + 2 * tradingdays.Count, 1).Value))
        Assert.Equal("Buy(Long) Side", CStr(bounds.Cells(1, 3).Value))
        Assert.Equal("Sell(Short) Side", CStr(bounds.Cells(1, 9).Value))
        ' The July sale's ranging makes a delta that is finite on day 0.
        Assert.IsType(Of Double)(book.Worksheets("Delta Summary").Cells(3, 3).Value)
    End Sub

    <Fact>
    Public Sub FlagsWriteTheLogAndDumps()
        SetFlags(True)
        storage.Main(book)
        ' The log opens with the commodity and the company named in the workbook.
        Assert.StartsWith("Starting NG storage valuaion for Sample Gas Co", File.ReadLines(data & "log.txt").First())
        Assert.Equal(",Trajectory,Index,1,2,3,4,5,6", File.ReadLines(data & "positions.csv").First())
        ' positions.csv has one column per curve row after trajectory and index. Path 0 shows the
        ' purchase as −80 and the sale as +100, the reverse of the book sheet's signs.
        Assert.Equal(",0,0,0,0,-80,0,0,100", File.ReadLines(data & "positions.csv").Skip(1).First())
        Assert.Equal(",Trajectory, Index,GIG,GIGEOM,Delivered,GAD,GADNEXT,GADDAILY", File.ReadLines(data & "DailyVolumes.csv").First())
        Assert.StartsWith(",0,03/16/2026,", File.ReadLines(data & "dumpvalue.csv").Skip(1).First())
        ' Result files are named by path and by day index padded to three digits, so result2-137
        ' is the last of the 138 days on path 2.
        Assert.Contains("Storage0-0", File.ReadAllText(data & "result0-000.txt"))
        Assert.True(File.Exists(data & "result2-137.txt"))
    End Sub

    <Fact>
    Public Sub NaInAFlagCellReadsAsOff()
        SetFlags("NA")
        storage.Main(book)
        ' With "NA" read as off, only the copied prices remain: no log, dumps, result files or
        ' saved workbook.
        Assert.Equal(New String() {"simprices.csv"}, Directory.GetFiles(data).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub SimulatedPriceForAnUnknownCurvePointIsLoggedAndSkipped()
        Dim lines = File.ReadAllLines(data & "simprices.csv").ToList()
        ' Two rows go in after the header: one for a curve point outside the curve, and one whose
        ' trajectory is not a number.
        lines.Insert(1, "1,Aug2099,2026-03-17,stray,3.1")
        lines.Insert(2, "no,trajectory,here,stray,3.1")
        File.WriteAllText(data & "simprices.csv", String.Join(vbCrLf, lines) & vbCrLf)
        storage.Main(book)
        ' The unknown point is logged with contract index −1 and skipped, and the run's totals
        ' still add up.
        Assert.Contains(" Sim price not found 03/17/2026 for contractedate -1 stray", File.ReadAllLines(data & "log.txt"))
        Assert.Equal(Value("EXTRINSICMEAN") + Value("INTRINSICMEAN"), Value("TotalValueMEAN"), 6)
    End Sub

    <Fact>
    Public Sub UnsupportedCommodityStops()
        Cell("static parameters", "commodity_type").Value = "CL"
        ' Main surfaces the same exception the season functions raise for an unsupported type.
        Assert.Equal("Options not valid", Assert.Throws(Of Exception)(Sub() storage.Main(book)).Message)
    End Sub

    <Fact>
    Public Sub FailedLpStopsWithTheSolverStatus()
        ' With no withdrawal at all, the 20 in store can never leave.
        For r As Integer = 2 To 13
            book.Worksheets("Daily Ratchets").Cells(r, 4).Value = 0
        Next
        ' The solver's status text is appended to a fixed message, and the run stops with a plain
        ' Exception.
        Dim e = Assert.Throws(Of Exception)(Sub() storage.Main(book))
        Assert.Equal("LP Optimizer returned error in optimization, check inputs Model is primal INFEASIBLE", e.Message)
    End Sub

    <Fact>
    Public Sub ThreeYearDealWithBothFlags()
        ExtendCurve()
        Cell("static parameters", "enddate").Value = #7/31/2028#
        Cell("static parameters", "fullbynovflag").Value = True
        Cell("static parameters", "emtbymarflag").Value = True
        Cell("dynamic parameters", "GIG").Value = 0
        Cell("Main", "trajectories").Value = 0
        storage.Main(book)
        ' Ending in July 2028 spans three years, and Positions then has 29 monthly rows: 10 in
        ' 2026, 12 in 2027 and 7 in 2028.
        Assert.Equal(3L, storage.storage_dynamic.dates.numberofyears)
        Assert.Equal(29, Column("Positions", 2, 2).Count)
        Assert.True(Value("INTRINSICMEAN") > 0)
        ' The calendar numbers seasons as the curve does: April starts one.
        Dim days = storage.simcal.m_simcal
        ' Curve rows 3 to 30 run past the sample rows into the added contracts. Each contract's
        ' season number must equal that of the calendar day of its contract date.
        For i As Integer = 3 To 30
            Dim contract As Date = storage.m_trajectory(0).trajectory.ContractDate(i)
            Assert.Equal(storage.m_trajectory(0).trajectory.seasonnumber(i), days(CInt((contract - days(0).transactiondate).TotalDays)).seasonnumber)
        Next
    End Sub

    <Fact>
    Public Sub MonthlyContractsOpenTheSeasonsAndRestartTheirCounters()
        ' Spot and balmo fall in April, the month that opens an NG season, as does the third row.
        book.Worksheets("Financial Arrays").Cells(2, 1).Value = #4/16/2026#
        book.Worksheets("Financial Arrays").Cells(3, 1).Value = #4/17/2026#
        Dim dynamic As New CommodityStorage.Storage.Storage.dynamic_vars
        dynamic.dates.transactiondate = #4/15/2026#
        dynamic.dates.StartDate = #4/15/2026#
        Dim curve As New CurveClass.CurveClass With {.commodityType = "NG"}
        curve.marketbuild(book, dynamic, "NG")
        ' Slot 0 stays unused. The season number steps from 1 to 2 at row 3, where the counter
        ' restarts and then counts 0 to 3 across season 2's four contracts.
        Assert.Equal(New Long() {0, 1, 1, 2, 2, 2, 2}, curve.marketcurve.curves.seasonnumber)
        Assert.Equal(New Long() {0, 0, 1, 0, 1, 2, 3}, curve.marketcurve.curves.seasoncounter)
    End Sub

    <Fact>
    Public Sub OilSeasonsMatchTheCurve()
        ExtendCurve()
        Dim dynamic As New CommodityStorage.Storage.Storage.dynamic_vars
        dynamic.dates.transactiondate = #3/16/2026#
        dynamic.dates.StartDate = #3/16/2026#
        Dim curve As New CurveClass.CurveClass With {.commodityType = "HO"}
        curve.marketbuild(book, dynamic, "HO")
        ' This calendar gets neither holidays nor last trade days; setSeasons alone numbers the
        ' seasons compared below.
        Dim cal As New SimCalendar.simcalendar With {.firstdate = #3/16/2026#, .lastdate = #7/31/2028#}
        cal.caltype = "Daily"
        cal.commodityType = "HO"
        cal.setSeasons()
        For i As Integer = 3 To 30
            Dim contract As Date = curve.marketcurve.curves.ContractDate(i)
            Assert.Equal(curve.marketcurve.curves.seasonnumber(i), cal.m_simcal(CInt((contract - cal.firstdate).TotalDays)).seasonnumber)
        Next
    End Sub
End Class
