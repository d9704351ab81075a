Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Product-wise sale of the MSRs under the DSMs in msrn (a comma list of dsmno): the grid of
    ''' AsmSaleReportProd two levels up, through rsm.dsmno and asm.rsmno.
    ''' </summary>
    Public Sub DsmSaleReportProd(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        SaleReportProdOfMsrs(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Product Wise Dsm Wise Sale Report", "select asm.asmno from asm where asm.rsmno in (select rsm.rsmno from rsm where rsm.dsmno in ({0}))", msrn, LoginOperator, letterformat)
    End Sub
End Class
