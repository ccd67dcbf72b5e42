' Stand-in for Excel, the host program, which can't be had here: a plain workbook object model
' with the members that Storage, CurveClass and PositionClass call late-bound. A workbook is a
' folder: one CSV file per sheet, named after the sheet, and names.csv (sheet, name, address).
' Numbers read as Double, yyyy-MM-dd as Date, TRUE/FALSE as Boolean, other text as String; an
' empty cell's Value is Nothing. Sheet and range names match without regard to case, and a name
' belongs to its sheet. A sheet or name that isn't there is an error, as in Excel. Formatting
' (fonts, number formats, wrapping, column widths) is accepted and not kept.
Namespace Excel
    Public Class Workbook
        Private ReadOnly sheets As New Dictionary(Of String, Worksheet)(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Property Application As Application
        ''' <summary>
        ''' Only stored: no values are rounded here, whereas Excel, with this set, keeps each
        ''' constant at the precision its number format shows.
        ''' </summary>
        Public Property PrecisionAsDisplayed As Boolean
        Friend activeSheet As Worksheet

        Public Sub New()
            Application = New Application(Me)
        End Sub

        Public Shared Function Open(ByVal folder As String) As Workbook
            Dim book As New Workbook
            For Each file As String In IO.Directory.GetFiles(folder, "*.csv")
                Dim name As String = IO.Path.GetFileNameWithoutExtension(file)
                If name <> "names" Then
                    Dim sheet As New Worksheet(book, name)
                    book.sheets(name) = sheet
                    Dim rows As List(Of String()) = ReadCsv(file)
                    For r As Integer = 0 To rows.Count - 1
                        For c As Integer = 0 To rows(r).Length - 1
                            If rows(r)(c) <> "" Then sheet.cellvalues((r + 1, c + 1)) = Parse(rows(r)(c))
                        Next
                    Next
                End If
            Next
            For Each row As String() In ReadCsv(IO.Path.Combine(folder, "names.csv"))
                book.Worksheets(row(0)).names(row(1)) = row(2)
            Next
            Return book
        End Function

        Public Function Worksheets(ByVal name As String) As Worksheet
            If Not sheets.ContainsKey(name) Then Throw New ArgumentException("Worksheet '" & name & "' isn't there.")
            Return sheets(name)
        End Function

        ''' <summary>Writes the workbook's layout into the folder named file.</summary>
        Public Sub SaveCopyAs(ByVal file As String)
            IO.Directory.CreateDirectory(file)
            Dim names As New Text.StringBuilder
            For Each sheet As Worksheet In sheets.Values
                Dim last As Range = sheet.Cells(1, 1).SpecialCells(11)
                Dim content As New Text.StringBuilder
                For r As Integer = 1 To last.row
                    Dim fields As New List(Of String)
                    For c As Integer = 1 To last.column
                        fields.Add(Format(sheet.Cells(r, c).Value))
                    Next
                    content.Append(String.Join(",", fields)).Append(vbLf)
                Next
                IO.File.WriteAllText(IO.Path.Combine(file, sheet.Name & ".csv"), content.ToString())
                For Each entry In sheet.names
                    names.Append(String.Join(",", {Format(sheet.Name), Format(entry.Key), Format(entry.Value)})).Append(vbLf)
                Next
            Next
            IO.File.WriteAllText(IO.Path.Combine(file, "names.csv"), names.ToString())
        End Sub

        Private Shared Function Parse(ByVal text As String) As Object
            Dim number As Double, day As Date
            If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then Return number
            If Date.TryParseExact(text, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, day) Then Return day
            If text.ToUpperInvariant() = "TRUE" Then Return True
            If text.ToUpperInvariant() = "FALSE" Then Return False
            Return text
        End Function

        Private Shared Function Format(ByVal value As Object) As String
            Dim text As String
            If value Is Nothing Then
                Return ""
            ElseIf TypeOf value Is Date Then
                text = CDate(value).ToString("yyyy-MM-dd")
            ElseIf TypeOf value Is Boolean Then
                text = If(CBool(value), "TRUE", "FALSE")
            Else
                text = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            End If
            If text.IndexOfAny({","c, """"c, ControlChars.Lf, ControlChars.Cr}) >= 0 Then text = """" & text.Replace("""", """""") & """"
            Return text
        End Function

        Private Shared Function ReadCsv(ByVal file As String) As List(Of String())
            Dim rows As New List(Of String())
            For Each line As String In IO.File.ReadAllLines(file)
                Dim fields As New List(Of String), field As New Text.StringBuilder, quoted As Boolean
                For i As Integer = 0 To line.Length - 1
                    Dim ch As Char = line(i)
                    If quoted Then
                        If ch = """"c AndAlso i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                            field.Append(ch)
                            i += 1
                        ElseIf ch = """"c Then
                            quoted = False
                        Else
                            field.Append(ch)
                        End If
                    ElseIf ch = """"c Then
                        quoted = True
                    ElseIf ch = ","c Then
                        fields.Add(field.ToString())
                        field.Clear()
                    Else
                        field.Append(ch)
                    End If
                Next
                fields.Add(field.ToString())
                rows.Add(fields.ToArray())
            Next
            Return rows
        End Function
    End Class

    Public Class Application
        Private ReadOnly book As Workbook
        Public Property DisplayAlerts As Boolean = True
        Public Property StatusBar As Object

        Friend Sub New(ByVal book As Workbook)
            Me.book = book
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return book
            End Get
        End Property

        Public Sub Calculate()
        End Sub

        Public Function Worksheets(ByVal name As String) As Worksheet
            Return book.Worksheets(name)
        End Function

        Public Function Range(ByVal cell1 As Object, Optional ByVal cell2 As Object = Nothing) As Range
            ' activeSheet stays Nothing until some sheet's Activate has run, so this call, and
            ' also Cells, Selection and ActiveCell, fails with a NullReferenceException before
            ' then, while Excel always has an active sheet.
            Return book.activeSheet.Range(cell1, cell2)
        End Function

        Public Function Cells(ByVal row As Long, ByVal column As Long) As Range
            Return book.activeSheet.Cells(row, column)
        End Function

        Public ReadOnly Property Selection As Range
            Get
                Return book.activeSheet.selected
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                Return book.activeSheet.selected.Cells(1, 1)
            End Get
        End Property
    End Class

    Public Class Worksheet
        Public Const MAXROW As Integer = 1048576
        Public Const MAXCOLUMN As Integer = 16384
        Private ReadOnly book As Workbook
        Public ReadOnly Property Name As String
        Friend ReadOnly cellvalues As New Dictionary(Of (Integer, Integer), Object)
        Friend ReadOnly names As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend selected As Range

        Friend Sub New(ByVal book As Workbook, ByVal name As String)
            Me.book = book
            Me.Name = name
            selected = Cells(1, 1)
        End Sub

        Public Sub Activate()
            book.activeSheet = Me
        End Sub

        Public Function Cells(ByVal row As Long, ByVal column As Long) As Range
            Return New Range(Me, CInt(row), CInt(column), CInt(row), CInt(column))
        End Function

        ''' <summary>A range by name or address ("D3", "$A$1:$B$2"), or the rectangle spanning two.</summary>
        Public Function Range(ByVal cell1 As Object, Optional ByVal cell2 As Object = Nothing) As Range
            Dim first As Range = If(TypeOf cell1 Is Range, CType(cell1, Range), Lookup(CStr(cell1)))
            If cell2 Is Nothing Then Return first
            Dim second As Range = If(TypeOf cell2 Is Range, CType(cell2, Range), Lookup(CStr(cell2)))
            Return New Range(Me, Math.Min(first.row, second.row), Math.Min(first.column, second.column),
                             Math.Max(first.lastrow, second.lastrow), Math.Max(first.lastcolumn, second.lastcolumn))
        End Function

        Private Function Lookup(ByVal reference As String) As Range
            If names.ContainsKey(reference) Then Return Lookup(names(reference))
            Dim corners As String() = reference.Replace("$", "").Split(":"c)
            Dim match = Text.RegularExpressions.Regex.Match(corners(0), "^([A-Za-z]{1,3})([0-9]+)$")
            If Not match.Success Then Throw New ArgumentException("Range '" & reference & "' isn't there on " & Name & ".")
            Dim column As Integer = 0
            For Each ch As Char In match.Groups(1).Value.ToUpperInvariant()
                column = column * 26 + (AscW(ch) - 64)
            Next
            Dim cell As Range = Cells(CInt(match.Groups(2).Value), column)
            If corners.Length = 1 Then Return cell
            Return Range(cell, corners(1))
        End Function
    End Class

    Public Class Range
        Private ReadOnly sheet As Worksheet
        Friend ReadOnly row, column, lastrow, lastcolumn As Integer
        Public ReadOnly Property Font As New Font
        Public Property NumberFormat As Object
        Public Property WrapText As Object

        Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal column As Integer, ByVal lastrow As Integer, ByVal lastcolumn As Integer)
            If row < 1 Or column < 1 Or lastrow > Worksheet.MAXROW Or lastcolumn > Worksheet.MAXCOLUMN Then Throw New ArgumentException("The range leaves the sheet " & sheet.Name & ".")
            Me.sheet = sheet
            Me.row = row
            Me.column = column
            Me.lastrow = lastrow
            Me.lastcolumn = lastcolumn
        End Sub

        ''' <summary>The first cell's value; setting it sets every cell of the range.</summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                sheet.cellvalues.TryGetValue((row, column), v)
                Return v
            End Get
            Set(ByVal v As Object)
                ' An array given as v is stored whole in every cell, while Excel spreads an array
                ' of matching shape over the cells, one element each.
                For r As Integer = row To lastrow
                    For c As Integer = column To lastcolumn
                        If v Is Nothing Then sheet.cellvalues.Remove((r, c)) Else sheet.cellvalues((r, c)) = v
                    Next
                Next
            End Set
        End Property

        Public Function Cells(ByVal r As Long, ByVal c As Long) As Range
            Return sheet.Cells(row + r - 1, column + c - 1)
        End Function

        Public Function Offset(ByVal r As Long, ByVal c As Long) As Range
            Return New Range(sheet, CInt(row + r), CInt(column + c), CInt(lastrow + r), CInt(lastcolumn + c))
        End Function

        Public ReadOnly Property Address As String
            Get
                Dim text As String = CellAddress(row, column)
                If lastrow <> row Or lastcolumn <> column Then text &= ":" & CellAddress(lastrow, lastcolumn)
                Return text
            End Get
        End Property

        Private Shared Function CellAddress(ByVal r As Integer, ByVal c As Integer) As String
            Dim letters As String = ""
            While c > 0
                letters = ChrW(65 + (c - 1) Mod 26) & letters
                c = (c - 1) \ 26
            End While
            Return "$" & letters & "$" & r
        End Function

        Public ReadOnly Property Rows As Range
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Empty, as column widths and row heights aren't kept; Excel resizes the columns or rows
        ''' to fit their content.
        ''' </summary>
        Public Sub AutoFit()
        End Sub

        Public Sub [Select]()
            sheet.selected = Me
        End Sub

        Public Sub ClearContents()
            For Each key In sheet.cellvalues.Keys.ToList()
                If key.Item1 >= row And key.Item1 <= lastrow And key.Item2 >= column And key.Item2 <= lastcolumn Then sheet.cellvalues.Remove(key)
            Next
        End Sub

        ''' <summary>xlLastCell (11): the sheet's last used row and column.</summary>
        Public Function SpecialCells(ByVal type As Long) As Range
            ' The type argument is ignored, so every kind of special cell gives the sheet's last
            ' used cell; Excel gives other cells for other types, such as the blanks or the
            ' constants.
            Dim r As Integer = 1, c As Integer = 1
            For Each key In sheet.cellvalues.Keys
                r = Math.Max(r, key.Item1)
                c = Math.Max(c, key.Item2)
            Next
            Return sheet.Cells(r, c)
        End Function

        ''' <summary>
        ''' xlDown (-4121) or xlToRight (-4161) from the first cell: to the end of a filled block,
        ''' else to the next filled cell, else to the sheet's edge.
        ''' </summary>
        Public Function [End](ByVal direction As Long) As Range
            ' Any direction other than xlDown is taken as xlToRight, so xlUp and xlToLeft also
            ' move down or right, unlike Excel.
            Dim down As Boolean = (direction = -4121)
            Dim filled = Function(i As Integer) sheet.cellvalues.ContainsKey(If(down, (i, column), (row, i)))
            Dim at As Integer = If(down, row, column), edge As Integer = If(down, Worksheet.MAXROW, Worksheet.MAXCOLUMN)
            If filled(at) And at < edge AndAlso filled(at + 1) Then
                While at < edge AndAlso filled(at + 1)
                    at += 1
                End While
            Else
                Dim after = sheet.cellvalues.Keys.Where(Function(k) If(down, k.Item2 = column And k.Item1 > at, k.Item1 = row And k.Item2 > at)).Select(Function(k) If(down, k.Item1, k.Item2))
                at = If(after.Any(), after.Min(), edge)
            End If
            Return If(down, sheet.Cells(at, column), sheet.Cells(row, at))
        End Function
    End Class

    Public Class Font
        Public Property Bold As Object
        Public Property Name As Object
        Public Property Size As Object
    End Class
End Namespace
