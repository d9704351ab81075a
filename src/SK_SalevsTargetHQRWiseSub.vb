Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Overall performance of the HQtrs named in P_TPROD1 ('A','B'): one row per HQtr with target,
    ''' primary sale, credit, net sale, deficit / surplus and achievement, then a grand total.
    ''' P_RTYPE 1 reads sales, 2 transfer-outs, 3 both; P_Rate 2 to 7 values sales and credits at that
    ''' product rate instead of the transacted one; P_Prod limits the products to those categories.
    ''' </summary>
    Public Sub SK_SalevsTargetHQRWiseSub(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_Fdt As Object, _
                   ByVal P_Rate As Object, ByVal P_Prod As Object, ByVal P_CntGrp As Object, ByVal P_GrpByCat As Object, _
                   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim objErrLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim HQTRRs As ADODB.Recordset
        Dim prm As New List(Of Object), prodValues As New List(Of Object)
        Dim prodCond As String, rateField As String
        Dim amt() As Double, gAmt(2) As Double
        Dim rowcount As Integer, lasti As Integer, k As Integer

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "|| OVERALL PERFORMANCE HQtr TARGET / SALE ||"
        myform.Label3.Text = "Overall Performance HQtr Target / Sale From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        SK_TgtSaleHeader(myform.MSHFlexGrid1, "HQtr NAME")

        prodCond = SK_ProdCondition(P_Prod, "", prodValues)
        rateField = SK_RateField(P_Rate)

        HQTRRs = AsmOpenStaticRecordset(cn, "Select Districtname, Districtno From District Where Districtname In (" & SK_QuotedListPlaceholders(P_TPROD1, prm) & ") Order By Districtname", prm)
        Do While Not HQTRRs.EOF
            amt = SK_TgtSaleAmounts(cn, "District", HQTRRs.Fields("Districtno").Value, cdt1, cdt2, P_RTYPE, prodCond, prodValues, rateField)
            rowcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcount + 1
            SK_PutTgtSaleRow(myform.MSHFlexGrid1, rowcount, HQTRRs.Fields("Districtname").Value, amt, 0)
            For k = 0 To 2
                gAmt(k) = gAmt(k) + amt(k)
            Next
            lasti = lasti + 1
            HQTRRs.MoveNext()
        Loop
        HQTRRs.Close()

        If lasti > 1 Then
            rowcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcount + 1
            SK_PutTgtSaleRow(myform.MSHFlexGrid1, rowcount, "G TOTAL : ", gAmt, 0)
            myform.MSHFlexGrid1.Row = rowcount
            myform.MSHFlexGrid1.Col = 0
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Show()
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Quantity, amount and amount at P_RateField of one unit between dt1 and dt2, as {qty, amt,
    ''' rate amt}. P_Src is Target, Sale, Transferout, Credit, Inventory or Primary (sales and / or
    ''' transfer-outs by P_RTYPE); P_Level District, Area or Msr says what P_Key is. Amounts are
    ''' quantity * rate less discount (credits: amount less discount); P_RateField empty gives the
    ''' amount again as the third figure.
    ''' </summary>
    Private Function SK_QtyAmt(ByVal cn As ADODB.Connection, ByVal P_Src As String, ByVal P_Level As String, ByVal P_Key As Object, ByVal dt1 As Date, ByVal dt2 As Date, _
                               ByVal P_RTYPE As Object, ByVal P_ProdCond As String, ByVal P_ProdValues As List(Of Object), ByVal P_RateField As String) As Double()
        Dim fig(2) As Double, part() As Double
        Dim k As Integer
        If P_Src = "Primary" Then
            For Each src As String In New String() {"Sale", "Transferout"}
                If (src = "Sale" And Val(P_RTYPE) <> 2) Or (src = "Transferout" And Val(P_RTYPE) <> 1) Then
                    part = SK_QtyAmt(cn, src, P_Level, P_Key, dt1, dt2, P_RTYPE, P_ProdCond, P_ProdValues, P_RateField)
                    For k = 0 To 2
                        fig(k) = fig(k) + part(k)
                    Next
                End If
            Next
            Return fig
        End If

        Dim dt As String = P_Src & "detail"
        Dim keyf As String = "Invno", datef As String = "Invdate", pnof As String = "Pno1"
        Dim amtf As String = dt & ".Quantity * " & dt & ".Rate - " & dt & ".Discount"
        Select Case P_Src
            Case "Target" : keyf = "Targetno" : datef = "Targetmonth" : pnof = "Pno" : amtf = dt & ".Quantity * " & dt & ".Rate"
            Case "Credit" : keyf = "Creditno" : datef = "Creditdate" : amtf = dt & ".Amount - " & dt & ".Discount"
            Case "Inventory" : keyf = "Inventoryno" : datef = "Dateofinventory" : pnof = "Pno" : amtf = dt & ".Quantity * " & dt & ".Rate"
        End Select
        Dim distCol As String = IIf(P_Src = "Target", "Target.Districtno", "Party.Partydistrict")
        Dim cond As String
        Select Case P_Level
            Case "Area" : cond = distCol & " In (Select Districtno From District Where Areano = ?)"
            Case "Msr" : cond = IIf(P_Src = "Target", "Target", "Party") & ".Msrno = ?"
            Case Else : cond = distCol & " = ?"
        End Select
        Dim fromSql As String = "(" & P_Src & " Inner Join " & dt & " On " & P_Src & "." & keyf & " = " & dt & "." & keyf & ")"
        If P_Src <> "Target" Then fromSql = "(" & fromSql & " Inner Join Party On " & P_Src & ".Pcode = Party.Pcode)"
        fromSql = fromSql & " Inner Join Product On " & dt & "." & pnof & " = Product.Pno1"

        Dim prm As New List(Of Object)
        prm.Add(CDbl(P_Key))
        prm.Add(dt1)
        prm.Add(dt2)
        prm.AddRange(P_ProdValues)
        Dim rs As ADODB.Recordset = AsmOpenStaticRecordset(cn, "Select Sum(" & dt & ".Quantity) As Qty, Sum(" & amtf & ") As Amount, Sum(" & IIf(P_RateField = "", amtf, dt & ".Quantity * " & P_RateField) & ") As RAmount From " & fromSql & _
                                                           " Where " & cond & " And " & P_Src & "." & datef & " Between ? And ?" & P_ProdCond, prm)
        k = 0
        For Each f As String In New String() {"Qty", "Amount", "RAmount"}
            If Not IsDBNull(rs.Fields(f).Value) Then fig(k) = CDbl(rs.Fields(f).Value)
            k = k + 1
        Next
        rs.Close()
        Return fig
    End Function

    ''' <summary>
    ''' {target, primary sale, credit} amounts of one unit; sales and credits at P_RateField when one
    ''' is given. Targets keep their own rate.
    ''' </summary>
    Private Function SK_TgtSaleAmounts(ByVal cn As ADODB.Connection, ByVal P_Level As String, ByVal P_Key As Object, ByVal dt1 As Date, ByVal dt2 As Date, _
                                       ByVal P_RTYPE As Object, ByVal P_ProdCond As String, ByVal P_ProdValues As List(Of Object), ByVal P_RateField As String) As Double()
        Dim k As Integer = IIf(P_RateField = "", 1, 2)
        Return New Double() {SK_QtyAmt(cn, "Target", P_Level, P_Key, dt1, dt2, P_RTYPE, P_ProdCond, P_ProdValues, "")(1), _
                             SK_QtyAmt(cn, "Primary", P_Level, P_Key, dt1, dt2, P_RTYPE, P_ProdCond, P_ProdValues, P_RateField)(k), _
                             SK_QtyAmt(cn, "Credit", P_Level, P_Key, dt1, dt2, P_RTYPE, P_ProdCond, P_ProdValues, P_RateField)(k)}
    End Function

    ''' <summary>
    ''' Row 0 of the target / sale grid: the caption, then TARGET, PRY SALE, CREDIT, NET SALE,
    ''' DEF / SUR and ACH %. Row 1 stays blank.
    ''' </summary>
    Private Sub SK_TgtSaleHeader(ByVal grid As Object, ByVal P_Caption As String)
        Dim heads() As String = {P_Caption, "TARGET", "PRY SALE", "CREDIT", "NET SALE", "DEF / SUR", "ACH %"}
        grid.Clear()
        grid.Rows = 2
        grid.set_Cols(7)
        For c As Integer = 0 To 6
            grid.set_TextMatrix(0, c, heads(c))
            grid.set_ColWidth(c, IIf(c = 0, 3000, 1500))
            grid.set_ColAlignment(c, IIf(c = 0, 1, 7))
            grid.set_ColAlignmentFixed(c, IIf(c = 0, 1, 7))
        Next
    End Sub

    ''' <summary>
    ''' Fills row IRow from {target, sale, credit}: net sale is sale less credit, deficit / surplus is
    ''' net sale less target, and achievement is net sale over target (0 unless both are positive).
    ''' P_Round 1 shows the amounts in whole rupees.
    ''' </summary>
    Private Sub SK_PutTgtSaleRow(ByVal grid As Object, ByVal IRow As Integer, ByVal P_Label As String, ByVal amt() As Double, ByVal P_Round As Object)
        Dim netAmt As Double = amt(1) - amt(2)
        Dim cells() As Double = {amt(0), amt(1), amt(2), netAmt, netAmt - amt(0), 0}
        If amt(0) > 0 And netAmt > 0 Then cells(5) = netAmt / amt(0) * 100
        grid.set_TextMatrix(IRow, 0, P_Label)
        For c As Integer = 0 To 5
            If Val(P_Round) = 1 And c < 5 Then
                grid.set_TextMatrix(IRow, c + 1, Math.Round(cells(c)))
            Else
                grid.set_TextMatrix(IRow, c + 1, Format(cells(c), "########0.00"))
            End If
        Next
    End Sub

    ''' <summary>
    ''' " And ..." limiting Product to the category numbers in P_Category (4,7) and the groups in
    ''' P_Groups ('A','B'); either may be empty. The values are appended to values.
    ''' </summary>
    Private Function SK_ProdCondition(ByVal P_Category As Object, ByVal P_Groups As Object, ByVal values As List(Of Object)) As String
        Dim cond As String = ""
        If Trim(P_Category & "") <> "" Then cond = " And Product.Pno1 In (Select Pno1 From LevelProducts Where Levelno In (" & AsmInListPlaceholders(P_Category, values) & "))"
        If Trim(P_Groups & "") <> "" Then cond = cond & " And Product.Groupname In (" & SK_QuotedListPlaceholders(P_Groups, values) & ")"
        Return cond
    End Function

    ''' <summary>
    ''' Turns a quoted list such as 'A','B' into "?, ?" and appends A and B to values.
    ''' </summary>
    Private Function SK_QuotedListPlaceholders(ByVal list As Object, ByVal values As List(Of Object)) As String
        Dim marks As New List(Of String)
        Dim s As String = Trim(list & "")
        If s.Length > 1 AndAlso s.StartsWith("'") AndAlso s.EndsWith("'") Then s = s.Substring(1, s.Length - 2)
        For Each item As String In Split(s, "','")
            values.Add(item)
            marks.Add("?")
        Next
        Return String.Join(", ", marks.ToArray())
    End Function

    ''' <summary>
    ''' The product rate column of a rate choice of the selection dialog: 2 purchase, 3 sale, 4 MSR,
    ''' 5 institution, 6 trade, 7 MRP; any other choice means the transacted rate ("").
    ''' </summary>
    Private Function SK_RateField(ByVal P_Choice As Object) As String
        Select Case Val(P_Choice & "")
            Case 2 : Return "Product.Purchaserate"
            Case 3 : Return "Product.Salerate"
            Case 4 : Return "Product.Msrrate"
            Case 5 : Return "Product.Instrate"
            Case 6 : Return "Product.Traderate"
            Case 7 : Return "Product.Mrp"
        End Select
        Return ""
    End Function

End Class
