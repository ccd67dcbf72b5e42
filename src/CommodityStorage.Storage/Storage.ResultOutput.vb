' Writes the storage valuation results into a spreadsheet workbook, reached by late-bound calls on
' the model object. For each curve point it takes the contract date and the negated intrinsic
' position of the first position set and writes them to three sheets. It then fills named ranges
' on the value sheet with summary statistics, both whole and per unit. m_position, m_value,
' storage_dynamic and storage_static must all be filled before this runs.
Imports System.Math
Imports PositionClass
Imports CurveClass
Imports Statistics

Partial Public Class Storage


#Region "output"
    Private Sub outputResults(ByRef model As Object)
        Dim l As Integer
        ' Curve points are indexed from 1. Point l goes to column l+1 on the first sheet, so point
        ' 1 lands in column 2. On the combined sheet it goes one column further right.
        For l = 1 To storage_dynamic.CurveSize
            With model.worksheets("Data Output")
                With .cells(3, l + 1)
                    .value = m_position(0).PositionsHeader.ContractDate(l).ToShortDateString
                    .numberformat = "m/d/yyyy"
                    .font.bold = True
                    .font.name = "Arial"
                    .font.size = 14
                    .Columns.AutoFit()
                End With

                With .cells(4, l + 1)
                    ' The sign of the intrinsic position is flipped before output, so an intrinsic
                    ' of -500 is shown as 500.
                    .value = Convert.ToString(-(m_position(0).positions(0).intrinsic(l)))
                    .font.size = 14
                    .NumberFormat = "#,##0.00"
                End With

            End With

            With model.worksheets("Data Output Combined")
                With .cells(3, l + 2)
                    .value = m_position(0).PositionsHeader.ContractDate(l).ToShortDateString
                    .numberformat = "m/d/yyyy"
                    .font.bold = True
                    .font.name = "Arial"
                    .font.size = 14
                    .Columns.AutoFit()
                End With

                With .cells(4, l + 2)
                    .value = Convert.ToString(-(m_position(0).positions(0).intrinsic(l)))
                    .font.size = 14
                    .NumberFormat = "#,##0.00"
                End With
            End With

            With model.worksheets("book")
                ' The book sheet lists the same values down rows instead of across columns, so
                ' point 1 goes to row 2 of column 3.
                .cells(l + 1, 3).value = Convert.ToString(-(m_position(0).positions(0).intrinsic(l)))
            End With

        Next l


        With model.worksheets("Value Output")


            ' Each total adds the constant intrinsic value to an extrinsic statistic. The standard
            ' deviation gets nothing added, because a constant shift does not change spread.
            .range("TotalValueMEAN").value = Me.m_value.s_extrinsic.extrinsicMean + Me.m_value.s_intrinsic
            .range("TotalValueSTD").value = Me.m_value.s_extrinsic.extrinsicSTDDEV
            .range("TotalValueMAX").value = Me.m_value.s_extrinsic.extrinsicMAX + Me.m_value.s_intrinsic
            .range("TotalValueMIN").value = Me.m_value.s_extrinsic.extrinsicMIN + Me.m_value.s_intrinsic


            .range("EXTRINSICMEAN").value = Me.m_value.s_extrinsic.extrinsicMean
            .range("EXTRINSICSTD").value = Me.m_value.s_extrinsic.extrinsicSTDDEV
            .range("EXTRINSICMAX").value = Me.m_value.s_extrinsic.extrinsicMAX
            .range("EXTRINSICMIN").value = Me.m_value.s_extrinsic.extrinsicMIN


            .range("INTRINSICMEAN").value = Me.m_value.s_intrinsic

            ' Per-unit figures divide by contractsize and then by MSQ. For example, 1,000,000 /
            ' 10,000 / 50 = 2.
            .range("INTRINSICMEANMMBTU").value = Me.m_value.s_intrinsic / Me.storage_static.contractsize / Me.storage_static.MSQ

            .range("TotalValueMEANMMBTU").value = (Me.m_value.s_extrinsic.extrinsicMean + Me.m_value.s_intrinsic) / Me.storage_static.contractsize / Me.storage_static.MSQ
            .range("TotalValueSTDMMBTU").value = Me.m_value.s_extrinsic.extrinsicSTDDEV / Me.storage_static.contractsize / Me.storage_static.MSQ
            .range("TotalValueMAXMMBTU").value = (Me.m_value.s_extrinsic.extrinsicMAX + Me.m_value.s_intrinsic) / Me.storage_static.contractsize / Me.storage_static.MSQ
            .range("TotalValueMINMMBTU").value = (Me.m_value.s_extrinsic.extrinsicMIN + Me.m_value.s_intrinsic) / Me.storage_static.contractsize / Me.storage_static.MSQ


            .range("EXTRINSICMEANMMBTU").value = Me.m_value.s_extrinsic.extrinsicMean / Me.storage_static.contractsize / Me.storage_static.MSQ
            .range("EXTRINSICSTDMMBTU").value = Me.m_value.s_extrinsic.extrinsicSTDDEV / Me.storage_static.contractsize / Me.storage_static.MSQ
            .range("EXTRINSICMAXMMBTU").value = Me.m_value.s_extrinsic.extrinsicMAX / Me.storage_static.contractsize / Me.storage_static.MSQ
            .range("EXTRINSICMINMMBTU").value = Me.m_value.s_extrinsic.extrinsicMIN / Me.storage_static.contractsize / Me.storage_static.MSQ

        End With

    End Sub

#End Region

End Class
