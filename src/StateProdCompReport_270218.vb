' Builds a state-by-product comparison grid on the passed form for one date range. The first step
' validates the state list and both date texts; state names then become column headers, and
' distinct products sold, transferred out or credited in the range become the rows. Each product
' row issues three aggregate queries per state (sales, transfer-outs and credits, filtered through
' party, district, area and state). The result in each cell is sales plus transfer-outs minus
' credits. Per-state sums collected across the rows are written as a final total row. The two
' private helpers only gate the inputs that are pasted into the SQL text.
Imports System.Drawing
Imports System.Globalization
Imports PmsMGTReportNet4.SK_ModGlobal

Partial Public Class PmsMGTReportNet4
#Region "compare 2 dtae with product n state"
    ''' <summary>
    ''' Every statement runs under On Error Resume Next, so a failing Open or field read is skipped
    ''' and execution continues with the following line rather than leaving the method.
    ''' </summary>
    Public Sub StateProdCompReport_270218(ByVal myform As Object, ByVal P_TPROD1 As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim Concon As New ADODB.Connection
        Dim sql As Object
        Dim ar As Object
        Dim spos As Long
        Dim Process As Object
        Dim ProcessNo As Object
        Dim Sstr_Temp() As String
        Dim SameamntTotal() As Double
        Dim Sameamountqty() As Double
        Dim TSameamount As Double
        Dim nop As Object
        Dim j As Object
        Dim PState As Object
        Dim Cradamount As Object
        Dim Cradqty As Object
        Dim partialamount As Object
        Dim pnumber As Long
        Dim sprod As String
        Dim Rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim RS10 As New ADODB.Recordset
        Dim RS11 As New ADODB.Recordset
        Dim trow As Integer, cr As Long
        Dim k As Integer
        Dim rs13 As New ADODB.Recordset
        Dim rs15 As New ADODB.Recordset
        ' StateNumberList and IsReportDateText gate the only caller text that is concatenated into
        ' the queries; on rejection the method returns before opening a connection.
        Dim sStateList As String = StateNumberList(P_TPROD1)
        If sStateList Is Nothing OrElse Not IsReportDateText(p_Dt1) OrElse Not IsReportDateText(p_Dt2) Then
            Exit Sub
        End If
        Concon.Open(constring)
        sql = "SELECT sum(pcount1) as pcount from ( select distinct count(pno1) as " & _
                "pcount1 from  sale inner join saledetail on sale.invno=saledetail.invno  where i" & _
                "nvdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
                "union select distinct count(pno1) as pcount1 from  transferout inner join transf" & _
                "eroutdetail on transferout.invno=transferoutdetail.invno  where invdate between " & _
                "#" & p_Dt1 & "# and #" & p_Dt2 & "#)"

        rs15.Open(sql, Concon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' UNION (not UNION ALL) removes duplicate pno1/pname pairs, so each product gets one grid
        ' row even if it appears in several invoices or in all three sources.
        sql = "SELECT product.pno1, product.pname FROM (sale LEFT JOIN saledetail ON sale.i" & _
                "nvno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1 wh" & _
                "ere invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
                " union SELECT product.pno1, product.pname FROM (transferout LEFT JOIN transferou" & _
                "tdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON tra" & _
                "nsferoutdetail.pno1 = product.pno1 where invdate between #" & p_Dt1 & "# and #" & p_Dt2 & "#" & _
                " UNION SELECT product.pno1, product.pname " & _
                " FROM (credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno)" & _
                " LEFT JOIN product ON creditdetail.pno1 = product.pno1 where credit.creditdate b" & _
                "etween #" & p_Dt1 & "# and # " & p_Dt2 & " # "

        rs13.Open(sql, Concon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' RS10 gives the state count that sizes the arrays and grid, while Rs1 supplies the states
        ' themselves; both use the same normalized list.
        sql = "select count(*) as countrow from state where stateno in (" & sStateList & ")"
        RS10.Open(sql, Concon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        sql = "select state.* from state where stateno in (" & sStateList & ")"
        Rs1.Open(sql, Concon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Slots 1 and 2 hold the two product headers, and each state takes a pair from 3 onward;
        ' for 2 states the slots run 3..6, and slot countrow*2+3 stays unused.
        ReDim Sstr_Temp(RS10.Fields("countrow").Value * 2 + 3)
        ReDim SameamntTotal(RS10.Fields("countrow").Value * 2 + 2)

        ReDim Sameamountqty(RS10.Fields("countrow").Value * 2 + 2)

        TSameamount = 0
        Sstr_Temp(1) = "Product No."
        Sstr_Temp(2) = "Product Name"
        ' trow is advanced inside the loop as well as by Next, so each pass fills a state-name
        ' slot and its Amount slot; with 2 states, passes start at 3 and 5.
        For trow = 3 To RS10.Fields("countrow").Value * 2 + 2
            Sstr_Temp(trow) = Rs1.Fields("statename").Value
            trow = trow + 1
            Sstr_Temp(trow) = "Amount"
            Rs1.MoveNext()
        Next
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Rows starts at 3 (header plus two) and grows by one per product, which keeps a spare row
        ' below the last filled product row.
        myform.MSHFlexGrid1.Rows = 3
        ' Headers are copied from Sstr_Temp(k) into column k-1, so grid columns are zero-based
        ' while the array is one-based.
        myform.MSHFlexGrid1.set_Cols(RS10.Fields("countrow").Value * 2 + 2)
        myform.MSHFlexGrid1.FixedCols = 0
        For k = 1 To RS10.Fields("countrow").Value * 2 + 2
            myform.MSHFlexGrid1.set_TextMatrix(0, k - 1, Sstr_Temp(k))
            If k > 2 Then
                myform.MSHFlexGrid1.set_ColAlignment(k - 1, 7)
            End If
            myform.MSHFlexGrid1.set_ColAlignmentFixed(k - 1, 7)

            SameamntTotal(k) = 0
            Sameamountqty(k) = 0

            myform.MSHFlexGrid1.set_ColWidth(k - 1, 1500)
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1200)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Sales Report Of State Comparison"
        myform.Label3.Text = "Comparison Of States, From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        nop = 0
        k = 1
        Dim RS12 As New ADODB.Recordset

        ' Static cursors report a real RecordCount, which is used both to guard MoveFirst and as
        ' cr.
        If rs13.RecordCount > 0 Then
            rs13.MoveFirst()
        End If
        cr = rs13.RecordCount
        While (rs13.EOF = False)
            If letterformat = 0 Then
                ' Progress runs only in visible mode: position 1 creates the process entry, and
                ' later rows poll it; a True result closes the connection and leaves without
                ' totals or the user log.
                ar = rs13.AbsolutePosition
                spos = CLng(ar)
                Process = "Sales Report Of State Comparison From " & cdt1 & " To " & cdt2
                If Val(spos) = 1 Then
                    ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", Process)
                Else
                    If pmsProcessStatus(ProcessNo, "") = True Then
                        Concon.Close()
                        Exit Sub
                    End If
                End If
                sprod = "Gathering Information....."
            End If
            pnumber = rs13.Fields("pno1").Value
            myform.MSHFlexGrid1.set_TextMatrix(k, 0, Str(rs13.Fields("pno1").Value))
            myform.MSHFlexGrid1.set_TextMatrix(k, 1, rs13.Fields("pname").Value)

            ' Rs1 is rewound for every product so the state cells in each row follow the same
            ' order as the headers written from Rs1 earlier.
            If Rs1.RecordCount > 0 Then
                Rs1.MoveFirst()
            End If
            ' j is the grid column pair for the current state (2, 4, 6...), while nop is its index
            ' into the total arrays (2, 3, 4...).
            j = 2
            nop = 2
            While (Rs1.EOF = False)
                PState = Rs1.Fields("stateno").Value
                sql = "select sum(quantity) as ss1, sum(amount-discount) as ss11 from saledetail " & _
                    "where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "# " & _
                        "and # " & p_Dt2 & "# ) and pcode in (select party.pcode from party where party" & _
                        "district in (select district.districtno from district where areano in (select a" & _
                        "rea.areano from area where stateno= " & LTrim(RTrim(Str(PState))) & "))))) and pno1= " & LTrim(RTrim(Str(pnumber)))
                Dim sql1 As Object
                sql1 = "select sum(quantity) as ss1, sum(amount-discount) as ss11 from transferoutdetail" & _
                " where invno in (select transferout.invno from transferout where ((invdate betwe" & _
                "en # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select party.pcode from party where party" & _
                "district in (select district.districtno from district where areano in (select a" & _
                "rea.areano from area where stateno= " & LTrim(RTrim(Str(PState))) & "))))) and pno1= " & LTrim(RTrim(Str(pnumber)))
                ' UNION ALL keeps equal subtotals from sales and transfer-outs; a plain UNION
                ' would merge them and drop one. For sales quantity 10 and transfer quantity 10,
                ' ss is 20.
                sql = "select sum(ss1) as ss,sum(ss11) as ss1 from ( " & sql & " union all " & sql1 & " )"
                rs2.Open(sql, Concon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' RS12 is reused for every state and product, and opening an already open ADO
                ' recordset fails, so it is closed first; rs2 is closed at the end of the loop for
                ' the same reason.
                If RS12.State = 1 Then
                    RS12.Close()
                End If

                sql = "select sum(quantity) as ss1, sum(amount-discount) as ss11 from creditdetail " & _
                  "where creditno in (select credit.creditno from credit where ((creditdate between # " & p_Dt1 & "# " & _
                      "and # " & p_Dt2 & "# ) and pcode in (select party.pcode from party where party" & _
                      "district in (select district.districtno from district where areano in (select a" & _
                      "rea.areano from area where stateno= " & LTrim(RTrim(Str(PState))) & "))))) and pno1= " & LTrim(RTrim(Str(pnumber)))
                RS12.Open(sql, Concon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Cradamount = 0
                Cradqty = 0
                If RS12.RecordCount > 0 Then
                    ' IIf evaluates both branches, but each branch here only reads a field, so a
                    ' DBNull sum becomes 0 without error.
                    Cradamount = IIf(IsDBNull(RS12.Fields("ss1").Value), 0, RS12.Fields("ss1").Value)
                    Cradqty = IIf(IsDBNull(RS12.Fields("ss11").Value), 0, RS12.Fields("ss11").Value)
                End If

                partialamount = 0
                partialamount = IIf(IsDBNull(rs2.Fields("ss").Value), 0, rs2.Fields("ss").Value)
                ' With sales/transfer quantity 15 and credit quantity 3, column j shows 12, and
                ' column j+1 shows net amount minus credited amount with two decimals.
                If partialamount > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(k, j, rs2.Fields("ss").Value - Cradamount)
                    SameamntTotal(nop) = SameamntTotal(nop) + (rs2.Fields("ss").Value - Cradamount)
                    myform.MSHFlexGrid1.set_TextMatrix(k, j + 1, Format((rs2.Fields("ss1").Value - Cradqty), "########0.00"))
                    Sameamountqty(nop) = Sameamountqty(nop) + (rs2.Fields("ss1").Value - Cradqty)
                Else
                    ' When nothing was sold or transferred, the cells show only the negated credit
                    ' figures, so a state with no activity shows 0 in both.
                    myform.MSHFlexGrid1.set_TextMatrix(k, j, -Cradamount)
                    myform.MSHFlexGrid1.set_TextMatrix(k, j + 1, -Cradqty)
                    SameamntTotal(nop) = SameamntTotal(nop) - Cradamount
                    Sameamountqty(nop) = Sameamountqty(nop) - Cradqty
                End If
                rs2.Close()
                j = j + 2
                nop = nop + 1
                Rs1.MoveNext()
            End While
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            k = k + 1
            rs13.MoveNext()
        End While
        'Total Count
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        ' After n products, k is n+1, so the total row is n+3, below one empty spacer row; column
        ' 1 shows the product count n.
        myform.MSHFlexGrid1.set_TextMatrix(k + 2, 0, "Total")
        myform.MSHFlexGrid1.set_TextMatrix(k + 2, 1, k - 1)
        nop = 2
        ' The arrays were filled at indexes 2 through countrow+1, one per state, and each state
        ' writes two cells: the column-j total with one decimal and the column-j+1 total with two.
        For j = 2 To RS10.Fields("countrow").Value + 1
            myform.MSHFlexGrid1.set_TextMatrix(k + 2, nop, Format(SameamntTotal(j), "########0.0"))
            nop = nop + 1
            myform.MSHFlexGrid1.set_TextMatrix(k + 2, nop, Format(Sameamountqty(j), "########0.00"))
            nop = nop + 1
        Next
        ' Logs the report title and at most the first 200 characters of the date caption for the
        ' operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call pmsCloseProcess(ProcessNo)
        Concon.Close()
    End Sub

    ''' <summary>
    ''' Splits a comma list and re-emits each part as a plain integer, so "3, 07" becomes "3,7"; any
    ''' empty or non-numeric part, including an empty input, makes the whole result Nothing.
    ''' </summary>
    Private Function StateNumberList(ByVal list As Object) As String
        If list Is Nothing OrElse IsDBNull(list) Then Return Nothing
        Dim parts() As String = CStr(list).Split(","c)
        For i As Integer = 0 To parts.Length - 1
            Dim n As Long
            If Not Long.TryParse(parts(i).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return Nothing
            parts(i) = n.ToString(CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", parts)
    End Function

    ''' <summary>
    ''' Accepts text that parses under the current culture or the invariant culture; Nothing is
    ''' rejected before parsing.
    ''' </summary>
    Private Function IsReportDateText(ByVal value As String) As Boolean
        Dim d As Date
        If value Is Nothing Then Return False
        Return Date.TryParse(value, d) OrElse Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
    End Function

#End Region

End Class
