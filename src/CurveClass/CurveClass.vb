' Builds a commodity market curve from an Excel workbook. marketbuild reads holiday and expiration
' dates from the "Expirations and Holidays" sheet, takes the transaction date from the reference
' object, then reads the column arrays of the "Financial Arrays" sheet into marketcurve. From
' those columns it derives, for each row, a forward (price plus basis), the year fraction to the
' contract date, a continuously compounded discount factor, a deal period count, a display name
' and season fields. The shared functions season and seasonset map a month and a commodity code
' (NG, UL, HU, LSD or HO) to a season label and to the month that opens a new season.
' commodityType must be set before marketbuild, because the season labels read it.
Imports Galtafen.Business.DayCounters


Public Class CurveClass
    ''' <summary>
    ''' Public so callers read the built curve directly; readXcelData writes every raw and derived
    ''' array here.
    ''' </summary>
    Public marketcurve As CurveStruct
    ''' <summary>
    ''' Holiday dates filled by readXcelHolidays and exposed as Object through the holiday property.
    ''' </summary>
    Private m_holiday As holidays
    ''' <summary>
    ''' Expiration dates, with contractdate holding the first day of the month after each
    ''' expiration.
    ''' </summary>
    Private m_expirations As holidays
    Public Const NUMOFDAYSYEAR As Double = 365.25
    ' *******************************************************************************
    'Commodity type (gasoil, naphta, gasoline or fueloil) 
    'the switch between different excel formats is because of those excel type....
    'maybe better commodity type is changed to string....
    ' *******************************************************************************
    Private m_CommodityType As String

    ''' <summary>
    ''' Shared by all instances; readXcelData takes its YearFraction from the transaction date to
    ''' each contract date as that row's maturity.
    ''' </summary>
    Public Shared ReadOnly daycounter As New Actual365

    Public Structure CurveIDStruct
        Public Spot As String
        Public SpotBasis As String
        Public Balmon As String
        Public Forward As String
        Public ForwardBasis As String
        Public Interest As String
        Public Vol As String
        Public ExchangeRate As String
    End Structure
    ''' <summary>
    ''' One built curve: the row arrays, the transaction date, and the season label of the
    ''' transaction month set in marketbuild.
    ''' </summary>
    Public Structure CurveStruct
        Public curves As ForwardStruct
        Public transactiondate As Date
        Public season As String
        Public seasonnumber As Long
    End Structure
    ''' <summary>
    ''' Parallel arrays indexed by curve row. Index i holds sheet row i+1, so index 1 is the spot
    ''' row. Index 0 keeps its default, and the loops use it as the zero seed for dealperiod,
    ''' seasonnumber and seasoncounter.
    ''' </summary>
    Public Structure ForwardStruct
        Public Forward() As Double
        Public Basis() As Double
        Public ImpliedVol() As Double
        Public Interest() As Double
        Public Price() As Double
        Public VolShape() As Double
        Public exchangerate() As Double
        Public bidask() As Double
        Public maturity() As Double
        Public discountfactor() As Double
        Public ContractDate() As Date
        Public expirationdate() As Date
        Public enddate() As Date
        Public name() As String
        Public period() As Double
        Public dealperiod() As Long
        Public season() As String
        Public seasonnumber() As Long
        Public seasoncounter() As Long
    End Structure
    ''' <summary>
    ''' For holidays only holiday is filled; for expirations holiday holds the expiration dates and
    ''' contractdate the matching contract months.
    ''' </summary>
    Public Structure holidays
        Public holiday() As Date
        Public contractdate() As Date
    End Structure
    ''' <summary>
    ''' Typed as Object. The setter casts back to holidays, so a value of any other type makes the
    ''' cast throw.
    ''' </summary>
    Public Property holiday() As Object
        Get
            Return m_holiday
        End Get
        Set(ByVal value As Object)
            m_holiday = CType(value, holidays)
        End Set
    End Property
    Public Property commodityType() As String
        Get
            Return m_CommodityType
        End Get
        Set(ByVal variable As String)
            m_CommodityType = variable
        End Set
    End Property
    ''' <summary>
    ''' The Like patterns match a one-character string, so only months 1 to 9 can match them. For
    ''' NG, months 4 to 10 are Summer; for UL, HU, LSD and HO, months 1 to 6 are JANJUN. Any other
    ''' code, CL included, throws.
    ''' </summary>
    Public Shared Function season(ByVal mv As Integer, ByVal commoditytype As String) As String
        Select Case commoditytype
            Case "NG"
                ' Month 10 becomes the two-character string "10", which the one-character pattern
                ' cannot match, hence the separate equality test.
                If mv Like "[4 5 6 7 8 9]" Or mv = 10 Then
                    Return "Summer"
                Else
                    Return "Winter"
                End If
            Case "UL", "HU"
                If mv Like "[1 2 3 4 5 6]" Then
                    Return "JANJUN"
                Else
                    Return "JULDEC"
                End If
            Case "LSD", "HO"
                If mv Like "[1 2 3 4 5 6]" Then
                    Return "JANJUN"
                Else
                    Return "JULDEC"
                End If
            Case "CL"
                Throw New Exception("Options not valid")
            Case Else
                Throw New Exception("Options not valid")
        End Select
    End Function
    ''' <summary>
    ''' Calls must come in this order: both calendars first, then the transaction date, which
    ''' readXcelData needs for maturities. refObj must expose dates.transactionDate and
    ''' dates.startdate. type must be a code seasonset accepts, or the row loop throws.
    ''' </summary>
    Public Sub marketbuild(ByRef model As Object, ByVal refObj As Object, ByVal type As String)
        readXcelHolidays(model, "holidays") 'reads the holiday calendar and excim_diff values
        readXcelHolidays(model, "expirations") 'reads the holiday calendar and excim_diff values
        marketcurve.transactiondate = refObj.dates.transactionDate
        ' Throws if commodityType has not been set to a code that season accepts.
        marketcurve.season = season(DateAndTime.Month(marketcurve.transactiondate), Me.m_CommodityType)
        readXcelData(model, refObj, type) 'reads the data

    End Sub
    ''' <summary>
    ''' Reads each recognised column into its array, then derives the per-row fields in one pass
    ''' over the price rows.
    ''' </summary>
    Private Sub readXcelData(ByRef model As Object, ByRef refObj As Object, ByVal type As String)
        Dim x1, y1 As Integer

        x1 = 1
        With model.worksheets("Financial Arrays")
            ' Columns are scanned left to right until the first empty header cell. Headers not
            ' listed below are skipped, and letter case is ignored.
            Do Until IsNothing(.cells(1, x1).value)
                y1 = 1
                Select Case LCase(.cells(y1, x1).value)
                    Case "price"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ' Grows the array by one per row, so index y1-1 matches sheet row y1;
                            ' index 0 is never written.
                            ReDim Preserve marketcurve.curves.Price(0 To y1 - 1)
                            ' Only Price goes through Val, so non-numeric text becomes 0, which
                            ' the forward step then marks with -1.
                            marketcurve.curves.Price(y1 - 1) = Val(.cells(y1, x1).value)
                            y1 = y1 + 1
                        Loop
                    Case "basis"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.Basis(0 To y1 - 1)
                            marketcurve.curves.Basis(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "volatility"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.ImpliedVol(0 To y1 - 1)
                            marketcurve.curves.ImpliedVol(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "interest rate"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.Interest(0 To y1 - 1)
                            marketcurve.curves.Interest(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "exchange rate"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.exchangerate(0 To y1 - 1)
                            marketcurve.curves.exchangerate(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "contractdate"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.ContractDate(0 To y1 - 1)
                            marketcurve.curves.ContractDate(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "expirationdate"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.expirationdate(0 To y1 - 1)
                            marketcurve.curves.expirationdate(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "enddate"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.enddate(0 To y1 - 1)
                            marketcurve.curves.enddate(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                    Case "bidask"
                        y1 = 2
                        Do Until IsNothing(.cells(y1, x1).value)
                            ReDim Preserve marketcurve.curves.bidask(0 To y1 - 1)
                            marketcurve.curves.bidask(y1 - 1) = .cells(y1, x1).value
                            y1 = y1 + 1
                        Loop
                End Select
                x1 = x1 + 1
            Loop
        End With

        ' The derived arrays take the Price length, so the price column sets the row count. Basis,
        ' Interest and ContractDate need at least as many rows, or the loop below indexes past
        ' their end. Without a price column, Price is Nothing and this line throws.
        marketcurve.curves.Forward = New Double(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.name = New String(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.period = New Double(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.dealperiod = New Long(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.season = New String(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.seasoncounter = New Long(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.seasonnumber = New Long(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.discountfactor = New Double(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        marketcurve.curves.maturity = New Double(0 To marketcurve.curves.Price.GetUpperBound(0)) {}
        ' Starts at 1 because index 0 holds no sheet row; the previous-row reads below rely on
        ' index 0 being zero.
        For x1 = 1 To marketcurve.curves.Price.GetUpperBound(0)
            ' Example: price 50 and basis 2 give a forward of 52. A price of 0 or below gives -1
            ' instead.
            If marketcurve.curves.Price(x1) > 0 Then
                marketcurve.curves.Forward(x1) = marketcurve.curves.Price(x1) + marketcurve.curves.Basis(x1)
            Else
                marketcurve.curves.Forward(x1) = -1
            End If
            marketcurve.curves.maturity(x1) = daycounter.YearFraction(marketcurve.transactiondate, marketcurve.curves.ContractDate(x1))
            ' Continuous compounding: a rate of 0.05 over 0.5 years gives exp(-0.025), about
            ' 0.9753.
            marketcurve.curves.discountfactor(x1) = Math.Exp(-marketcurve.curves.Interest(x1) * marketcurve.curves.maturity(x1))
            ' Rows dated on or after the start date count up from the previous row, while earlier
            ' rows keep 0. For example, contract dates before, on and after the start give 0, 1
            ' and 2.
            If (marketcurve.curves.ContractDate(x1) >= refObj.dates.startdate) Then
                marketcurve.curves.dealperiod(x1) = marketcurve.curves.dealperiod(x1 - 1) + 1
            End If
            ' Row 1 is named SPOT and seeds season number 1, and row 2 is BALMO. Later rows are
            ' named by contract month and year in MMMyyyy form.
            Select Case x1
                Case 1
                    marketcurve.curves.name(x1) = "SPOT"
                    marketcurve.curves.seasonnumber(x1) = 1
                Case 2
                    marketcurve.curves.name(x1) = "BALMO"
                Case Else
                    marketcurve.curves.name(x1) = marketcurve.curves.ContractDate(x1).ToString("MMMyyyy")
            End Select


            ' A monthly contract in the month that seasonset returns for type (4 for NG, 1 for UL,
            ' HU, LSD and HO) opens a new season number. Other rows after the first carry the
            ' previous number.
            If (DateAndTime.Month(marketcurve.curves.ContractDate(x1)) = seasonset(type) And LCase(marketcurve.curves.name(x1)) <> "spot" And LCase(marketcurve.curves.name(x1)) <> "balmo") Then
                ' Example for NG with rows SPOT, BALMO, a March contract and an April contract:
                ' season numbers run 1, 1, 1, 2 and counters 0, 1, 2, 0.
                marketcurve.curves.seasonnumber(x1) = marketcurve.curves.seasonnumber(x1 - 1) + 1
                marketcurve.curves.seasoncounter(x1) = 0
            ElseIf x1 <> 1 Then
                marketcurve.curves.seasonnumber(x1) = marketcurve.curves.seasonnumber(x1 - 1)
            End If


            ' The counter starts at 0 on a season's first row and counts on within the season.
            If marketcurve.curves.seasonnumber(x1) = marketcurve.curves.seasonnumber(x1 - 1) Then marketcurve.curves.seasoncounter(x1) = marketcurve.curves.seasoncounter(x1 - 1) + 1
            '''season changes.
            marketcurve.curves.season(x1) = season(DateAndTime.Month(marketcurve.curves.ContractDate(x1)), Me.m_CommodityType)


        Next
    End Sub
    ''' <summary>
    ''' Finds the column whose header matches datatype, ignoring case, then reads dates from row 2
    ''' down to the first empty cell. As in readXcelData, index y1-1 holds row y1 and index 0 stays
    ''' empty.
    ''' </summary>
    Private Sub readXcelHolidays(ByRef model As Object, ByVal datatype As String)
        Dim x1, y1 As Integer
        x1 = 1
        With model.worksheets("Expirations and Holidays")


            Do Until LCase(.cells(1, x1).value) = LCase(datatype)
                x1 = x1 + 1
            Loop
            y1 = 2
            Do Until IsNothing(.cells(y1, x1).value)

                Select Case LCase(datatype)

                    Case "holidays"
                        ReDim Preserve m_holiday.holiday(y1 - 1)
                        Me.m_holiday.holiday(y1 - 1) = .cells(y1, x1).value
                    Case "expirations"
                        ReDim Preserve m_expirations.holiday(y1 - 1)
                        ReDim Preserve m_expirations.contractdate(y1 - 1)
                        Me.m_expirations.holiday(y1 - 1) = .cells(y1, x1).value
                        ' The contract date is the first day of the month after the expiration.
                        ' Adding one month through DateAdd rolls a December expiration into
                        ' January of the next year.
                        Me.m_expirations.contractdate(y1 - 1) = DateSerial(Year(DateAdd(DateInterval.Month, 1, Me.m_expirations.holiday(y1 - 1))), Month(DateAdd(DateInterval.Month, 1, Me.m_expirations.holiday(y1 - 1))), 1)

                End Select
                y1 = y1 + 1
            Loop
        End With
    End Sub
    ' *******************************************************************************************************************
    ' * Return the month number that the seasonality changes                                                            *
    ' *******************************************************************************************************************
    ' * INPUTS: commodity type, wether it returns the real month (default) or just the number                           *
    ' * Return: Number of the month                                                                                     *
    ' * Example If oil and real month Then the month is May                                                             *
    ' * If oil and number of the month Then the month is 5                                                              *
    ' *******************************************************************************************************************
    ' * Market:        All commodities                                                                                  *
    ' * FECHA l:       November 7 2002                                                                                  *
    ' * ORIGINAL:      November 7 2002 (Excel version)                                                                  *
    '  ********************************************************************************************************************

    Public Shared Function seasonset(ByVal type As String, Optional ByVal retvalue As Boolean = True) As Long

        ' Returns the month that opens a new season: 4 for NG and 1 for UL, HU, LSD and HO. With
        ' retvalue False it returns the month just before, 3 or 12. readXcelData uses the default,
        ' and any other code throws.
        Select Case type
            Case Is = "NG"
                If retvalue Then
                    Return 4 ' If retvalue Then 'Return the January number Else Return the January month
                Else
                    Return 3 ' If retvalue Then 'Return the January number Else Return the January month
                End If
            Case "UL", "HU"
                If retvalue Then
                    Return 1 ' If retvalue Then 'January of the next Year Else go to December of this Year
                Else
                    Return 12
                End If
            Case "LSD"
                If retvalue Then
                    Return 1 ' If retvalue Then 'January of the next Year Else go to December of this Year
                Else
                    Return 12
                End If
            Case "HO"
                If retvalue Then
                    Return 1 ' If retvalue Then 'January of the next Year Else go to December of this Year
                Else
                    Return 12
                End If
            Case "CL" ' cl
                Throw New Exception("Options not valid")
            Case Else
                Throw New Exception("Options not valid")
        End Select
    End Function

End Class
