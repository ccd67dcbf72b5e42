' Turns simulated storage trajectories into monthly volume statistics and writes them into a
' late-bound workbook passed in as model. The output goes to the "Physical Output", "Data Output",
' "Data Output Combined" and "Positions" sheets, and every cell is placed by offsets from the
' named ranges "volumetitle" and "volumetitlefin". For each curve contract jj, outputVolumes
' rebuilds per-trajectory, per-month buckets, then walks the simulation calendar and calls
' compileVolumes for every day. At each month end it folds those buckets into m_volumesummary
' averages and day-fraction counts. Contract 1 feeds the physical statistics grid, while later
' contracts feed the combined, bought and sold blocks and add into running monthly totals. A final
' pass over the calendar averages month-end inventory across trajectories and pairs it with those
' totals, so it relies on the contract loop having run first.
Partial Public Class Storage

    ''' <summary>
    ''' On "Data Output", the range "volumetitlefin" anchors three stacked blocks of months + 1 rows
    ''' each (combined, bought, sold). Value columns sit at jj - 1 and the matching probability
    ''' columns are shifted right by n. With 12 months, the bought block title sits at row offset 13
    ''' and the sold block title at 26.
    ''' </summary>
    Private Sub outputVolumes(ByVal model As Object, ByVal Type As Integer)
        Dim Datestart, DateEnd As Date
        Dim outputstartdate As Date
        Dim jj, hh, uu, ii, jjj As Integer
        Dim ss As Integer
        Dim rangename As String
        ' These per-month totals are indexed by month slot and accumulate one rounded value per
        ' contract jj > 1. The month-end pass reads them back by its month counter n.
        Dim AverageVolumeBought(), AverageVolumeSold(), AverageVolumeSoldEndOfMonth() As Double
        Dim AverageVolumeBoughtT(,) As volumesummary
        Dim AverageVolumeSoldEndOfMonthT() As volumesummary

        Dim n As Integer
        Dim t, delivered, gig, EOM As Double
        ' HEADERS(1..20) name the physical grid rows in order, five statistics each for bought,
        ' sold, delivery and inventory. HEADERS(21) labels the month-end inventory row, and index
        ' 0 is replaced by a caption in the header loop.
        Dim HEADERS() As String = {"", "Average Bought", "Count Bought", "StDev Bought", "Max Bought", "Min Bought", _
        "Average Sold", "Count Sold", "StDev Sold", "Max Sold", "Min Sold", _
        "Average Delivery", "Count Delivered", "StDev Delivery", "Max Delivery", "Min Delivery", _
        "Average Inventory", "Count Inventory", "StDev Inventory", "Max Inventory", "Min Inventory", _
        "Average EOM Inv."}
        Dim rr, area As Object
        Dim MonthEndInventory() As Double

        ReDim AverageVolumeBought(storage_dynamic.CurveSize)
        ReDim AverageVolumeSoldEndOfMonth(storage_dynamic.CurveSize)
        ReDim MonthEndInventory(m_trajectories)
        ReDim AverageVolumeSold(storage_dynamic.CurveSize)
        ' AverageVolumeBoughtT collects, per trajectory and month slot, the daily intrinsic
        ' positions. AverageVolumeSoldEndOfMonthT keeps, per month slot, one averaged value per
        ' trajectory.
        ReDim AverageVolumeBoughtT(m_trajectories, storage_dynamic.CurveSize)
        ReDim AverageVolumeSoldEndOfMonthT(storage_dynamic.dates.months)
        n = storage_dynamic.CurveSize
        ' ss is the trajectory count as an Integer and serves as the upper bound of every
        ' per-trajectory array; the loops below fill slots 1 to ss and never write slot 0.
        ss = CType(m_trajectories, Integer)

        ' Both fields are reallocated on every call, so nothing from a previous run survives.
        ReDim m_trajectoryvolumes(ss, storage_dynamic.dates.months)
        ReDim m_volumesummary(storage_dynamic.dates.months)
        ' All trajectory-driven output is skipped when there are no trajectories, but the
        ' month-end inventory section after End If still runs.
        If m_trajectories > 0 Then
            For ii = 1 To storage_dynamic.dates.months
                ReDim m_volumesummary(ii).bought(ss)
                ReDim m_volumesummary(ii).delivered(ss)
                ReDim m_volumesummary(ii).sold(ss)
                ReDim m_volumesummary(ii).Inventory(ss)
                ReDim AverageVolumeSoldEndOfMonthT(ii).bought(ss)
            Next
            ' Titles go one column left of the anchor (offset -1). On "Data Output" that column
            ' also receives the month labels, and the anchor column itself is later headed
            ' "EOMonth Inv.".
            rangename = "volumetitlefin"
            ' On the combined sheet, the -1 column titled here later receives month-end inventory
            ' plus the summed contract averages, and its month labels sit further left at -2.
            area = model.worksheets("Data Output Combined").range(rangename)
            area.offset(0, -1).value = "Total Across Month"
            area.offset(0, -1).font.bold = True
            area.offset(0, -1).font.name = "Arial"
            area.offset(0, -1).font.size = 10
            area = Nothing
            rr = Nothing
            area = model.worksheets("Data Output").range(rangename)
            area.offset(0, -1).value = "Combined of " & HEADERS(1) & "/" & HEADERS(6)
            area.offset(0, -1).font.bold = True
            area.offset(0, -1).font.name = "Arial"
            area.offset(0, -1).font.size = 10
            area.offset(0, -1).wraptext = True
            area.offset(0, -1).rows.autofit()
            area = Nothing
            area = model.worksheets("Data Output").range(rangename)
            ' This is the title of the bought block, whose first month row is months + 2. The
            ' probability title at column n + 1 lines up with the first bought-frequency column jj
            ' + n - 1 for jj = 2.
            area.offset(storage_dynamic.dates.months + 1, -1).value = HEADERS(1)
            area.offset(storage_dynamic.dates.months + 1, -1).font.bold = True
            area.offset(storage_dynamic.dates.months + 1, -1).font.name = "Arial"
            area.offset(storage_dynamic.dates.months + 1, -1).font.size = 10
            area = Nothing
            area = model.worksheets("Data Output").range(rangename)
            area.offset(storage_dynamic.dates.months + 1, n + 1).value = HEADERS(1) & " Probalities"
            area.offset(storage_dynamic.dates.months + 1, n + 1).font.bold = True
            area.offset(storage_dynamic.dates.months + 1, n + 1).font.name = "Arial"
            area.offset(storage_dynamic.dates.months + 1, n + 1).font.size = 10
            area = Nothing
            area = model.worksheets("Data Output").range(rangename)
            ' The sold block uses the same layout, shifted down by a further months + 1 rows.
            area.offset(2 * (storage_dynamic.dates.months + 1), -1).value = HEADERS(6)
            area.offset(2 * (storage_dynamic.dates.months + 1), -1).font.bold = True
            area.offset(2 * (storage_dynamic.dates.months + 1), -1).font.name = "Arial"
            area.offset(2 * (storage_dynamic.dates.months + 1), -1).font.size = 10
            area = Nothing
            area = model.worksheets("Data Output").range(rangename)
            area.offset(2 * (storage_dynamic.dates.months + 1), n + 1).value = HEADERS(6) & " Probalities"
            area.offset(2 * (storage_dynamic.dates.months + 1), n + 1).font.bold = True
            area.offset(2 * (storage_dynamic.dates.months + 1), n + 1).font.name = "Arial"
            area.offset(2 * (storage_dynamic.dates.months + 1), n + 1).font.size = 10
            area = Nothing
            rr = Nothing
            area = Nothing
            'volumes
            For jj = 1 To n
                ' Headers are written once per block: contract 1 labels the physical grid rows,
                ' and each later contract writes its own date above its columns.
                If jj = 1 Then
                    rangename = "volumetitle"
                    rr = model.worksheets("Physical Output")
                    ' Rows 1 to 20 take HEADERS(1..20), so row r of the grid matches the statistic
                    ' written at offset r in the output loop. Row 0 holds the caption over the
                    ' month labels.
                    For uu = 0 To 20
                        If uu = 0 Then
                            area = rr.range(rangename)
                            area.offset(0, -1).value = "Per Day X Transaction"
                            area.offset(0, -1).font.bold = True
                            area = Nothing
                        Else
                            area = rr.range(rangename)
                            area.offset(uu, -1).value = HEADERS(uu)
                            area.offset(uu, -1).font.bold = True
                        End If
                    Next
                    ' With uu = 22, offset uu + 1 = 23 and HEADERS(uu - 1) = HEADERS(21). This
                    ' leaves a gap after the 20 statistic rows and matches the offset the
                    ' month-end pass writes to on this sheet.
                    uu = 22
                    area = rr.range(rangename)
                    area.offset(uu + 1, -1).value = HEADERS(uu - 1)
                    area.offset(uu + 1, -1).font.bold = True
                    area = Nothing
                    rr = Nothing
                Else
                    rangename = "volumetitlefin"
                    ' The single pass (uu = 0) keeps the block-row expression uu * (months + 1)
                    ' but only heads the top combined block.
                    For uu = 0 To 0
                        area = model.worksheets("Data Output").range(rangename)
                        ' Contract dates come from the first position header. Contract 2 lands one
                        ' column right of the anchor, and the same date heads its probability
                        ' column at n + jj - 1 and the combined sheet's column jj - 1.
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).value = m_position(0).PositionsHeader.ContractDate(jj).ToShortDateString
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).numberformat = "m/d/yyyy"
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).font.bold = True
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).font.name = "Arial"
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).font.size = 10
                        area = Nothing
                        area = model.worksheets("Data Output").range(rangename)
                        area.offset(uu * (storage_dynamic.dates.months + 1), n + jj - 1).value = m_position(0).PositionsHeader.ContractDate(jj).ToShortDateString
                        area.offset(uu * (storage_dynamic.dates.months + 1), n + jj - 1).numberformat = "m/d/yyyy"
                        area.offset(uu * (storage_dynamic.dates.months + 1), n + jj - 1).font.bold = True
                        area.offset(uu * (storage_dynamic.dates.months + 1), n + jj - 1).font.name = "Arial"
                        area.offset(uu * (storage_dynamic.dates.months + 1), n + jj - 1).font.size = 10
                        area.offset(uu * (storage_dynamic.dates.months + 1), n + jj - 1).columns.autofit()
                        area = Nothing
                        area = model.worksheets("Data Output Combined").range(rangename)
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).value = m_position(0).PositionsHeader.ContractDate(jj).ToShortDateString
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).numberformat = "m/d/yyyy"
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).font.bold = True
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).font.name = "Arial"
                        area.offset(uu * (storage_dynamic.dates.months + 1), jj - 1).font.size = 10
                        area = Nothing
                    Next
                End If
                'volumes
                For kk = 1 To ss
                    'filling trajectory
                    outputstartdate = m_trajectory(0).transactiondate
                    ' Builds fresh month buckets per trajectory for this contract. Each slot gets
                    ' the calendar month and year reached by stepping from the first trajectory
                    ' date, and its arrays are cut back to a single slot 0 so an earlier contract
                    ' leaves nothing behind.
                    For ii = 1 To storage_dynamic.dates.months
                        m_trajectoryvolumes(kk, ii).month = Month(outputstartdate)
                        m_trajectoryvolumes(kk, ii).year = Year(outputstartdate)
                        ReDim m_trajectoryvolumes(kk, ii).bought(0)
                        ReDim m_trajectoryvolumes(kk, ii).sold(0)
                        ReDim m_trajectoryvolumes(kk, ii).delivered(0)
                        ReDim m_trajectoryvolumes(kk, ii).Inventory(0)
                        ReDim AverageVolumeBoughtT(kk, ii).bought(0)
                        ' The "beg" alignment moves to the start of the following month, so a
                        ' mid-month starting date still gives consecutive calendar months for
                        ' later slots.
                        outputstartdate = extdate.intnx(DateInterval.Month, outputstartdate, 1, "beg")
                    Next
                    'average over trajectories
                    ii = 1
                    ' The month slot ii restarts at 1 for each trajectory. It only advances at a
                    ' month end, so all days of one month share a slot; m_trajectory and
                    ' m_position are read with the same day index jjj.
                    For jjj = 1 To simcal.m_simcal.GetUpperBound(0)
                        ' Delivery and inventory figures are read only for contract 1, which feeds
                        ' the physical grid. For later contracts delivered is set to zero and gig
                        ' is not reassigned in this branch.
                        If jj > 1 Then
                            delivered = 0
                        Else
                            delivered = m_trajectory(jjj).dailyvolumes(kk).delivered
                            gig = m_trajectory(jjj).dailyvolumes(kk).gig
                        End If
                        ' compileVolumes receives the month slot, the trajectory's month and year,
                        ' the trajectory number, this day's intrinsic position for contract jj,
                        ' and the two physical figures.
                        compileVolumes(ii, m_trajectory(jjj).month, m_trajectory(jjj).year, kk, _
                        m_position(jjj).positions(kk).Intrinsic(jj), delivered, gig, jj)
                        ' Each day appends its intrinsic position after slot 0, so at a month end
                        ' the upper bound equals the number of days appended for that month.
                        ReDim Preserve AverageVolumeBoughtT(kk, ii).bought(AverageVolumeBoughtT(kk, ii).bought.GetUpperBound(0) + 1)
                        AverageVolumeBoughtT(kk, ii).bought(AverageVolumeBoughtT(kk, ii).bought.GetUpperBound(0)) = m_position(jjj).positions(kk).Intrinsic(jj)
                        ' A day counts as a month end when its date equals the end of its own
                        ' month. Only then are the buckets summarised and the slot advanced.
                        If m_position(jjj).transactiondate = extdate.intnx(DateInterval.Month, m_position(jjj).transactiondate, 0, "end") Then
                            ' The first month is clipped: if the run's transaction date falls
                            ' after the month's first day, the month is measured from StartDate,
                            ' otherwise from the first of the month.
                            If storage_dynamic.dates.transactiondate > extdate.intnx(DateInterval.Month, m_position(jjj).transactiondate, 0, "beg") Then
                                Datestart = storage_dynamic.dates.StartDate
                            Else
                                Datestart = extdate.intnx(DateInterval.Month, m_position(jjj).transactiondate, 0, "beg")
                            End If
                            DateEnd = extdate.intnx(DateInterval.Month, m_position(jjj).transactiondate, 0, "end")
                            ' hh is the inclusive day count of the measured month and turns entry
                            ' counts into day fractions. A full 31-day month gives 30 + 1 = 31,
                            ' and one measured from the 10th gives 21 + 1 = 22.
                            hh = CType(DateDiff(DateInterval.Day, Datestart, _
                            DateEnd, _
                             FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1, Integer)
                            ' Stores this trajectory's monthly average intrinsic for contract jj,
                            ' later averaged across trajectories for the combined sheet.
                            AverageVolumeSoldEndOfMonthT(ii).bought(kk) = average(AverageVolumeBoughtT(kk, ii).bought)
                            m_volumesummary(ii).bought(kk) = average(m_trajectoryvolumes(kk, ii).bought)
                            ' A count grows by upper bound / hh only for trajectories whose month
                            ' average is non-zero. The sum is later divided by m_trajectories: 31
                            ' entries in a 31-day month for 40 of 100 trajectories gives 40 / 100
                            ' = 0.4.
                            If m_volumesummary(ii).bought(kk) <> 0 Then
                                m_volumesummary(ii).boughtcnt += _
                                (m_trajectoryvolumes(kk, ii).bought.GetUpperBound(0) / hh)
                            End If
                            m_volumesummary(ii).sold(kk) = average(m_trajectoryvolumes(kk, ii).sold)
                            If m_volumesummary(ii).sold(kk) <> 0 Then
                                m_volumesummary(ii).soldcnt += _
                                (m_trajectoryvolumes(kk, ii).sold.GetUpperBound(0) / hh)
                            End If
                            m_volumesummary(ii).delivered(kk) = average(m_trajectoryvolumes(kk, ii).delivered)
                            If m_volumesummary(ii).delivered(kk) <> 0 Then
                                m_volumesummary(ii).deliveredcnt += _
                            (m_trajectoryvolumes(kk, ii).delivered.GetUpperBound(0) / hh)
                            End If
                            m_volumesummary(ii).Inventory(kk) = average(m_trajectoryvolumes(kk, ii).Inventory)
                            If m_volumesummary(ii).Inventory(kk) <> 0 Then
                                m_volumesummary(ii).Inventorycnt += _
                            (m_trajectoryvolumes(kk, ii).Inventory.GetUpperBound(0) / hh)
                            End If
                            ' Month and year come from the bucket set up above, so they follow the
                            ' stepped calendar months rather than the day's own date.
                            m_volumesummary(ii).month = m_trajectoryvolumes(kk, ii).month
                            m_volumesummary(ii).year = m_trajectoryvolumes(kk, ii).year
                            ii += 1
                        End If
                    Next
                Next
                'next loop by month
                'output
                uu = 16
                ' Runs once per contract after all trajectories are folded in. Column 1 of
                ' "Positions" receives the same "yyyy-mm" labels again for every contract.
                For ii = 1 To storage_dynamic.dates.months
                    'dates
                    area = model.worksheets("Positions").cells(ii + 1, 1)
                    area.value = m_volumesummary(ii).year.ToString & "-" & _
                    m_volumesummary(ii).month.ToString.PadLeft(2, "0")
                    area.font.bold = True
                    area = Nothing
                    ' Contract 1 fills the physical grid with one column per month and rows
                    ' matching HEADERS.
                    If jj = 1 Then
                        rangename = "volumetitle"
                        rr = model.worksheets("Physical Output")
                        area = rr.range(rangename)
                        area.offset(0, ii - 1).value = m_volumesummary(ii).year.ToString & "-" & _
                        m_volumesummary(ii).month.ToString.PadLeft(2, "0")
                        t = average(m_volumesummary(ii).bought)
                        area = rr.range(rangename)
                        ' Rows 1 to 5 hold the negated average, the mean day fraction, the spread
                        ' around the un-negated average, the negated minimum in the Max row and
                        ' the negated maximum in the Min row.
                        area.offset(1, ii - 1).value = -System.Math.Round(t, 2)
                        area = rr.range(rangename)
                        ' boughtcnt holds the summed per-trajectory fractions, so dividing by
                        ' m_trajectories gives their mean.
                        area.offset(2, ii - 1).value = System.Math.Round(m_volumesummary(ii).boughtcnt / m_trajectories, 2)
                        area = rr.range(rangename)
                        area.offset(3, ii - 1).value = System.Math.Round(STDDEVS(m_volumesummary(ii).bought, t), 2)
                        area = rr.range(rangename)
                        area.offset(4, ii - 1).value = -System.Math.Round(min(m_volumesummary(ii).bought), 2)
                        area = rr.range(rangename)
                        area.offset(5, ii - 1).value = -System.Math.Round(max(m_volumesummary(ii).bought), 2)
                        t = average(m_volumesummary(ii).sold)
                        area = rr.range(rangename)
                        area.offset(6, ii - 1).value = -System.Math.Round(t, 2)
                        area = rr.range(rangename)
                        area.offset(7, ii - 1).value = System.Math.Round(m_volumesummary(ii).soldcnt / m_trajectories, 2)
                        area = rr.range(rangename)
                        area.offset(8, ii - 1).value = System.Math.Round(STDDEVS(m_volumesummary(ii).sold, t), 2)
                        area = rr.range(rangename)
                        ' Sold figures are written negated like bought ones, so the Max row
                        ' takes the negated minimum.
                        area.offset(9, ii - 1).value = -System.Math.Round(min(m_volumesummary(ii).sold), 2)
                        area = rr.range(rangename)
                        area.offset(10, ii - 1).value = -System.Math.Round(max(m_volumesummary(ii).sold), 2)
                        ' Delivery and inventory are written with their own sign, so Max and Min
                        ' keep their natural order here.
                        t = average(m_volumesummary(ii).delivered)
                        area = rr.range(rangename)
                        area.offset(11, ii - 1).value = System.Math.Round(t, 2)
                        area = rr.range(rangename)
                        area.offset(12, ii - 1).value = System.Math.Round(m_volumesummary(ii).deliveredcnt / m_trajectories, 2)
                        area = rr.range(rangename)
                        area.offset(13, ii - 1).value = System.Math.Round(STDDEVS(m_volumesummary(ii).delivered, t), 2)
                        area = rr.range(rangename)
                        area.offset(14, ii - 1).value = System.Math.Round(max(m_volumesummary(ii).delivered), 2)
                        area = rr.range(rangename)
                        area.offset(15, ii - 1).value = System.Math.Round(min(m_volumesummary(ii).delivered), 2)
                        t = average(m_volumesummary(ii).Inventory)
                        area = rr.range(rangename)
                        area.offset(16, ii - 1).value = System.Math.Round(t, 2)
                        area = rr.range(rangename)
                        area.offset(17, ii - 1).value = System.Math.Round(m_volumesummary(ii).Inventorycnt / m_trajectories, 2)
                        area = rr.range(rangename)
                        area.offset(18, ii - 1).value = System.Math.Round(STDDEVS(m_volumesummary(ii).Inventory, t), 2)
                        area = rr.range(rangename)
                        area.offset(19, ii - 1).value = System.Math.Round(max(m_volumesummary(ii).Inventory), 2)
                        area = rr.range(rangename)
                        area.offset(20, ii - 1).value = System.Math.Round(min(m_volumesummary(ii).Inventory), 2)
                        '*************
                        area = Nothing
                        rr = Nothing
                    Else
                        'combined volumes
                        rangename = "volumetitlefin"
                        ' This branch handles every contract after the first. The combined sheet
                        ' gets labels at column -2 and, in column jj - 1, the negated
                        ' across-trajectory average of the per-trajectory monthly intrinsic.
                        If jj > 1 Then
                            rr = model.worksheets("Data Output Combined")
                            t = 0
                            area = rr.range(rangename)
                            area = area.offset(ii, -2)
                            area.value = m_volumesummary(ii).year.ToString & "-" & _
                            m_volumesummary(ii).month.ToString.PadLeft(2, "0")
                            area.font.bold = True
                            area.font.name = "Arial"
                            area.font.size = 10
                            area = Nothing
                            area = rr.range(rangename)
                            area = area.offset(ii + 0 * (storage_dynamic.dates.months + 1), jj - 1)
                            t = -average(AverageVolumeSoldEndOfMonthT(ii).bought)
                            ' The same negated value is summed over contracts for each month slot,
                            ' and the month-end pass adds month-end inventory to this total.
                            AverageVolumeSoldEndOfMonth(ii) += t
                            area.value = t
                            area.font.name = "Arial"
                            area.font.size = 10
                            area.font.bold = False
                            area.NumberFormat = "#,##0.00"
                            area = Nothing
                            rr = Nothing
                            'physical
                            rr = model.worksheets("Data Output")
                            area = rr.range(rangename)
                            area = area.offset(ii, -1)
                            area.value = m_volumesummary(ii).year.ToString & "-" & _
                            m_volumesummary(ii).month.ToString.PadLeft(2, "0")
                            area.font.bold = True
                            area.font.name = "Arial"
                            area.font.size = 10
                            area = Nothing
                            area = rr.range(rangename)
                            ' Month labels repeat in each of the three blocks, offset by months +
                            ' 1 rows per block.
                            area = area.offset(ii + 1 * (storage_dynamic.dates.months + 1), -1)
                            area.value = m_volumesummary(ii).year.ToString & "-" & _
                            m_volumesummary(ii).month.ToString.PadLeft(2, "0")
                            area.font.bold = True
                            area.font.name = "Arial"
                            area.font.size = 10
                            area = Nothing
                            area = rr.range(rangename)
                            area = area.offset(ii + 2 * (storage_dynamic.dates.months + 1), -1)
                            area.value = m_volumesummary(ii).year.ToString & "-" & _
                            m_volumesummary(ii).month.ToString.PadLeft(2, "0")
                            area.font.bold = True
                            area.font.name = "Arial"
                            area.font.size = 10
                            area = Nothing
                            t = average(m_volumesummary(ii).bought)
                            ' Rounded to 3 decimals before accumulating across contracts; the
                            ' Positions sheet reads these totals back by month counter.
                            AverageVolumeBought(ii) += System.Math.Round(t, 3)

                            Dim ss2 As Double = average(m_volumesummary(ii).sold)
                            AverageVolumeSold(ii) += System.Math.Round(ss2, 3)
                            area = rr.range(rangename)
                            area = area.offset(ii + 0 * (storage_dynamic.dates.months + 1), jj - 1)
                            ' Weights each side by how often it occurs. With t = 1000 on a mean
                            ' fraction of 0.5 and ss2 = 400 on 0.25, the cell shows -1000 * 0.5 -
                            ' 400 * 0.25 = -600.
                            area.value = -t * m_volumesummary(ii).boughtcnt / m_trajectories - _
                                        ss2 * m_volumesummary(ii).soldcnt / m_trajectories
                            area.font.name = "Arial"
                            area.font.size = 10
                            area.font.bold = False
                            area.NumberFormat = "#,##0.00"
                            area = Nothing
                            area = rr.range(rangename)
                            area = area.offset(ii + 1 * (storage_dynamic.dates.months + 1), jj - 1)
                            area.value = -t
                            area.font.name = "Arial"
                            area.font.size = 10
                            area.font.bold = False
                            area.NumberFormat = "#,##0.00"
                            area = Nothing
                            area = rr.range(rangename)
                            area = area.offset(ii + 1 * (storage_dynamic.dates.months + 1), jj + n - 1)
                            ' The probability columns hold the mean day fraction, and the percent
                            ' format displays 0.5 as 50%.
                            area.value = m_volumesummary(ii).boughtcnt / m_trajectories
                            area.font.name = "Arial"
                            area.font.size = 10
                            area.font.bold = False
                            area.NumberFormat = "###.###%"
                            area = Nothing
                            area = rr.range(rangename)
                            area = area.offset(ii + 2 * (storage_dynamic.dates.months + 1), jj - 1)
                            area.value = -ss2
                            area.font.name = "Arial"
                            area.font.size = 10
                            area.font.bold = False
                            area.NumberFormat = "#,##0.00"
                            area = Nothing
                            area = rr.range(rangename)
                            area = area.offset(ii + 2 * (storage_dynamic.dates.months + 1), jj + n - 1)
                            area.value = m_volumesummary(ii).soldcnt / m_trajectories
                            area.font.name = "Arial"
                            area.font.size = 10
                            area.font.bold = False
                            area.NumberFormat = "###.###%"
                            area = Nothing
                            rr = Nothing
                        End If
                    End If
                    ' Counts are cleared after each month is written because the next contract
                    ' adds into them again; without this they would carry over between contracts.
                    m_volumesummary(ii).boughtcnt = 0
                    m_volumesummary(ii).soldcnt = 0
                    m_volumesummary(ii).deliveredcnt = 0
                    m_volumesummary(ii).Inventorycnt = 0
                Next
            Next
            'calculate EOM balances
        End If
        ' n is reused as a month-end counter. Each month end found becomes output row n and
        ' indexes the per-month totals built above, so both walks must meet month ends in the same
        ' order.
        n = 0
        rangename = "volumetitlefin"
        MonthEndInventory.Initialize()
        ' The anchor column on both data sheets is headed here and receives the average month-end
        ' inventory in row n.
        rr = model.worksheets("Data Output").range(rangename)
        area = rr.offset(0, 0)
        area.value = "EOMonth Inv."
        area.font.bold = True
        area = Nothing
        rr = model.worksheets("Data Output Combined").range(rangename)
        area = rr.offset(0, 0)
        area.value = "EOMonth Inv."
        area.font.bold = True
        area = Nothing
        ' Month ends are detected on m_trajectory dates here, whereas the contract loop tested
        ' m_position dates.
        For jjj = 1 To simcal.m_simcal.GetUpperBound(0)
            If m_trajectory(jjj).transactiondate = extdate.intnx(DateInterval.Month, m_trajectory(jjj).transactiondate, 0, "end") Then
                ' Takes one sample per trajectory: its gig on the month-end day, stored in slots 1
                ' to m_trajectories.
                For ii = 1 To m_trajectories
                    MonthEndInventory(ii) = m_trajectory(jjj).dailyvolumes(ii).gig
                Next
                n += 1
                t = average(MonthEndInventory)
                rr = model.worksheets("Data Output").range(rangename)
                area = rr.offset(n, 0)
                area.value = System.Math.Round(t, 2)
                rr = model.worksheets("Data Output Combined").range(rangename)
                area = rr.offset(n, 0)
                area.value = System.Math.Round(t, 2)
                ' Offset 23 matches the label row written for HEADERS(21), with one column per
                ' month starting at the anchor.
                uu = 23
                rr = model.worksheets("Physical Output").range("Volumetitle")
                area = rr.offset(uu, n - 1)
                area.value = System.Math.Round(t, 2)
                '************************************
                area = model.worksheets("Positions").cells(n + 1, 2)
                area.value = System.Math.Round(t, 2)
                area = model.worksheets("Positions").cells(n + 1, 3)
                area.value = -AverageVolumeBought(n)
                area = model.worksheets("Positions").cells(n + 1, 4)
                area.value = -AverageVolumeSold(n)
                area = model.worksheets("Positions").cells(n + 1, 5)
                ' Net is -bought - sold + inventory. With a bought total of 500, a sold total of
                ' -300 and inventory of 1000, it gives -500 + 300 + 1000 = 800, labelled "Bought"
                ' below.
                area.value = -AverageVolumeBought(n) - AverageVolumeSold(n) + System.Math.Round(t, 3)
                EOM = -AverageVolumeBought(n) - AverageVolumeSold(n) + System.Math.Round(t, 3)
                ' The sign of the same net figure picks the label, and exactly zero gives "Flat".
                If EOM < 0 Then
                    area = model.worksheets("Positions").cells(n + 1, 6)
                    area.value = "Sold"
                ElseIf EOM > 0 Then
                    area = model.worksheets("Positions").cells(n + 1, 6)
                    area.value = "Bought"
                Else
                    area = model.worksheets("Positions").cells(n + 1, 6)
                    area.value = "Flat"
                End If
                ' Divides inventory less the bought total by the sold total, giving (-500 + 1000)
                ' / -300 = -1.67 in the example above. A zero sold total writes 0 instead of
                ' dividing.
                If AverageVolumeSold(n) <> 0 Then
                    area = model.worksheets("Positions").cells(n + 1, 7)
                    area.value = (-AverageVolumeBought(n) + System.Math.Round(t, 3)) / AverageVolumeSold(n)
                Else
                    area = model.worksheets("Positions").cells(n + 1, 7)
                    area.value = 0
                End If
                area = Nothing
                '************************************
                rr = model.worksheets("Data Output Combined").range(rangename)
                ' Under "Total Across Month", adds the month-end inventory average to the month's
                ' summed negated contract averages.
                area = rr.offset(n, -1)
                area.value = t + AverageVolumeSoldEndOfMonth(n)
                area.font.name = "Arial"
                area.font.size = 10
                area.font.bold = False
                area.NumberFormat = "#,##0.00"
                area = Nothing
                rr = Nothing
            End If
        Next
    End Sub

End Class
