Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' StateProdCompReport one level down: one row per product and, for every area of the states in
    ''' P_TPROD1 (a comma list of state numbers, named in P_TPROD2), a quantity and an amount column of
    ''' sales and transfer-outs less credit notes.
    ''' </summary>
    Public Sub AreaProdCompReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ProdCompByLevel(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Sales Report Of Area Comparison", "Comparison Of Areas (" & P_TPROD2 & ")",
                        "select area.areano, area.areaname from area where stateno in ({0}) order by area.areaname", P_TPROD1,
                        "in (select party.pcode from party where partydistrict in (select district.districtno from district where areano = ?))", 3, 0, 0, 1, 0, LoginOperator, letterformat)
    End Sub
End Class
