' Empties the result areas of several output worksheets in the workbook reached through
' model.application, so a new run starts without values left from an earlier one. Each clear
' activates a sheet, selects from a fixed starting cell out to an end cell, and clears that
' selection. Because every step acts on the active sheet and its current selection, the order of
' activate, select and clear matters. Only contents are removed; formatting stays.
Imports System.Math

Partial Public Class Storage

    Private Sub outputclearResults(ByRef model As Object)
        'also deleting all the things from before.
        model.application.worksheets("Data Output").Activate()
        ' The end cells come from extending the sheet's current selection down and right. So the
        ' block cleared beyond D3 depends on what was selected when the sheet was activated.
        model.application.Range("d3:" & model.application.selection.End(xldown).address, model.application.Selection.End(xltoright)).Select()
        model.application.Selection.ClearContents()
        model.application.Range("a6").Select()
        ' SpecialCells(xllastcell) gives the last used cell. This clears everything from A6 down
        ' and right, including rows left by a longer earlier run.
        model.application.Range("a6", model.application.activecell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        model.application.worksheets("Data Output Combined").Activate()
        model.application.Range("d3:" & model.application.selection.End(xldown).address, model.application.Selection.End(xltoright)).Select()
        model.application.Selection.ClearContents()
        model.application.Range("a6").Select()
        model.application.Range("a6", model.application.activecell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        model.application.Worksheets("physical Output").Activate()
        model.application.Range("volumearray").Select()
        ' The name volumearray must resolve while this sheet is active, or the select fails.
        model.application.Range("volumearray", model.application.ActiveCell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        model.application.Worksheets("positions").Activate()
        model.application.Cells(2, 1).Select()
        ' Row 1 of positions is kept. The three delta sheets below are cleared from A1.
        model.application.Range(model.application.Cells(2, 1), model.application.ActiveCell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        model.application.Worksheets("Delta Price Bounds").Activate()
        model.application.Range("a1").Select()
        model.application.Range("a1", model.application.activecell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        model.application.Worksheets("Delta Summary").Activate()
        model.application.Range("a1").Select()
        model.application.Range("a1", model.application.activecell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        model.application.Worksheets("Monthly Delta").Activate()
        model.application.Range("a1").Select()
        model.application.Range("a1", model.application.activecell.SpecialCells(xllastcell)).Select()
        model.application.Selection.ClearContents()
        ' Leaves Main as the active sheet when clearing finishes.
        model.application.Worksheets("Main").Activate()
    End Sub
End Class
