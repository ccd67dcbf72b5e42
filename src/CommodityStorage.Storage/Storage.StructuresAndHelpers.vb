Partial Public Class Storage

#Region "Structures"

    ''' <summary>
    ''' Dynamic Date Structure
    ''' </summary>
    ''' <remarks>
    ''' This structure holds date information that is variable throughout the process, and updates
    ''' with each pricing iteration.
    ''' </remarks>
    Public Structure DateStruct

        Dim transactiondate As Date
        Dim StartDate As Date

        Dim Curve_Date As Date

        Dim MarkDate As Date

        ''' <summary>
        ''' Holds first day of current price curve year
        ''' </summary>
        Dim Start_of_Year As Date

        Dim firstcontract As Date

        ''' <summary>
        ''' Number of years in trajectory
        ''' </summary>
        Dim numberofyears As Long

        ''' <summary>
        ''' Number of months in trajectory
        ''' </summary>
        Dim months As Long

    End Structure

    ''' <summary>
    ''' Cost Structure
    ''' </summary>
    ''' <remarks>
    ''' Costs Relating to Storage Deals <para>Roll - Cost to roll deal position</para>
    ''' <para>Injection_Tariff - Cost associated with injection of deal</para><para>Withdrawal_Tariff - Cost associated with withdrawal of deal</para>
    ''' </remarks>
    Public Structure CostStruct
        Dim Roll As Double
        Dim Injection_tariff As Double
        Dim Withdrawal_tariff As Double
        Dim injection_fuel As Double
        Dim withdrawal_fuel As Double
    End Structure

    ''' <summary>
    ''' Operating Ratchet Structure
    ''' </summary>
    ''' <remarks>
    ''' Structure to limit the volume which can be put into the storage based on time of the year<para>
    ''' mdiq - Marginal Daily Injection Quantity</para><para>mdwq - Marginal Daily Withdraw Quantity</para>
    ''' </remarks>
    Public Structure Ratchets
        Dim mdiq As Double
        Dim mdwq As Double
    End Structure

    ''' <summary>
    ''' Static Variable Structure
    ''' </summary>
    ''' <remarks>
    ''' This structure holds core deal information that will not change throughout the course of the deal.
    ''' </remarks>
    Public Structure StaticVars

        Dim counterparty_name As String
        Dim counterparty As String

        ''' <summary>
        ''' Date Deal was created
        ''' </summary>
        Dim DealStartDate As Date

        ''' <summary>
        ''' <see cref="CurveClass.CurveClass.CurveIDStruct">CurveIDStruct</see>holds information on the curve assigned to this deal
        ''' <para>holds a reference to the curve name used for this deal, curve class used, and any other information
        ''' required for the curve</para>
        ''' </summary>
        Dim Curve As CurveClass.CurveClass.CurveIDStruct

        ''' <summary>
        ''' <see cref="CostStruct">CostStruct</see> holds the costs associated with running this deal
        ''' </summary>
        Dim Storagecosts As CostStruct

        ''' <summary>
        ''' Final expiration of deal
        ''' </summary>
        Dim enddate As Date

        ''' <summary>
        ''' Length of deal
        ''' </summary>
        Dim projectlife As Long

        ''' <summary>
        ''' represents the full by nov constraint
        ''' </summary>
        Dim fullbynovflag As Boolean

        ''' <summary>
        ''' represents the empty by mar constraint
        ''' </summary>
        Dim emtbymarflag As Boolean

        ''' <summary>
        ''' Maximum Storage Quantity
        ''' </summary>
        ''' <remarks>
        '''  Representing the full capacity of the storage facility
        ''' </remarks>
        Dim MSQ As Long

        ''' <summary>
        ''' Conversion factor from dth to cubic feet for storage natural gas
        ''' </summary>
        Dim BTUFactor As Double

        ''' <summary>
        ''' Proxy for Days of Injection per month for the whole deal
        ''' </summary>
        Dim DaysIn As Double

        ''' <summary>
        ''' Proxy for Days of Withdraw per month for the whole deal
        ''' </summary>
        Dim DaysOut As Double


        ''' <summary>
        ''' datalocation of the deal
        ''' </summary>
        Dim dataloc As String

        ''' <summary>
        ''' simulation value: Intrinsic, Full, Extrinsic
        ''' </summary>
        Dim simvalue As String

        ''' <summary>
        ''' Sets the daily operating ratchets for the deal
        ''' </summary>
        Dim dailyratchets() As Ratchets

        ''' <summary>
        ''' Size of the contract
        ''' </summary>
        ''' <remarks>
        ''' This represents the allowable daily quantity the client has
        ''' to use the storage.  When summed across the length of the contract, the
        ''' full maximum must add up to the maximum storage quantity parameter
        ''' </remarks>
        Dim contractsize As Double

        ''' <summary>
        ''' Commoddity Type
        ''' </summary>
        ''' <remarks>
        ''' Used for reporting purposes for example gas, oil, corn etc
        ''' </remarks>
        Dim commodity_type As String

        ''' <summary>
        ''' Book Name
        ''' </summary>
        ''' <remarks>
        ''' primary reporting grouping mechanism
        ''' </remarks>
        Dim BookName As String

    End Structure

    ''' <summary>
    ''' Dynamic Variable Structure
    ''' </summary>
    ''' <remarks>
    ''' This structure holds information that will change throughout the processing of the deal
    ''' </remarks>
    Public Structure dynamic_vars

        Dim dates As DateStruct

        ''' <summary>
        ''' Gas in Storage - working inventory
        ''' </summary>
        Dim GIG As Double
        Dim GAD As Double
        Dim GADnext As Double

        ''' <summary>
        ''' Maximum working inventory based on what is actually in storage
        ''' </summary>
        ''' <remarks>This number changes according to the operating ratchets</remarks>
        Dim gigeom As Double

        ''' <summary>
        ''' Growing Degree Day representation
        ''' </summary>
        Dim GDD As Double

        ''' <summary>
        ''' Represnts the current month for which this deal is pricing
        ''' </summary>
        Dim BalMo As Double
        ''' <summary>
        ''' Monthly Counter used in some calculations
        ''' </summary>
        Dim MonthIndex As Double

        ''' <summary>
        ''' holds the actual number of price curve values as they correlate to the
        ''' current iteration of the monte carlo simulation
        ''' </summary>
        ''' <remarks>This value will change with the simulation the first year, but after the
        ''' first year that the deal was originated, the curvesize variable loses significance</remarks>
        Dim CurveSize As Double

    End Structure

    ''' <summary>
    ''' Print Flag Structure
    ''' </summary>
    ''' <remarks>
    ''' Flags selecting which results are printed
    ''' </remarks>
    Public Structure PrintFlagStruct
        Dim Random As Boolean
        Dim Correlated As Boolean
        Dim Prices As Boolean
        Dim Volume As Boolean
        Dim Profits As Boolean
        Dim IterationValues As Boolean
        Dim RAROC As Boolean
        Dim PrintAll As Boolean
        Dim DB As Boolean
        Dim Debug As Boolean
        Dim Log As Boolean
    End Structure

    ''' <summary>
    ''' Profit Structure
    ''' </summary>
    Public Structure Profit
        Dim marginalProfit As Double
        Dim marginalRevenue As Double
        Dim marginalExpenses As Double
        Dim Costs As Double
    End Structure

    ''' <summary>
    ''' Risk Adjustment Structure
    ''' </summary>
    Public Structure RiskAdjStruct
        Dim M As Array
        Dim L As Array
        Dim Sigma As Double
        Dim Tau3 As Double
        Dim Value As Double
    End Structure

    ''' <summary>
    ''' Solver Input Structure
    ''' </summary>
    ''' <remarks>
    ''' Bounds, objective, constraints and variable names passed to the linear solver
    ''' </remarks>
    Public Structure SS_inputs
        Dim lowerbd() As Double
        Dim upperbd() As Double
        Dim obj() As Double
        Dim master As lincon
        Dim lincon1 As lincon
        Dim lincon2 As lincon
        Dim flaggedcon As lincon
        Dim var() As String
    End Structure

    ''' <summary>
    ''' Extrinsic Value Structure
    ''' </summary>
    Public Structure extrinsic
        Dim TotalProfit() As Double
        Dim extrinsicMean As Double
        Dim extrinsicSTDDEV As Double
        Dim extrinsicMAX As Double
        Dim extrinsicMIN As Double
    End Structure

    ''' <summary>
    ''' Linear Constraint Structure
    ''' </summary>
    Public Structure lincon
        Dim conslhs(,) As Double
        Dim consrhs() As Double
        Dim cons() As Integer
        Dim consnames() As String
    End Structure

    ''' <summary>
    ''' Trajectory Structure
    ''' </summary>
    Public Structure s_trajectory
        Dim trajectory As trajectorycurve
        Dim simprices() As simcurve
        Dim transactiondate As Date
        Dim month As Long
        Dim day As Long
        Dim year As Long
        Dim dailyvolumes() As storage_iter
        Dim interest As Double
        Dim maturity As Double
        Dim discountfactor As Double
        Dim ssi As SS_inputs
        Dim ssr() As ss_results
    End Structure

    ''' <summary>
    ''' Simulated Curve Structure
    ''' </summary>
    Public Structure simcurve
        Dim Forward() As Double
    End Structure

    ''' <summary>
    ''' Solver Result Structure
    ''' </summary>
    Public Structure ss_results
        Dim var_results() As Double
        Dim cons_results() As Double
        Dim lower() As Double
        Dim upper() As Double
        Dim objective As Double
    End Structure

    ''' <summary>
    ''' Storage Iteration Structure
    ''' </summary>
    ''' <remarks>
    ''' Daily volumes of the storage
    ''' </remarks>
    Public Structure storage_iter
        Dim gig As Double
        Dim gad As Double
        Dim gadnext As Double
        Dim gigeom As Double
        Dim delivered As Double
        Dim gaddaily As Double
        Dim position As Double
        Dim currentyear As Long
        Dim currentperiod As Long
    End Structure

    ''' <summary>
    ''' Trajectory Curve Structure
    ''' </summary>
    Public Structure trajectorycurve
        Dim forward() As Double
        Dim Interest() As Double
        Dim name() As String
        Dim Price() As Double
        Dim exchangerate() As Double
        Dim bidask() As Double
        Dim indexprice As Double
        Dim maturity() As Double
        Dim discountfactor() As Double
        Dim ContractDate() As Date
        Dim expirationdate() As Date
        Dim enddate() As Date
        Dim period() As Long
        Dim dealperiod() As Long
        Dim seasonnumber() As Long
        Dim seasoncounter() As Long
    End Structure

    ''' <summary>
    ''' Value Structure
    ''' </summary>
    Public Structure value
        Dim s_intrinsic As Double
        Dim s_extrinsic As extrinsic
        Dim s_profit(,) As Profit
    End Structure

    ''' <summary>
    ''' Volume Summary Structure
    ''' </summary>
    Public Structure volumesummary
        Dim bought() As Double
        Dim boughtcnt As Double
        Dim sold() As Double
        Dim soldcnt As Double
        Dim delivered() As Double
        Dim deliveredcnt As Double
        Dim Inventory() As Double
        Dim Inventorycnt As Double
        Dim month As Long
        Dim year As Long
    End Structure

#End Region

#Region "Functions and Subroutines"

    ''' <summary>
    ''' Function for determining the midpoint between two bounds, either of which may be infinite
    ''' </summary>
    ''' <param name="value1">First Value, generally deemed the lower bound</param>
    ''' <param name="value2">Second VAlue, generally deemed uper bound</param>
    ''' <returns>the midpoint of two finite values, the finite value if the other is infinite,
    ''' 0 for opposite infinities, or the infinity symbol as text if both are the same infinity</returns>
    Public Function infinitycheck(ByVal value1 As Double, Optional ByVal value2 As Double = 0) As Object

        Dim numberformat As New System.Globalization.NumberFormatInfo

        'if the value is negative infinity then find the number between the lowerbound the user
        'specifies and negative infinity.. same idea with positive infinity
        If Double.IsNegativeInfinity(value1) Then

            If Double.IsNegativeInfinity(value2) Then

                ' The leading apostrophe makes Excel store the symbol as text when the result
                ' is written to a cell. This path returns a String while every other path
                ' returns a number, so callers must not assume a Double.
                Return "'" & numberformat.NegativeInfinitySymbol

            ElseIf Double.IsPositiveInfinity(value2) Then

                ' Opposite infinities have no midpoint, so 0 is returned.
                Return 0

            Else

                ' With value2 left at its default of 0, a negative-infinite value1 returns 0.
                Return value2

            End If

        ElseIf Double.IsPositiveInfinity(value1) Then

            If Double.IsPositiveInfinity(value2) Then

                Return "'" & numberformat.PositiveInfinitySymbol

            ElseIf Double.IsNegativeInfinity(value2) Then

                Return 0

            Else

                Return value2

            End If
        ElseIf Double.IsInfinity(value2) Then

            ' value1 is finite here, so it is returned unchanged when only value2 is infinite.
            Return value1

        Else

            ' When both values are finite the midpoint is returned. For example, 2 and 6 give
            ' 4, and a single argument of 10 gives 5 because value2 defaults to 0.
            Return (value1 + value2) / 2

        End If

    End Function

    ''' <summary>
    ''' Sets Excel options and the status bar, or creates and writes the log, according to the operation
    ''' </summary>
    ''' <param name="obj">EXcel Object</param>
    Public Sub statusandlogging(ByVal operation As String, ByRef obj As Object, Optional ByVal messagetxt As String = Nothing, Optional ByVal filenm As String = Nothing, Optional ByVal dir As String = Nothing)

        ' The operation is matched case-insensitively, and an unknown operation does nothing.
        Select Case LCase(operation)

            Case "excelstart"
                ' Full stored precision is kept while the model runs. Alerts are turned off so
                ' that prompts do not stop the run. "excelend" turns both back on.
                obj.Application.ActiveWorkbook.PrecisionAsDisplayed = False
                obj.Application.DisplayAlerts = False
            Case "newlog"
                ' obj is ByRef, so the caller's variable is replaced by the new logger. Later
                ' "message" calls must pass that same variable.
                obj = New Logging.FileLogger(filenm, dir)
                obj.writelog(messagetxt, System.Diagnostics.EventLogEntryType.Information)
            Case "statusbar"
                obj.Application.StatusBar = messagetxt

            Case "excelend"
                ' These are set to fixed values rather than to whatever they were before
                ' "excelstart".
                obj.Application.ActiveWorkbook.PrecisionAsDisplayed = True
                obj.Application.DisplayAlerts = True
                ' Setting StatusBar to False hands the status bar back to Excel instead of
                ' leaving the last message showing.
                obj.Application.StatusBar = False

            Case "message"
                obj.writelog(messagetxt, System.Diagnostics.EventLogEntryType.Information)
        End Select
    End Sub

    ''' <summary>
    ''' Function for dumping member information of object
    ''' </summary>
    Private Sub dumpmember(ByVal membertype As String, ByVal member As Object, ByRef obj As Object, ByVal d As Date, ByVal traj As Long, Optional ByVal start As Boolean = False, Optional ByVal filenm As String = Nothing, Optional ByVal dir As String = Nothing)

        Dim logmessage As String

        ' With start set, obj is replaced by a new logger (ByRef) and the header prefix is
        ' built. The header is written only inside a matched case, so an unknown membertype
        ' writes nothing.
        If start Then
            obj = New Logging.FileLogger(filenm, dir)
            logmessage = ",Trajectory, Index"
        End If


        Select Case LCase(membertype)

            Case "dailyvolumes"
                If start Then
                    logmessage = logmessage & ",GIG,GIGEOM,Delivered,GAD,GADNEXT,GADDAILY"
                    obj.writelog(logmessage, System.Diagnostics.EventLogEntryType.Information)
                End If


                ' member is read late-bound, so it must expose fields named gig, gigeom,
                ' delivered, gad, gadnext and gaddaily.
                ' Each row starts with a comma to line up with the header's leading empty
                ' column. The Index column holds the date d.
                logmessage = "," & traj.ToString & "," & d.ToShortDateString & "," & member.gig.ToString & "," & member.gigeom.ToString & "," & member.delivered.ToString & "," & member.gad.ToString & "," & member.gadnext.ToString & "," & member.gaddaily.ToString
                obj.writelog(logmessage, Diagnostics.EventLogEntryType.Information)


            Case "value"
                If start Then
                    logmessage = logmessage & ",marginalProfit, marginalRevenue, MarginalExpenses, Costs"
                    obj.writelog(logmessage, System.Diagnostics.EventLogEntryType.Information)
                End If

                ' Late-bound member names are matched without regard to case, so
                ' MarginalExpenses reads the marginalExpenses field.
                logmessage = "," & traj.ToString & "," & d.ToShortDateString & "," & member.marginalProfit.ToString & "," & member.marginalRevenue.ToString & "," & member.MarginalExpenses.ToString & "," & member.Costs.ToString
                obj.writelog(logmessage, System.Diagnostics.EventLogEntryType.Information)

        End Select
    End Sub

    ''' <summary>
    ''' Utility Function for bulk dumping values to log files for debugging purposes
    ''' </summary>
    Private Sub dumplog(ByVal ar1 As Object, ByRef obj As Object, ByVal dims As Long, ByVal rank As Long, ByVal start As Boolean, ByVal traj As Long, Optional ByVal filenm As String = Nothing, Optional ByVal dir As String = Nothing)
        Dim strdata As String
        Dim x As Integer
        Dim col As Integer
        Dim dim1 As Long

        If start Then
            obj = New Logging.FileLogger(filenm, dir)
            strdata = ",Trajectory,Index"
            ' Header columns are numbered from 1, so element 0 of the first dimension is never
            ' written.
            For x = 1 To ar1.getupperbound(0)
                strdata = strdata & "," & x.ToString
            Next
            obj.writelog(strdata, System.Diagnostics.EventLogEntryType.Information)
        End If

        Select Case rank
            Case 0, 1
                ' For rank 0 and 1 the Index column holds dims, and elements 1 to the upper
                ' bound are written.
                strdata = "," & traj.ToString & "," & dims.ToString
                For x = 1 To ar1.getupperbound(0)
                    strdata = strdata & "," & ar1(x).ToString
                Next
                obj.writelog(strdata, System.Diagnostics.EventLogEntryType.Information)
            Case 2

                ' A nonzero ar1(0, 0) is taken as the row count. Otherwise every row up to the
                ' upper bound of the first dimension is written.
                If ar1(0, 0) <> 0 Then
                    dim1 = CType(ar1(0, 0), Long)
                Else
                    dim1 = ar1.getupperbound(0)
                End If

                For col = 1 To dim1
                    ' Rank-2 rows carry the array's type name in the Trajectory column instead
                    ' of traj.
                    strdata = "," & ar1.GetType.FullName & "," & dims.ToString & "," & col.ToString
                    For x = 1 To ar1.getupperbound(1)
                        ' Infinities are written as INF and -INF rather than as their default
                        ' text.
                        If Double.IsPositiveInfinity(ar1(col, x)) Then
                            strdata = strdata & "," & "INF"
                        ElseIf Double.IsNegativeInfinity(ar1(col, x)) Then
                            strdata = strdata & "," & "-INF"
                        Else
                            strdata = strdata & "," & ar1(col, x).ToString
                        End If
                    Next
                    obj.writelog(strdata, System.Diagnostics.EventLogEntryType.Information)
                Next
        End Select

    End Sub

    ''' <summary>
    ''' Function is used to set specific column names based on injection, withdrawal,
    ''' balance month, and end of month storage values for the linear constraint storage class
    ''' </summary>
    ''' <param name="c">Counter of column for which column name is being created for</param>
    ''' <returns>Name of column so that it is clear what is what in terms of the linear constraint matrix
    ''' </returns>
    Private Function colnames(ByVal c As Long) As String

        ' Columns 1 to CurveSize are injections, and later ones are withdrawals numbered from
        ' 1 again. Str adds a leading space for positive numbers, so with CurveSize 12, c = 5
        ' gives "INJ 5" and c = 13 gives "WD 1".
        If c <= storage_dynamic.CurveSize Then
            colnames = "INJ" & Str(c)
        Else
            colnames = "WD" & Str(c - storage_dynamic.CurveSize)
        End If

    End Function

    ''' <summary>
    ''' Function used to determine the maximum numbe rof constraits based on the end of month inventory constraint settings
    ''' </summary>
    ''' <returns>an integer for the maximum number of constraint to be used</returns>
    Private Function maxconstraints() As Integer

        Dim m_count As Integer

        ' The base count is numberofyears + 1, two rows per curve point, plus one. For 3 years
        ' and CurveSize 36 that is 3 + 1 + 72 + 1 = 77. Convert.ToInt32 rounds a fractional
        ' value to the nearest even integer and throws OverflowException if the value is too
        ' large.
        m_count = Convert.ToInt32(storage_dynamic.dates.numberofyears) + 1 + Convert.ToInt32(storage_dynamic.CurveSize) * 2 + 1
        ' Each flag adds one row per year boundary, so with both flags on and 3 years the
        ' count is 77 + 2 + 2 = 81.
        If storage_static.emtbymarflag Then m_count += Convert.ToInt32(storage_dynamic.dates.numberofyears) - 1
        If storage_static.fullbynovflag Then m_count += Convert.ToInt32(storage_dynamic.dates.numberofyears) - 1
        Return m_count

    End Function

    ''' <summary>
    ''' Compares the GAD and gaddaily values and returns whichever of the two has the smaller
    ''' absolute value
    ''' </summary>
    ''' <param name="gad">value of the gad for current position</param>
    ''' <param name="gaddaily">value for the gaddaily</param>
    ''' <returns>gad if the gaddaily is larger in absolute value, otherwise gaddaily</returns>
    Private Function checkgaddaily(ByVal gad As Double, ByVal gaddaily As Double) As Double
        ' The result is capped at the size of gad and keeps the sign of whichever value is
        ' returned. For gad = -100 and gaddaily = 150 it returns -100. On a tie, gaddaily is
        ' returned.
        If Math.Abs(gaddaily) > Math.Abs(gad) Then
            checkgaddaily = gad
        Else
            checkgaddaily = gaddaily
        End If
    End Function

    ''' <summary>
    ''' Function sets the date for curve settlement value
    ''' </summary>
    ''' <param name="curdate">representing date for which curve is traded and the date to be used for settlement
    ''' based on the daytype</param>
    ''' <param name="daytype">is the flag for the mechanism to be used for calculation of the settlement day</param>
    ''' <returns>The settlement date to be used to retreieve the forward curve settlement price
    ''' </returns>
    ''' <remarks>  The settlement date is set based upon a flag which can be either spot or balance of the month.
    ''' It is a day ahead for spot traded products. For balance of the month traded products it is two days
    ''' ahead, moved on by two more days if that is a Sunday; if this falls in the next month, it becomes the
    ''' second day of the next month, moved past any holidays.</remarks>
    Private Function setContractDate(ByVal curdate As Date, ByVal daytype As String, Optional ByVal holarray As Object = Nothing) As Date
        ' An unmatched daytype falls through and returns the default Date value.
        Select Case LCase(daytype)

            Case "spot"
                ' Spot ignores weekends and holidays.
                Return DateAdd(DateInterval.Day, 1, curdate)
            Case "balmo"
                Dim x As Date
                ' Holidays are not checked on this path unless the date leaves curdate's
                ' month.
                x = DateAdd(DateInterval.Day, 2, curdate)
                ' With Monday as the first day, 7 is Sunday. A Friday curdate gives a Sunday
                ' here, which moves on to Tuesday.
                If Weekday(x, FirstDayOfWeek.Monday) = 7 Then
                    x = DateAdd(DateInterval.Day, 2, x)
                End If
                If Month(x) <> Month(curdate) Then
                    ' The month and year are taken from curdate plus one month, so December
                    ' rolls to 2 January of the next year.
                    x = DateSerial(Year(DateAdd(DateInterval.Month, 1, curdate)), Month(DateAdd(DateInterval.Month, 1, curdate)), 2)
                    ' holarray must be supplied when the date rolls into the next month. If it
                    ' is left at Nothing, the late-bound lookup in checkholiday throws.
                    x = checkholiday(holarray, x)
                End If
                Return x
        End Select
    End Function

    ''' <summary>
    ''' Function sets the end date of the month for which the deal is being
    ''' priced ending.
    ''' </summary>
    ''' <param name="curdate">The date represents the date that the deal is being priced</param>
    ''' <param name="daytype">The flag determines whether the settlement of the deal is a spot type
    ''' or a balance of month type of deal, values can be spot or balmo
    ''' </param>
    ''' <param name="holarray">object for representing the holiday array</param>
    ''' <returns>returns the end date of the month for which the deal is being priced</returns>
    ''' <remarks>For spot traded products the date is moved past any holidays, and a Saturday becomes
    ''' the following Monday. For balance of the month traded products it is the end of the month,
    ''' moved past any holidays.</remarks>
    Private Function setEndDate(ByVal curdate As Date, ByVal daytype As String, ByVal holarray As Object) As Date

        ' An unmatched daytype returns curdate unchanged.
        Select Case LCase(daytype)

            Case "spot"
                ' The first holiday check runs before the weekend test. The second check
                ' catches a holiday on the Monday reached from a Saturday.
                curdate = checkholiday(holarray, curdate)
                ' With Monday as the first day, 6 is Saturday, and adding 2 days gives Monday.
                If Weekday(curdate, FirstDayOfWeek.Monday) = 6 Then
                    curdate = DateAdd(DateInterval.Day, 2, curdate)
                End If
                curdate = checkholiday(holarray, curdate)
            Case "balmo"
                ' extdate must be assigned before a balmo end date is requested.
                curdate = extdate.intnx(DateInterval.Month, curdate, 0, "end")
                ' Moving past a holiday can carry the date into the next month.
                curdate = checkholiday(holarray, curdate)
        End Select
        Return curdate
    End Function

    ''' <summary>
    ''' Function checks the delivery date of the pricing to make sure, that if the delivery date
    ''' is a holiday, then it postpones the delivery date period until the next business day
    ''' from the settlement date
    ''' </summary>
    ''' <param name="holarray">holiday array used for checking the holidays</param>
    ''' <param name="Curdate">date that is being checked for a holiday</param>
    ''' <returns>Returns the curdate parameter if the Curdate parameter is not a Holiday.  Otherwise,
    ''' the method returns the curdate+1 in an iterative manner until a non-holiday date is found</returns>
    Private Function checkholiday(ByVal holarray As Object, ByVal Curdate As Date) As Date
        Dim holidaybool As Boolean = False

        ' Consecutive holidays are stepped over one day at a time. An empty holiday list
        ' returns Curdate unchanged.
        While Not holidaybool
            ' holarray must expose a member named holiday that holds Dates. IndexOf matches by
            ' equality, so a holiday stored with a time of day does not match a midnight date.
            ' Weekends are not skipped here.
            If Array.IndexOf(holarray.holiday, Curdate) <> -1 Then
                Curdate = DateAdd(DateInterval.Day, 1, Curdate)
            Else
                holidaybool = True
            End If
        End While
        Return Curdate
    End Function

#End Region

End Class
