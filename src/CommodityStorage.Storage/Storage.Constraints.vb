Option Strict Off
Option Explicit On

Imports CurveClass.CurveClass
Imports PositionClass.Positionclass
Imports SimCalendar.simcalendar
Imports Statistics.Statistics
Partial Public Class Storage

    Private Sub storage_constraint(ByVal Valuation As String, ByVal traj As Integer, ByVal dayctr As Integer)
        '************************************************************************************
        '* storage_constraint:
        '* This procedure does the following:
        ' 1.Generates the constraint model for the small LP
#Region "storage_constraint"
        Dim curvesize As Integer, years As Integer, ssigig As Double
        Dim periodctr As Integer, i As Integer, j As Integer
        Dim isInSmall() As Boolean
        Dim constraintname As String, lowerrange As Double, upperrange As Double
        Dim injectionprice As Double, withdrawalprice As Double
        Dim start As Integer
        curvesize = storage_dynamic.CurveSize
        years = CInt(storage_dynamic.dates.numberofyears)
        ReDim isInSmall(curvesize)
        start = 1
        For i = start To curvesize
            isInSmall(i) = False
        Next i
        ' m_trajectory is indexed by the day counter here, and traj picks the simulated price set
        ' within that entry.
        If LCase(Valuation) = "intrinsic" Then
            start = 1

            For i = start To curvesize
                'upper bounds for the withdrawals
                If positions.book.positions(0).Hedge(i) < 0 Then
                    m_trajectory(dayctr).ssi.obj(i + curvesize) = -1 * positions.book.positions(0).Hedge(i)
                Else
                    m_trajectory(dayctr).ssi.obj(i) = -1 * positions.book.positions(0).Hedge(i)

                End If
                ' A non-positive forward prices injection at BIGPRICE times contract size and
                ' withdrawal at zero. It also flags the month so its bounds are zeroed below.
                If curve.marketcurve.curves.Forward(i) <= 0 Then
                    injectionprice = BIGPRICE * storage_static.contractsize
                    withdrawalprice = 0
                    isInSmall(i) = True
                Else

                    ' Injection pays the ask (forward plus half the spread) and withdrawal
                    ' receives the bid, both discounted. With forward 3, spread 0.2 and discount
                    ' 0.95 the ask is 3.1 × 0.95 = 2.945; a tariff of 0.05 and fuel of 0.02 make
                    ' it 2.945 + 0.05 + 0.0589 = 3.0539 per unit, which is then multiplied by
                    ' contract size.
                    injectionprice = ((curve.marketcurve.curves.Forward(i) + (curve.marketcurve.curves.bidask(i) / 2)) * curve.marketcurve.curves.discountfactor(i))
                    withdrawalprice = ((curve.marketcurve.curves.Forward(i) - (curve.marketcurve.curves.bidask(i) / 2)) * curve.marketcurve.curves.discountfactor(i))
                    'Issuance cost
                    injectionprice = (injectionprice + storage_static.Storagecosts.Injection_tariff + (injectionprice * storage_static.Storagecosts.injection_fuel)) * storage_static.contractsize
                    withdrawalprice = (withdrawalprice + storage_static.Storagecosts.Withdrawal_tariff + (withdrawalprice * storage_static.Storagecosts.withdrawal_fuel)) * storage_static.contractsize
                End If
                'obj coefficients for the gi and gw variable
                m_trajectory(dayctr).ssi.obj(i) = injectionprice
                m_trajectory(dayctr).ssi.obj(i + curvesize) = withdrawalprice
            Next i
        Else
            start = 1
            For i = start To curvesize
                ' Same pricing as the intrinsic branch, but from path traj's simulated forwards
                ' with this entry's own spread and discount factors.
                If m_trajectory(dayctr).simprices(traj).Forward(i) <= 0 Then
                    injectionprice = (BIGPRICE * storage_static.contractsize)
                    withdrawalprice = 0
                    isInSmall(i) = True
                Else
                    injectionprice = ((m_trajectory(dayctr).simprices(traj).Forward(i) + (m_trajectory(dayctr).trajectory.bidask(i) / 2)) * m_trajectory(dayctr).trajectory.discountfactor(i))
                    'Issuance cost added to coeffecient
                    withdrawalprice = ((m_trajectory(dayctr).simprices(traj).Forward(i) - (m_trajectory(dayctr).trajectory.bidask(i) / 2)) * m_trajectory(dayctr).trajectory.discountfactor(i))
                    injectionprice = (injectionprice + storage_static.Storagecosts.Injection_tariff + (injectionprice * storage_static.Storagecosts.injection_fuel)) * storage_static.contractsize
                    withdrawalprice = (withdrawalprice + storage_static.Storagecosts.Withdrawal_tariff + (withdrawalprice * storage_static.Storagecosts.withdrawal_fuel)) * storage_static.contractsize
                End If
                'obj coefficients for the gi and gw variable
                m_trajectory(dayctr).ssi.obj(i) = injectionprice
                m_trajectory(dayctr).ssi.obj(i + curvesize) = withdrawalprice
            Next i
        End If
        ' 2. Generates the lower and upper bounds on withdrawals and injections for next L days.
        For i = start To curvesize
            ' monthlyvolumes returns the withdrawal limit in its fourth argument and the injection
            ' limit in its fifth, so lowerrange holds the withdrawal cap and upperrange holds the
            ' injection cap.
            Call monthlyvolumes(i, m_trajectory(dayctr).trajectory.ContractDate(i), m_trajectory(dayctr).trajectory.enddate(i), lowerrange, upperrange)
            ' Flagged months and months whose contract date falls before the deal start get all
            ' four bounds set to zero.
            If isInSmall(i) Or m_trajectory(dayctr).trajectory.ContractDate(i) < storage_static.DealStartDate Then
                upperrange = 0
                lowerrange = 0
            End If
            'upper bound on gi variable changed on 2/10/2007
            m_trajectory(dayctr).ssi.lowerbd(i) = Math.Min(-upperrange, 0)
            'lower bound on gw variable
            m_trajectory(dayctr).ssi.lowerbd(i + curvesize) = 0
            ' Injections are carried as non-positive gi values, so gi lies in [-injection cap, 0]
            ' and gw in [0, withdrawal cap]. An injection cap of 5000 gives gi in [-5000, 0].
            m_trajectory(dayctr).ssi.upperbd(i) = 0
            m_trajectory(dayctr).ssi.upperbd(i + curvesize) = lowerrange
            'If the upper bound and the lower bound is zero then mark it as "not in small"
            If (m_trajectory(dayctr).ssi.lowerbd(i) = 0 And m_trajectory(dayctr).ssi.lowerbd(i + curvesize) = 0 And m_trajectory(dayctr).ssi.upperbd(i) = 0 And m_trajectory(dayctr).ssi.upperbd(i + curvesize) = 0) Then
                ' A month with all bounds zero is flagged, so steps 4 and 5 drop its capacity
                ' rows.
                isInSmall(i) = True
            End If
        Next i
        ' 3. Generates the inventory change constraint for all seasons
        ' inventory change constraint generated through Master constraints.
        ' marker for next season was added in by appending "SKIP" to the contraint name.
        ' the LP files are shared by sites. This mechanism allows some changes to be applied custom.
        ' we can define this code at the site level in the? future to add / modify constraints.
        ssigig = Math.Round(m_storage_iter.gig + m_storage_iter.gadnext + m_storage_iter.gad, 3)
        For periodctr = 0 To years
            constraintname = m_trajectory(dayctr).ssi.master.consnames(periodctr)
            ' uses the first constraint row "Master 0" for tqi (T plus 0 which is the current year inventory)
            ' solves the LPs for storage on expiration date, when referring to non existant contracts for next year.
            If constraintname = "Master 0" Then
                ' The rhs is the inventory clamped into [0, MSQ]. With MSQ 1000, an inventory of
                ' 1200 gives 1000 and one of -5 gives 0.
                m_trajectory(dayctr).ssi.master.consrhs(periodctr) = Math.Min(storage_static.MSQ, Math.Max(0, ssigig))
                m_trajectory(dayctr).ssi.master.cons(periodctr) = 3
            ElseIf constraintname = "Master" & Str(periodctr) Then
                If storage_static.emtbymarflag Then
                    If m_trajectory(dayctr).month <> seasonset(storage_static.commodity_type, False) And simcal.m_simcal(dayctr).seasonnumber = 1 Then
                        m_trajectory(dayctr).ssi.master.consrhs(periodctr) = Math.Min(storage_static.MSQ, Math.Max(0, ssigig))
                    ElseIf m_storage_iter.currentyear = storage_dynamic.dates.numberofyears Then
                        m_trajectory(dayctr).ssi.master.consrhs(periodctr) = Math.Min(storage_static.MSQ, Math.Max(0, ssigig))
                    Else
                        ' Under emtbymarflag the row is forced to zero unless the trajectory month
                        ' differs from seasonset in season 1, or this is the last year.
                        m_trajectory(dayctr).ssi.master.consrhs(periodctr) = 0
                    End If
                Else
                    m_trajectory(dayctr).ssi.master.consrhs(periodctr) = Math.Min(storage_static.MSQ, Math.Max(0, ssigig))
                End If
                m_trajectory(dayctr).ssi.master.cons(periodctr) = 3
            End If
        Next periodctr
        ' Select Case takes the first match, so with a single year the last-year branch runs and
        ' Case 1 is never reached. The last-year and Case Else branches mark the same rows.
        Select Case m_storage_iter.currentyear
            Case storage_dynamic.dates.numberofyears
                ' Rows renamed here no longer match "Master n" in the loop above, so a later call
                ' on this ssi leaves their rhs and type as they were. This call's values are
                ' already written by then.
                For j = 1 To CInt(m_storage_iter.currentyear)
                    m_trajectory(dayctr).ssi.master.consnames(j) = "SKIP"
                Next j
            Case 1
                m_trajectory(dayctr).ssi.master.consnames(years) = "SKIP"
            Case Else
                For j = 1 To CInt(m_storage_iter.currentyear)
                    m_trajectory(dayctr).ssi.master.consnames(j) = "SKIP"
                Next j
        End Select
        ' 4. Generates the application of capacity constraints on withdrawals for next L years
        For j = start To curvesize
            ' The first month always keeps its row, even when flagged.
            If isInSmall(j) = False Or j = 1 Then
                m_trajectory(dayctr).ssi.lincon1.cons(j) = 1
                ' The rhs is the free space MSQ minus inventory, clamped to [0, MSQ]. MSQ 1000 and
                ' inventory 300 give 700, and an inventory above MSQ gives 0.
                m_trajectory(dayctr).ssi.lincon1.consrhs(j) = Math.Min(storage_static.MSQ, Math.Max(0, storage_static.MSQ - ssigig))
            Else
                m_trajectory(dayctr).ssi.lincon1.consnames(j) = "SKIP"
            End If
        Next j
        ' 5. generates the application of capacity constraints on injection for next L years
        For j = start To curvesize
            If isInSmall(j) = False Or j = 1 Then
                m_trajectory(dayctr).ssi.lincon2.cons(j) = 1
                ' This rhs is the inventory itself clamped to [0, MSQ], the counterpart of
                ' lincon1's free space.
                m_trajectory(dayctr).ssi.lincon2.consrhs(j) = Math.Min(storage_static.MSQ, Math.Max(0, ssigig))
            Else
                m_trajectory(dayctr).ssi.lincon2.consnames(j) = "SKIP"
            End If
        Next j
        ' 6. we do not have to set the rhs values because the LPSolve component reads the inventory
        ' model and sets the rhs.
