Imports CurveClass.CurveClass

Partial Public Class Storage
    '----------Public Variables---------
    Private statistics As New Statistics.Statistics.Statistics       'Load Statistics Object
    Public lpsolve As New lpsolve51COM.lpsolve51Class     'Load lp_solve object as dll
    Private extdate As New ExtendedDates.ExtendedDates       'Load Date Functions
    Private curve As New CurveClass.CurveClass           'Load Curve Function
    Public simcal As New SimCalendar.simcalendar  'Load simulation calendar
    Public positions As New PositionClass.Positionclass     'Load Position Class Function
    Private solverpath As String = "c:\windows\system32\"
    Public log, dumppos, dumpconstraints, dumprhs, dumpresults, dumpobj, dumpmembers As Object
    Public Const LAMBDA As Double = 0.35
    Public Const CONTRACTMMBTU As Double = 10000
    Public Const NUMOFDAYSYEAR As Double = 365.25
    Private Const TOLER As Double = 0.000001
    Private Const MAXITER As Long = 300
    Private Const BIGPRICE As Double = 999999
    'Constants Needed by Excel for Lookups
    Public Const xldown As Long = -4121
    Public Const xltoright As Long = -4161
    Public Const xllastcell As Long = 11
    ''' <summary>
    ''' 1e30 is lp_solve's default infinity; bounds at or beyond it count as unbounded.
    ''' </summary>
    Public Const LPsolveinf As Double = 1.0E+30
    Public Const PriceUpperBND As Double = 1.0E+20
    Public Const deltastep As Double = 0.01
    Public storage_static As StaticVars
    Public storage_dynamic As dynamic_vars
    Public printflag As PrintFlagStruct
    Public saveflag As Boolean = True
    Public m_trajectories As Long
    Public numofconstraints As Integer
    Public m_position() As PositionClass.Positionclass.BookStruct
    Public m_trajectory() As s_trajectory
    Public m_storage_iter As storage_iter
    Public m_value As value
    Public m_volumesummary() As volumesummary
    Public m_trajectoryvolumes(,) As volumesummary
    Public Shared ReadOnly daycounter As New Galtafen.Business.DayCounters.Actual365()

    '-----------Entry Point Procedure-----------

    Public Sub Main(ByVal storagemodel As Object)
        statusandlogging("excelstart", storagemodel, Nothing, Nothing, Nothing)
        'Read in Spreadsheet with static data
        readXcelData(storagemodel)
        '******************************************
        'Adjust Ratchets depending on whether they are based on
        'Purchases or Sales
        Dim logstart As String = "Starting " & storage_static.commodity_type & " storage valuaion for " & storage_static.counterparty_name & " on " & storage_dynamic.dates.MarkDate.ToShortDateString

        ' The log location comes from storage_static.dataloc, so the log can only be opened after
        ' readXcelData.
        If printflag.Debug Or printflag.Log Then
            statusandlogging("newlog", log, logstart, "log.txt", storage_static.dataloc)
        End If
        'Read in Ratch wit daily volumes
        readXcelRatchets(storagemodel, "daily")
        curve.commodityType = storage_static.commodity_type 'Assign Commodity type
        curve.marketbuild(storagemodel, storage_dynamic, storage_static.commodity_type) ' Construct the market curve
        ' CurveSize becomes model_days everywhere. BookBuild, maxconstraints and the constraint
        ' set-up all depend on it, so the curve must be built first.
        storage_dynamic.CurveSize = curve.marketcurve.curves.Price.GetUpperBound(0) ' need an upper bound for constraint building
        positions.BookBuild(storagemodel, storage_dynamic.dates.transactiondate, storage_static.commodity_type, storage_dynamic.CurveSize) ' Load the Book of positions stored in spreadsheet
        numofconstraints = maxconstraints() 'load constraint structures
        simcal.firstdate = storage_dynamic.dates.transactiondate '  Set first date of simulation calendar
        simcal.lastdate = storage_static.enddate '  Set last date of simulation calendar
        simcal.caltype = "Daily" ' Create daily sim calendar
        simcal.holiday = curve.holiday
        simcal.commodityType = storage_static.commodity_type
        ' Dates, holidays and commodity type must be set on the calendar before last trade dates
        ' and seasons are derived.
        simcal.setLastTradeDate()
        simcal.setSeasons()
        '**************************************************
        'Place trajectories in traj_simcal class
        '******************************************
        createTrajectories(storagemodel)
        '**************************************************
        'Create Structure for Constraints going to the optimizer
        '*************************************************
        createConstraints()
        '**************************************************
        'Beginning of Main program for calculation
        '*************************************************

        statusandlogging("statusbar", storagemodel, "Running Main Program...." & storage_static.counterparty, Nothing, Nothing)
        storagemodel.Application.Calculate()
        Main_storage(storagemodel) ' Main call
        '*************************************************************
        'finished with main calculation loops
        '**********************************
        Beep()
        calcResults(storagemodel)
        outputclearResults(storagemodel)
        outputResults(storagemodel)
        outputVolumes(storagemodel, 2)
        outputDelta(storagemodel)
        If saveflag Then
            statusandlogging("statusbar", storagemodel, "Saving", Nothing, Nothing)
            ' Example: BookName "Book1" with a start date of 15 March gives "Book1_03-15.xls" in
            ' dataloc.
            Dim file As String = storage_static.dataloc + storage_static.BookName + "_" + storage_dynamic.dates.StartDate.ToString("MM-dd") + ".xls"
            storagemodel.SaveCopyAs(file)
        End If
        statusandlogging("excelend", storagemodel, Nothing, Nothing, Nothing)
    End Sub

    'Procedure to set up Constraints
    Private Sub createConstraints()

        'Need to set up each trajectory to have structure for constraints
        'Size of constraints are as follows: x< storage constraints, columns< constraints
        'Columns NovToNovFlag<currentyear, master<second obs of current year.
        'rows NoInject in last D5 day. For each year < current year, 
        'there is a Winter to Winter Constraints defined as the sum of all 
        'days from first day to the beginning of the contract to delivery
        '**************************************************************************
        Dim model_days As Integer = storage_dynamic.CurveSize
        Dim traj, day, c, r As Integer
        Dim trajectories As Integer = CInt(m_trajectories)
        Dim years As Integer = CInt(storage_dynamic.dates.numberofyears) 'Note: Need to add 1 if year extensions
        '*********************************************************************
        'Putting in static values
        '***************************************************
        For traj = 0 To trajectories
            For day = 0 To simcal.m_simcal.GetUpperBound(0)
                ' Constraint arrays are keyed by day only (c = day), not by trajectory. Day 0 is
                ' filled once on the intrinsic pass. Every later trajectory rewrites the same rows
                ' for days 1 and up with the same values.
                If (traj = 0 And day = 0) Or ((traj >= 1) And (day >= 1)) Then
                    c = day
                    r = 1
                    'No storage at end of Day#1 or contract year
                    m_trajectory(c).ssi.flaggedcon.consnames(r) = "NoInjinLast"
                    m_trajectory(c).ssi.flaggedcon.consrhs(r) = 0
                    m_trajectory(c).ssi.flaggedcon.conslhs(r, model_days) = 1
                    ' lp_solve relation codes are 1 for <=, 2 for >= and 3 for =. This row
                    ' therefore forces column model_days, the last first-block column, to equal 0.
                    m_trajectory(c).ssi.flaggedcon.cons(r) = 3
                    r += 1
                    'EMT constraint selling month
                    If storage_static.emtbymarflag Then
                        For j As Integer = 1 To CInt(storage_dynamic.dates.numberofyears - 1)
                            m_trajectory(c).ssi.flaggedcon.consnames(r) = "EMTFlag" & Str(j)
                            For i As Integer = 1 To model_days
                                'we need to determine if last traded day is after month end
                                'set to trade month to go to zero
                                If Month(m_trajectory(c).trajectory.ContractDate(i)) = seasonset(storage_static.commodity_type, True) Then
                                    ' EMT rows put 1 on second-block columns whose contract month
                                    ' equals seasonset(..., True). The relation type is not set in
                                    ' this procedure.
                                    m_trajectory(c).ssi.flaggedcon.conslhs(r, i + model_days) = 1
                                    m_trajectory(c).ssi.flaggedcon.consrhs(r) = 0
                                End If
                            Next i
                            r += 1
                        Next j
                    End If
                    'Fullbyflag Nov/Dec constraint extrinic is last contract of year
                    If storage_static.fullbynovflag Then
                        For j As Integer = 1 To CInt(years) - 1
                            m_trajectory(c).ssi.flaggedcon.consnames(r) = "FullFlag" & Str(j)
                            For i As Integer = 1 To model_days
                                If Month(m_trajectory(c).trajectory.ContractDate(i)) = 11 Then 'Month Must be November
                                    ' FullFlag rows use first-block columns whose contract month
                                    ' is November.
                                    m_trajectory(c).ssi.flaggedcon.conslhs(r, i) = 1
                                    m_trajectory(c).ssi.flaggedcon.consrhs(r) = 0
                                End If
                            Next i
                            r += 1
                        Next j
                    End If
                    'The next is to set up the master constraint
                    For j As Integer = 0 To years
                        m_trajectory(c).ssi.master.consnames(j) = "Master" & Str(j)
                        m_trajectory(c).ssi.master.cons(j) = 3
                        ' Row 0, and every row when there is only one year, covers all columns.
                        ' With several years, row j takes the columns of season j plus SPOT and
                        ' BALMO columns whose season is later than this simulation day's.
                        If storage_dynamic.dates.numberofyears > 1 And j > 0 Then
                            For i As Integer = 1 To model_days
                                If m_trajectory(c).trajectory.seasonnumber(i) = j Then
                                    m_trajectory(c).ssi.master.conslhs(j, i) = 1
                                    m_trajectory(c).ssi.master.conslhs(j, i + model_days) = 1
                                ElseIf (m_trajectory(c).trajectory.name(i) = "SPOT" Or m_trajectory(c).trajectory.name(i) = "BALMO") And (m_trajectory(c).trajectory.seasonnumber(i) > simcal.m_simcal(day).seasonnumber) Then
                                    m_trajectory(c).ssi.master.conslhs(j, i) = 1
                                    m_trajectory(c).ssi.master.conslhs(j, i + model_days) = 1
                                Else
                                    m_trajectory(c).ssi.master.conslhs(j, i) = 0
                                    m_trajectory(c).ssi.master.conslhs(j, i + model_days) = 0
                                End If
                            Next
                        Else
                            For i As Integer = 1 To model_days
                                m_trajectory(c).ssi.master.conslhs(j, i) = 1
                                m_trajectory(c).ssi.master.conslhs(j, i + model_days) = 1
                            Next
                        End If
                    Next
                    'Next set up input to filling bow constraint
                    For i As Integer = 1 To model_days
                        m_trajectory(c).ssi.lincon1.consnames(i) = "Lincon_1" & Str(i)
                        For j As Integer = 1 To i
                            ' Row i holds -1 on days 1..i of both blocks, the negated cumulative
                            ' volume through day i. Example, i = 3: columns 1-3 and
                            ' model_days+1..model_days+3.
                            m_trajectory(c).ssi.lincon1.conslhs(i, j) = -1
                            m_trajectory(c).ssi.lincon1.conslhs(i, j + model_days) = -1
                        Next
                    Next
                    'Next set up injection constraint
                    For i As Integer = 1 To model_days
                        m_trajectory(c).ssi.lincon2.consnames(i) = "Lincon_2" & Str(i)
                        For j As Integer = 1 To i
                            ' The same cumulative sum with a positive sign. The right-hand sides
                            ' and relations for both sets are not set in this procedure.
                            m_trajectory(c).ssi.lincon2.conslhs(i, j) = 1
                            m_trajectory(c).ssi.lincon2.conslhs(i, j + model_days) = 1
                        Next
                    Next
                    'Override default colname
                    For i As Integer = 1 To numofconstraints
                        For j As Integer = 1 To model_days
                            m_trajectory(c).ssi.var(j) = colnames(j)
                            m_trajectory(c).ssi.var(j + model_days) = colnames(j + model_days)
                        Next
                    Next
                End If
            Next
        Next
    End Sub
    'Procedure to calculate optimizer using lpslove optimizer
    Private Sub storage_optimizer(ByVal traj As Integer, ByVal dayctr As Integer, Optional ByVal basis() As Double = Nothing, Optional ByVal start As Boolean = False, Optional ByVal last As Boolean = False)
        Dim i, j, t, c, r As Integer
        Dim customerrorflag As Boolean = False
        Dim model_days As Integer = CInt(storage_dynamic.CurveSize)
        Dim lpresult, lp1 As Integer
        Dim readsource As String
        'Note vector should be size ncol+1 for first element which is blank
        Dim soln(model_days * 2) As Double
        Dim Lname As String
        Dim constr_name As String
        'Begin Main Procedure
        '************************************************************
        'Set up "setvariables, setconsttraints, coloptions" calls
        'to be consistent with LP_SOLVE
        'Note: sensitivity is turned on by the solving call i.e. get_objective
        '*******************************************************************
        '**Note: Add constraint command is O(m*nz) Should this be modified and
        'if so, where?
        'Bring in lpsolver
        If start Then
            ' The solver library is loaded only when start is True, which is the intrinsic call.
            ' Later calls reuse it.
            lpsolve.Init(solverpath)
        End If

        'Make model
        'Status definitions
        '0 = optimial soln found
        '1 = feasible but not optimial
        '2 = Infeasible
        '9 = Error
        lp1 = lpsolve.make_lp(0, 0)
        ' Row mode stays on while all rows are added and is switched off just before solve.
        lpsolve.set_add_rowmode(lp1, True)
        If lp1 = 0 AndAlso (printflag.Debug Or printflag.Log) Then
            statusandlogging("message", log, "LP Optimizer returned NULL object, check inputs trajectory:" & traj.ToString & " Day:" & dayctr.ToString & " at make", Nothing, Nothing)
        End If
        lpsolve.set_bb_rule(lp1, 1024) 'Branch and bound rule
        'Set model name
        Lname = "Storage" & traj.ToString & "-" & dayctr.ToString
        lpsolve.set_lp_name(lp1, Lname)
        'define maximize problem  - Note vector C1 is shifted in storage from 
        'zero to 1 index
        constr_name = Nothing
        ' Columns 1..model_days are the first volume block and model_days+1..2*model_days the
        ' second. Every constraint row below uses the same layout.
        For t = 1 To model_days * 2 'Calc objective for days then injects
            soln(t) = m_trajectory(dayctr).ssi.obj(t)
            lpsolve.add_column(lp1, 0)
            lpsolve.set_col_name(lp1, t, m_trajectory(dayctr).ssi.var(t))
        Next

        lpsolve.maxim = lp1
        ' Passing soln(0) hands lp_solve the start of the array; it reads coefficients from index
        ' 1, so element 0 is not used. The objective has to be set before the first add_constraint
        ' while row mode is on.
        lpsolve.set_obj_fn(lp1, soln(0))
        'Set Bounds
        For t = 1 To model_days * 2
            lpsolve.set_bounds(lp1, t, m_trajectory(dayctr).ssi.lowerbd(t), m_trajectory(dayctr).ssi.upperbd(t))
        Next
        'Add Constraints using the ssi's structure arrays
        'Note: M has objective in index 0 so that target is in
        'row 0.  We therefore cannot use set_constraints since
        'we do not need a vector dimensioned for the objective function
        'First add the constraint matrix this is done by adding a 
        'coefficient vector to a constraint index until done
        '
        c = dayctr
        ' r counts only rows actually added, so set_row_name(r) always names the row just added
        ' and skipped rows take no number. Rows are numbered flagged, then master, then lincon1,
        ' then lincon2, and cons_results follows that order.
        r = 1
        For i = 1 To m_trajectory(c).ssi.flaggedcon.consnames.GetUpperBound(0)
            ' Str() puts a leading space before non-negative numbers, so the row built as
            ' "FullFlag" & Str(1) is named "FullFlag 1". That exact row is never sent to the
            ' solver, while later FullFlag rows are. Rows named "SKIP" are left out as well.
            If m_trajectory(c).ssi.flaggedcon.consnames(i) <> "SKIP" And m_trajectory(c).ssi.flaggedcon.consnames(i) <> "FullFlag 1" Then
                For j = 1 To model_days
                    ' soln is reused for every row. Each row overwrites all 2*model_days entries,
                    ' so no coefficients carry over from the objective or the previous row.
                    soln(j) = m_trajectory(c).ssi.flaggedcon.conslhs(i, j)
                    soln(j + model_days) = m_trajectory(c).ssi.flaggedcon.conslhs(i, j + model_days)
                Next
                'Note: set constraint element does log(m) look up for a contraint i
                readsource = lpsolve.add_constraint(lp1, soln(0), CInt(m_trajectory(c).ssi.flaggedcon.cons(i)), m_trajectory(c).ssi.flaggedcon.consrhs(i))
                'Need to set the row name constraint
                readsource = lpsolve.set_row_name(lp1, r, m_trajectory(c).ssi.flaggedcon.consnames(i))
                r += 1
            End If
        Next
        For i = 0 To m_trajectory(c).ssi.master.consnames.GetUpperBound(0)
            ' Row 0 is always added, even if its name is "SKIP".
            If m_trajectory(c).ssi.master.consnames(i) <> "SKIP" Or i = 0 Then
                For j = 1 To model_days
                    soln(j) = m_trajectory(c).ssi.master.conslhs(i, j)
                    soln(j + model_days) = m_trajectory(c).ssi.master.conslhs(i, j + model_days)
                Next
                lpsolve.add_constraint(lp1, soln(0), CInt((m_trajectory(c).ssi.master.cons(i))), m_trajectory(c).ssi.master.consrhs(i))
                lpsolve.set_row_name(lp1, r, m_trajectory(c).ssi.master.consnames(i))
                r += 1
            End If
        Next
        For i = 1 To m_trajectory(c).ssi.lincon1.consnames.GetUpperBound(0)
            If m_trajectory(c).ssi.lincon1.consnames(i) <> "SKIP" Then
                For j = 1 To model_days
                    soln(j) = m_trajectory(c).ssi.lincon1.conslhs(i, j)
                    soln(j + model_days) = m_trajectory(c).ssi.lincon1.conslhs(i, j + model_days)
                Next
                lpsolve.add_constraint(lp1, soln(0), CInt(m_trajectory(c).ssi.lincon1.cons(i)), m_trajectory(c).ssi.lincon1.consrhs(i))
                lpsolve.set_row_name(lp1, r, m_trajectory(c).ssi.lincon1.consnames(i))
                r += 1
            End If
        Next
        ' Stops one short of the upper bound, so the last lincon2 row is not sent to the solver.
        For i = 1 To m_trajectory(c).ssi.lincon2.consnames.GetUpperBound(0) - 1
            If m_trajectory(c).ssi.lincon2.consnames(i) <> "SKIP" Then
                For j = 1 To model_days
                    soln(j) = m_trajectory(c).ssi.lincon2.conslhs(i, j)
                    soln(j + model_days) = m_trajectory(c).ssi.lincon2.conslhs(i, j + model_days)
                Next
                lpsolve.add_constraint(lp1, soln(0), CInt(m_trajectory(c).ssi.lincon2.cons(i)), m_trajectory(c).ssi.lincon2.consrhs(i))
                lpsolve.set_row_name(lp1, r, m_trajectory(c).ssi.lincon2.consnames(i))
                r += 1
            End If
        Next

        'This command is analogous to "setvariables, setconstraits, coloptions
        ' subs
        readsource = ""
        If lp1 = 0 AndAlso (printflag.Debug Or printflag.Log) Then
            statusandlogging("message", log, "LP Optimizer returned NULL object, check inputs trajectory:" & traj.ToString & " Day:" & dayctr.ToString & " Before Solve", Nothing, Nothing)
        End If
        lpsolve.set_add_rowmode(lp1, False) 'removes add row mode of model


        ' solve the problem
        'by default this outputs in full object configuration
        If printflag.Debug Then
            ' Names are padded to the digit count of the largest trajectory and day. For example,
            ' 250 trajectories and 300 days give "result007-012.txt" for trajectory 7, day 12, so
            ' files sort in run order.
            lpsolve.set_outputfile(lp1, storage_static.dataloc & "result" & traj.ToString.PadLeft(m_trajectories.ToString.Length, "0"c) & "-" & dayctr.ToString.PadLeft(simcal.m_simcal.GetUpperBound(0).ToString.Length, "0"c) & ".txt")
            lpsolve.print_str(lp1, "We can show the current problem with print_lp(lp1)" & vbLf)
            lpsolve.print_lp(lp1)
            lpsolve.set_outputfile(lp1, Nothing)
        End If
        'If on last trajectory then flag all constraints and get sensitivities
        'do not have counting of columns in lpsolve.solve
        lpresult = CInt(lpsolve.solve(lp1))

        If lp1 = 0 Then
            If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "LP Optimizer returned NULL object, check inputs trajectory:" & traj.ToString & " Day:" & dayctr.ToString, Nothing, Nothing)
            Throw New Exception("LP Optimizer returned NULL object, check inputs " + lpresult.ToString + "trajectory:" & traj.ToString & " Day:" & dayctr.ToString)
        ElseIf lpresult <> 0 Then
            If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "LP Optimizer returned error in optimization, check inputs" + lpresult.ToString, Nothing, Nothing)
            readsource = lpsolve.get_statustext(lp1, lpresult)
            lpsolve.delete_lp(lp1)
            Throw New Exception("LP Optimizer returned error in optimization, check inputs " + readsource)
        End If
        'Parse the solution%
        'Note: the m_ structure is initialized
        'to be the size of the number of columns

        m_trajectory(dayctr).ssr(traj).objective = lpsolve.get_objective(lp1)
        ' ReDim without Preserve zeroes these arrays. They run 0..N so results can be stored from
        ' index 1, with var_results(i) matching column i.
        ReDim m_trajectory(dayctr).ssr(traj).var_results(lpsolve.get_Ncolumns(lp1))
        ReDim m_trajectory(dayctr).ssr(traj).cons_results(lpsolve.get_Nrows(lp1))
        ReDim m_trajectory(dayctr).ssr(traj).lower(lpsolve.get_Ncolumns(lp1))
        ReDim m_trajectory(dayctr).ssr(traj).upper(lpsolve.get_Ncolumns(lp1))

        readsource = lpsolve.get_variables(lp1, m_trajectory(dayctr).ssr(traj).var_results(1))
        'Need to build a flag for occassional error in getting results
        'Sometimes the low level lpsolve object returned by the COM runtime fails
        'This occurs even though the lp returns a feasible solution
        If readsource <> "True" Then
            If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "LP Optimizer errored returning results", Nothing, Nothing)
            readsource = ""
            lpsolve.delete_lp(lp1)
            Throw New Exception("LP Optimizer errored returning results trajectory:" & traj.ToString & " Day:" & dayctr.ToString)
        End If
        lpsolve.get_constraints(lp1, m_trajectory(dayctr).ssr(traj).cons_results(1))

        ' Sensitivities come back starting at index 0. The loop below moves them up one slot,
        ' working top down so nothing is overwritten before it is copied, so lower(i) and upper(i)
        ' match column i. With 4 columns, indices 0..3 move to 1..4.
        readsource = lpsolve.get_sensitivity_obj(lp1, m_trajectory(dayctr).ssr(traj).lower(0), m_trajectory(dayctr).ssr(traj).upper(0))
        For i = m_trajectory(dayctr).ssr(traj).lower.GetUpperBound(0) To 1 Step -1
            m_trajectory(dayctr).ssr(traj).lower(i) = m_trajectory(dayctr).ssr(traj).lower(i - 1)
            m_trajectory(dayctr).ssr(traj).upper(i) = m_trajectory(dayctr).ssr(traj).upper(i - 1)
        Next
        If readsource <> "True" Then
            If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "LP Optimizer errored returning sensitivities", Nothing, Nothing)
            readsource = ""
        End If
        '****************************************************************
        'Populate the position vector if on the last modelset run
        'This is a quick solution, we should think about a more
        'directed way to increment the relevent volumes without
        'having to go through the structures and copy them.
        For i = 1 To model_days
            ' Intrinsic(i) is the net of both blocks for day i, rounded to 3 places. Example: -500
            ' in column 1 and 200 in column 1+model_days give -300; gig then rises by 300 and
            ' position becomes 300.
            m_position(dayctr).positions(traj).Intrinsic(i) = Math.Round(m_trajectory(dayctr).ssr(traj).var_results(i) + m_trajectory(dayctr).ssr(traj).var_results(i + model_days), 3)
            If i = 1 Then
                m_storage_iter.gig = Math.Round(m_storage_iter.gig - m_position(dayctr).positions(traj).Intrinsic(i), 3)
                m_storage_iter.position = -m_position(dayctr).positions(traj).Intrinsic(i)
            ElseIf i = 2 Then 'Shift Gig to beginning of day volumes
                m_storage_iter.gig = Math.Round(m_storage_iter.gig - m_position(dayctr).positions(traj).Intrinsic(i), 3)
            Else
                ' From day 3 on, only columns expiring on the current transaction date reduce
                ' gadnext.
                If m_trajectory(dayctr).transactiondate = m_trajectory(dayctr).trajectory.expirationdate(i) Then
                    m_storage_iter.gadnext = Math.Round(m_storage_iter.gadnext - m_position(dayctr).positions(traj).Intrinsic(i), 3)
                End If
            End If
        Next

        'Delete the instance of lpsolve
        lpsolve.delete_lp(lp1)
        lp1 = 0
    End Sub
    'Procedure to run storage
    Private Sub Main_storage(ByRef storagemodel As Object)
        Dim traj, day As Integer
        Dim basis(CInt((storage_dynamic.CurveSize * 2))) As Double
        Dim savedgig, savedgadnext, savedgad, savedgigeom, savedposition As Double
        '*************************************
        'Defining Initial Dates for Intrinsic Application of
        'Constraints
        'Steps
        'Call Volume, which calculates a volume limit based
        'on contract rate
        'Call "setvariables"
        'Call optimizer
        '************************************
        'Set the cumulative volumes
        '******************************
        m_storage_iter.gigeom = storage_dynamic.gigeom
        m_storage_iter.gaddaily = 0
        m_storage_iter.gig = storage_dynamic.gigeom
        m_storage_iter.gad = storage_dynamic.GAD
        m_storage_iter.gadnext = storage_dynamic.GADnext
        m_storage_iter.delivered = 0
        m_storage_iter.position = 0
        m_storage_iter.currentperiod = 1
        m_storage_iter.currentyear = 1
        '*********************************
        'begin Procedure Calls
        'Establish Volume Limits
        '********************************
        'Calculate Intrinsics
        '*********************************
        If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Starting Intrinsic Valuation", Nothing, Nothing)
        If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Using initial conditions of GIG:" & m_storage_iter.gig.ToString & ", GAD: " & m_storage_iter.gad.ToString & ", GADNext: " & m_storage_iter.gadnext.ToString & ", GIGeom: " & m_storage_iter.gigeom.ToString, Nothing, Nothing)
        ' Order matters here: volumes, then storage_constraint for day 0, then the optimizer with
        ' start = True so the solver is initialised once.
        volumes("start", storage_dynamic.dates.StartDate, 0, 0)
        storage_constraint("Intrinsic", 0, 0)
        storage_optimizer(0, 0, , True)
        If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Intrinsic Valuation complete", Nothing, Nothing)
        If printflag.Debug Or printflag.Volume Then
            dumplog(m_position(0).positions(0).Intrinsic, dumppos, 0, 1, True, 0, "positions.csv", storage_static.dataloc)
            dumpmember("dailyvolumes", m_trajectory(0).dailyvolumes(0), dumpmembers, m_trajectory(0).transactiondate, 0, True, "DailyVolumes.csv", storage_static.dataloc)
        End If
        'Start the loop for the extrinsic valuation
        '**********************************************
        '******************************************
        'Call "setconstraints"
        'Call functions storage_extrinisc and the optimizer
        '*******************************************************
        'Save the current state of the system
        '*******************************
        savedgig = m_storage_iter.gig
        ' Snapshot of the state after the intrinsic solve. It is restored after each trajectory so
        ' every path starts from the same post-intrinsic volumes.
        savedgad = m_storage_iter.gad
        savedgadnext = m_storage_iter.gadnext
        savedgigeom = m_storage_iter.gigeom
        savedposition = m_storage_iter.position
        '****************************************************************
        'Calculate Extrinsic
        '*****************************************************************
        If m_trajectories <> 0 AndAlso (printflag.Debug Or printflag.Log) Then
            statusandlogging("message", log, "*****Starting Extrinsic Valuation", Nothing, Nothing)
            statusandlogging("message", log, "*****Using initial conditions of GIG:" & m_storage_iter.gig.ToString & ", GAD: " & m_storage_iter.gad.ToString & ", GADNext: " & m_storage_iter.gadnext.ToString, Nothing, Nothing)
            statusandlogging("message", log, "*****Run dates are starting at: " & storage_dynamic.dates.StartDate.ToShortDateString, Nothing, Nothing)
            statusandlogging("message", log, "*****Run dates are ending at: " & storage_static.enddate.ToShortDateString, Nothing, Nothing)
            statusandlogging("message", log, "*****For trajectories:" & m_trajectories.ToString, Nothing, Nothing)
        End If
        For traj = 1 To CInt(m_trajectories)
            ' Day 0 belongs to the intrinsic solve, so extrinsic days start at 1.
            For day = 1 To simcal.m_simcal.GetUpperBound(0)
                statusandlogging("statusbar", storagemodel, "Extrinsic Valuation for trajectory:" & traj.ToString & ":Day" & day.ToString, Nothing, Nothing)
                'Set storage for last day of contract
                If simcal.m_simcal(day).lastTradeDay And simcal.m_simcal(day).month = seasonset(storage_static.commodity_type, False) And m_storage_iter.currentyear < storage_dynamic.dates.numberofyears Then
                    m_storage_iter.currentyear += 1
                End If
                If Not simcal.m_simcal(day).holiday Then
                    'Set flags for storage constraints
                    If Weekday(simcal.m_simcal(day).transactiondate, vbMonday) <= 5 Then
                        storage_constraint("Extrinsic", traj, day)
                        storage_basis(basis, traj, day)
                        'This checks to see if day is the last trajectory
                        If traj = m_trajectories And day = simcal.m_simcal.GetUpperBound(0) Then
                            storage_optimizer(traj, day, basis, , True)
                        Else
                            storage_optimizer(traj, day, basis, , False)
                        End If
                        volumes("trade", simcal.m_simcal(day).transactiondate, traj, day)
                        If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Extrinsic Valuation complete for trajectory: " & simcal.m_simcal(day).transactiondate.ToShortDateString, Nothing, Nothing)
                        If printflag.Debug Or printflag.Volume Then
                            dumplog(m_position(day).positions(traj).Intrinsic, dumppos, day, 1, False, traj, Nothing, Nothing)
                            dumpmember("dailyvolumes", m_trajectory(day).dailyvolumes(traj), dumpmembers, m_trajectory(day).transactiondate, traj, False, Nothing, Nothing)
                        End If
                    Else
                        volumes("weekend", simcal.m_simcal(day).transactiondate, traj, day)
                        If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Weekend date was " & simcal.m_simcal(day).transactiondate.ToShortDateString, Nothing, Nothing)
                        If printflag.Debug Or printflag.Volume Then
                            dumplog(m_position(day).positions(traj).Intrinsic, dumppos, day, 1, False, traj, Nothing, Nothing)
                            dumpmember("dailyvolumes", m_trajectory(day).dailyvolumes(traj), dumpmembers, m_trajectory(day).transactiondate, traj, False, Nothing, Nothing)
                        End If
                    End If
                Else
                    volumes("holiday", simcal.m_simcal(day).transactiondate, traj, day)
                    If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Holiday date was " & simcal.m_simcal(day).transactiondate.ToShortDateString, Nothing, Nothing)
                    If printflag.Debug Or printflag.Volume Then
                        dumplog(m_position(day).positions(traj).Intrinsic, dumppos, day, 1, False, traj, Nothing, Nothing)
                        dumpmember("dailyvolumes", m_trajectory(day).dailyvolumes(traj), dumpmembers, m_trajectory(day).transactiondate, traj, False, Nothing, Nothing)
                    End If
                End If
            Next
            m_storage_iter.gig = savedgig
            m_storage_iter.gad = savedgad
            m_storage_iter.gadnext = savedgadnext
            m_storage_iter.gigeom = savedgigeom
            ' The daily counter, period and contract year also go back to their starting values
            ' before the next path.
            m_storage_iter.gaddaily = 0
            m_storage_iter.currentperiod = 1
            m_storage_iter.currentyear = 1
            If printflag.Debug Or printflag.Log Then statusandlogging("message", log, "*****Extrinsic Valuation complete for trajectory: " & traj.ToString, Nothing, Nothing)
        Next
    End Sub
End Class
