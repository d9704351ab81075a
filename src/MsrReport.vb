Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills the form's MSHFlexGrid1 with one row per invoice for the representatives in msrn, then
    ''' adds a grand-total row. P_RTYPE picks the source: 1 reads sale, 2 reads transferout, and 3
    ''' or any other value reads both. msrn is spliced into SQL IN lists, so it must be
    ''' comma-separated numbers such as "4,9". p_Dt1 and p_Dt2 go between # delimiters, which is why
    ''' MsrReport_Main passes them as month/day/year text; cdt1 and cdt2 only feed the captions.
    ''' </summary>
    Public Sub MsrReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A statement that raises an error is skipped and the next one runs, so a failed query or
        ' a missing field leaves cells blank instead of stopping the report.
        On Error Resume Next
        Dim PmsErrorLog As New clsPmsErrorLog

        Dim MyCn As New ADODB.Connection
        ' This one connection serves the invoice query, the parameter query and every per-invoice
        ' share query. It is closed either on cancel or at the end.
        MyCn.Open(constring)

        Dim fileno As Integer
        Dim i, j As Integer
        Dim totalli As Double

        Dim MyRsTemp As New ADODB.Recordset
        Dim MyRsTemp1 As New ADODB.Recordset
        Dim MyRsTemp2 As New ADODB.Recordset

        Dim SearchSTR As String

        Dim msramt As Double
        Dim ROWINDEX As Integer
        Dim headervalue() As String
        Dim proddisc As Double
        Dim totalproddisc As Double
        Dim totalcashdisc As Double
        Dim cridt As Double
        Dim prodtot As Double
        Dim pcodeno As Integer
        ' Indices 0 to 10 exist, but only 1 to 10 are filled; heading n goes to grid column n - 1.
        ReDim headervalue(10)
        Dim bcnt As Long
        Dim bcntstr As String
        Dim strStatus As String
        Dim titlemessage1 As String
        Dim TRow As Long

        ' Each invoice is joined through its party to that party's share details. Only share
        ' headers whose sdate has the same month and two-digit year as the invoice date count.
        ' Because the WHERE tests PARTYSHAREDETAIL.msrno, invoices whose party has no share detail
        ' for a selected representative drop out despite the LEFT JOIN. UNION without ALL removes
        ' the duplicate rows that several matching share details would produce.
        SearchSTR = "SELECT type, invno, invdate, total, prodwisetax, prodwisediscount, cashdiscount, total, sale.pcode, party.pname, district.districtname FROM (((sale LEFT JOIN party ON party.pcode = sale.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy')  union " & _
        "select type,invno,invdate,total,prodwisetax,prodwisediscount,cashdiscount,total,transferout.pcode,party.pname, district.districtname  from (((TRANSFEROUT LEFT JOIN party ON party.pcode = TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=TRANSFEROUT.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(TRANSFEROUT.INVDaTE,'MMM yy') order by invno,invdate"
        If P_RTYPE = 3 Then
            SearchSTR = "SELECT type, invno, invdate, total, prodwisetax, prodwisediscount, cashdiscount, total, sale.pcode, party.pname, district.districtname FROM (((sale LEFT JOIN party ON party.pcode = sale.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy')  union " & _
            "select type,invno,invdate,total,prodwisetax,prodwisediscount,cashdiscount,total,transferout.pcode,party.pname, district.districtname  from (((TRANSFEROUT LEFT JOIN party ON party.pcode = TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=TRANSFEROUT.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(TRANSFEROUT.INVDaTE,'MMM yy') order by invno,invdate"
        ElseIf P_RTYPE = 1 Then
            ' DISTINCT does what UNION does in the combined query: a party with several matching
            ' share details would otherwise yield the same invoice more than once.
            SearchSTR = "SELECT DISTINCT type, invno, invdate, total, prodwisetax, prodwisediscount, cashdiscount, total, sale.pcode, party.pname, district.districtname FROM (((sale LEFT JOIN party ON party.pcode = sale.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=SALE.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where SALE.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(SALE.INVDaTE,'MMM yy') order by invno,invdate"
        ElseIf P_RTYPE = 2 Then
            SearchSTR = "select distinct type,invno,invdate,total,prodwisetax,prodwisediscount,cashdiscount,total,transferout.pcode,party.pname, district.districtname  from  (((TRANSFEROUT LEFT JOIN party ON party.pcode = TRANSFEROUT.pcode) LEFT JOIN district ON district.districtno = party.partydistrict) LEFT JOIN PARTYSHAREDETAIL ON PARTYSHAREDETAIL.PARTYCODE=TRANSFEROUT.PCODE) LEFT JOIN PARTYSHARE ON PARTYSHARE.SNO=PARTYSHAREDETAIL.SNO where TRANSFEROUT.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  PARTYSHAREDETAIL.msrno in ( " & msrn & " ) and FORMAT(partyshare.sdate,'MMM yy')=format(TRANSFEROUT.INVDaTE,'MMM yy') order by invno,invdate"
        End If

        MyRsTemp = Nothing
        MyRsTemp = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which supplies the RecordCount and AbsolutePosition
        ' read further down.
        MyRsTemp.Open(SearchSTR, MyCn, 3)

        ' Only the first row of parameter is read. Its two words become the prefixes in the
        ' invoice-number column.
        SearchSTR = "select salereportword, toutreportword from parameter"

        MyRsTemp2 = Nothing
        MyRsTemp2 = New ADODB.Recordset
        MyRsTemp2.Open(SearchSTR, MyCn, 3)

        ' The grid starts with four rows, one of them the fixed header, and gains one row per
        ' invoice. This keeps room for the blank separator and the total row.
        myform.MSHFlexGrid1.Rows = 4
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.fixedrows = 1
        ' With no invoices the loop does nothing, and the total row still appears with a count of
        ' 0 and all sums 0.00.
        If MyRsTemp.RecordCount > 0 Then MyRsTemp.MoveFirst()
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Bill Wise MSR Wise Sale Report"
        myform.Label3.Text = "Bill Wise MSR Wise Sale Report  From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        headervalue(1) = "INV NO"
        headervalue(2) = "INV DATE"
        headervalue(3) = "PARTY NAME"
        headervalue(4) = "CITY"
        headervalue(5) = "SALE AMT"
        headervalue(6) = "TAX AMT"
        headervalue(7) = "DISC AMT"
        headervalue(8) = "CASH DISC"
        headervalue(9) = "NET AMT"
        headervalue(10) = "SHARE AMT"

        For ROWINDEX = 0 To 9
            myform.MSHFlexGrid1.set_TextMatrix(0, ROWINDEX, headervalue(ROWINDEX + 1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)

        ' Alignment 1 is left-centred and 7 is right-centred. The four text columns sit left and
        ' the six amount columns right, in both header and body cells.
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

        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)


        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)

        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)

        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        ' j is the grid row being written, starting just under the header, and i counts invoices
        ' for the total row. The six sums below match columns 4 to 9.
        j = 1
        i = 0
        totalli = 0
        proddisc = 0
        totalproddisc = 0
        totalcashdisc = 0
        cridt = 0
        msramt = 0
        TRow = MyRsTemp.RecordCount

        While MyRsTemp.EOF = False

            ' Progress display and cancel checks run only when letterformat is 0, the same
            ' condition under which the form is shown at the end.
            If letterformat = 0 Then
                '-----------For Process Report
                bcntstr = CStr(MyRsTemp.AbsolutePosition)
                ' AbsolutePosition is 1 on the first record, which opens the progress window;
                ' every later record asks pmsProcessStatus whether to stop.
                bcnt = CLng(bcntstr)
                titlemessage1 = "Bill Wise MSR Wise Sale Report" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If VB.Val(bcnt) = 1 Then
                    fileno = pmsSetProcess("Please Wait !!! Preparing Report.....", titlemessage1)
                ElseIf pmsProcessStatus(fileno, "") Then
                    If MyRsTemp1.State = 1 Then MyRsTemp1.Close()
                    If MyRsTemp2.State = 1 Then MyRsTemp2.Close()
                    If MyRsTemp.State = 1 Then MyRsTemp.Close()
                    MyCn.Close()
                    Exit Sub
                End If
                strStatus = "Gathering Information....."
                '-------------End

            End If
            '----------FOR GATHER INFORMATION


            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' Column 0 joins the parameter prefix for the record's type, " - " and the invoice
            ' number without leading spaces. A type other than SALE or TOUT leaves the cell empty.
            If MyRsTemp.Fields("type").Value = "SALE" Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, MyRsTemp2!salereportword + " - " + LTrim(MyRsTemp!invno))
            ElseIf MyRsTemp.Fields("type").Value = "TOUT" Then
                myform.MSHFlexGrid1.set_TextMatrix(j, 0, MyRsTemp2!toutreportword + " - " + LTrim(MyRsTemp!invno))
            End If

            ' Rows is always j + 3 at this point, because it starts at 4 while j starts at 1 and
            ' both grow by one per invoice. So these guards never add a row.
            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 1, Format(MyRsTemp.Fields("invdate").Value, "dd/MM/yy"))

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 2, MyRsTemp.Fields("pname").Value)

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 3, MyRsTemp.Fields("districtname").Value)

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(MyRsTemp.Fields("total").Value, "#######0.00"))
            totalli = totalli + MyRsTemp.Fields("total").Value

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(MyRsTemp.Fields("prodwisetax").Value, "#######0.00"))
            ' proddisc accumulates prodwisetax and feeds the TAX AMT total, not a discount.
            proddisc = proddisc + MyRsTemp.Fields("prodwisetax").Value

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(MyRsTemp.Fields("prodwisediscount").Value, "#######0.00"))
            totalproddisc = totalproddisc + MyRsTemp.Fields("prodwisediscount").Value

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 7, Format(MyRsTemp.Fields("cashdiscount").Value, "#######0.00"))
            totalcashdisc = totalcashdisc + MyRsTemp.Fields("cashdiscount").Value


            ' Net is total minus both discounts, with tax left in. For total 1000, product
            ' discount 50 and cash discount 20, NET AMT is 930.00.
            prodtot = MyRsTemp.Fields("total").Value - MyRsTemp.Fields("prodwisediscount").Value - MyRsTemp.Fields("cashdiscount").Value
            pcodeno = MyRsTemp.Fields("pcode").Value

            ' Sums the percentages of every selected representative on this party's share details
            ' for the invoice's month, so two representatives at 10 and 5 give 15.
            SearchSTR = "select sum(msrper) as msrper from partysharedetail where msrno in ( " & msrn & " ) and partycode in ( " & pcodeno & " ) and sno in (select partyshare.sno from partyshare where format(sdate,'MMM yy') = '" & Format(MyRsTemp.Fields("invdate").Value, "MMM yy") & "' )"

            If MyRsTemp1.State = 1 Then MyRsTemp1.Close()
            MyRsTemp1 = Nothing
            MyRsTemp1 = New ADODB.Recordset
            MyRsTemp1.Open(SearchSTR, MyCn, 3)

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(prodtot, "########0.00"))
            cridt = cridt + prodtot

            If myform.MSHFlexGrid1.Rows <= j Then myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ' SHARE AMT is msrper percent of the net amount: 15 / 100 * 930 gives 139.50, and the
            ' same value is added to msramt.
            myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(MyRsTemp1.Fields("msrper").Value / 100 * prodtot, "########0.00"))
            msramt = msramt + MyRsTemp1.Fields("msrper").Value / 100 * prodtot

            ' This extra row keeps the grid three rows ahead of j, leaving space below the last
            ' invoice for a blank line and the total row.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            i = i + 1
            j = j + 1

            MyRsTemp.MoveNext()
        End While

        If IsNothing(MyRsTemp1) = False Then
            If MyRsTemp1.State = 1 Then MyRsTemp1.Close()
        End If

        If IsNothing(MyRsTemp2) = False Then
            If MyRsTemp2.State = 1 Then MyRsTemp2.Close()
            MyRsTemp2 = Nothing
        End If

        If IsNothing(MyRsTemp) = False Then
            If MyRsTemp.State = 1 Then MyRsTemp.Close()
            MyRsTemp = Nothing
        End If

        ' Skipping one row leaves a blank line. With 3 invoices, data fill rows 1 to 3, row 4
        ' stays empty, and totals go to row 5 of a 7-row grid.
        j = j + 1

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Setting row and col first makes cellbackcolor colour only the G TOTAL label cell.
        myform.MSHFlexGrid1.row = j
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(j, 0, "G TOTAL : ")
        ' Str puts a leading space before a non-negative number, so three invoices show " 3".
        myform.MSHFlexGrid1.set_TextMatrix(j, 1, Str(i))
        myform.MSHFlexGrid1.set_TextMatrix(j, 4, Format(totalli, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(j, 5, Format(proddisc, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(j, 6, Format(totalproddisc, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(j, 7, Format(totalcashdisc, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(j, 8, Format(cridt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(j, 9, Format(msramt, "########0.00"))
        ' When letterformat is not 0, no progress window was opened and fileno is still 0.
        pmsCloseProcess(fileno)

        ' The user log receives the form title and at most the first 200 characters of the caption
        ' with the date range.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        MyCn.Close()

        MyRsTemp = Nothing
        MyRsTemp1 = Nothing
        MyRsTemp2 = Nothing

        GC.Collect()

    End Sub


End Class
