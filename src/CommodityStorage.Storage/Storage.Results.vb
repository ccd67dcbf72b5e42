Partial Public Class Storage

    'global variables

    ''' <summary>
    ''' Values the intrinsic plan against the market curve, then each simulated path day by day.
    ''' Results go into m_value.
    ''' </summary>
    Private Sub calcResults(ByRef model As Object)

        'intrinsic value
        Dim curvesize As Integer = m_trajectory(0).trajectory.Bidask.Length - 1
        Dim i, k, t As Integer
        Dim bidprice, askprice As Double
        Dim delta_inventory As Double
        Dim old_position As Double

        'nov 2001 modifs here :
        'k : iterator on trajectory
        'k = 0 : intrinsic value between [0;T]
        'k > 0 : extrinsic value between [0;T] for each trajectory

        ' Paths run from 1 to m_trajectories, so s_profit and TotalProfit need rows 0 to
        ' m_trajectories.

        statusandlogging("statusbar", model, "Calculating model values", Nothing, Nothing)
        ' calculs pour les trajectoires etendue sur l'horizon d'analyse
        For k = 0 To 0
            ' extrinsic only we calculate intrinsic at the bid and ask
            For t = 0 To 0

                ' Index 0 of the curve is never priced; contracts run from 1 to Length - 1.
                For i = 1 To curvesize
                    ' Spread is added to forward for bidprice and subtracted for askprice, then
                    ' discounted. For example, forward 20, bidask 1 and factor 0.95 give bid
                    ' 19.475 and ask 18.525.
                    bidprice = (curve.marketcurve.curves.Forward(i) + (curve.marketcurve.curves.bidask(i) / 2)) * curve.marketcurve.curves.discountfactor(i)
                    askprice = (curve.marketcurve.curves.Forward(i) - (curve.marketcurve.curves.bidask(i) / 2)) * curve.marketcurve.curves.discountfactor(i)

                    'if (new volume < 0 then buy)
                    If (m_position(t).positions(k).Intrinsic(i) < 0) Then
                        'INTRINSIC BUY (AD >0 )
                        'we store in s(k,t) - the buy at ask and long
                        m_value.s_profit(k, t).marginalExpenses += m_position(t).positions(k).Intrinsic(i) * bidprice * storage_static.contractsize
                        ' Purchases carry a negative Intrinsic, so marginalExpenses and Costs grow
                        ' negative here.
                        m_value.s_profit(k, t).Costs += m_position(t).positions(k).Intrinsic(i) * (storage_static.Storagecosts.Injection_tariff + bidprice * storage_static.Storagecosts.injection_fuel) * storage_static.contractsize
                    ElseIf (m_position(t).positions(k).Intrinsic(i) > 0) Then
                        'INTRINSIC SELL (SHORT)
                        m_value.s_profit(k, t).marginalRevenue += m_position(t).positions(k).Intrinsic(i) * askprice * storage_static.contractsize
                        m_value.s_profit(k, t).Costs += m_position(t).positions(k).Intrinsic(i) * (storage_static.Storagecosts.Withdrawal_tariff + askprice * storage_static.Storagecosts.withdrawal_fuel) * storage_static.contractsize
                    End If

                Next i

                ' Revenue plus (negative) expenses minus Costs gives the intrinsic value. It is
                ' stored in both s_intrinsic and the (0,0) profit cell.
                m_value.s_intrinsic = (m_value.s_profit(k, t).marginalRevenue + m_value.s_profit(k, t).marginalExpenses - m_value.s_profit(k, t).Costs)
                m_value.s_profit(k, t).marginalProfit = m_value.s_intrinsic

                If printflag.Debug Or printflag.Profits Then
                    dumpmember("value", m_value.s_profit(k, t), dumpmembers, m_trajectory(t).transactiondate, k, True, "dumpvalue.csv", storage_static.dataloc)
                End If

            Next t
        Next k

        ' calculs pour les trajectoires etendue sur l'horizon d'analyse
        For k = 1 To m_trajectories
            ' Day 0 holds the intrinsic plan, so simulated days start at 1. On day 1 the previous
            ' position is taken from m_position(0).positions(0).
            For t = 1 To simcal.m_simcal.GetUpperBound(0)
                Dim row As Integer = k
                Dim col As Integer = t

                For i = 1 To curvesize
                    'BUG: must check if expiration date > current date. If yes, do the following calculation, otherwise do nothing because the delivery date has passed.
                    ' this bug was reported on November 24, 2009
                    If m_trajectory(t).trajectory.expirationdate(i) >= m_trajectory(t).transactiondate Then
                        ' Contracts whose expiration date is before the day's transaction date are
                        ' skipped, so they add nothing to that day's profit.
                        bidprice = (m_trajectory(t).simprices(k).Forward(i) + (m_trajectory(t).trajectory.Bidask(i) / 2)) * m_trajectory(t).trajectory.discountfactor(i)
                        askprice = (m_trajectory(t).simprices(k).Forward(i) - (m_trajectory(t).trajectory.Bidask(i) / 2)) * m_trajectory(t).trajectory.discountfactor(i)

                        ' A SPOT row is valued on the day's whole position, not on its change from
                        ' the previous day.
                        If m_trajectory(t).trajectory.Name(i) = "SPOT" Then
                            Select Case m_position(t).positions(k).Intrinsic(i)
                                Case 0 'no position has been opened yet (assume sim curve is at a higher level than the initial curve)
                                    m_value.s_profit(row, col).marginalExpenses += 0
                                    m_value.s_profit(row, col).marginalRevenue += 0
                                    m_value.s_profit(row, col).Costs += 0
                                Case Is < 0
                                    ' Prices already carry the contract discount factor; the day's
                                    ' trajectory discount factor is applied on top.
                                    m_value.s_profit(row, col).marginalExpenses += m_position(t).positions(k).Intrinsic(i) * bidprice * storage_static.contractsize * m_trajectory(t).discountfactor
                                    m_value.s_profit(row, col).Costs += m_position(t).positions(k).Intrinsic(i) * (storage_static.Storagecosts.Injection_tariff + bidprice * storage_static.Storagecosts.injection_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    ' On a withdrawal day (negative gaddaily) the volume with the
                                    ' smaller magnitude sets the injection charge taken off
                                    ' marginalExpenses, as on the withdrawal side; otherwise the
                                    ' position does. Subtracting a negative volume raises
                                    ' marginalExpenses.
                                    If Math.Abs(m_position(t).positions(k).Intrinsic(i)) >= Math.Abs(m_trajectory(t).dailyvolumes(k).gaddaily) And m_trajectory(t).dailyvolumes(k).gaddaily < 0 Then
                                        ' Manage the case of  gas  withdrawal and buy + transport it costs in the reverse order
                                        m_value.s_profit(row, col).marginalExpenses -= m_trajectory(t).dailyvolumes(k).gaddaily * (storage_static.Storagecosts.Injection_tariff + bidprice * storage_static.Storagecosts.injection_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    Else
                                        m_value.s_profit(row, col).marginalExpenses -= m_position(t).positions(k).Intrinsic(i) * (storage_static.Storagecosts.Injection_tariff + bidprice * storage_static.Storagecosts.injection_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    End If
                                    m_value.s_profit(row, col).Costs += 0

                                Case Is > 0
                                    m_value.s_profit(row, col).marginalRevenue += m_position(t).positions(k).Intrinsic(i) * askprice * storage_static.contractsize * m_trajectory(t).discountfactor
                                    m_value.s_profit(row, col).Costs += m_position(t).positions(k).Intrinsic(i) * (storage_static.Storagecosts.Withdrawal_tariff + askprice * storage_static.Storagecosts.withdrawal_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    ' This compares sizes, so the volume with the smaller
                                    ' magnitude sets the withdrawal charge added to
                                    ' marginalExpenses.
                                    If Math.Abs(m_position(t).positions(k).Intrinsic(i)) >= Math.Abs(m_trajectory(t).dailyvolumes(k).gaddaily) Then
                                        m_value.s_profit(row, col).marginalExpenses += m_trajectory(t).dailyvolumes(k).gaddaily * (storage_static.Storagecosts.Withdrawal_tariff + bidprice * storage_static.Storagecosts.withdrawal_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    Else
                                        m_value.s_profit(row, col).marginalExpenses += m_position(t).positions(k).Intrinsic(i) * (storage_static.Storagecosts.Withdrawal_tariff + bidprice * storage_static.Storagecosts.withdrawal_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    End If

                            End Select
                        Else
                            'old_position : previous day volume
                            If (t = 1) Then
                                'first day of simulation, previous position = initial position
                                old_position = m_position(0).positions(0).Intrinsic(i)
                            Else
                                'if previous position is before current date, storage was empty before selected deal
                                If (m_position(t).PositionsHeader.expirationdate(i) < m_position(t).transactiondate) Then
                                    ' The previous day is treated as empty when the header's
                                    ' expiration date is before its transaction date, so the whole
                                    ' position counts as the change.
                                    old_position = 0
                                Else
                                    ' Otherwise the previous day comes from the same path k.
                                    old_position = m_position(t - 1).positions(k).Intrinsic(i)
                                End If
                            End If

                            ' Only the day-on-day change is traded. For example, old -30 and new
                            ' -50 give -20, bought at bidprice.
                            delta_inventory = m_position(t).positions(k).Intrinsic(i) - old_position

                            Select Case delta_inventory
                                Case 0
                                    m_value.s_profit(row, col).marginalExpenses += 0
                                    m_value.s_profit(row, col).marginalRevenue += 0
                                    m_value.s_profit(row, col).Costs += 0
                                Case Is < 0
                                    m_value.s_profit(row, col).marginalRevenue += 0
                                    m_value.s_profit(row, col).marginalExpenses += (m_position(t).positions(k).Intrinsic(i) - old_position) * bidprice * storage_static.contractsize * m_trajectory(t).discountfactor
                                    ' The tariff is picked by the sign of the new position, not of
                                    ' the change. Reducing a positive position uses the withdrawal
                                    ' tariff and ask price even though the change is negative.
                                    If m_position(t).positions(k).Intrinsic(i) < 0 Then
                                        m_value.s_profit(row, col).Costs += (m_position(t).positions(k).Intrinsic(i) - old_position) * (storage_static.Storagecosts.Injection_tariff + bidprice * storage_static.Storagecosts.injection_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    Else
                                        m_value.s_profit(row, col).Costs += (m_position(t).positions(k).Intrinsic(i) - old_position) * (storage_static.Storagecosts.Withdrawal_tariff + askprice * storage_static.Storagecosts.withdrawal_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    End If
                                Case Is > 0
                                    m_value.s_profit(row, col).marginalExpenses += 0
                                    m_value.s_profit(row, col).marginalRevenue += (m_position(t).positions(k).Intrinsic(i) - old_position) * askprice * storage_static.contractsize * m_trajectory(t).discountfactor
                                    If m_position(t).positions(k).Intrinsic(i) < 0 Then
                                        m_value.s_profit(row, col).Costs += (m_position(t).positions(k).Intrinsic(i) - old_position) * (storage_static.Storagecosts.Injection_tariff + bidprice * storage_static.Storagecosts.injection_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    Else
                                        m_value.s_profit(row, col).Costs += (m_position(t).positions(k).Intrinsic(i) - old_position) * (storage_static.Storagecosts.Withdrawal_tariff + askprice * storage_static.Storagecosts.withdrawal_fuel) * storage_static.contractsize * m_trajectory(t).discountfactor
                                    End If
                            End Select
                        End If
                    End If
                Next i
                ' Costs is subtracted here as in the intrinsic sum. Every accumulator
                ' uses +=, so s_profit and TotalProfit must be zero on entry. A second call
                ' without a reset doubles them.
                m_value.s_profit(row, col).marginalProfit = (m_value.s_profit(row, col).marginalRevenue + m_value.s_profit(row, col).marginalExpenses - m_value.s_profit(row, col).Costs)
                'warning: set to row (and not k) in case we ever support trajectory 0.
                m_value.s_extrinsic.TotalProfit(row) += m_value.s_profit(row, col).marginalProfit

                If printflag.Debug Or printflag.Profits Then
                    ' (k, t) equals (row, col) here, so this dumps the cell just filled.
                    dumpmember("value", m_value.s_profit(k, t), dumpmembers, m_trajectory(t).transactiondate, k, False, Nothing, Nothing)
                End If

            Next t
        Next k

        'on calcule l'esperance, l'ecart type
        If m_trajectories > 0 Then
            ' The statistics are only computed when at least one path exists; otherwise the
            ' extrinsic fields are left as they were.
            m_value.s_extrinsic.extrinsicMean = statistics.average(m_value.s_extrinsic.TotalProfit)
            m_value.s_extrinsic.extrinsicSTDDEV = statistics.STDDEVS(m_value.s_extrinsic.TotalProfit, m_value.s_extrinsic.extrinsicMean)
            m_value.s_extrinsic.extrinsicMAX = statistics.max(m_value.s_extrinsic.TotalProfit)
            m_value.s_extrinsic.extrinsicMIN = statistics.min(m_value.s_extrinsic.TotalProfit)
        End If
    End Sub

End Class
