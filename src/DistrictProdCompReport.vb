Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Collections.Generic

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' StateProdCompReport at head quarter level: one row per product and, for every head quarter
    ''' of the areas in P_TPROD1 (a comma list of area numbers), a quantity column and, when
    ''' P_NOAMT is 0, an amount column. P_RTYPE 1 reads sales, 2 transfer-outs and 3 both. P_FREE 1
    ''' counts the free quantity too, P_LESSCR 1 takes credit notes off, and P_LESS percent is
    ''' taken off the sale amount.
    ''' </summary>
    Public Sub DistrictProdCompReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_FREE As Object, ByVal P_NOAMT As Object, ByVal P_LESSCR As Object, ByVal P_LESS As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Columns are the head quarters (district rows) of the chosen areas, ordered by name. A
        ' column's parties are those whose partydistrict is that district number, matched through
        ' the ? in the party subquery.
        ProdCompByLevel(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Sales Report By Head Qtr Comparison From Area", "Comparison Of Head Qtrs",
                        "select district.districtno, district.districtname from district where areano in ({0}) order by district.districtname", P_TPROD1,
                        "in (select party.pcode from party where partydistrict = ?)", P_RTYPE, P_FREE, P_NOAMT, P_LESSCR, P_LESS, LoginOperator, letterformat)
    End Sub

    ''' <summary>
    ''' The product comparison of the party, head quarter and area reports: a quantity column (and,
    ''' unless P_NOAMT is 1, an amount column) for each code that columnSql lists for the codes in
    ''' P_TPROD1 (its {0}), where a code's parties are those whose pcode is partiesOf (one ?).
    ''' </summary>
    Private Sub ProdCompByLevel(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal title As String, ByVal caption As String,
                                ByVal columnSql As String, ByVal P_TPROD1 As Object, ByVal partiesOf As String, ByVal P_RTYPE As Object, ByVal P_FREE As Object, ByVal P_NOAMT As Object, ByVal P_LESSCR As Object, ByVal P_LESS As Object, ByVal LoginOperator As String, ByVal letterformat As Integer)
        ' Any failing step is skipped and the build carries on, so a failed query leaves its cells
        ' or totals at their defaults instead of stopping the report.
        On Error Resume Next
        Dim g As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        ' The queries take dt1 and dt2, parsed from the text dates, as parameters. cdt1 and cdt2
        ' only label the caption.
        Dim dt1 As Date = AsmParseQueryDate(p_Dt1)
        Dim dt2 As Date = AsmParseQueryDate(p_Dt2)
        Dim prm As List(Of Object)
        Dim q, qx As String
        Dim rsProd, rsCol, rsSum As ADODB.Recordset
        Dim i, q2, q3, nc, w, ProgressId As Integer
        Dim pno, code As Object
        Dim sQty, sAmt, cQty, cAmt As Double

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = title
        myform.Label3.Text = caption & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Six values are needed because the union has three date ranges, and each takes a pair of
        ' ? in order.
        prm = New List(Of Object)(New Object() {dt1, dt2, dt1, dt2, dt1, dt2})
        ' The rows are every product seen in a sale, transfer-out or credit line of the period.
        ' UNION drops duplicates, so each product gets one row whatever P_RTYPE is.
        q = "SELECT product.pno1, product.pname FROM (sale LEFT JOIN saledetail ON sale.invno = saledetail.invno) LEFT JOIN product ON saledetail.pno1 = product.pno1 where invdate between ? and ?" & _
            " union SELECT product.pno1, product.pname FROM (transferout LEFT JOIN transferoutdetail ON transferout.invno = transferoutdetail.invno) LEFT JOIN product ON transferoutdetail.pno1 = product.pno1 where invdate between ? and ?" & _
            " UNION SELECT product.pno1, product.pname FROM (credit LEFT JOIN creditdetail ON credit.creditno = creditdetail.creditno) LEFT JOIN product ON creditdetail.pno1 = product.pno1 where credit.creditdate between ? and ?"
        rsProd = AsmOpenStaticRecordset(cn, q, prm)

        prm = New List(Of Object)
        ' The text put at {0} comes from AsmInListPlaceholders, which is given prm to fill with
        ' the values for that list.
        rsCol = AsmOpenStaticRecordset(cn, String.Format(columnSql, AsmInListPlaceholders(P_TPROD1, prm)), prm)
        nc = rsCol.RecordCount
        ' Indexes 0 to nc-1 are used, one per column code. nAmt collects the quantity totals and
        ' nPur the amount totals.
        Dim nAmt(nc) As Double
        Dim nPur(nc) As Double
        ' Each code takes two columns, or one when the amount column is not wanted.
        w = IIf(P_NOAMT = 0, 2, 1)

        ' The three rows are the header, the first product row and one spare, and a row is added
        ' after each product.
        myform.MSHFlexGrid1.Rows = 3
        ' There are two fixed columns plus w per code, e.g. 4 head quarters with amounts give
        ' 4*2+2 = 10 columns.
        myform.MSHFlexGrid1.set_Cols(nc * w + 2)
        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "P NO")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PRODUCT NAME")
        i = 2
        Do While Not rsCol.EOF
            myform.MSHFlexGrid1.set_TextMatrix(0, i, rsCol.Fields(1).Value)
            If w = 2 Then myform.MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
            i = i + w
            rsCol.MoveNext()
        Loop
        ' All columns get width 1500, and those past column 1 are right-aligned. The two text
        ' columns are then set left and resized.
        For i = 0 To nc * w + 1
            If i > 1 Then myform.MSHFlexGrid1.set_ColAlignment(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            myform.MSHFlexGrid1.set_ColWidth(i, 1500)
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 800)
        myform.MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)

        qx = IIf(P_FREE = 1, "quantity+freequantity", "quantity")
        q2 = 1
        If rsProd.RecordCount > 0 Then rsProd.MoveFirst()
        While Not rsProd.EOF
            If letterformat = 0 Then
                ' The progress window opens on the first product and is polled after that. A true
                ' status closes the connection and leaves the sub with a part-filled grid, no
                ' totals and no user log entry.
                If rsProd.AbsolutePosition = 1 Then
                    ProgressId = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
                Else
                    If pmsProcessStatus(ProgressId, "") Then cn.Close() : Exit Sub
                End If
            End If
            pno = rsProd.Fields("pno1").Value
            myform.MSHFlexGrid1.set_TextMatrix(q2, 0, Str(pno))
            myform.MSHFlexGrid1.set_TextMatrix(q2, 1, rsProd.Fields("pname").Value)
            ' The column list is rewound for each product so every code gets a cell in its row.
            If rsCol.RecordCount > 0 Then rsCol.MoveFirst()
            q3 = 2
            i = 0
            While Not rsCol.EOF
                code = rsCol.Fields(0).Value
                ' Type 1 leaves out the transfer-outs and type 2 the sales; UNION ALL adds the two.
                prm = New List(Of Object)
                q = ""
                ' Each part adds dt1, dt2, code and pno, matching its ? order: the two dates, the
                ' party subquery, then the product. P_RTYPE 1 keeps only the sale part, 2 only the
                ' transfer-out part, and any other value both.
                If P_RTYPE <> 2 Then
                    q = "select sum(" & qx & ") as ss1, sum(amount-discount) as ss11 from saledetail where invno in (select sale.invno from sale where (invdate between ? and ?) and pcode " & partiesOf & ") and pno1 = ?"
                    prm.AddRange(New Object() {dt1, dt2, code, pno})
                End If
                If P_RTYPE <> 1 Then
                    If q <> "" Then q = q & " union all "
                    q = q & "select sum(" & qx & ") as ss1, sum(amount-discount) as ss11 from transferoutdetail where invno in (select transferout.invno from transferout where (invdate between ? and ?) and pcode " & partiesOf & ") and pno1 = ?"
                    prm.AddRange(New Object() {dt1, dt2, code, pno})
                End If
                ' The outer sum adds the one or two part rows. A part with no lines gives Null,
                ' and a Null total leaves 0.
                rsSum = AsmOpenStaticRecordset(cn, "select sum(ss1) as ss, sum(ss11) as ss1 from ( " & q & " )", prm)
                sQty = 0 : sAmt = 0
                If Not IsDBNull(rsSum.Fields("ss").Value) Then sQty = rsSum.Fields("ss").Value
                If Not IsDBNull(rsSum.Fields("ss1").Value) Then sAmt = rsSum.Fields("ss1").Value
                rsSum.Close()
                ' For example, an amount of 1000 with P_LESS 10 becomes 900, while a blank P_LESS
                ' gives Val 0 and no cut. Credits below are not reduced.
                sAmt = sAmt - sAmt * Val(P_LESS) / 100

                cQty = 0 : cAmt = 0
                ' Credit quantities never add the free quantity, whatever P_FREE is.
                If P_LESSCR = 1 Then
                    prm = New List(Of Object)(New Object() {dt1, dt2, code, pno})
                    rsSum = AsmOpenStaticRecordset(cn, "select sum(quantity) as ss1, sum(amount-discount) as ss11 from creditdetail where creditno in (select credit.creditno from credit where (creditdate between ? and ?) and pcode " & partiesOf & ") and pno1 = ?", prm)
                    If Not IsDBNull(rsSum.Fields("ss1").Value) Then cQty = rsSum.Fields("ss1").Value
                    If Not IsDBNull(rsSum.Fields("ss11").Value) Then cAmt = rsSum.Fields("ss11").Value
                    rsSum.Close()
                End If

                ' The cells show net figures, e.g. 50 sold and 5 credited shows 45.
                myform.MSHFlexGrid1.set_TextMatrix(q2, q3, sQty - cQty)
                If w = 2 Then myform.MSHFlexGrid1.set_TextMatrix(q2, q3 + 1, Format(sAmt - cAmt, "########0.00"))
                ' i follows the column code, so the totals line up with the header order.
                nAmt(i) = nAmt(i) + sQty - cQty
                nPur(i) = nPur(i) + sAmt - cAmt
                q3 = q3 + w
                i = i + 1
                rsCol.MoveNext()
            End While
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            q2 = q2 + 1
            rsProd.MoveNext()
        End While

        ' Two rows are added. Row q2 stays blank and the totals go on q2+1, where q2-1 is the
        ' product count, e.g. 12 products leave q2 at 13 and print Total :12.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
        myform.MSHFlexGrid1.Row = q2 + 1
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(q2 + 1, 1, "Total :" & q2 - 1)
        For i = 0 To nc - 1
            ' Quantity totals show one decimal while the row cells show the raw value. Amounts
            ' keep two decimals.
            myform.MSHFlexGrid1.set_TextMatrix(q2 + 1, i * w + 2, Format(nAmt(i), "########0.0"))
            If w = 2 Then myform.MSHFlexGrid1.set_TextMatrix(q2 + 1, i * w + 3, Format(nPur(i), "########0.00"))
        Next
        ' This drops one of the spare rows below the totals.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows - 1

        Call pmsCloseProcess(ProgressId)
        ' The log gets the window title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
    End Sub
End Class
