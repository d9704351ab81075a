Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Month by month, the product-wise sale of each MSR in P_TPROD (a comma list of msrno), at the
    ''' share the MSR holds in each party that month, as MsrSaleReportNew counts it. qtype 1 takes
    ''' sales, 2 transfers out, 3 both.
    ''' </summary>
    Public Sub MsrSaleReportMonthly(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim tables As New List(Of String)
        If qtype = 1 Or qtype = 3 Then tables.Add("sale")
        If qtype = 2 Or qtype = 3 Then tables.Add("transferout")
        ' qtype 3 passes both tests, so sale is added first and then transferout, and the
        ' subqueries join the UNION ALL in that order. Any other qtype value passes neither test.
        SaleReportMonthlyOf(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, tables, "msr.msrname", "partysharedetail.msrno", P_TPROD, "Monthly Msr Wise Product Wise Sale Report", LoginOperator, letterformat)
    End Sub

    ''' <summary>
    ''' Fills the grid: No., Name, a quantity and an AMT column for each month from cdt1's month to
    ''' cdt2, then T QTY and T AMT. Each head (headField) gets a yellow row, its product rows and,
    ''' with more than one product, a TOTAL row; a G TOTAL row ends the grid. Only heads whose
    ''' codeField is in codes are read, from the invoice tables named in tables (sale, transferout).
    ''' </summary>
    Private Sub SaleReportMonthlyOf(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal tables As List(Of String), ByVal headField As String, ByVal codeField As String, ByVal codes As Object, ByVal title As String, ByVal LoginOperator As String, ByVal letterformat As Integer)
        On Error Resume Next
        Dim objError As New clsPmsErrorLog
        Dim Mycn As New ADODB.Connection
        Dim ProcessId As Integer
        ADOStrcnn = constring
        Mycn.Open(constring)
        Dim values As New List(Of Object)
        Dim parts As New List(Of String)
        Dim mnths As New List(Of String)
        Dim t As String
        Dim P2 As String
        Dim RsReport As ADODB.Recordset
        Dim CDate11 As Date = DateSerial(Year(cdt1), Month(cdt1), 1)
        Dim myRow, i, c, nCols As Integer
        Dim HeadTot() As Double
        Dim GrandTot() As Double
        Dim chk1 As String = Nothing
        Dim prod As String = Nothing
        Dim mTemp, tempcnt As Integer

        ' Each table adds its own subquery. Both dates go into values before the IN list for that
        ' subquery is built, so they come before anything AsmInListPlaceholders adds to values, in
        ' the order the ? markers appear.
        For Each t In tables
            values.Add(AsmParseQueryDate(p_Dt1))
            values.Add(AsmParseQueryDate(p_Dt2))
            ' The partyshare month test keeps only the share rows dated in the invoice's month, so
            ' each month is scaled by that month's msrper. For example, msrper 40, quantity 10 and
            ' rate 5 give Qty1 = 400/100 = 4 and Amt1 = 2000/100 = 20. The inner joins drop
            ' invoices whose party has no share row.
            parts.Add("SELECT " & headField & " As Head, product.pno1 As Pno1, product.pname As Pname, Format(" & t & ".invdate,'MMM yy') As Smonth, Sum(partysharedetail.msrper*" & t & "detail.quantity)/100 As Qty1, Sum(partysharedetail.msrper*" & t & "detail.quantity*" & t & "detail.rate)/100 As Amt1 " & _
                "FROM (((((" & t & " INNER JOIN " & t & "detail ON " & t & "detail.invno = " & t & ".invno) INNER JOIN product ON " & t & "detail.pno1 = product.pno1) INNER JOIN partysharedetail ON partysharedetail.partycode = " & t & ".pcode) INNER JOIN partyshare ON partyshare.sno = partysharedetail.sno) INNER JOIN msr ON msr.msrno = partysharedetail.msrno) LEFT JOIN asm ON asm.asmno = msr.asmno " & _
                "WHERE " & t & ".invdate Between ? And ? And " & codeField & " In (" & AsmInListPlaceholders(codes, values) & ") And Format(partyshare.sdate,'MMM yy') = Format(" & t & ".invdate,'MMM yy') " & _
                "GROUP BY " & headField & ", product.pno1, product.pname, Format(" & t & ".invdate,'MMM yy')")
        Next
        ' Sums sale and transfer rows for the same head, product and month into one row. The ORDER
        ' BY brings each head's rows together, and each product's rows together within a head,
        ' which the change tests in the loop rely on.
        P2 = "SELECT Head, Pno1, Pname, Smonth, Sum(Qty1) AS Qty, Sum(Amt1) AS Amt FROM (" & String.Join(" UNION ALL ", parts.ToArray()) & ") GROUP BY Head, Pno1, Pname, Smonth ORDER BY Head, Pname, Pno1"

        ' Counting starts on day 1 of cdt1's month, so cdt2's month is included even when its day
        ' is earlier than cdt1's. For example, if cdt1 is the 20th and cdt2 is the 10th two months
        ' later, the loop steps three times. Starting from the 20th would give only two months.
        Do While CDate11 <= cdt2
            mnths.Add(Format(CDate11, "MMM yy"))
            CDate11 = DateAdd("m", 1, CDate11)
        Loop
        ' Gives two columns per month plus No., Name, T QTY and T AMT. With 3 months this is 10
        ' columns: month i sits at 2+2i and 3+2i, and T QTY and T AMT sit at 8 and 9.
        nCols = 2 * mnths.Count + 4
        ' GrandTot and HeadTot are indexed by grid column, so entries 0 and 1 stay zero and are
        ' never printed.
        ReDim GrandTot(nCols - 1)

        If letterformat = 0 Then Call myform.Show
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = title
        myform.Label3.Text = title & " From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        With myform.MSHFlexGrid1
            .Clear()
            ' New rows are appended at Rows, so with one fixed header row, one blank row sits
            ' under the header before the first head row.
            .Rows = 2
            .set_Cols(nCols)
            .FixedRows = 1
            .FixedCols = 0
            .set_TextMatrix(0, 0, "No.")
            .set_TextMatrix(0, 1, "Name")
            For i = 0 To mnths.Count - 1
                .set_TextMatrix(0, 2 + 2 * i, UCase(mnths(i)))
                .set_TextMatrix(0, 3 + 2 * i, "AMT")
            Next
            .set_TextMatrix(0, nCols - 2, "T QTY")
            .set_TextMatrix(0, nCols - 1, "T AMT")
            .set_ColWidth(0, 1000)
            .set_ColWidth(1, 3000)
            .set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            .set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
            For i = 2 To nCols - 1
                .set_ColWidth(i, 1200)
                .set_ColAlignment(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
                .set_ColAlignmentFixed(i, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
            Next
        End With

        ' values is passed with P2, so the ? markers are matched by position.
        RsReport = AsmOpenStaticRecordset(Mycn, P2, values)
        Do While Not RsReport.EOF
            If letterformat = 0 Then
                ' The progress window opens on the first record. On later records, when
                ' pmsProcessStatus returns True, the connection closes and the sub exits with the
                ' grid partly filled.
                If RsReport.AbsolutePosition = 1 Then
                    ProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", myform.Label3.Text)
                Else
                    If pmsProcessStatus(ProcessId) Then Mycn.Close() : Exit Sub
                End If
            End If

            ' On a change of head, the previous head's TOTAL row is appended first, so it sits
            ' under that head's products. HeadTot is then cleared and a yellow name row starts the
            ' new head.
            If RsReport.Fields("Head").Value <> chk1 Then
                If mTemp > 1 Then SaleMonthlyTotalRow(myform, "TOTAL " & mTemp, HeadTot)
                ReDim HeadTot(nCols - 1)
                mTemp = 0
                prod = Nothing
                myRow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myRow + 1
                myform.MSHFlexGrid1.Row = myRow
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 1, RsReport.Fields("Head").Value)
            End If
            chk1 = RsReport.Fields("Head").Value
            ' A new product gets a new row. A further month of the same product leaves myRow on
            ' that row, so its values add into it. Appending "" turns a Null Pno1 into an empty
            ' string.
            If RsReport.Fields("Pno1").Value & "" <> prod Then
                myRow = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = myRow + 1
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 0, RsReport.Fields("Pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(myRow, 1, RsReport.Fields("Pname").Value)
                mTemp = mTemp + 1
                tempcnt = tempcnt + 1
            End If
            prod = RsReport.Fields("Pno1").Value & ""

            ' The month's pair of columns, then the T QTY / T AMT pair.
            For i = 0 To mnths.Count - 1
                ' A record whose month matches no label fills no column and is left out of every
                ' total.
                If UCase(mnths(i)) = UCase(RsReport.Fields("Smonth").Value) Then
                    ' Each value is added twice: once into the month's pair and once into the T
                    ' QTY/T AMT pair. For example, Qty 4 in month 0 and 6 in month 1 give 4.00 in
                    ' column 2, 6.00 in column 4 and 10.00 under T QTY.
                    For Each c In New Integer() {2 + 2 * i, nCols - 2}
                        ' The cell text is read back with Val and added to, so the cell itself
                        ' holds the running sum for that product and month.
                        myform.MSHFlexGrid1.set_TextMatrix(myRow, c, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(myRow, c)) + Val(RsReport.Fields("Qty").Value & ""), "#########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(myRow, c + 1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(myRow, c + 1)) + Val(RsReport.Fields("Amt").Value & ""), "#########0.00"))
                        HeadTot(c) = HeadTot(c) + Val(RsReport.Fields("Qty").Value & "")
                        HeadTot(c + 1) = HeadTot(c + 1) + Val(RsReport.Fields("Amt").Value & "")
                        GrandTot(c) = GrandTot(c) + Val(RsReport.Fields("Qty").Value & "")
                        GrandTot(c + 1) = GrandTot(c + 1) + Val(RsReport.Fields("Amt").Value & "")
                    Next
                End If
            Next
            RsReport.MoveNext()
        Loop
        RsReport.Close()
        ' Closes the last head. A head with a single product gets no TOTAL row.
        If mTemp > 1 Then SaleMonthlyTotalRow(myform, "TOTAL " & mTemp, HeadTot)

        ' Adds a blank row between the last head and the G TOTAL row.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        ' tempcnt counts the product rows across all heads. It follows "G TOTAL" with no space.
        SaleMonthlyTotalRow(myform, "G TOTAL" & tempcnt, GrandTot)
        myform.MSHFlexGrid1.Row = myform.MSHFlexGrid1.Rows - 1
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' ProcessId is still 0 here when letterformat is not 0 or no record was read.
        pmsCloseProcess(ProcessId)
        Mycn.Close()
    End Sub

    ''' <summary>Appends a row with the caption in column 1 and the sums from column 2 on.</summary>
    Private Sub SaleMonthlyTotalRow(ByVal myform As Object, ByVal Caption As String, ByVal Tot() As Double)
        On Error Resume Next
        Dim myRow, c As Integer
        myRow = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = myRow + 1
        myform.MSHFlexGrid1.set_TextMatrix(myRow, 1, Caption)
        ' UBound(Tot) is nCols - 1, so the row covers every month pair and the T QTY/T AMT pair.
        ' Column 0 stays empty and column 1 holds the caption.
        For c = 2 To UBound(Tot)
            myform.MSHFlexGrid1.set_TextMatrix(myRow, c, Format(Tot(c), "#########0.00"))
        Next
    End Sub
End Class
