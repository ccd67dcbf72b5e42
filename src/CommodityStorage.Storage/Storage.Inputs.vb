' Reads a storage model's inputs from a late-bound Excel workbook into the shared state of this
' partial class, and builds a basis array from stored position intrinsics. readXcelData fills
' printflag, storage_static, storage_dynamic, m_trajectories and solverpath from named ranges on
' the "Main", "static parameters" and "dynamic parameters" sheets, then derives the month,
' first-contract and year counts. readXcelRatchets resets storage_static.dailyratchets and, for
' the daily type, fills it from a sheet. storage_basis reads m_position, so it depends on
' positions having already been recorded for earlier days. Option Strict Off permits the
' late-bound calls on Object used throughout.
Option Strict Off
Option Explicit On

Imports System
Imports CurveClass
Imports CommodityStorage
Imports PositionClass
Imports System.Data.SqlClient
Imports ExtendedDates
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Partial Public Class Storage

    ''' <summary>
    ''' For each curve index from 2 to curvesize, copies one intrinsic value into basis, splitting
    ''' by sign: positive values go to the upper half at i + curvesize, and zero or negative values
    ''' go to i. So basis needs an upper bound of at least 2 * curvesize. With curvesize 12, an
    ''' intrinsic of 0.5 at i = 3 lands in basis(15), while -0.2 lands in basis(3). The slot that is
    ''' not written keeps whatever the caller's array already held.
    ''' </summary>
    Private Sub storage_basis(ByRef basis() As Double, ByVal j As Integer, ByVal dayctr As Integer)
        Dim curvesize As Integer
        Dim i As Integer
        curvesize = storage_dynamic.CurveSize
        For i = 2 To curvesize 'since the row of spot prices are all zero.
            ' A dayctr of 0 or 1 falls back to day 0, position 0, and j is then ignored.
            If dayctr > 1 Then
                If m_position(dayctr - 1).positions(j).Intrinsic(i) > 0 Then
                    basis(i + curvesize) = m_position(dayctr - 1).positions(j).Intrinsic(i)
                Else
                    basis(i) = m_position(dayctr - 1).positions(j).Intrinsic(i)  'just have it for the forward
                End If
            Else
                If m_position(0).positions(0).Intrinsic(i) > 0 Then
                    basis(i + curvesize) = m_position(0).positions(0).Intrinsic(i)
                Else
                    basis(i) = m_position(0).positions(0).Intrinsic(i)  'just have it for the forward
                End If
            End If
        Next i
    End Sub
    ''' <summary>
    ''' read in the basic information as well as the print flags from the store model spreadsheet
    ''' </summary>
    Private Sub readXcelData(ByRef storagemodel As Object)
        Dim currentdate As DateTime
        Dim dynamic_parameters As Object
        Dim static_parameters As Object
        Dim parameters As Object
        Dim p(0) As Object
        ' The sheet names and named ranges below must exist in the workbook, because every access
        ' is resolved by late binding.
        With storagemodel

            parameters = .Worksheets("Main")
            ' Replace turns an "NA" cell into "0" before CBool, so NA reads as False, while
            ' nonzero numbers and "True" read as True.
            printflag.Volume = CBool(Replace(parameters.range("Volumes").value, "NA", "0"))
            printflag.IterationValues = CBool(Replace(parameters.range("IterationValues").value, "NA", "0"))
            printflag.Profits = CBool(Replace(parameters.range("Profits").value, "NA", "0"))
            printflag.Random = CBool(Replace(parameters.range("Random").value, "NA", "0"))
            printflag.Correlated = CBool(Replace(parameters.range("Correlated").value, "NA", "0"))
            printflag.Prices = CBool(Replace(parameters.range("Prices").value, "NA", "0"))
            printflag.RAROC = CBool(Replace(parameters.range("RAROC").value, "NA", "0"))
            printflag.PrintAll = CBool(Replace(parameters.range("PrintAll").value, "NA", "0"))
            printflag.DB = CBool(Replace(parameters.range("DB").value, "NA", "0"))
            printflag.Debug = CBool(Replace(parameters.range("debug").value, "NA", "0"))
            printflag.Log = CBool(Replace(parameters.range("Log").value, "NA", "0"))
            storage_dynamic.dates.transactiondate = parameters.Range("Current_Date").value
            storage_dynamic.dates.Curve_Date = parameters.Range("curve_date").value
            m_trajectories = parameters.Range("trajectories").value
            storage_static.counterparty_name = parameters.range("counterparty_name").value
            ' Setting the variable to Nothing releases this reference to the sheet before the next
            ' sheet is fetched.
            parameters = Nothing
            static_parameters = storagemodel.Worksheets("static parameters")
            ' Balmon and ExchangeRate are set here rather than read from the sheet.
            storage_static.Curve.Balmon = ""
            storage_static.Curve.Spot = static_parameters.range("spot_curve_id").value      'monthly form after one-way upload
            storage_static.Curve.Forward = static_parameters.range("forward_curve_id").value    ' forward curves (old term prices) comes from the upload process
            storage_static.Curve.ForwardBasis = static_parameters.range("basis_curve_id").value
            storage_static.Curve.ExchangeRate = Nothing
            storage_static.Curve.Interest = static_parameters.range("interestrate_curve_id").value
            storage_static.DealStartDate = static_parameters.range("dealstartdate").value
            storage_static.enddate = static_parameters.range("enddate").value
            storage_static.Storagecosts.injection_fuel = static_parameters.range("Injection_fuel").value
            storage_static.Storagecosts.withdrawal_fuel = static_parameters.range("withdrawal_fuel").value
            storage_static.Storagecosts.Injection_tariff = static_parameters.range("Injection_tariff").value
            storage_static.Storagecosts.Withdrawal_tariff = static_parameters.range("Withdrawal_tariff").value
            storage_static.MSQ = static_parameters.range("MSQ").value
            storage_static.projectlife = static_parameters.range("projectlife").value
            storage_static.emtbymarflag = static_parameters.range("emtbymarflag").value
            storage_static.fullbynovflag = static_parameters.range("fullbynovflag").value
            storage_static.dataloc = static_parameters.range("dataloc").value
            ' The trailing separator lets file names be appended straight onto dataloc.
            If Not storage_static.dataloc.EndsWith(IO.Path.DirectorySeparatorChar) Then
                storage_static.dataloc = storage_static.dataloc & IO.Path.DirectorySeparatorChar
            End If

            storage_static.simvalue = static_parameters.range("simvalue").value
            solverpath = static_parameters.range("lpsolve").value
            ' The stored contract size is the contractsize cell scaled by Punit, so 10000 with a
            ' Punit of 0.1 gives 1000.
            storage_static.contractsize = static_parameters.range("contractsize").value * static_parameters.range("Punit").value
            storage_static.commodity_type = static_parameters.range("commodity_type").value
            storage_static.BookName = static_parameters.range("BookName").value
            static_parameters = Nothing

            'dynamic variables
            dynamic_parameters = storagemodel.Worksheets("dynamic parameters")

            currentdate = dynamic_parameters.Range("startdate").value
            storage_dynamic.dates.StartDate = dynamic_parameters.Range("startdate").value
            storage_dynamic.dates.MarkDate = dynamic_parameters.Range("markdate").value
            storage_dynamic.GIG = dynamic_parameters.range("GIG").value
            storage_dynamic.GDD = dynamic_parameters.range("GDD").value

            storage_dynamic.GAD = dynamic_parameters.range("GAD").value

            storage_dynamic.GADnext = dynamic_parameters.range("GADnext").value
            dynamic_parameters = Nothing
            ' gigeom is GAD plus GIG, so a GAD of 2 and a GIG of 3 give 5.
            storage_dynamic.gigeom = storage_dynamic.GAD + storage_dynamic.GIG
            ' DateDiff by month counts calendar-month boundaries and ignores the day. A StartDate
            ' in mid-January and an enddate early in March give 2, plus 1, so 3 months inclusive.
            storage_dynamic.dates.months = DateDiff(DateInterval.Month, _
                    storage_dynamic.dates.StartDate, storage_static.enddate) + 1

            ' firstcontract is the first day of the month after StartDate, so a mid-December start
            ' gives the following 1 January.
            storage_dynamic.dates.firstcontract = DateSerial(Year(DateAdd(DateInterval.Month, 1, storage_dynamic.dates.StartDate)),
                                                Month(DateAdd(DateInterval.Month, 1, storage_dynamic.dates.StartDate)), 1)

            ' This counts the calendar years from firstcontract through enddate inclusive, so a
            ' January firstcontract and an enddate in December of the next year give 2.
            storage_dynamic.dates.numberofyears = DateDiff(DateInterval.Year, storage_dynamic.dates.firstcontract,
                                                           storage_static.enddate) + 1
            ' Any commodity_type other than "NG" gets one year fewer, for example 2 becomes 1.
            If storage_static.commodity_type <> "NG" Then
                storage_dynamic.dates.numberofyears = storage_dynamic.dates.numberofyears - 1
            End If
        End With
    End Sub
    ''' <summary>
    ''' read in the ratchets from the spreadsheet
    ''' </summary>
    Private Sub readXcelRatchets(ByVal storagemodel As Object, ByVal type As String)
        Dim ratchetSheet As Object
        Dim ctr As Integer
        ' ReDim without Preserve discards any earlier ratchets for every type passed in. Indices
        ' run from 0 to 12, and only 1 to 12 are filled below.
        ReDim storage_static.dailyratchets(12)
        ' LCase makes the type match case-insensitive.
        Select Case LCase(type)
            Case Is = "daily"
                With storagemodel
                    ratchetSheet = .worksheets("Daily Ratchets")
                    For ctr = 1 To 12
                        ' Row ctr + 1 skips a header row, so month 1 comes from row 2 and month 12
                        ' from row 13. Column 3 holds mdiq and column 4 holds mdwq.
                        storage_static.dailyratchets(ctr).mdiq = ratchetSheet.cells(ctr + 1, 3).value
                        storage_static.dailyratchets(ctr).mdwq = ratchetSheet.cells(ctr + 1, 4).value
                    Next ctr

                    ratchetSheet = Nothing
                End With
            Case Is = "volume"
        End Select
    End Sub

End Class
