Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Party-wise inventory report: for each ticked party (P_PartyArr holds the party codes by
    ''' selection row) one block of product rows with the twelve monthly columns of
    ''' SK_InvHQRPartyReport, a party total and a grand total. With P_Pattern "Combined" the
    ''' products of all parties in P_Party are summed into one block. P_HQ holds the districts the
    ''' parties were chosen from.
    ''' </summary>
    Public Sub SK_InvPartyReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_HQ As Object, ByVal P_RTYPE As Object, ByVal P_Party As Object, ByVal P_Pattern As Object, ByVal P_PartyArr As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        SK_InvByLevel(myform, constring, cdt1, cdt2, P_RTYPE, "Party Wise Inventory Report", "PARTY / PRODUCT", "Party.Pcode", P_Party, P_Pattern, P_PartyArr,
                      Function(con As ADODB.Connection, i As Integer)
                          Dim rs As ADODB.Recordset = AsmOpenStaticRecordset(con, "Select Party.Pname From Party Where Party.Pcode = ?", New List(Of Object)(New Object() {Val(P_PartyArr(i))}))
                          Dim name As Object = rs.Fields("Pname").Value
                          rs.Close()
                          Return name
                      End Function, "PARTY TOTAL : ", LoginOperator, letterformat)
    End Sub
End Class