#End Region

    End Sub

    ''' <summary>
    ''' Averages one bound of one month across trajectories. type picks gi (False, index month) or
    ''' gw (True, month plus curve size), and type2 picks upper (False) or lower (True). volumes is
    ''' late bound, so it must expose ssr at run time.
    ''' </summary>
    Private Function compileDelta(ByRef volumes As Object, ByVal dayctr As Long, ByVal month As Long, ByVal type As Boolean, ByVal type2 As Boolean) As Double
        '************************************************************************************
        '* compileDelta:
        '* This procedure does the following:
        '*     1. this function does the job of compiling the delta / sensitivity of the storage usage to the underlying forward curve
        '***********************************************************************************
#Region "compileDelta"
        Dim inWithdrawal As Boolean, curvesize As Integer
        Dim count As Long
        ' Slot 0 is never filled and values are appended from index 1, so an upper bound above 0
        ' means at least one value was collected.
        Dim tmp(0) As Double
        curvesize = storage_dynamic.CurveSize
        inWithdrawal = True
        For count = 1 To m_trajectories
            ' On day 0 only ssr(0) is read. count is forced to 0 here and pushed past
            ' m_trajectories below, so the loop makes one pass. With m_trajectories below 1 the
            ' loop does not run at all, even on day 0.
            If dayctr = 0 Then
                count = 0
            End If
            If type = False Then
                If type2 = False Then
                    ' Infinite bounds are left out of the average.
                    If Not Double.IsInfinity(volumes.ssr(count).upper(month)) Then
                        ReDim Preserve tmp(tmp.GetUpperBound(0) + 1)
                        tmp(tmp.GetUpperBound(0)) = volumes.ssr(count).upper(month)
                    End If
                Else
                    If Not Double.IsInfinity(volumes.ssr(count).lower(month)) Then
                        ReDim Preserve tmp(tmp.GetUpperBound(0) + 1)
                        tmp(tmp.GetUpperBound(0)) = volumes.ssr(count).lower(month)
                    End If
                End If
            ElseIf type = True Then
                If type2 = False Then
                    If Not Double.IsInfinity(volumes.ssr(count).upper(month + curvesize)) Then
                        ReDim Preserve tmp(tmp.GetUpperBound(0) + 1)
                        tmp(tmp.GetUpperBound(0)) = volumes.ssr(count).upper(month + curvesize)
                    End If
                Else
                    If Not Double.IsInfinity(volumes.ssr(count).lower(month + curvesize)) Then
                        ReDim Preserve tmp(tmp.GetUpperBound(0) + 1)
                        tmp(tmp.GetUpperBound(0)) = volumes.ssr(count).lower(month + curvesize)
                    End If
                End If
            End If
            If dayctr = 0 Then
                count = m_trajectories + 1
            End If
        Next count
        If tmp.GetUpperBound(0) > 0 Then
            compileDelta = statistics.average(tmp)
        Else
            ' With no finite value, a missing lower bound reads as +infinity and a missing upper
            ' bound as -infinity.
            If type2 Then
                compileDelta = Double.PositiveInfinity
            Else
                compileDelta = Double.NegativeInfinity
            End If
        End If

#End Region
    End Function

    ''' <summary>
    ''' Appends one position to bought or sold and, for Type 1, also the delivered volume and
    ''' inventory for trajectory traj and period currentperiod. Each of these arrays must already be
    ''' allocated, since every append reads its upper bound.
    ''' </summary>
    Private Sub compileVolumes(ByVal currentperiod As Integer, ByVal mon As Long, ByVal yr As Long, ByVal traj As Integer, ByVal position As Double, ByVal gadd As Double, ByVal gig As Double, ByVal Type As Integer)
        '************************************************************************************
        '* compileVolumes:
        '* This procedure does the following:
        '*     1. this function does the job of compiling the injections and withdrawals and inventory states for the trajectories
        '*     It does this by figuring out the volume for each trajectory at each period and month and year.
        '***********************************************************************************
