Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Target achievement by area for the areas named in P_TPROD1 ('A','B'): one row per area with
    ''' target, primary sale, credit, net sale, deficit / surplus and achievement, then a grand total.
    ''' P_RTYPE 1 reads sales, 2 transfer-outs, 3 both; P_Prod limits the products to those
    ''' categories.
    ''' </summary>
    Public Sub AreaWiseSalevsTarget(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_Heading As Object, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_Prod As Object, _
                   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped, so a failed open or query leaves the grid with
        ' whatever rows were already written.
        On Error Resume Next
        Dim oError As New clsPmsErrorLog
        Dim Ocn As New ADODB.Connection
        Ocn.Open(constring)
        Dim RSTYPE1 As ADODB.Recordset
        ' prm collects the bound values for the area-name list and prodValues those for the
        ' product condition; each stays in the order of its "?" markers.
        Dim prm As New List(Of Object), prodValues As New List(Of Object)
        Dim prodCond As String
        Dim amt() As Double, gAmt(2) As Double
        Dim CNT As Integer, A1 As Integer, k As Integer

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "|| TARGET ACHIEVEMENT REPORT AREA WISE ||"
        myform.Label3.Text = "Target Achievement Report Area Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        SK_TgtSaleHeader(myform.MSHFlexGrid1, "AREA NAME")
        prodCond = SK_ProdCondition(P_Prod, "", prodValues)

        ' AsmOpenStaticRecordset binds prm by position, one marker per non-blank name in P_TPROD1.
        RSTYPE1 = AsmOpenStaticRecordset(Ocn, "Select Areaname, Areano From Area Where Areaname In (" & SK_QuotedListPlaceholders(P_TPROD1, prm) & ") Order By Areaname", prm)
        Do Until RSTYPE1.EOF
            amt = SK_TgtSaleAmounts(Ocn, "Area", RSTYPE1.Fields("Areano").Value, cdt1, cdt2, P_RTYPE, prodCond, prodValues, "")
            ' The grid grows by one row and the new row's index is the old row count, so each area
            ' lands on the next free row.
            CNT = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = CNT + 1
            SK_PutTgtSaleRow(myform.MSHFlexGrid1, CNT, RSTYPE1.Fields("Areaname").Value, amt, 0)
            ' Only the first three amounts are summed into gAmt, so the grand-total row is built
            ' from those three sums.
            For k = 0 To 2
                gAmt(k) = gAmt(k) + amt(k)
            Next
            A1 = A1 + 1
            RSTYPE1.MoveNext()
        Loop
        RSTYPE1.Close()

        ' A grand total is written only when two or more areas were found; a single area gets no
        ' total row.
        If A1 > 1 Then
            CNT = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = CNT + 1
            SK_PutTgtSaleRow(myform.MSHFlexGrid1, CNT, "G TOTAL : ", gAmt, 0)
            myform.MSHFlexGrid1.Row = CNT
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Show()
        ' The log receives only the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Ocn.Close()
        GC.Collect()
    End Sub

End Class
