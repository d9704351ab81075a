Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Math

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds the same invoice × product ledger, but it filters on district numbers in P_TPROD1
    ''' rather than areas. ProductLedgerByInvoiceHead_MAIN calls it with p_Dt1 and p_Dt2 already
    ''' formatted as MM/dd/yyyy, the chosen district list, and the batch-detail tick as BTYPE. It
    ''' adds a progress window, yellow totals, type-prefixed invoice numbers and a user-log entry.
    ''' </summary>
    Public Sub ProductLedgerByInvoiceHead(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As Object, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal BTYPE As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped, so a missing value leaves its cell empty rather than
        ' ending the report.
        On Error Resume Next
        Dim Obj As New clsPmsErrorLog
        Dim Cn As ADODB.Connection = New ADODB.Connection
        Cn.Open(constring)
        Dim Index, ProcessId As Integer
        Dim Rs2, Rs1, Rs5, Rs7 As ADODB.Recordset
        Dim Lcntr As Integer
        Dim Lstr, ProgMsg, ProgTitle As String
        Dim TC1, C, p, K, X, K1, PQuantity, VQuantity, Insert As Integer
        Dim D, D1, P1, T, T1, K4, K5, Tot1 As Double
        Dim R, r1 As Integer
        Dim MClose, MSales, MPurch, Tq1, Tq2, Tr1, Tr2, Qty2, Qty3, Tqty1, Tqty2, Tval1 As Double
        Dim K3 As Double
        Dim ColNo As Integer
        Dim Thead As String, HeadType As Integer
        Dim C1, R3, Movable As Integer
        Dim Q1, Q2, Q3 As Double
        Dim ALine As Long
        Dim Ats1, Ats2, Q8, Q9, Q7 As Double
        Dim ProductArray() As String
        Dim Qty() As Integer
        Dim Qty1() As Double
        Rs2 = New ADODB.Recordset
        Rs1 = New ADODB.Recordset
        Rs5 = New ADODB.Recordset
        Rs7 = New ADODB.Recordset
        Index = 0
        Lstr = ""
        ' This lists the distinct products sold in the range to parties in the given districts.
        ' The WHERE test on SALE and DISTRICT columns drops the rows that the LEFT JOINs kept
        ' unmatched.
        Lstr = "SELECT DISTINCT PRODUCT.pno1 FROM (((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.pno1=product.pno1) LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND DISTRICT.DISTRICTNO IN (" & P_TPROD1 & ") ORDER BY product.pno1"
        Rs2 = Nothing
        Rs2 = New ADODB.Recordset
        Rs2.Open(Lstr, Cn, CursorTypeEnum.adOpenStatic)
        If Rs2.RecordCount > 0 Then
            Rs2.MoveFirst()
        End If
        ' The party name comes from the join, so no per-invoice lookup is needed.
        Lstr = "select sale.*,PARTY.PNAME from (sale LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PARTY.PARTYDISTRICT IN (" & P_TPROD1 & ") order by invno"
        Rs1 = Nothing
        Rs1 = New ADODB.Recordset
        Rs1.Open(Lstr, Cn, CursorTypeEnum.adOpenStatic)
        TC1 = Rs1.RecordCount
        ' The highest matching pno1 is used only to size Qty.
        Lstr = "SELECT MAX(PRODUCT.PNO1) AS PQ FROM (((PRODUCT LEFT JOIN SALEDETAIL ON SALEDETAIL.pno1=product.pno1) LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN PARTY ON PARTY.PCODE=SALE.PCODE) LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND DISTRICT.DISTRICTNO IN (" & P_TPROD1 & ") "
        Rs7 = Nothing
        Rs7 = New ADODB.Recordset
        Rs7.Open(Lstr, Cn, CursorTypeEnum.adOpenStatic)
        ' P1 is the product count + 5. For example, 12 products give P1 = 17 and a grid of 16
        ' columns, which is 4 fixed plus 12 products.
        P1 = Rs2.RecordCount + 5
        ReDim ProductArray(P1 + 1)
        ' Qty maps pno1 to a column index. It is sized to the larger of P1 + 200 and the max pno1,
        ' so any product number found stays in range. Val of the value with "" appended turns a
        ' null maximum into 0. For example, a max pno1 of 900 with P1 of 17 gives bounds 0..900.
        ReDim Qty(Max(P1 + 200, Val(Rs7.Fields("PQ").Value & "")))
        ' Qty1 holds the column totals, indexed by column index.
        ReDim Qty1(P1 + 1)
        For C = 1 To P1 + 1
            Qty1(C) = 0
        Next
        If Not IsNothing(Rs7) Then
            If Rs7.State = 1 Then Rs7.Close()
            Rs7 = Nothing
        End If
        myform.Show()
        myform.MSHFlexGrid1.Rows = 2
        ' P1 - 1 is four fixed columns plus one per product.
        myform.MSHFlexGrid1.Cols = P1 - 1
        myform.MSHFlexGrid1.fixedrows = 1
        Index = 1
        ProductArray(Index) = " INV NO"
        myform.MSHFlexGrid1.ColWidth(Index - 1) = 1500
        myform.MSHFlexGrid1.ColAlignment(Index - 1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(Index - 1) = 1
        Index = Index + 1
        ProductArray(Index) = "INV DATE"
        myform.MSHFlexGrid1.ColWidth(Index - 1) = 1200
        myform.MSHFlexGrid1.ColAlignment(Index - 1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(Index - 1) = 1
        Index = Index + 1
        ProductArray(Index) = "PARTY NAME"
        myform.MSHFlexGrid1.ColWidth(Index - 1) = 3000
        myform.MSHFlexGrid1.ColAlignment(Index - 1) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(Index - 1) = 1
        Index = Index + 1
        ProductArray(Index) = "AMT"
        myform.MSHFlexGrid1.ColWidth(Index - 1) = 1500
        myform.MSHFlexGrid1.ColAlignment(Index - 1) = 7
        myform.MSHFlexGrid1.ColAlignmentFixed(Index - 1) = 7
        Index = Index + 1
        ' Product columns start at Index 5. Qty(pno1) records each product's Index, and the grid
        ' column is Index - 1.
        While Rs2.EOF = False
            ProductArray(Index) = LTrim(RTrim(Str(Rs2.Fields("pno1").Value)))
            Qty(Rs2.Fields("pno1").Value) = Index
            myform.MSHFlexGrid1.ColWidth(Index - 1) = 500
            myform.MSHFlexGrid1.ColAlignment(Index - 1) = 7
            myform.MSHFlexGrid1.ColAlignmentFixed(Index - 1) = 7
            Index = Index + 1
            Rs2.MoveNext()
        End While

        For K = 1 To P1 - 1
            myform.MSHFlexGrid1.TextMatrix(0, K - 1) = ProductArray(K)
        Next
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Product Wise Ledger By Invoice For HQtr"
        myform.Label3.Text = "Product Wise Ledger By Invoice From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        D = 0
        D1 = 0
        K3 = 0
        K = 1
        If Rs1.RecordCount > 0 Then Rs1.MoveFirst()
        While Rs1.EOF = False
            ' The progress window is used only when letterformat is 0. The first invoice opens it
            ' and stores ProcessId. For each later invoice, when pmsProcessStatus returns True the
            ' connection is closed and the report stops, leaving the rows filled so far.
            If letterformat = 0 Then
                Lcntr = Rs1.AbsolutePosition
                Dim TT1 As Integer = Lcntr
                ProgTitle = "Product Wise Ledger By Invoice For HQtr From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(TT1) = 1 Then
                    ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", ProgTitle)
                Else
                    If pmsProcessStatus(ProcessId, "") Then
                        Cn.Close()
                        Exit Sub
                    End If
                End If
                ProgMsg = "Gathering Information....."

            End If
            Thead = Rs1.Fields("invno").Value
            HeadType = 0
            ' The first column shows the type and the invoice number, for example "SALE-105".
            ' Types other than SALE and TOUT leave the cell blank.
            If Rs1.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.TextMatrix(K, 0) = "SALE" & "-" & Trim(Rs1.Fields("invno").Value)
            ElseIf Rs1.Fields("type").Value = "TOUT" Then
                myform.MSHFlexGrid1.TextMatrix(K, 0) = "TOUT" & "-" & Trim(Rs1.Fields("invno").Value)
            End If
            myform.MSHFlexGrid1.TextMatrix(K, 1) = Format(Rs1.Fields("invdate").Value, "dd/MM/yy")
            myform.MSHFlexGrid1.TextMatrix(K, 2) = Rs1.Fields("pname").Value
            If Not IsNothing(Rs2) Then
                If Rs2.State = 1 Then Rs2.Close()
                Rs2 = Nothing
            End If
            ' zz1 (quantity + free + repqty) is shown in the product cell. zz3 (quantity × rate)
            ' adds up to the invoice amount.
            Lstr = "select pno1,sum(quantity+freequantity+repqty) as zz1,sum(quantity) as zz2,sum(quantity*rate) as zz3 from saledetail where invno='" & Replace(LTrim(RTrim(Thead)), "'", "''") & "' group by pno1"
            Rs5 = Nothing
            Rs5 = New ADODB.Recordset
            Rs5.Open(Lstr, Cn, CursorTypeEnum.adOpenStatic)
            If Rs5.RecordCount > 0 Then Rs5.MoveFirst()
            Tq1 = 0
            Tq2 = 0
            Tr1 = 0
            While Rs5.EOF = False
                K1 = Qty(Rs5.Fields("pno1").Value)
                ' Resetting Qty2 and Tr1 for each product makes a null sum count as 0 instead of
                ' repeating the previous product's value.
                Qty2 = 0
                Tr1 = 0
                If Not IsDBNull(Rs5.Fields("zz1").Value) Then Qty2 = Rs5.Fields("zz1").Value
                If Not IsDBNull(Rs5.Fields("zz3").Value) Then Tr1 = Rs5.Fields("zz3").Value
                ' Fractional quantities show one decimal. For example, 1.5 prints "1.5", while 4
                ' prints "4".
                If Qty2 <> Int(Qty2) Then
                    myform.MSHFlexGrid1.TextMatrix(K, K1 - 1) = Format(Qty2, "########0.0")
                Else
                    myform.MSHFlexGrid1.TextMatrix(K, K1 - 1) = Qty2
                End If
                ' Qty1 accumulates by column index, matching the totals loop below.
                Qty1(Int(K1)) = Qty1(Int(K1)) + Qty2
                Tq1 = Tq1 + Tr1
                Rs5.MoveNext()
            End While
            If Not IsNothing(Rs5) Then
                If Rs5.State = 1 Then Rs5.Close()
                Rs5 = Nothing
            End If
            myform.MSHFlexGrid1.TextMatrix(K, 3) = Format(Tq1, "########0.00")
            ' D is the running grand total for the Amount column.
            D = D + Tq1
            Tq1 = 0
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            K = K + 1
            Rs1.MoveNext()
        End While
        ALine = Rs1.RecordCount
        If Not IsNothing(Rs1) Then
            If Rs1.State = 1 Then Rs1.Close()
            Rs1 = Nothing
        End If
        ' A blank row separates the invoices from the totals. For example, with 3 invoices the
        ' totals land on row 5.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        K = K + 1
        C = 5
        D1 = 0
        ' Only the product columns, indexes 5 to P1 - 1, are totalled. Setting Row and Col selects
        ' the cell so that CellBackColor can colour it yellow.
        While C < P1
            If Int(Qty1(C)) <> Qty1(C) Then
                myform.MSHFlexGrid1.Row = K
                myform.MSHFlexGrid1.Col = C - 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(K, C - 1) = Format(Qty1(C), "########0.0")
            Else
                myform.MSHFlexGrid1.Row = K
                myform.MSHFlexGrid1.Col = C - 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.TextMatrix(K, C - 1) = Qty1(C)
            End If
            C = C + 1
        End While
        myform.MSHFlexGrid1.Row = K
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(K, 1) = "Total : "
        myform.MSHFlexGrid1.Row = K
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.TextMatrix(K, 3) = Format(D, "########0.00")
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' The batch section sums quantity, free and replacement quantity per product and batch.
        ' The product name comes from the join, so no per-row lookup is needed.
        If BTYPE = 1 Then
            Lstr = "select sum(saledetail.quantity+saledetail.freequantity+saledetail.repqty) as qa1,saledetail.batchno,saledetail.pno1,product.pname as pname from (saledetail left join product on product.pno1=saledetail.pno1) where invno in(select sale.invno from (sale left join party on party.pcode=sale.pcode) where  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# and party.partydistrict in (" & P_TPROD1 & ")) group by saledetail.pno1,batchno,product.pname"
            Rs1 = Nothing
            Rs1 = New ADODB.Recordset
            Rs1.Open(Lstr, Cn, CursorTypeEnum.adOpenStatic)
            If Rs1.RecordCount > 0 Then
                Rs1.MoveFirst()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                ' K moves down two rows, so one blank row separates the totals from the batch
                ' header.
                K = 1 + K + 1
                myform.MSHFlexGrid1.TextMatrix(K, 0) = "Pno1"
                myform.MSHFlexGrid1.TextMatrix(K, 1) = "Product Name"
                myform.MSHFlexGrid1.TextMatrix(K, 2) = "Batch No"
                myform.MSHFlexGrid1.TextMatrix(K, 3) = "Qty"
                While Rs1.EOF = False
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    K = K + 1
                    myform.MSHFlexGrid1.TextMatrix(K, 0) = Rs1.Fields("pno1").Value
                    myform.MSHFlexGrid1.TextMatrix(K, 1) = Rs1.Fields("pname").Value
                    myform.MSHFlexGrid1.TextMatrix(K, 2) = Rs1.Fields("batchno").Value
                    myform.MSHFlexGrid1.TextMatrix(K, 3) = Rs1.Fields("qa1").Value
                    Rs1.MoveNext()
                End While
                If Not IsNothing(Rs1) Then
                    If Rs1.State = 1 Then Rs1.Close()
                    Rs1 = Nothing
                End If
            End If
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            K = K + 1
            ' Setting Rows to K + 1 makes the grid end at row K, and Cols is set to P1 - 1 again.
            myform.MSHFlexGrid1.Rows = K + 1
            myform.MSHFlexGrid1.Cols = P1 - 1
        End If
        ' The progress window is closed, and the report title plus at most 200 characters of the
        ' heading are written to the user log.
        pmsCloseProcess(ProcessId)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Cn.Close()
        Rs2 = Nothing
        Rs1 = Nothing
        Rs5 = Nothing
        Rs7 = Nothing
        GC.Collect()
    End Sub


End Class
