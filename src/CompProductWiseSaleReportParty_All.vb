' Builds a party-by-month sales comparison grid on the passed form. There is one row per party
' with account type 1, one column per calendar month from cdt1's month through cdt2, and a closing
' TOTAL column. For each month it walks the party recordset in name order and queries that party's
' sale value, transfer-out value or both, as qtype selects. It fills one cell per party, a month
' total row, and per-party running totals kept in nk. Those party totals go into the TOTAL column
' only after every month is done, followed by a grand total and a user-log entry.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing.Printing
Imports Microsoft.VisualBasic.DateAndTime
Imports System.DateTime
Partial Public Class PmsMGTReportNet4
	Public Sub CompProductWiseSaleReportParty_All(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any failing statement, such as a query or a grid call, is skipped and the method carries
        ' on, so failures show up as blank or zero cells rather than exceptions.
        On Error Resume Next
        Dim l_ErrorLog As New clsPmsErrorLog

        Dim oconat As ADODB.Connection

        oconat = New ADODB.Connection
        oconat.Open(constring)

        Dim col As Integer
        Dim d1 As Date
        Dim d2 As Date
        Dim prog As Integer
        Dim sp2 As String
        Dim sp3 As String
        Dim rowc As Integer
        Dim x As Integer
        Dim iname As Integer
        Dim tunit As Double
        Dim rptheadname As String
        Dim eunit As Integer
        Dim ptotal As Double
        Dim saleunit As Double
        Dim ss8 As String

        Dim veridrs As ADODB.Recordset
        Dim vsaleret As ADODB.Recordset
        Dim drs As ADODB.Recordset

        veridrs = New ADODB.Recordset
        vsaleret = New ADODB.Recordset
        drs = New ADODB.Recordset


        sp2 = "select count(*) as aa from party where accounttype=1"


        ' The progress window opens only when letterformat is 0, yet pmsCloseProcess(prog) is
        ' called at the end in either case.
        If letterformat = 0 Then


            ss8 = "Monthly Comparison (All Party) From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
            prog = pmsSetProcess("Please Wait !!! Preparing Report.....", ss8)

        End If
        drs = Nothing
        drs = New ADODB.Recordset
        drs.Open(sp2, oconat, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The party count taken here sizes both nk and the grid rows, so it must match the party
        ' query below.
        sp3 = drs.Fields("AA").Value
        If Not IsNothing(drs) Then
            If drs.State = ADODB.ObjectStateEnum.adStateOpen Then
                drs.Close()
            End If
            drs = Nothing
        End If

        ' nk is indexed by grid row, so parties use 1 to the count and index 0 stays unused.
        Dim nk(CType(sp3, Integer)) As Double
        ' With Option Strict Off the count string is converted and added numerically, so 3 parties
        ' give 7 rows: the header, 3 party rows, a blank row, the total row and one spare.
        sp3 = sp3 + 4
        sp2 = "select party.*,DISTRICT.DISTRICTNAME from (party LEFT JOIN DISTRICT ON DISTRICT.DISTRICTNO=PARTY.PARTYDISTRICT) where accounttype=1 ORDER BY PNAME"


        drs = Nothing
        drs = New ADODB.Recordset
        drs.Open(sp2, oconat, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' d1 is moved to the first of cdt1's month so that month steps land on whole months. The
        ' d3 and d4 copies below let the header loop run without disturbing d1 and d2 for the data
        ' loop.
        d1 = New Date(cdt1.Year, cdt1.Month, 1)
        d2 = cdt2
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)

        myform.Text = "Monthly Comparison For All Party"

        myform.Label3.Text = "Monthly Comparison (All Party) From : " + Format(cdt1, "dd/MM/yy") + " To " + Format(cdt2, "dd/MM/yy")
        Dim d3 As Date
        d3 = d1
        Dim d4 As Date
        d4 = d2

        rowc = 2

        myform.MSHFlexGrid1.set_Cols(2)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PARTY NAME[PLACE]")
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "HQtr")
        myform.MSHFlexGrid1.set_ColWidth(0, 4000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        col = 2
        ' Each step starts on the first day of a month, so every month the range touches gets a
        ' column. For 15 Jan to 10 Mar this gives Jan, Feb and Mar. The data loop below uses the same
        ' test, so the columns and passes stay aligned.
        Do While (d3 <= d4)
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, Format((d3), "MMM yy"))
            myform.MSHFlexGrid1.set_ColWidth(col, 1500)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)

            d3 = d3.AddMonths(1)
            col = col + 1
        Loop
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "TOTAL")
        myform.MSHFlexGrid1.set_ColWidth(col, 1500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 7)

        ' rowc now holds the TOTAL column index; for January to March it is 5, after month columns
        ' 2, 3 and 4.
        rowc = col

        myform.MSHFlexGrid1.Rows = sp3
        myform.Show()
        x = 2

        ' Each pass fills grid column x for month d1, starting at 2 to match the header. The
        ' recordset is rewound on every pass, so each party keeps the same row in every month.
        Do While (d1 <= d2)


            If drs.RecordCount > 0 Then
                drs.MoveFirst()
            Else
                ' With no parties the method returns here after closing the recordset, the
                ' connection and the progress window. The user log is not written.
                drs.Close()
                oconat.Close()
                Call pmsCloseProcess(prog)
                Exit Sub
            End If
            ptotal = 0
            saleunit = 0
            ' col counts grid rows here, and party rows start at 1 below the header.
            col = 1
            Do While Not drs.EOF

                iname = drs.Fields("pcode").Value
                tunit = 0
                ' qtype 1 takes sales only, 2 takes transfer-outs only and 3 adds both; any other
                ' value leaves every cell at 0.00.
                If qtype = 1 Or qtype = 3 Then
                    ' Months are matched by comparing "MMM yy" strings, so each cell covers the
                    ' whole calendar month, including days before cdt1 in the first month and
                    ' after cdt2 in the last. A month with no rows sums to NULL, which leaves
                    ' tunit at 0.
                    sp2 = "select sum((quantity*rate)-discount) as sss from saledetail LEFT JOIN SALE ON SALE.INVNO=SALEDETAIL.INVNO where format(SALE.invdate,'MMM yy')='" + Format(d1, "MMM yy") + "' and SALE.pcode =" & iname & ""
                    vsaleret = Nothing
                    vsaleret = New ADODB.Recordset
                    vsaleret.Open(sp2, oconat, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not IsDBNull(vsaleret.Fields("SSS").Value) Then
                        tunit = vsaleret.Fields("SSS").Value
                    End If
                    If Not IsNothing(vsaleret) Then
                        If vsaleret.State = ADODB.ObjectStateEnum.adStateOpen Then
                            vsaleret.Close()
                        End If
                        vsaleret = Nothing
                    End If
                End If


                If qtype = 2 Or qtype = 3 Then

                    sp2 = "select sum((quantity*rate)-discount) as sss from transferoutdetail where invno in (select transferout.invno from transferout where ((format(invdate,'MMM yy')='" + Format(d1, "MMM yy") + "') and pcode =" + LTrim(RTrim(Str(iname))) + "))"
                    veridrs = Nothing
                    veridrs = New ADODB.Recordset
                    veridrs.Open(sp2, oconat, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If Not IsDBNull(veridrs.Fields("SSS").Value) Then
                        tunit = tunit + veridrs.Fields("SSS").Value
                    End If
                    If Not IsNothing(veridrs) Then
                        If veridrs.State = ADODB.ObjectStateEnum.adStateOpen Then
                            veridrs.Close()
                        End If
                        veridrs = Nothing
                    End If
                End If
                ' Party name, city and district are written only on the first month pass, since
                ' later passes revisit the same rows.
                If x = 2 Then
                    rptheadname = ""
                    rptheadname = rptheadname + drs.Fields("pname").Value
                    If Not IsDBNull(drs.Fields("city").Value) Then
                        If Len(LTrim(RTrim(drs.Fields("city").Value))) > 0 Then
                            rptheadname = rptheadname + ", "
                            rptheadname = rptheadname + drs.Fields("city").Value
                        End If
                    End If
                    myform.MSHFlexGrid1.set_TextMatrix(col, x - 2, rptheadname)
                    If Not IsDBNull(drs.Fields("districtname").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(col, x - 1, drs.Fields("districtname").Value)
                    End If
                End If
                ' Only positive amounts enter the month total and nk. Zero or negative sums show
                ' as 0.00 and are not accumulated.
                If tunit > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, x, Format(tunit, "########0.00"))
                    saleunit = saleunit + tunit
                    nk(col) = nk(col) + tunit
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, x, "0.00")
                End If
                col = col + 1
                drs.MoveNext()

            Loop

            ' After the last party, col equals the party count plus 1, so the month total lands
            ' two rows below the last party. For 3 parties that is row 5, with row 4 left blank.
            myform.MSHFlexGrid1.row = (col + 1)
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(col + 1, 0, "TOTAL : ")
            myform.MSHFlexGrid1.row = (col + 1)
            myform.MSHFlexGrid1.col = x

            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(col + 1, x, Format(saleunit, "########0.00"))
            x = x + 1
            d1 = d1.AddMonths(1)


        Loop
        If Not IsNothing(drs) Then
            If drs.State = ADODB.ObjectStateEnum.adStateOpen Then
                drs.Close()
            End If
            drs = Nothing
        End If
        saleunit = 0
        eunit = 1

        ' This writes each party's sum over all months into the TOTAL column. eunit stops at the
        ' same value the month loop left in col, so the grand total shares the month total row.
        Do While (eunit < col)
            myform.MSHFlexGrid1.set_TextMatrix(eunit, rowc, Format(nk(eunit), "########0.00"))
            saleunit = nk(eunit) + saleunit
            eunit = eunit + 1
        Loop
        myform.MSHFlexGrid1.row = (eunit + 1)
        myform.MSHFlexGrid1.col = rowc
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(eunit + 1, rowc, Format(saleunit, "########0.00"))

        Call pmsCloseProcess(prog)

        ' The log entry takes the form caption and at most the first 200 characters of the heading
        ' label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        oconat.Close()

        veridrs = Nothing
        vsaleret = Nothing
        drs = Nothing

        System.GC.Collect()
    End Sub
End Class
