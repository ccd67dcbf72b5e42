' Does Excel's part: opens the workbook folder named on the command line with the Excel stand-in
' and hands it to Storage.Main, which writes its results into the workbook's data folder.
Module Program
    Sub Main(ByVal args As String())
        Dim workbook As Excel.Workbook = Excel.Workbook.Open(args(0))
        Dim storage As New CommodityStorage.Storage.Storage
        storage.Main(workbook)
    End Sub
End Module