#Region "compileVolumes"
        Dim tmppos As Double

        ' The sign test uses the position rounded to three decimals, but the unrounded value is
        ' stored. A position such as 0.0004 rounds to zero and is recorded nowhere.
        tmppos = System.Math.Round(position, 3)
        If (tmppos < 0) Then
            ReDim Preserve m_trajectoryvolumes(traj, currentperiod).bought(m_trajectoryvolumes(traj, currentperiod).bought.GetUpperBound(0) + 1)
            m_trajectoryvolumes(traj, currentperiod).bought(m_trajectoryvolumes(traj, currentperiod).bought.GetUpperBound(0)) = position
        ElseIf (tmppos > 0) Then
            ReDim Preserve m_trajectoryvolumes(traj, currentperiod).sold(m_trajectoryvolumes(traj, currentperiod).sold.GetUpperBound(0) + 1)
            m_trajectoryvolumes(traj, currentperiod).sold(m_trajectoryvolumes(traj, currentperiod).sold.GetUpperBound(0)) = position
        End If


        If (Type = 1) Then
            'set the gad in each respective traj, period and type

            ReDim Preserve m_trajectoryvolumes(traj, currentperiod).delivered(m_trajectoryvolumes(traj, currentperiod).delivered.GetUpperBound(0) + 1)
            m_trajectoryvolumes(traj, currentperiod).delivered(m_trajectoryvolumes(traj, currentperiod).delivered.GetUpperBound(0)) = gadd
            ReDim Preserve m_trajectoryvolumes(traj, currentperiod).Inventory(m_trajectoryvolumes(traj, currentperiod).Inventory.GetUpperBound(0) + 1)
            m_trajectoryvolumes(traj, currentperiod).Inventory(m_trajectoryvolumes(traj, currentperiod).Inventory.GetUpperBound(0)) = gig
        End If
