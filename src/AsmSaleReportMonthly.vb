Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Month by month, the product-wise sale of the MSRs under each ASM in asmn (a comma list of
    ''' asmno), at each MSR's monthly share in the parties: the grid of MsrSaleReportMonthly one
    ''' level up. Sales only, as the entry offers no invoice type.
    ''' </summary>
    Public Sub AsmSaleReportMonthly(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal asmn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        SaleReportMonthlyOf(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, New List(Of String)(New String() {"sale"}), "asm.asmname", "asm.asmno", asmn, "Monthly ASM Wise Product Wise Sale Report", LoginOperator, letterformat)
    End Sub
End Class
