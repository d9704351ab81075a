Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4

	''' <summary>
	''' Fills myform's MSHFlexGrid1 with a detail listing for the date range cdt1 to cdt2. The grid
	''' is built in sections, each with a heading row, one row per record and a Total row. The sale
	''' and transfer sections come first, then a yellow Grand Total, then two payment sections.
	''' head1 is matched against party msrno and head2 against salespersonno. p_Dt1, p_Dt2, tHead,
	''' RptMenuPath and RptLegend are not read here.
	''' </summary>
	Public Sub SalesExeSalesExpenseDetailsub(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Selection As Integer, ByVal p_Selection2 As Integer, ByVal P_TPROD1 As String, ByVal head1 As Long, ByVal tHead As Long, ByVal head2 As Long, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

		Dim pmsBill As String

		Dim pmstotal As Double
		Dim pmsTotal2 As Double

        Dim pmschallantotal As Double

        Dim pmsRow As Integer
		Dim pmsLbl As Integer
		Dim pmsdate1 As Date
		Dim pmsdate2 As Date
		Dim pmssaletot As Double
		Dim pmssalretot As Double
		Dim pmstrotot As Double

        Dim s As Integer

        ' Any failing statement is skipped and the run carries on, so a failed query or field read
        ' leaves the grid cell or total as it was.
        On Error Resume Next

		Dim MProcess As Integer

        Dim ptDt1, ptDt2 As Date
        ' Query dates are built as MM-dd-yyyy with the invariant culture, so the #...# literals
        ' read month first on every machine locale. The on-screen heading below uses dd/MM/yy
        ' instead.
        Dim pmsQDt1 As String = cdt1.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture)
        Dim pmsQDt2 As String = cdt2.ToString("MM-dd-yyyy", System.Globalization.CultureInfo.InvariantCulture)

        Dim clsErrLogObj As New clsPmsErrorLog


        Dim pmsConn As New ADODB.Connection
        ' One connection serves every query in this method and is closed only at the end.
        pmsConn.Open(constring)

        Dim pmsRsSale As New ADODB.Recordset
        Dim pmsrs1 As New ADODB.Recordset
        Dim pmsRsSaleNew As New ADODB.Recordset
        Dim pmsRsSaleLifeTime As New ADODB.Recordset
        Dim pmsrs As New ADODB.Recordset
        Dim pmsrs2 As New ADODB.Recordset

        ' A non-zero letterformat keeps the form hidden and skips the progress window, so MProcess
        ' stays 0 when it reaches pmsCloseProcess.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.hide
        End If


        ' Only the style changes to bold; the label keeps its current font name and size.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "Sales Exe Wise Sales Vs Expense Report (Detail)"
        myform.Label3.Text = "Sales Exe Wise Sales Vs Expense Report (Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' The company recordset is opened once and stays on its first row. Its city field fills
        ' column 3 of the detail rows, and it is only closed inside the AMC payment section.
        pmsBill = "select * from company"

        pmsrs1 = Nothing
        pmsrs1 = New ADODB.Recordset
        pmsrs1.Open(pmsBill, pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        pmsRow = 2

        Dim pmsLable As Integer
        pmsLable = 1
        pmstotal = 0
        pmsTotal2 = 0
        pmssaletot = 0
        pmssalretot = 0
        pmstrotot = 0
        pmschallantotal = 0

        pmsdate1 = cdt1
        pmsdate2 = cdt2
        ptDt1 = pmsdate1
        ptDt2 = pmsdate2

        ' Index 0 is unused. Header label i + 1 goes to grid column i, so the six labels fill
        ' columns 0 to 5.
        Dim pmslbls(6) As String

        pmslbls(1) = "P NO"
        pmslbls(2) = "DATE"
        pmslbls(3) = "PARTY NAME"
        pmslbls(4) = "CITY"
        pmslbls(5) = "GROSS"
        pmslbls(6) = "REMARKS"

        ' The grid starts with the header row plus one spare row. From here on, every write that
        ' advances pmsRow also adds one row, which keeps Rows equal to pmsRow + 1.
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.fixedrows = 1

        For pmsLbl = 0 To 5
            myform.MSHFlexGrid1.set_TextMatrix(0, pmsLbl, pmslbls(pmsLbl + 1))
        Next pmsLbl

        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 4000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 3000)

        ' In the flex grid, alignment 1 is left-centre and 7 is right-centre, so only the GROSS
        ' column (4) is right-aligned.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

        ''-----------------------NEW PROGRESS BAR-----------------------
        pmsRow = 1

        ' The progress window is opened only for on-screen runs. Its handle is later passed to
        ' pmsCloseProcess.
        If letterformat = 0 Then
            Dim pmsTmpDateForCaption As String = "Sales Exe Wise Sales Vs Expense Report (Detail) From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            MProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", pmsTmpDateForCaption)
        End If
        ''-----------------------NEW PROGRESS BAR-----------------------


        If p_Selection = 1 Then
            pmsRsSaleNew = Nothing
            pmsRsSaleNew = New ADODB.Recordset
            ' This first sale section covers invoices in the range for parties whose msrno is
            ' head1 and that were booked by salesperson head2. An invoice counts only if at least
            ' one detail line has pno1 in P_TPROD1. P_TPROD1 is pasted into IN (...) as it stands,
            ' so it must be a ready comma-separated list.
            pmsRsSaleNew.Open("select sale.*,party.pname from sale left join party on sale.pcode=party.pcode where (((invdate between #" & pmsQDt1 & "# and #" & pmsQDt2 & "#) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(head1))) & "))) and (salespersonno=" & LTrim(RTrim(Str(head2))) & ") and (invno in (select saledetail.invno from saledetail where pno1 in (" & P_TPROD1 & ")))) order by invdate", pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' State 1 means the recordset is open. An empty or failed query writes no heading, no
            ' rows and no total, so the section disappears entirely.
            If pmsRsSaleNew.State = 1 AndAlso pmsRsSaleNew.RecordCount > 0 Then
                pmsRsSaleNew.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "SALES (New Prg.) Information")
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Do While pmsRsSaleNew.EOF <> True
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, pmsRsSaleNew.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 1, pmsRsSaleNew.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, pmsRsSaleNew.Fields("pname").Value)
                    If Not IsDBNull(pmsrs1.Fields("city").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 3, pmsrs1.Fields("city").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, pmsRsSaleNew.Fields("gross").Value)
                    ' pmsTotal2 collects the section's gross. It is written on the Total row and
                    ' then reset to 0 for the next section.
                    pmsTotal2 = pmsTotal2 + pmsRsSaleNew.Fields("gross").Value
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 5, pmsRsSaleNew.Fields("remarks").Value)
                    pmsRow = pmsRow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    pmsRsSaleNew.MoveNext()
                Loop
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Total : ")
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmsTotal2, "########0.00"))
                ' Every sale and transfer section total is added into pmssaletot, which becomes
                ' the Grand Total. For example, section totals of 1200.00, 300.00 and 500.00 give
                ' 2000.00.
                pmssaletot = pmssaletot + pmsTotal2
                pmsTotal2 = 0
                ' Only this first section steps two rows past its Total, which leaves a blank row
                ' before the next heading. The other sections step one.
                pmsRow = pmsRow + 2
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            End If

            pmsRsSaleNew = Nothing
            pmsRsSaleNew = New ADODB.Recordset
            ' This section uses the same parties and product filter as the first, but takes
            ' invoices booked by any salesperson other than head2.
            pmsRsSaleNew.Open("select sale.*,party.pname from sale left join party on sale.pcode=party.pcode where (((invdate between #" & pmsQDt1 & "# and #" & pmsQDt2 & "#) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(head1))) & "))) and (salespersonno<>" & LTrim(RTrim(Str(head2))) & ") and (invno in (select saledetail.invno from saledetail where pno1 in (" & P_TPROD1 & ")))) order by invdate", pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If pmsRsSaleNew.State = 1 AndAlso pmsRsSaleNew.RecordCount > 0 Then
                pmsRsSaleNew.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "AMC (Life Time) Information")
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Do While pmsRsSaleNew.EOF <> True
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, pmsRsSaleNew.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 1, pmsRsSaleNew.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, pmsRsSaleNew.Fields("pname").Value.ToString)
                    If Not IsDBNull(pmsrs1.Fields("city").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 3, pmsrs1.Fields("city").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, pmsRsSaleNew.Fields("gross").Value)
                    pmsTotal2 = pmsTotal2 + pmsRsSaleNew.Fields("gross").Value
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 5, pmsRsSaleNew.Fields("remarks").Value)
                    pmsRow = pmsRow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    pmsRsSaleNew.MoveNext()
                Loop


                ' The life-time recordset is only released here when it was opened; this method
                ' never opens it.
                If Not IsNothing(pmsRsSaleLifeTime) Then
                    If pmsRsSaleLifeTime.State = 1 Then
                        pmsRsSaleLifeTime.Close()
                    End If
                    pmsRsSaleLifeTime = Nothing
                End If

                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Total : ")
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmsTotal2, "########0.00"))
                pmssaletot = pmssaletot + pmsTotal2
                pmsTotal2 = 0
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If

            pmsRsSaleNew = Nothing
            pmsRsSaleNew = New ADODB.Recordset
            ' This section takes the parties whose msrno is not head1, but keeps only invoices
            ' booked by head2.
            pmsRsSaleNew.Open("select sale.*,party.pname from sale left join party on sale.pcode=party.pcode where (((invdate between #" & pmsQDt1 & "# and #" & pmsQDt2 & "#) and (party.pcode in (select party.pcode from party where msrno<>" & LTrim(RTrim(Str(head1))) & "))) and (salespersonno=" & LTrim(RTrim(Str(head2))) & ") and (invno in (select saledetail.invno from saledetail where pno1 in (" & P_TPROD1 & ")))) order by invdate", pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If pmsRsSaleNew.State = 1 AndAlso pmsRsSaleNew.RecordCount > 0 Then
                pmsRsSaleNew.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "OTHER SALES Information")
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Do While pmsRsSaleNew.EOF <> True
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, pmsRsSaleNew.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 1, pmsRsSaleNew.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, pmsRsSaleNew.Fields("pname").Value.ToString)
                    If Not IsDBNull(pmsrs1.Fields("city").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 3, pmsrs1.Fields("city").Value)
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, pmsRsSaleNew.Fields("gross").Value)
                    pmsTotal2 = pmsTotal2 + pmsRsSaleNew.Fields("gross").Value
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 5, pmsRsSaleNew.Fields("remarks").Value)
                    pmsRow = pmsRow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    pmsRsSaleNew.MoveNext()
                Loop
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Total : ")
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmsTotal2, "########0.00"))
                pmssaletot = pmssaletot + pmsTotal2
                pmsTotal2 = 0
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
        End If

        ' The transfer-out section runs only when p_Selection2 is 2, whatever p_Selection is. It
        ' applies the second sale section's filters to the transferout tables. Its total also
        ' feeds the Grand Total.
        If p_Selection2 = 2 Then
            pmsRsSaleNew = Nothing
            pmsRsSaleNew = New ADODB.Recordset
            pmsRsSaleNew.Open("select TRANSFEROUT.*,party.pname from TRANSFEROUT left join party on TRANSFEROUT.pcode=party.pcode where (((invdate between #" & pmsQDt1 & "# and #" & pmsQDt2 & "#) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(head1))) & "))) and (salespersonno<>" & LTrim(RTrim(Str(head2))) & ") and (invno in (select TRANSFEROUTdetail.invno from TRANSFEROUTdetail where pno1 in (" & P_TPROD1 & ")))) order by invdate", pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If pmsRsSaleNew.State = 1 AndAlso pmsRsSaleNew.RecordCount > 0 Then
                pmsRsSaleNew.MoveFirst()
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, "TransferOut Information")
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Do While pmsRsSaleNew.EOF <> True
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, pmsRsSaleNew.Fields("invno").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 1, pmsRsSaleNew.Fields("invdate").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, pmsRsSaleNew.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 3, pmsrs1.Fields("city").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, pmsRsSaleNew.Fields("gross").Value)
                    pmsTotal2 = pmsTotal2 + pmsRsSaleNew.Fields("gross").Value
                    myform.MSHFlexGrid1.TextMatrix(pmsRow, 5) = pmsRsSaleNew.Fields("remarks").Value
                    pmsRow = pmsRow + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    pmsRsSaleNew.MoveNext()
                Loop
                ' The transfer recordset is closed before the Total row is written; the total is
                ' already held in pmsTotal2.
                If Not IsNothing(pmsRsSaleNew) Then
                    If pmsRsSaleNew.State = 1 Then
                        pmsRsSaleNew.Close()
                    End If
                    pmsRsSaleNew = Nothing
                End If

                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Total : ")
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmsTotal2, "########0.00"))
                pmssaletot = pmssaletot + pmsTotal2
                pmsTotal2 = 0
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            End If
        End If

        ' Setting pmsRow to Rows moves it one past the spare row, so a blank row separates the
        ' Grand Total from the sections above. If the last Total sat on row 10, pmsRow was 11 and
        ' Rows 12. The Grand Total then goes on row 12 and row 11 stays blank.
        pmsRow = myform.MSHFlexGrid1.Rows


        myform.MSHFlexGrid1.Rows = pmsRow + 1
        myform.MSHFlexGrid1.row = pmsRow
        myform.MSHFlexGrid1.col = 2
        ' CellBackColor acts on the current cell, so Row and Col are set before each styling call.
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Grand Total : ")
        myform.MSHFlexGrid1.row = pmsRow
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.cellbackcolor = System.Drawing.Color.Yellow
        ' The Grand Total is formatted to two decimals and is written even when every section was
        ' empty, in which case it shows 0.00.
        myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmssaletot, "########0.00"))
        ' These steps restore Rows = pmsRow + 1 and skip one more row. In the example above,
        ' pmsRow becomes 14 and Rows 15, so row 13 is blank and the payment heading goes on row
        ' 14.
        pmsRow = myform.MSHFlexGrid1.Rows


        myform.MSHFlexGrid1.Rows = pmsRow + 1
        pmsRow = pmsRow + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        Dim chqcash1 As String

        ' These are receipts: money vouchers dated in the range, joined to their detail rows, for
        ' parties with accounttype 1 and on vouchers booked to salesperson head2. They are ordered
        ' by voucher date and then voucher number. Each detail row becomes its own grid line,
        ' showing its cramount.
        chqcash1 = "select [money].narration, moneydetail.*,party.pname from ([money] left join moneydetail on money.mno=moneydetail.mno) left join party on moneydetail.pcode=party.pcode where (([money].mdate between #" & pmsQDt1 & "# and #" & pmsQDt2 & "#) and (party.pcode in (select party.pcode from party where accounttype=1)) and ([money].mno in (select [money].mno from [money] where salespersonno=" & LTrim(RTrim(Str(head2))) & "))) order by [money].[mdate],[money].mno"


        pmsrs = Nothing
        pmsrs = New ADODB.Recordset
        pmsrs.Open(chqcash1, pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' Here only RecordCount is checked, not State.
        If pmsrs.RecordCount > 0 Then
            pmsrs.MoveFirst()

            myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Payment Received On Sales")
            pmsRow = pmsRow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Do While pmsrs.EOF <> True
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, pmsrs.Fields("mno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 1, pmsrs.Fields("mdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, pmsrs.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 3, pmsrs1.Fields("city").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, pmsrs.Fields("cramount").Value)
                ' pmstotal sums cramount for this section, e.g. 250 + 750 gives a Total of
                ' 1000.00.
                pmstotal = pmstotal + pmsrs.Fields("cramount").Value

                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 5, pmsrs.Fields("narration").Value)
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                pmsrs.MoveNext()
            Loop

            ' The receipts recordset is closed before the Total row is written; the sum is already
            ' held in pmstotal.
            If Not IsNothing(pmsrs) Then
                If pmsrs.State = 1 Then
                    pmsrs.Close()
                End If
                pmsrs = Nothing
            End If

            ' CellFontBold acts on the current cell, so Row and Col are moved to the Total label
            ' and then to the amount cell before bolding each.
            myform.MSHFlexGrid1.Row = pmsRow
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Total : ")
            myform.MSHFlexGrid1.Row = pmsRow
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmstotal, "########0.00"))
            ' The section total is added into pmssalretot and pmstotal is reset, so the AMC
            ' section below starts from 0.
            pmssalretot = pmssalretot + pmstotal
            pmstotal = 0
            pmsRow = pmsRow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        End If

        Dim chqcash3 As String

        chqcash3 = ""


        ' The second payment section keeps the head2 voucher filter but swaps the accounttype test
        ' for parties whose msrno is head1. A receipt meeting both filters therefore appears in
        ' both payment sections.
        chqcash3 = "select [money].narration, moneydetail.*,party.pname from ([money] left join moneydetail on [money].mno=moneydetail.mno) left join party on moneydetail.pcode=party.pcode where (([money].mdate between #" & pmsQDt1 & "# and #" & pmsQDt2 & "#) and ([money].mno in (select [money].mno from [money] where salespersonno=" & head2 & ")) and (party.pcode in (select party.pcode from party where msrno=" & LTrim(RTrim(Str(head1))) & "))) order by [money].[mdate],[money].mno"

        pmsrs2 = Nothing
        pmsrs2 = New ADODB.Recordset
        pmsrs2.Open(chqcash3, pmsConn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If pmsrs2.RecordCount > 0 Then
            pmsrs2.MoveFirst()
            myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Payment Received On AMC")
            pmsRow = pmsRow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Do While pmsrs2.EOF <> True
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 0, pmsrs2.Fields("mno").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 1, pmsrs2.Fields("mdate").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, pmsrs2.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 3, pmsrs1.Fields("city").Value)
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, pmsrs2.Fields("cramount").Value)
                pmstotal = pmstotal + pmsrs2.Fields("cramount").Value

                pmsRsSale = Nothing
                pmsRsSale = New ADODB.Recordset
                pmsRsSale.Open("select * from party where pcode = " & s)

                ' The narration comes from the money header, so every detail row of one voucher
                ' shows the same remark.
                myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 5, pmsrs2.Fields("narration").Value)
                pmsRow = pmsRow + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                pmsrs2.MoveNext()
            Loop

            If Not IsNothing(pmsrs2) Then
                If pmsrs2.State = 1 Then
                    pmsrs2.Close()
                End If
                pmsrs2 = Nothing
            End If

            ' The company recordset and pmsRsSale are released here, but only when this section
            ' has rows; otherwise they are left for the final cleanup.
            If Not IsNothing(pmsrs1) Then
                If pmsrs1.State = 1 Then
                    pmsrs1.Close()
                End If
                pmsrs1 = Nothing
            End If

            If Not IsNothing(pmsRsSale) Then
                If pmsRsSale.State = 1 Then
                    pmsRsSale.Close()
                End If
                pmsRsSale = Nothing
            End If


            myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 2, "Total : ")
            myform.MSHFlexGrid1.set_TextMatrix(pmsRow, 4, Format(pmstotal, "########0.00"))
            ' As in the section above, the total goes into pmssalretot and pmstotal returns to 0.
            pmssalretot = pmssalretot + pmstotal
            pmstotal = 0
            pmsRow = pmsRow + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

        End If

        ' The progress window is closed using the handle from pmsSetProcess, or 0 when none was
        ' opened.
        SK_ModGlobal.pmsCloseProcess(MProcess)
        ' The user log stores the form title and at most the first 200 characters of the heading,
        ' which includes the date range.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' The connection is closed after all queries are done. The recordset variables are then
        ' set to Nothing and a garbage collection is forced.
        pmsConn.Close()

        pmsrs2 = Nothing
        pmsrs = Nothing
        pmsrs1 = Nothing
        pmsRsSale = Nothing
        pmsRsSaleNew = Nothing
        pmsRsSaleLifeTime = Nothing
        GC.Collect()
	End Sub

End Class