#End Region
    End Sub

    ''' <summary>
    ''' Returns the withdrawal cap in mmwq and the injection cap in mmiq for one month. Daily rates
    ''' come from the month of contractdate and are multiplied by the inclusive day count. Period 1
    ''' also accounts for inventory and daily delivery, period 2 allows nothing, and later periods
    ''' use rates capped by MSQ.
    ''' </summary>
    Private Sub monthlyvolumes(ByVal period As Long, ByVal contractdate As Date, ByVal enddate As Date, ByRef mmwq As Double, ByRef mmiq As Double)
        'This matches the dates given for the injection and withdrawal 
        Dim gigVal As Double
        Dim gadVal As Double
        ' we need to use dailyratchets only as the logic for filling in MSQ of injection/withdrawal capacity
        ' is based on daily injection/withdrawal rates which are in IQ for injection/dailyratchets WQ for withdrawal.
        Dim dmwq As Double = storage_static.dailyratchets(Month(contractdate)).mdwq
        Dim dmiq As Double = storage_static.dailyratchets(Month(contractdate)).mdiq

        Select Case period
            Case 1 'assign for period = 1
                gigVal = m_storage_iter.gig
                gadVal = m_storage_iter.gad
                Select Case gadVal
                    Case Is > 0
                        ' gigVal is compared for exact equality, so the full and empty cases apply
                        ' only when inventory equals MSQ or 0 exactly. Any other value falls to
                        ' Case Else.
                        Select Case gigVal

                            Case storage_static.MSQ
                                'first thing reduce the WQ because there is no room to inject. 
                                mmiq = 0
                                mmwq = Math.Min(storage_static.MSQ + m_storage_iter.gaddaily, (dmwq + m_storage_iter.gaddaily) * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))
                            Case 0   'should never happen
                                'first thing reduce the WQ because there is no room to inject. 
                                mmwq = 0

                                mmiq = Math.Min(storage_static.MSQ - m_storage_iter.gaddaily, Math.Max((dmiq - m_storage_iter.gaddaily) * (DateDiff(DateInterval.Day, contractdate, enddate) + 1), 0))

                            Case Else
                                ' Injection is capped by the free space left after today's
                                ' delivery, MSQ - gig - gaddaily. Withdrawal below is capped by
                                ' the rate less gaddaily, then by gig + gaddaily.
                                mmiq = Math.Min(storage_static.MSQ - m_storage_iter.gig - m_storage_iter.gaddaily, Math.Max(dmiq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1), 0))

                                mmwq = Math.Min(storage_static.MSQ + m_storage_iter.gaddaily, Math.Max((dmwq - m_storage_iter.gaddaily) * (DateDiff(DateInterval.Day, contractdate, enddate) + 1), 0))
                                If (m_storage_iter.gig + m_storage_iter.gaddaily) < mmwq Then mmwq = (m_storage_iter.gig + m_storage_iter.gaddaily)
                        End Select
                    Case Is < 0
                        Select Case gigVal
                            Case storage_static.MSQ
                                'Right fill me up already!
                                'first thing reduce the WQ because there is no room to inject. 
                                mmiq = 0
                                mmwq = Math.Min(storage_static.MSQ, dmwq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))

                            Case 0
                                'first thing reduce the WQ because there isstorage_static.MSQ to inject. 
                                mmwq = -m_storage_iter.gaddaily
                                mmiq = 0

                            Case Else
                                mmiq = Math.Min(storage_static.MSQ - m_storage_iter.gaddaily, Math.Max((dmiq - m_storage_iter.gaddaily) * (DateDiff(DateInterval.Day, contractdate, enddate) + 1), 0))
                                ' Injection is further limited to the free space, and never goes
                                ' below zero.
                                If Math.Max(storage_static.MSQ - gigVal - m_storage_iter.gaddaily, 0) < mmiq Then mmiq = Math.Max(storage_static.MSQ - gigVal - m_storage_iter.gaddaily, 0)
                                mmwq = Math.Min(storage_static.MSQ + m_storage_iter.gaddaily, Math.Max((dmwq + m_storage_iter.gaddaily) * (DateDiff(DateInterval.Day, contractdate, enddate) + 1), 0))
                                ' Withdrawal is further limited to inventory plus gaddaily, and
                                ' never goes below zero.
                                If Math.Max(gigVal + m_storage_iter.gaddaily, 0) < mmwq Then mmwq = Math.Max(gigVal + m_storage_iter.gaddaily, 0)

                        End Select
                    Case Else
                        Select Case gigVal
                            Case storage_static.MSQ
                                'Right fill me up already!
                                'first thing reduce the WQ because there is no room to inject. 

                                mmiq = 0

                                mmwq = Math.Min(storage_static.MSQ, dmwq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))
                            Case 0
                                'first thing reduce the WQ because there is no room to inject. 
                                mmwq = 0

                                mmiq = Math.Min(storage_static.MSQ, dmiq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))
                            Case Else
                                mmiq = Math.Min(storage_static.MSQ, dmiq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))
                                If Math.Max(storage_static.MSQ - gigVal - m_storage_iter.gaddaily, 0) < mmiq Then mmiq = Math.Max(storage_static.MSQ - gigVal - m_storage_iter.gaddaily, 0)
                                mmwq = Math.Min(storage_static.MSQ, dmwq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))
                                ' Withdrawal cannot exceed current inventory, so gig 400 against a
                                ' rate cap of 3100 gives 400.
                                If (mmwq - gigVal) > 0 Then mmwq = gigVal
                        End Select

                End Select
            ' The second period gets no injection or withdrawal room.
            Case 2

                mmiq = 0
                mmwq = 0
            Case Else
                ' 1 to 31 March counts as 31 days, so a daily rate of 100 gives 3100, cut to MSQ
                ' if that is smaller.
                mmiq = Math.Min(storage_static.MSQ, storage_static.dailyratchets(Month(contractdate)).mdiq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))
                mmwq = Math.Min(storage_static.MSQ, storage_static.dailyratchets(Month(contractdate)).mdwq * (DateDiff(DateInterval.Day, contractdate, enddate) + 1))

        End Select


    End Sub

End Class
