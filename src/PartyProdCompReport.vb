Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' StateProdCompReport one level down: one row per product and, for every party of the head
    ''' quarters in P_TPROD1 (a comma list of district numbers), a quantity and an amount column.
    ''' P_RTYPE 1 reads sales, 2 transfer-outs and 3 both; credit notes are taken off. P_LESS percent
    ''' is taken off the sale amount, and P_FREE 1 counts the free quantity too.
    ''' </summary>
    Public Sub PartyProdCompReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_LESS As Object, ByVal P_FREE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ProdCompByLevel(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Sales Report By Party Comparison From Head Qtr.", "Comparison Of Parties",
                        "select party.pcode, party.pname from party where partydistrict in ({0}) order by party.pname", P_TPROD1,
                        "= ?", P_RTYPE, P_FREE, 0, 1, P_LESS, LoginOperator, letterformat)
    End Sub
End Class
