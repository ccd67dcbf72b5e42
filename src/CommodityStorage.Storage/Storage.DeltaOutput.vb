' Converts the per-day bound arrays held in m_trajectory into net prices, then writes them with
' volume figures per curve contract to three worksheets of a late-bound workbook. outputDelta
' first rewrites the lower and upper arrays in place. It then sizes m_volumesummary, writes the
' column headers, and walks the simulation calendar, filling one block of rows per trading day.
' Only non-holiday weekdays get rows, so sheet rows stay consecutive while calendar indices skip.
' m_volumesummary is shared state: it is rebuilt at the start and shrunk to a single entry at the
' end.
Imports CommodityStorage
Imports System.Math

Partial Public Class Storage

#Region "Storage"
#Region "Delta"

    ''' <summary>
    ''' model is used late bound, so every worksheet, cells and font member is resolved at run time.
    ''' A missing "Delta Summary", "Delta Price Bounds" or "Monthly Delta" sheet only fails when the
    ''' code reaches it.
    ''' </summary>
    Private Sub outputDelta(ByRef model As Object)
        ' CurveRowCount is the number of curve contracts. It fixes the width of each side's column
        ' block on the sheets and the length of each m_volumesummary array.
        Dim CurveRowCount As Integer = storage_dynamic.CurveSize
        Dim C As Integer
        Dim a As Long
        Dim i As Integer
        Dim r As Integer
        Dim tn As Integer
        Dim bought, sold As Object
        Dim AbbrHeader() As String
        ' Index 0 stays empty so that the header loop, which runs c from 1 to 2, picks the buy
        ' header for 1 and the sell header for 2.
        ReDim AbbrHeader(2)
        AbbrHeader(0) = ""
        AbbrHeader(1) = "Buy(Long) Side"
        AbbrHeader(2) = "Sell(Short) Side"

        ' Every bound is rewritten in place, so the conversion must run once per set of results; a
        ' second call would convert values that are already converted.
        For C = 0 To m_trajectory.GetUpperBound(0)
            For i = 0 To m_trajectories
                ' Day 0 only takes path 0, and later days only take paths 1 to m_trajectories.
                ' Weekday with vbMonday numbers Monday as 1, so values below 6 keep Monday to
                ' Friday, and holidays are skipped too.
                If ((C = 0 And i = 0) Or (C >= 1 And i >= 1)) And CBool(simcal.m_simcal(C).holiday = False) And Weekday(simcal.m_simcal(C).transactiondate, vbMonday) < 6 Then
                    ' The arrays may hold more than CurveRowCount entries, and tn folds an index
                    ' past the curve back onto it. With 12 curve rows, index 15 uses the discount
                    ' factor and spread of row 3.
                    For a = 1 To m_trajectory(C).ssr(i).lower.GetUpperBound(0)
                        If a > CurveRowCount Then
                            tn = a - CurveRowCount
                        Else
                            tn = CInt(a)
                        End If
                        ' Only values strictly inside the solver's infinity bound and above
                        ' -PriceUpperBND are treated as prices; anything else is taken as an
                        ' unbounded side.
                        If m_trajectory(C).ssr(i).lower(a) > -LPsolveinf And m_trajectory(C).ssr(i).lower(a) < LPsolveinf And m_trajectory(C).ssr(i).lower(a) > -PriceUpperBND Then
                            ' Take a raw value of 1000, contract size 100, injection tariff 0.5
                            ' and injection fuel 0.02. This step gives (10 − 0.5) / 1.02 ≈ 9.3137.
                            m_trajectory(C).ssr(i).lower(a) = (((m_trajectory(C).ssr(i).lower(a) / storage_static.contractsize) - storage_static.Storagecosts.Injection_tariff) / (1 + storage_static.Storagecosts.injection_fuel))
                            ' Continuing the example, a discount factor of 0.98 and a bid-ask of
                            ' 0.1 give 9.3137 / 0.98 − 0.05 ≈ 9.4538. The buy bound is thus
                            ' undiscounted and moved down by half the spread.
                            m_trajectory(C).ssr(i).lower(a) = (m_trajectory(C).ssr(i).lower(a) / m_trajectory(C).trajectory.discountfactor(tn)) - ((m_trajectory(C).trajectory.bidask(tn)) / 2)
                        Else
                            ' An out-of-range value is replaced by a Double infinity that keeps
                            ' the original value's sign.
                            m_trajectory(C).ssr(i).lower(a) = Math.Sign(m_trajectory(C).ssr(i).lower(a)) * Double.PositiveInfinity
                        End If

                        ' The upper side mirrors the lower test, with PriceUpperBND now capping
                        ' from above instead of from below.
                        If m_trajectory(C).ssr(i).upper(a) > -LPsolveinf And m_trajectory(C).ssr(i).upper(a) < LPsolveinf And m_trajectory(C).ssr(i).upper(a) < PriceUpperBND Then
                            m_trajectory(C).ssr(i).upper(a) = (((m_trajectory(C).ssr(i).upper(a) / storage_static.contractsize) - storage_static.Storagecosts.Withdrawal_tariff) / (1 + storage_static.Storagecosts.withdrawal_fuel))
                            ' The sell bound adds half the spread where the buy bound
                            ' subtracts it, and it takes off the withdrawal tariff and
                            ' divides by the withdrawal fuel rate.
                            m_trajectory(C).ssr(i).upper(a) = (m_trajectory(C).ssr(i).upper(a) / m_trajectory(C).trajectory.discountfactor(tn)) + ((m_trajectory(C).trajectory.bidask(tn)) / 2)
                        Else
                            ' Same sign-keeping replacement as for the lower bound.
                            m_trajectory(C).ssr(i).upper(a) = Math.Sign(m_trajectory(C).ssr(i).upper(a)) * Double.PositiveInfinity
                        End If
                    Next
                End If
            Next
        Next

        ' There is one summary entry per trajectory day. The second pass indexes it by calendar
        ' position, so simcal.m_simcal must not have more entries than m_trajectory.
        ReDim m_volumesummary(m_trajectory.GetUpperBound(0))

        For i = 0 To m_trajectory.GetUpperBound(0)
            ' The arrays run 0 to CurveRowCount, but only indices 1 upward are filled, matching
            ' the 1-based ContractDate and curve indexing.
            ReDim m_volumesummary(i).bought(0 To CurveRowCount)
            ReDim m_volumesummary(i).sold(0 To CurveRowCount)
            ReDim m_volumesummary(i).delivered(0 To CurveRowCount)
            ReDim m_volumesummary(i).Inventory(0 To CurveRowCount)
        Next

        ' Delta Summary uses column B for the buy/sell ratio and column C for the total. The
        ' per-contract totals start at column D.
        With model.worksheets("Delta Summary").cells(2, 2)
            .value = "Delta Ratio ABS(Buys/Sells)"
            .font.bold = True
            .font.name = "Arial"
            .font.size = 10
            .WrapText = True
            .rows.autofit()
        End With
        With model.worksheets("Delta Summary").cells(2, 3)
            .value = "Total Delta Sum(Buys and Sells)"
            .font.bold = True
            .font.name = "Arial"
            .font.size = 10
            .WrapText = True
            .rows.autofit()
        End With

        ' c is the same variable as C in the first loop, since Visual Basic names are
        ' case-insensitive; here 1 is the buy side and 2 the sell side. With CurveRowCount 12,
        ' Delta Price Bounds puts buys in columns 3–14 and sells in 15–26, while Monthly Delta
        ' uses 2–13 and 14–25.
        For c = 1 To 2
            With model.worksheets("Delta Price Bounds")
                With .cells(1, ((c - 1) * CurveRowCount) + 3)
                    .value = AbbrHeader(c)
                    .font.bold = True
                    .font.name = "Arial"
                    .font.size = 10
                    .WrapText = True
                    .rows.autofit()
                End With
            End With
            With model.worksheets("Monthly Delta")
                With .cells(1, ((c - 1) * CurveRowCount) + 2)
                    .value = AbbrHeader(c)
                    .font.bold = True
                    .font.name = "Arial"
                    .font.size = 10
                    .WrapText = True
                    .rows.autofit()
                End With
            End With
            For a = 1 To CurveRowCount
                With model.worksheets("Delta Price Bounds")
                    ' The Delta Price Bounds date headers in row 2 get no font formatting, unlike
                    ' the other two sheets.
                    .cells(2, a + (((c - 1) * CurveRowCount) + 2)).value = m_position(0).PositionsHeader.ContractDate(a).ToShortDateString
                    ' This test always holds inside the 1-to-2 loop, so Monthly Delta gets dates
                    ' over both side blocks.
                    If c <= 2 Then
                        With model.worksheets("Monthly Delta")
                            With .cells(2, a + (((c - 1) * CurveRowCount) + 1))
                                .value = m_position(0).PositionsHeader.ContractDate(a).ToShortDateString
                                .font.bold = True
                                .font.name = "Arial"
                                .font.size = 10
                                .WrapText = True
                                .rows.autofit()
                            End With
                        End With
                    End If
                    ' Delta Summary has one set of contract columns, so it is filled only on the
                    ' first pass.
                    If c <= 1 Then
                        With model.worksheets("Delta Summary")
                            With .cells(2, a + (((c - 1) * CurveRowCount) + 3))
                                .value = m_position(0).PositionsHeader.ContractDate(a).ToShortDateString
                                .font.bold = True
                                .font.name = "Arial"
                                .font.size = 10
                                .WrapText = True
                                .rows.autofit()
                            End With
                        End With
                    End If
                End With
            Next
        Next
        ' tr advances by two per trading day because Delta Price Bounds uses an Upper and a Lower
        ' row. r advances by one for the other two sheets. The first trading day lands on rows 3–4
        ' and on row 3 respectively.
        Dim tr As Long = 1
        r = 1
        ' This pass walks the simulation calendar rather than m_trajectory, and it uses c as an
        ' index into both.
        For c = 0 To simcal.m_simcal.GetUpperBound(0)
            Dim soldsum As Double = 0
            Dim boughtsum As Double = 0
            ' This is the same weekday-and-holiday filter as the conversion loop, so only days
            ' whose bounds were converted are summarised.
            If (simcal.m_simcal(c).holiday = False And Weekday(simcal.m_simcal(c).transactiondate, vbMonday) <= 5) Then
                'save day volumes for each station(contract line and curve day) to m_volumesummary 
                For a = 1 To 1 * CurveRowCount
                    ' The two Boolean flags passed to compileDelta select which of the four series
                    ' is returned. Month and year are copied on every pass of this loop, although
                    ' they do not depend on a.
                    m_volumesummary(c).bought(a) = compileDelta(m_trajectory(c), c, a, False, True)
                    m_volumesummary(c).sold(a) = compileDelta(m_trajectory(c), c, a, True, True)
                    m_volumesummary(c).delivered(a) = compileDelta(m_trajectory(c), c, a, False, False)
                    m_volumesummary(c).Inventory(a) = compileDelta(m_trajectory(c), c, a, True, False)
                    m_volumesummary(c).month = m_trajectory(c).month
                    m_volumesummary(c).year = m_trajectory(c).year
                Next
            End If
            'save day volumes from m_volumesummary to the delta_pricebounds sheet
            If (simcal.m_simcal(c).holiday = False And Weekday(simcal.m_simcal(c).transactiondate, vbMonday) <= 5) Then
                ' Column A holds the trade date, and column B labels the day's two rows as Upper
                ' and Lower.
                With model
                    With .worksheets("Delta Price Bounds").cells(tr + 2, 1)
                        .value = m_trajectory(c).transactiondate.ToShortDateString
                    End With
                    'entry into cells for sheet header
                    With .worksheets("Delta Price Bounds").cells(tr + 2, 2)
                        .value = "Upper"
                    End With
                    With .worksheets("Delta Price Bounds").cells(tr + 2 + 1, 2)
                        .value = "Lower"
                    End With
                End With
                ' On the Upper row, bought fills the buy block and sold the sell block. On the
                ' Lower row, delivered fills the buy block and Inventory the sell block.
                For a = 1 To 1 * CurveRowCount
                    ' Negating and testing for both infinities skips any infinite value, so an
                    ' unbounded entry leaves its cell empty.
                    If Not (Double.IsNegativeInfinity(-m_volumesummary(c).bought(a)) = True Or Double.IsPositiveInfinity(-m_volumesummary(c).bought(a)) = True) Then
                        'entry into cells for values
                        With model
                            With .worksheets("Delta Price Bounds").cells(tr + 2, a + (0 * CurveRowCount) + 2)
                                .value = m_volumesummary(c).bought(a)
                                .font.name = "Arial"
                                .font.size = 10
                                .font.bold = False
                                .NumberFormat = "#,##0.0###"
                            End With
                        End With
                    End If
                    If Not (Double.IsNegativeInfinity(-m_volumesummary(c).delivered(a)) = True Or Double.IsPositiveInfinity(-m_volumesummary(c).delivered(a)) = True) Then
                        'entry into cells for values
                        With model
                            With .worksheets("Delta Price Bounds").cells(tr + 2 + 1, a + (0 * CurveRowCount) + 2)
                                .value = m_volumesummary(c).delivered(a)
                                .font.name = "Arial"
                                .font.size = 10
                                .font.bold = False
                                .NumberFormat = "#,##0.0###"
                            End With
                        End With
                    End If
                    If Not (Double.IsNegativeInfinity(-m_volumesummary(c).sold(a)) = True Or Double.IsPositiveInfinity(-m_volumesummary(c).sold(a)) = True) Then
                        'entry into cells for values
                        With model
                            With .worksheets("Delta Price Bounds").cells(tr + 2, a + (1 * CurveRowCount) + 2)
                                .value = m_volumesummary(c).sold(a)
                                .font.name = "Arial"
                                .font.size = 10
                                .font.bold = False
                                .NumberFormat = "#,##0.0###"
                            End With
                        End With
                    End If
                    If Not (Double.IsNegativeInfinity(-m_volumesummary(c).Inventory(a)) = True Or Double.IsPositiveInfinity(-m_volumesummary(c).Inventory(a)) = True) Then
                        'entry into cells for values
                        With model
                            With .worksheets("Delta Price Bounds").cells(tr + 2 + 1, a + (1 * CurveRowCount) + 2)
                                .value = m_volumesummary(c).Inventory(a)
                                .font.name = "Arial"
                                .font.size = 10
                                .font.bold = False
                                .NumberFormat = "#,##0.0###"
                            End With
                        End With
                    End If
                Next
                ' Monthly Delta and Delta Summary share the row counter r, so both sheets list the
                ' same trading days in the same rows.
                With model
                    'entry into cells for sheet header
                    With .worksheets("Monthly Delta").cells(r + 2, 1)
                        .value = m_trajectory(c).transactiondate.ToShortDateString
                        .font.bold = False
                        .font.name = "Arial"
                        .font.size = 10
                        .WrapText = True
                        .rows.autofit()
                    End With
                    With .worksheets("Delta Summary").cells(r + 2, 1)
                        .value = m_trajectory(c).transactiondate.ToShortDateString
                        .font.bold = False
                        .font.name = "Arial"
                        .font.size = 10
                        .WrapText = True
                        .rows.autofit()
                    End With
                End With
                'Calculates the Sum of Bought and Sold volumes
                For a = 1 To 1 * CurveRowCount
                    ' The buy-side pair is negated before infinitycheck, while the sell-side pair
                    ' below is passed as is; each result is kept as an Object.
                    bought = infinitycheck(-m_volumesummary(c).bought(a), -m_volumesummary(c).delivered(a))
                    If Not (bought = 0) Then
                        With model
                            With .worksheets("Monthly Delta").cells(r + 2, a + (0 * CurveRowCount) + 1)
                                ' Values are divided by storage_static.MSQ and deltastep before
                                ' display, and a zero result leaves the cell blank.
                                .value = (bought) / storage_static.MSQ / deltastep
                                .font.name = "Arial"
                                .font.size = 10
                                .font.bold = False
                                .NumberFormat = "#,##0.0###"
                            End With
                        End With
                    End If
                    sold = infinitycheck(m_volumesummary(c).sold(a), m_volumesummary(c).Inventory(a))
                    If Not (sold = 0) Then
                        With model
                            With .worksheets("Monthly Delta").cells(r + 2, a + (1 * CurveRowCount) + 1)
                                .value = (sold) / storage_static.MSQ / deltastep
                                .font.name = "Arial"
                                .font.size = 10
                                .font.bold = False
                                .NumberFormat = "#,##0.0###"
                            End With
                        End With
                    End If
                    ' Delta Summary always gets a value for each contract, even when both sides
                    ' are zero.
                    With model.worksheets("Delta Summary").cells(r + 2, a + 3)
                        .value = (CDbl(bought) + CDbl(sold)) / storage_static.MSQ / deltastep
                        .font.name = "Arial"
                        .font.size = 10
                        .font.bold = False
                        .NumberFormat = "#,##0.0###"
                    End With
                    ' bought and sold are Objects, so CDbl is needed before summing.
                    boughtsum += CDbl(bought)
                    soldsum += CDbl(sold)

                Next
                ' The ratio divides the absolute buy sum by the signed sell sum, so its sign
                ' follows the sells. For buys of −300 and sells of 200 it is 1.5, and a zero sell
                ' sum writes 0 instead of dividing.
                With model.worksheets("Delta Summary").cells(r + 2, 2)
                    If Not (soldsum = 0) Then
                        .value = Abs(boughtsum) / soldsum
                    Else
                        .value = CDbl(0)
                    End If
                    .font.name = "Arial"
                    .font.size = 10
                    .font.bold = False
                    .NumberFormat = "#,##0.0###"
                End With
                With model.worksheets("Delta Summary").cells(r + 2, 3)
                    ' The total adds the unscaled sums, then applies the MSQ and deltastep scaling
                    ' once. For the same −300 and 200 it is −100 / MSQ / deltastep.
                    .value = (soldsum + boughtsum) / storage_static.MSQ / deltastep
                    .font.name = "Arial"
                    .font.size = 10
                    .font.bold = False
                    .NumberFormat = "#,##0.0###"
                End With
                ' Rows only advance on trading days, so skipped calendar days leave no gaps on the
                ' sheets.
                tr += 2
                r += 1
            End If
        Next
        ' Once all sheets are written, this shrinks the shared summary to a single empty entry,
        ' dropping the per-day arrays.
        ReDim m_volumesummary(0)
    End Sub

#End Region
#End Region


End Class
