' Loads a position book from a late-bound workbook object into the inherited-class field book.
' BookBuild sets the transaction date and its season, then calls readXcelBook, which fills one
' position's intrinsic and hedge values and the contract dates from the "book" sheet and names
' each index. The arrays line up by index, and slot 0 stays empty.
Imports CurveClass.CurveClass

Public Class Positionclass
    Inherits CurveClass.CurveClass

    Public book As BookStruct

#Region "Book"
    Public Sub BookBuild(ByRef model As Object, ByVal tdate As Object, ByVal commoditytype As String, ByVal size As Long)
        '*** fills the model into our objects 
        book.transactiondate = Convert.ToDateTime(tdate)
        ' The season is taken from the month number of the transaction date together with the
        ' commodity type.
        book.season = season(Month(book.transactiondate), commoditytype)
        readXcelBook(model, size)
    End Sub

    ''' <summary>
    ''' size is the highest index of each array, so each column may hold at most size data rows
    ''' below its header.
    ''' </summary>
    Private Sub readXcelBook(ByRef model As Object, ByVal size As Long)
        '*** Intrinsic values
        Dim a As Integer
        a = 1
        ReDim book.positions(0)
        ReDim book.positions(0).Intrinsic(size)
        ReDim book.positions(0).Hedge(size)
        ReDim book.PositionsHeader.ContractDate(size)
        ReDim book.PositionsHeader.name(size)
        ' Columns are read left to right until the first empty header cell; headers are matched in
        ' lower case, and other headers are skipped.
        With model.worksheets("book")
            Dim b As Integer
            Do While Not IsNothing(.cells(1, a).value)
                b = 1
                Select Case LCase(.cells(b, a).value)
                    Case "intrinsic"
                        b = 2
                        Do While Not IsNothing(.cells(b, a).value)
                            ' Row b goes to index b-1, so the first data row, row 2, lands at
                            ' index 1.
                            book.positions(0).Intrinsic(b - 1) = CDbl(.cells(b, a).value)
                            b = b + 1
                        Loop
                    Case "hedges"
                        b = 2
                        Do While Not IsNothing(.cells(b, a).value)
                            book.positions(0).Hedge(b - 1) = CDbl(.cells(b, a).value)
                            b = b + 1
                        Loop
                    Case "contractdate"
                        b = 2
                        Do While Not IsNothing(.cells(b, a).value)
                            book.PositionsHeader.ContractDate(b - 1) = CDate(.cells(b, a).value)
                            b = b + 1
                        Loop
                End Select
                a = a + 1
            Loop
        End With
        'set the name here
        For a = 1 To book.positions(0).Hedge.GetUpperBound(0)
            Select Case a
                Case 1
                    book.PositionsHeader.name(a) = "SPOT"
                Case 2
                    book.PositionsHeader.name(a) = "BALMO"
                Case Else
                    book.PositionsHeader.name(a) = book.PositionsHeader.ContractDate(a).ToString("MMMyyyy")
            End Select

        Next

    End Sub


    Public Structure BookIDStruct
        Dim Spot As String
    End Structure

    Public Structure BookStruct
        Dim PositionsHeader As PosHeaderStruct
        Dim positions() As PositionStruct
        Dim transactiondate As Date
        Dim season As String 'what season is the book transacted in
        Dim seasonnumber As Long
    End Structure

    Public Structure PosHeaderStruct
        Dim name() As String
        Dim ContractDate() As Date
        Dim expirationdate() As Date
        Dim enddate() As Date
    End Structure

    ''' <summary>
    ''' Intrinsic and Hedge line up by index with the header's name and ContractDate arrays.
    ''' </summary>
    Public Structure PositionStruct

        Dim Intrinsic() As Double
        Dim Hedge() As Double

    End Structure
#End Region

End Class
