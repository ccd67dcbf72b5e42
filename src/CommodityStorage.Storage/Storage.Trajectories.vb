' Builds and fills the per-day simulation structures for Storage. createTrajectories sizes one
' trajectory record and one position record per simulation calendar day, copies the market curve's
' contract header into each, loads simulated forward prices from a CSV file, then derives
' maturities and discount factors. readCsvSimulationData writes into simprices arrays that
' createTrajectories has already sized, and createTrajectories calls it only after that
' allocation. volumes advances the running storage state in m_storage_iter by one day for one
' trajectory and records the result in that day's dailyvolumes slot, so its calls depend on
' following the calendar in order. monthindexes averages qualifying simulated forwards into an
' index price on a two-dimensional dataset.
Option Strict Off
Option Explicit On

Imports CurveClass.CurveClass
Imports PositionClass.Positionclass
Imports Galtafen.Business

Partial Public Class Storage


    ''' <summary>
    ''' Arrays are indexed by simulation day (0 to the upper bound of simcal.m_simcal) and, within
    ''' each day, by trajectory 0 to m_trajectories. Curve contracts use indexes 1 to CurveSize, so
    ''' slot 0 of each contract array is never filled.
    ''' </summary>
    Private Sub createTrajectories(ByVal model)
        Dim ctrdim As Integer
        Dim lpdim As Integer
        Dim i As Integer
        Dim j As Integer
        Dim size As Integer
        Dim trajectories As Integer
        Dim yeardim As Integer

        size = storage_dynamic.CurveSize
        trajectories = m_trajectories
        yeardim = storage_dynamic.dates.numberofyears

        ReDim m_trajectory(simcal.m_simcal.GetUpperBound(0))
        ReDim m_position(simcal.m_simcal.GetUpperBound(0))
        ' s_profit holds one value per trajectory and day, and TotalProfit holds one per
        ' trajectory.
        ReDim m_value.s_profit(trajectories, simcal.m_simcal.GetUpperBound(0))
        ReDim m_value.s_extrinsic.TotalProfit(trajectories)

        ' One flagged constraint row always exists, plus one per year boundary for each seasonal
        ' fill or empty flag that is set, as maxconstraints counts them.
        ctrdim = 1
        ' With three years and both flags set, ctrdim is 1 + 2 + 2 = 5.
        If storage_static.fullbynovflag = True Then
            ctrdim = ctrdim + yeardim - 1
        End If
        If storage_static.emtbymarflag = True Then
            ctrdim = ctrdim + yeardim - 1
        End If

        For i = 0 To m_trajectory.GetUpperBound(0)
            ' Day 0 gets only slots 0 and 1 for dailyvolumes and ssr, while every later day gets
            ' one slot per trajectory. simprices and positions are per trajectory on all days.
            If i = 0 Then
                ReDim m_trajectory(i).dailyvolumes(1)
                ReDim m_trajectory(i).ssr(1)
                ReDim m_trajectory(i).simprices(trajectories)
            Else
                ReDim m_trajectory(i).dailyvolumes(trajectories)
                ReDim m_trajectory(i).ssr(trajectories)
                ReDim m_trajectory(i).simprices(trajectories)
            End If
            ReDim m_position(i).positions(trajectories)

            ' Every LP block has twice the curve size in columns, matching the var, bound and obj
            ' arrays below. Flagged rows number ctrdim, master rows one per year, and lincon1 and
            ' lincon2 rows one per contract.
            ReDim m_trajectory(i).ssi.flaggedcon.conslhs(ctrdim, size * 2)
            ReDim m_trajectory(i).ssi.flaggedcon.consrhs(ctrdim)
            ReDim m_trajectory(i).ssi.flaggedcon.cons(ctrdim)
            ReDim m_trajectory(i).ssi.flaggedcon.consnames(ctrdim)

            ReDim m_trajectory(i).ssi.master.conslhs(yeardim, size * 2)
            ReDim m_trajectory(i).ssi.master.consrhs(yeardim)
            ReDim m_trajectory(i).ssi.master.cons(yeardim)
            ReDim m_trajectory(i).ssi.master.consnames(yeardim)

            ReDim m_trajectory(i).ssi.lincon1.conslhs(size, size * 2)
            ReDim m_trajectory(i).ssi.lincon1.consrhs(size)
            ReDim m_trajectory(i).ssi.lincon1.cons(size)
            ReDim m_trajectory(i).ssi.lincon1.consnames(size)

            ReDim m_trajectory(i).ssi.lincon2.conslhs(size, size * 2)
            ReDim m_trajectory(i).ssi.lincon2.consrhs(size)
            ReDim m_trajectory(i).ssi.lincon2.cons(size)
            ReDim m_trajectory(i).ssi.lincon2.consnames(size)

            ReDim m_trajectory(i).ssi.var(size * 2)
            ReDim m_trajectory(i).ssi.upperbd(size * 2)
            ReDim m_trajectory(i).ssi.lowerbd(size * 2)
            ReDim m_trajectory(i).ssi.obj(size * 2)
        Next i

        For i = 0 To m_trajectory.GetUpperBound(0)

            With m_trajectory(i)
                .transactiondate = simcal.m_simcal(i).transactiondate
                .day = simcal.m_simcal(i).day
                .month = simcal.m_simcal(i).month
                .year = simcal.m_simcal(i).year
            End With
            ' lpdim is the upper bound of the market forward curve and sizes the per-day curve
            ' arrays. It is reassigned for every day because the loop below reuses it as the
            ' contract counter.
            lpdim = curve.marketcurve.curves.Forward.GetUpperBound(0)
            ReDim m_trajectory(i).trajectory.forward(lpdim)
            ReDim m_trajectory(i).trajectory.Interest(lpdim)
            ReDim m_trajectory(i).trajectory.name(lpdim)
            ReDim m_trajectory(i).trajectory.Price(lpdim)
            ReDim m_trajectory(i).trajectory.exchangerate(lpdim)
            ReDim m_trajectory(i).trajectory.bidask(lpdim)
            ReDim m_trajectory(i).trajectory.maturity(lpdim)
            ReDim m_trajectory(i).trajectory.discountfactor(lpdim)
            ReDim m_trajectory(i).trajectory.ContractDate(lpdim)
            ReDim m_trajectory(i).trajectory.expirationdate(lpdim)
            ReDim m_trajectory(i).trajectory.enddate(lpdim)
            ReDim m_trajectory(i).trajectory.period(lpdim)
            ReDim m_trajectory(i).trajectory.dealperiod(lpdim)
            ReDim m_trajectory(i).trajectory.seasonnumber(lpdim)
            ReDim m_trajectory(i).trajectory.seasoncounter(lpdim)
            ReDim m_position(i).PositionsHeader.ContractDate(lpdim)
            ReDim m_position(i).PositionsHeader.enddate(lpdim)
            ReDim m_position(i).PositionsHeader.name(lpdim)
            ReDim m_position(i).PositionsHeader.expirationdate(lpdim)

            ' Forward, hedge and intrinsic arrays are sized for trajectory 0 as well. This lets
            ' readCsvSimulationData and volumes index any trajectory on any day.
            For j = 0 To trajectories
                ReDim m_trajectory(i).simprices(j).Forward(lpdim)
                ReDim m_position(i).positions(j).Hedge(lpdim)
                ReDim m_position(i).positions(j).Intrinsic(lpdim)
            Next j

            For lpdim = 1 To size
                m_trajectory(i).trajectory.name(lpdim) = curve.marketcurve.curves.name(lpdim)
                ' SPOT and BALMO roll with the simulation day: they expire on the day's own
                ' transaction date, and setContractDate and setEndDate recompute their contract
                ' and end dates from it. SPOT also takes its season number from the calendar day
                ' instead of from the curve.
                Select Case m_trajectory(i).trajectory.name(lpdim)
                    Case "SPOT"
                        m_trajectory(i).trajectory.seasonnumber(lpdim) = simcal.m_simcal(i).seasonnumber
                        m_trajectory(i).trajectory.seasoncounter(lpdim) = curve.marketcurve.curves.seasoncounter(lpdim)
                        m_trajectory(i).trajectory.expirationdate(lpdim) = m_trajectory(i).transactiondate
                        m_trajectory(i).trajectory.ContractDate(lpdim) = setContractDate(m_trajectory(i).transactiondate, "spot", Nothing)
                        m_trajectory(i).trajectory.enddate(lpdim) = setEndDate(m_trajectory(i).trajectory.ContractDate(lpdim), "spot", simcal.holiday)

                    Case "BALMO"
                        m_trajectory(i).trajectory.seasonnumber(lpdim) = curve.marketcurve.curves.seasonnumber(lpdim)
                        m_trajectory(i).trajectory.seasoncounter(lpdim) = curve.marketcurve.curves.seasoncounter(lpdim)
                        m_trajectory(i).trajectory.expirationdate(lpdim) = m_trajectory(i).transactiondate
                        m_trajectory(i).trajectory.ContractDate(lpdim) = setContractDate(m_trajectory(i).transactiondate, "balmo", simcal.holiday)
                        m_trajectory(i).trajectory.enddate(lpdim) = setEndDate(m_trajectory(i).trajectory.ContractDate(lpdim), "balmo", simcal.holiday)

                    Case Else
                        m_trajectory(i).trajectory.seasonnumber(lpdim) = curve.marketcurve.curves.seasonnumber(lpdim)

                        ' Other contracts keep the curve's dates. When a contract's season equals
                        ' the day's season and that season is not 1, seasoncounter is raised by 2.
                        ' For example, curve counter 1 on a season-2 day becomes 3, while the same
                        ' contract on a season-1 day stays 1.
                        If curve.marketcurve.curves.seasonnumber(lpdim) = simcal.m_simcal(i).seasonnumber And simcal.m_simcal(i).seasonnumber <> 1 Then
                            m_trajectory(i).trajectory.seasoncounter(lpdim) = curve.marketcurve.curves.seasoncounter(lpdim) + 2
                        Else
                            m_trajectory(i).trajectory.seasoncounter(lpdim) = curve.marketcurve.curves.seasoncounter(lpdim)
                        End If
                        m_trajectory(i).trajectory.ContractDate(lpdim) = curve.marketcurve.curves.ContractDate(lpdim)
                        m_trajectory(i).trajectory.expirationdate(lpdim) = curve.marketcurve.curves.expirationdate(lpdim)
                        m_trajectory(i).trajectory.enddate(lpdim) = curve.marketcurve.curves.enddate(lpdim)
                End Select

                m_trajectory(i).trajectory.Interest(lpdim) = curve.marketcurve.curves.Interest(lpdim)
                m_trajectory(i).trajectory.bidask(lpdim) = curve.marketcurve.curves.bidask(lpdim)
            Next lpdim
        Next i


        ' Simulated prices are loaded only when there is at least one trajectory; otherwise
        ' simprices keeps its freshly allocated values.
        If m_trajectories > 0 Then readCsvSimulationData(storage_static.dataloc, storage_static.simvalue, model)



        For i = 0 To m_trajectory.GetUpperBound(0)
            For j = 1 To size
                ' Maturity is the daycounter year fraction from the day to the contract date, set
                ' to zero for contracts whose date has passed. The discount factor is exp(-r*t): r
                ' = 0.05 and t = 0.5 give about 0.9753, and t = 0 gives exactly 1.
                If m_trajectory(i).transactiondate <= m_trajectory(i).trajectory.ContractDate(j) Then
                    m_trajectory(i).trajectory.maturity(j) = daycounter.YearFraction(m_trajectory(i).transactiondate, m_trajectory(i).trajectory.ContractDate(j))
                Else
                    m_trajectory(i).trajectory.maturity(j) = 0
                End If
                If m_trajectory(i).trajectory.maturity(j) > 0 Then
                    m_trajectory(i).trajectory.discountfactor(j) = Math.Exp(-1 * m_trajectory(i).trajectory.Interest(j) * m_trajectory(i).trajectory.maturity(j))
                Else
                    m_trajectory(i).trajectory.discountfactor(j) = 1
                End If
            Next j
            ' The day's own discount uses the first contract's rate and the year fraction from the
            ' mark date to the transaction date. Days before the mark date get maturity 0 and
            ' discount factor 1.
            m_trajectory(i).interest = m_trajectory(i).trajectory.Interest(1)
            If storage_dynamic.dates.MarkDate <= m_trajectory(i).transactiondate Then
                m_trajectory(i).maturity = daycounter.YearFraction(storage_dynamic.dates.MarkDate, m_trajectory(i).transactiondate)
            Else
                m_trajectory(i).maturity = 0
            End If
            If m_trajectory(i).maturity > 0 Then
                m_trajectory(i).discountfactor = Math.Exp(-1 * m_trajectory(i).interest * m_trajectory(i).maturity)
            Else
                m_trajectory(i).discountfactor = 1
            End If
        Next i
        ' The header copy does not depend on j. Day 0 is filled on the j = 0 pass, and days 1
        ' onward are filled on each pass where j is 1 or more. With zero trajectories, only day 0
        ' gets position headers.
        For j = 0 To trajectories
            For i = 0 To m_trajectory.GetUpperBound(0)
                If (j = 0 And i = 0) Or (j >= 1 And i >= 1) Then
                    For lpdim = 1 To size
                        m_position(i).PositionsHeader.ContractDate(lpdim) = m_trajectory(i).trajectory.ContractDate(lpdim)
                        m_position(i).PositionsHeader.enddate(lpdim) = m_trajectory(i).trajectory.enddate(lpdim)
                        m_position(i).PositionsHeader.expirationdate(lpdim) = m_trajectory(i).trajectory.expirationdate(lpdim)
                        m_position(i).PositionsHeader.name(lpdim) = m_trajectory(i).trajectory.name(lpdim)
                    Next lpdim
                    m_position(i).transactiondate = m_trajectory(i).transactiondate
                End If
            Next i
        Next j
    End Sub

    ''' <summary>
    ''' dataset is indexed as (trajectory, day). For each contract from index 3 up and for each
    ''' trajectory, forwards that are positive on days at or after the contract's expiration are
    ''' collected, and their average goes to indexprice on that trajectory's day 1. indexprice is a
    ''' single field for all contracts, so a later contract with qualifying forwards overwrites an
    ''' earlier contract's average.
    ''' </summary>
    Private Sub monthindexes(ByVal dataset)
        Dim Index1, Index2 As Integer
        Dim i As Integer
        Dim Forwards() As Double
        Dim count As Integer

        count = 0

        For Index1 = 3 To storage_dynamic.CurveSize
            For i = 1 To m_trajectories
                count = 0
                ' Forwards restarts with only slot 0 for each trajectory, so an upper bound above
                ' 0 means at least one forward qualified.
                ReDim Forwards(0)
                For Index2 = 1 To dataset.getupperbound(1)
                    If (dataset(i, Index2).trajectory.forward(Index1) > 0 And (dataset(i, Index2).transactiondate >= (dataset(i, Index2).trajectory.expirationdate(Index1)))) Then
                        count = count + 1
                        ReDim Preserve Forwards(count)
                        Forwards(count) = dataset(i, Index2).trajectory.forward(Index1)
                    End If
                Next Index2
                If Forwards.getupperbound(0) > 0 Then dataset(i, 1).trajectory.indexprice = statistics.average(Forwards)
            Next i
        Next Index1
    End Sub
    ''' <summary>
    ''' Reads a comma-separated file whose first five fields are a header. After that come records
    ''' of five fields: trajectory number, contract name, date, a field used only in the log
    ''' message, and price. Each record's price goes into simprices for that trajectory, on the day
    ''' matching the date and the contract matching the name.
    ''' </summary>
    Private Sub readCsvSimulationData(ByVal dataloc As Object, ByVal simvalue As String, ByVal model As Object)
        Dim fields(5) As String
        Dim dayindex As Integer
        Dim filename As String
        Dim fileHandle As Integer
        Dim j As Integer
        Dim traj As Integer
        Dim CurCol As Integer

        dayindex = 0
        filename = dataloc & simvalue

        'Open text file for input
        fileHandle = FreeFile()
        FileOpen(fileHandle, filename, OpenMode.Input)
        Try

            'first row as FieldNames
            For CurCol = 1 To 5
                Input(fileHandle, fields(CurCol))
            Next

            traj = 0
            ' Reading stops at end of file or right after a record whose trajectory number exceeds
            ' m_trajectories, so no later records are read. For example, with 100 trajectories a
            ' record for trajectory 101 ends the loop.
            While Not EOF(fileHandle) And traj <= m_trajectories
                'read in subsequent data lines
                For CurCol = 1 To 5
                    ' If the file ends mid-record, the remaining fields keep the previous record's
                    ' values.
                    If Not EOF(fileHandle) Then
                        Input(fileHandle, fields(CurCol))
                    End If
                Next
                traj = CInt(Val(fields(1)))
                statusandlogging("statusbar", model, "Loading SimulationData for trajectory:" & traj.ToString, Nothing, Nothing)

                ' Records are skipped when the trajectory is 0 or less or beyond m_trajectories,
                ' or when the date is after simcal.lastdate.
                If traj > 0 AndAlso traj <= m_trajectories AndAlso fields(3) <= simcal.lastdate Then
                    ' dayindex counts days from simcal.firstdate, so a date three days after it
                    ' lands on m_trajectory(3).
                    dayindex = CInt(DateDiff(DateInterval.Day, simcal.firstdate, CDate(fields(3))))
                    ' Names are filled from index 1, so IndexOf returns a positive index for a
                    ' known contract and -1 when the name is absent.
                    j = Array.IndexOf(m_trajectory(dayindex).trajectory.name, fields(2))
                    If j > 0 Then
                        m_trajectory(dayindex).simprices(traj).Forward(j) = Convert.ToDouble(fields(5))
                    Else
                        If printflag.Debug = True Or printflag.Log = True Then statusandlogging("message", log, " Sim price not found " & m_trajectory(dayindex).transactiondate.ToShortDateString & " for contractedate " & j.ToString & " " & fields(4).ToString, Nothing, Nothing)
                    End If
                End If
            End While

        Finally
            ' The file is closed even when reading or conversion throws.
            FileClose(fileHandle)
        End Try
        fileHandle = 0
    End Sub
    ''' <summary>
    ''' Advances the state in m_storage_iter by one day for trajectory traj and stores the day's
    ''' values in m_trajectory(dayctr).dailyvolumes(traj). The new state is written back to
    ''' m_storage_iter at the end, so calls for one trajectory must follow the calendar day by day.
    ''' gad is spread evenly over remaining days as gaddaily, which accumulates into gig.
    ''' </summary>
    Private Sub volumes(ByVal daytype As String, ByVal curdate As Date, ByVal traj As Integer, ByVal dayctr As Integer)

        Dim i As Integer
        Dim curve_size As Integer

        curve_size = storage_dynamic.CurveSize

        With m_trajectory(dayctr)
            ' delivered takes the position left in m_storage_iter by the previous step, and
            ' position restarts at 0, matching the reset at the end.
            .dailyvolumes(traj).delivered = m_storage_iter.position  'position from dynamic storage
            .dailyvolumes(traj).position = 0                        'volume to plant
        End With

        ' On holidays and weekends, intrinsic positions are carried forward. Day 1 copies the
        ' day-0 base trajectory, and later days copy the previous day of the same trajectory. A
        ' contract from index 3 up that expires today has its carried intrinsic volume subtracted
        ' from gadnext.
        Select Case LCase(daytype)
            Case "holiday", "weekend"
                Select Case dayctr
                    Case 1
                        For i = 2 To curve_size
                            m_position(dayctr).positions(traj).Intrinsic(i) = m_position(0).positions(0).Intrinsic(i)
                        Next i
                    Case Is > 1
                        For i = 2 To curve_size
                            m_position(dayctr).positions(traj).Intrinsic(i) = m_position(dayctr - 1).positions(traj).Intrinsic(i)
                            If m_trajectory(dayctr).transactiondate = m_trajectory(dayctr).trajectory.expirationdate(i) And i > 2 Then
                                m_storage_iter.gadnext = Math.Round(m_storage_iter.gadnext - m_position(dayctr).positions(traj).Intrinsic(i), 3)
                            End If
                        Next i
                End Select
        End Select

        ' On the last day of a month, gaddaily spreads the gad already held in this day's slot
        ' over every day of the next month: Jan 31 gives Feb 1 to Feb 28, which is 27 + 1 = 28
        ' days. gad then takes gadnext, gadnext is cleared, and currentperiod moves on, capped at
        ' the number of months.
        If curdate = extdate.intnx(DateInterval.Month, curdate, 0, "end") Then 'curdate is last day of month
            m_trajectory(dayctr).dailyvolumes(traj).gaddaily = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gad / (DateDiff(DateInterval.Day, DateAdd(DateInterval.Day, 1, curdate), extdate.intnx(DateInterval.Month, DateAdd(DateInterval.Day, 1, curdate), 0, "end")) + 1), 3)
            m_trajectory(dayctr).dailyvolumes(traj).gaddaily = checkgaddaily(m_trajectory(dayctr).dailyvolumes(traj).gad, m_trajectory(dayctr).dailyvolumes(traj).gaddaily)
            m_trajectory(dayctr).dailyvolumes(traj).gad = m_storage_iter.gadnext
            m_trajectory(dayctr).dailyvolumes(traj).gadnext = 0
            m_storage_iter.currentperiod = Math.Min(storage_dynamic.dates.months, m_storage_iter.currentperiod + 1)
        Else  ' this branch executes for every mid month curdate
            m_trajectory(dayctr).dailyvolumes(traj).gad = m_storage_iter.gad
            m_trajectory(dayctr).dailyvolumes(traj).gadnext = m_storage_iter.gadnext
            ' Mid-month, gad is spread over the days left including today; on Jan 10 the divisor
            ' is 21 + 1 = 22.
            m_trajectory(dayctr).dailyvolumes(traj).gaddaily = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gad / (DateDiff(DateInterval.Day, curdate, extdate.intnx(DateInterval.Month, curdate, 0, "end")) + 1), 3)
            m_trajectory(dayctr).dailyvolumes(traj).gaddaily = checkgaddaily(m_trajectory(dayctr).dailyvolumes(traj).gad, m_trajectory(dayctr).dailyvolumes(traj).gaddaily)
        End If

        ' Mid-month, gig grows by today's gaddaily, and gigeom is gig plus the remaining gad,
        ' capped at MSQ. On month end, gig instead grows by the previous step's gaddaily from
        ' m_storage_iter, and gigeom is gig alone.
        If curdate <> extdate.intnx(DateInterval.Month, curdate, 0, "end") Then
            m_trajectory(dayctr).dailyvolumes(traj).gig = Math.Max(0, m_storage_iter.gig + m_trajectory(dayctr).dailyvolumes(traj).gaddaily)
            m_trajectory(dayctr).dailyvolumes(traj).gad = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gad - m_trajectory(dayctr).dailyvolumes(traj).gaddaily, 3)
            m_trajectory(dayctr).dailyvolumes(traj).gigeom = Math.Min(storage_static.MSQ, Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gad + m_trajectory(dayctr).dailyvolumes(traj).gig, 3))
        Else
            m_trajectory(dayctr).dailyvolumes(traj).gig = Math.Max(0, m_storage_iter.gig + m_storage_iter.gaddaily)
            m_trajectory(dayctr).dailyvolumes(traj).gigeom = Math.Min(storage_static.MSQ, Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gig, 3))
            m_trajectory(dayctr).dailyvolumes(traj).gad = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gad - m_trajectory(dayctr).dailyvolumes(traj).gaddaily, 3)
        End If
        ' The day's rounded values are written back to m_storage_iter so the next call continues
        ' from them; gig is kept at 0 or above and gigeom is capped at MSQ again.
        m_storage_iter.gig = Math.Max(0, Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gig, 3))
        m_storage_iter.gad = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gad, 3)
        m_storage_iter.gadnext = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gadnext, 3)
        m_storage_iter.gigeom = Math.Min(storage_static.MSQ, Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gigeom, 3))
        m_storage_iter.gaddaily = Math.Round(m_trajectory(dayctr).dailyvolumes(traj).gaddaily, 3)
        m_storage_iter.position = 0

    End Sub

End Class
