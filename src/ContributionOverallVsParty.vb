Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Fills the form's MSHFlexGrid1 with a month-by-month contribution report. Each month from
    ''' cdt1 to cdt2 gets an amount column and a % SHARE column. A totals section shows the overall
    ''' value and each month's total, then one row per party shows its monthly amount and its share
    ''' of that month's total. qtype picks the source: 1 uses sale, 2 uses TRANSFEROUT, and any
    ''' other value combines both with UNION ALL. ALL_PARTY = 0 limits every query to the codes in
    ''' P_TPROD1. Month totals are kept in AMT by share column, so the totals pass must run before
    ''' the party pass.
    ''' </summary>
    Public Sub ContributionOverallVsParty(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal ALL_PARTY As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) Implements IPmsMGTReportNet4.ContributionOverallVsParty


        ' Errors do not stop the report: a failing statement is skipped and execution continues
        ' with the next one, so a failed query or grid call leaves earlier values in place instead
        ' of raising.
        On Error Resume Next
        Dim r1 As Double, c1 As Double, c2 As Double
        Dim x As String, strsql As String, strSQL1 As String, strsqln As String, strsql2 As String, strsql21 As String
        Dim CDT As Date
        ' AMT holds each month's total amount at that month's % SHARE column number (3, 5, 7,
        ' ...). The month-total pass fills it and the party pass reads it back. Its 500 slots
        ' bound the column indexes it can serve.
        Dim AMT(500) As Double
        ' AMTN adds up party amounts at each amount column number (2, 4, 6, ...).
        Dim AMTN(500) As Double
        Dim DISCOUNT1 As Double

        Dim AMT1 As Double, AmtPer As Double, TOTALAMT As Double, ColCount As Double, str6 As String
        Dim str7 As String, Str8 As String

        Dim plng As Long, plng1 As Long, Procid1 As Integer
        Dim CPER As Double, CPER1 As Double
        Dim CHK As Boolean
        Dim clserror As clsPmsErrorLog = New clsPmsErrorLog


        Dim cnn2 As ADODB.Connection

        cnn2 = New ADODB.Connection


        cnn2.Open(constring)

        Dim Rs1 As ADODB.Recordset = New ADODB.Recordset
        Dim Rs As ADODB.Recordset = New ADODB.Recordset

        ' letterformat 0 shows the form while it fills and also drives the progress dialog in the
        ' party loop; any other value keeps the form hidden and skips the progress calls.
        If letterformat = 0 Then
            myform.Show
        Else
            myform.Hide
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "Contribution Analysis Overall Vs Party"
        myform.Label3.Text = "Contribution Analysis Overall Vs Party From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Starts with the two text columns (party, HQtr); c1 is implicitly 0 here, so these
        ' headers go to columns 0 and 1.
        myform.MSHFlexGrid1.set_Cols(2)
        myform.MSHFlexGrid1.set_TextMatrix(0, c1, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(c1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(c1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c1, 1)
        c1 = c1 + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, c1, "HQtr NAME")
        myform.MSHFlexGrid1.set_ColWidth(c1, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(c1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(c1, 1)
        c1 = c1 + 1
        ' Month columns start from day 1 of cdt1's month, so a mid-month start still yields that
        ' month. For example, cdt1 = 15 Jan and cdt2 = 10 Mar give Jan, Feb and Mar, and 1 Apr >
        ' 10 Mar ends the loop. That adds 6 columns, 8 in all: Jan amount 2 / share 3, Feb 4/5,
        ' Mar 6/7. Both later month loops repeat this start and step, so their columns line up
        ' with these headers.
        CDT = DateSerial(Year(cdt1), Month(cdt1), 1)
        Do While CDT <= cdt2
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, c1, Format(CDT, "MMM yy") & "(AMT)")
            myform.MSHFlexGrid1.set_ColWidth(c1, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(c1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(c1, 7)
            c1 = c1 + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, c1, "% SHARE")
            myform.MSHFlexGrid1.set_ColWidth(c1, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(c1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(c1, 7)
            c1 = c1 + 1
            CDT = DateAdd("M", 1, CDT)
            c2 = c2 + 1
        Loop
        ' From here c1 is the current data row and c2 a column counter; row 1 is left blank and
        ' the first data row written is row 2.
        c1 = 1
        c2 = 0

        myform.MSHFlexGrid1.Rows = 2
        ' Overall total for the whole p_Dt1..p_Dt2 range, used as the divisor for each month's
        ' share. The dates sit between # delimiters as date literals, and P_TPROD1 is spliced into
        ' IN (...) as is, so it must already be a comma-separated list of codes.
        If qtype = 1 Then
            If ALL_PARTY = 0 Then
                strsql = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON " & "sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALE.PCODE IN (" & P_TPROD1 & ")"
            Else
                strsql = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON " & "sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            End If
        ElseIf qtype = 2 Then
            If ALL_PARTY = 0 Then
                strsql = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON " & "TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUT.PCODE IN (" & P_TPROD1 & ")"
            Else
                strsql = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON " & "TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

            End If
        Else

            If ALL_PARTY = 0 Then
                strSQL1 = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON " & "sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALE.PCODE IN (" & P_TPROD1 & ")"
                strsqln = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON " & "TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUT.PCODE IN (" & P_TPROD1 & ")"


            Else
                strSQL1 = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON " & "sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                strsqln = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON " & "TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

            End If

            ' In a UNION the column name comes from the first SELECT, so AMT1 names both parts and
            ' the outer SUM adds the sale and transfer totals.
            strsql = "SELECT SUM(AMT1) AS AMT FROM (" & strSQL1 & " UNION ALL " & strsqln & ")"


        End If
        Rs1 = Nothing
        Rs1 = New ADODB.Recordset
        Rs1.Open(strsql, cnn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ' SUM over no rows gives Null; then no total row is written and AMT1 stays 0, so every
        ' month share shows 0 and AMT is never filled.
        If Not IsDBNull(Rs1.Fields("AMT").Value) Then
            AMT1 = Rs1.Fields("AMT").Value


            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            c1 = c1 + 1
            myform.MSHFlexGrid1.row = c1
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(c1, 1, "TOTAL SALE OF VALUE : ")
            myform.MSHFlexGrid1.row = c1
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(c1, 2, Format(AMT1, "######0.00"))


        End If
        If Not IsNothing(Rs1) Then
            If Rs1.State = 1 Then
                Rs1.Close()
            End If
            Rs1 = Nothing
        End If
        ' The month-total row is always added, one row below the overall total when that row
        ' exists.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        c1 = c1 + 1
        myform.MSHFlexGrid1.row = c1
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(c1, 1, "TOTAL SALE IN MONTH : ")

        ' Column 2 is the first month's amount column; each month moves c2 on by two.
        c2 = 2
        CDT = DateSerial(Year(cdt1), Month(cdt1), 1)
        Do While CDT <= cdt2
            If ALL_PARTY = 0 Then


                If qtype = 1 Then
                    ' One month is selected by comparing the invoice date's yyMM with CDT's yyMM.
                    ' The BETWEEN on p_Dt1..p_Dt2 also applies, so the first and last months count
                    ' only days inside the range; for example, from 15 Jan only 15–31 Jan counts.
                    strsql = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT " & "FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE sale.pcode in(" & P_TPROD1 & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    strsql = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT " & "FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE transferout.pcode in(" & P_TPROD1 & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                Else

                    strSQL1 = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 " & "FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE sale.pcode in(" & P_TPROD1 & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    strsqln = "SELECT   SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 " & "FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE transferout.pcode in(" & P_TPROD1 & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                    strsql = "SELECT  SUM(AMT1) AS AMT FROM(" & strSQL1 & " UNION ALL " & strsqln & ")"

                End If

            Else
                If qtype = 1 Then
                    strsql = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT " & "FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE  Format(SALE.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')" & "AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    strsql = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT " & "FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                Else
                    strSQL1 = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 " & "FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE  Format(SALE.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    strsqln = "SELECT   SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 " & "FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    strsql = "SELECT  SUM(AMT1) AS AMT FROM(" & strSQL1 & " UNION ALL " & strsqln & ")"

                End If
            End If

            Rs1 = Nothing
            Rs1 = New ADODB.Recordset
            Rs1.Open(strsql, cnn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' A month with no invoices gives Null, shown as 0.00.
            If Not IsDBNull(Rs1.Fields("AMT").Value) Then
                AmtPer = Rs1.Fields("AMT").Value
            Else
                AmtPer = 0
            End If
            myform.MSHFlexGrid1.row = c1
            myform.MSHFlexGrid1.col = c2
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(c1, c2, Format(AmtPer, "########0.00"))
            c2 = c2 + 1
            ' The share is month amount over overall total, e.g. 2500 / 10000 * 100 = 25.00. AMT
            ' is stored after c2 has moved to the share column, matching the party loop, which
            ' also reads AMT after advancing c2.
            If AMT1 <> 0 Then ' to avoid the division by Zero error
                myform.MSHFlexGrid1.row = c1
                myform.MSHFlexGrid1.col = c2
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(c1, c2, Format(AmtPer / AMT1 * 100, "########0.00"))
                AMT(c2) = AmtPer
                c2 = c2 + 1
            Else

                ' With no overall total the share cell gets 0 and AMT stays 0 for this column, so
                ' every party shows 0.0 for this month.
                myform.MSHFlexGrid1.set_TextMatrix(c1, c2, 0.0)
                c2 = c2 + 1
            End If

            ' The recordset is closed each month before the next query opens a fresh one on the
            ' same connection.
            If Not IsNothing(Rs1) Then
                If Rs1.State = 1 Then
                    Rs1.Close()
                End If
                Rs1 = Nothing
            End If
            CDT = DateAdd("M", 1, CDT)

        Loop


        ' Party list, accounttype 1 only, ordered by name then district; the district name fills
        ' the HQtr column, and the left join keeps parties without a matching district.
        If ALL_PARTY = 0 Then
            strsql = "select party.pname, party.pcode,district.districtname from (party left join district on district.districtno=party.partydistrict)where party.accounttype=1 and party.pcode in(" & P_TPROD1 & ")" & " order by party.pname,district.districtname"
        Else


            strsql = "select party.pname, party.pcode,district.districtname from (party left join district on district.districtno=party.partydistrict)where party.accounttype=1 " & " order by party.pname,district.districtname"
        End If
        Rs = Nothing
        Rs = New ADODB.Recordset
        Rs.Open(strsql, cnn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

        ' The static cursor gives a real RecordCount and lets AbsolutePosition below number the
        ' current record.
        If Rs.RecordCount > 0 Then
            Rs.MoveFirst()
        End If

        plng = Rs.RecordCount
        Do While Not Rs.EOF


            If letterformat = 0 Then
                ' On the first record a progress dialog opens and its id is kept in Procid1. On
                ' later records pmsProcessStatus is polled. When it returns True, the recordset
                ' and connection are closed and the routine returns with the rows filled so far,
                ' skipping the user log and pmsCloseProcess at the end.
                str6 = Rs.AbsolutePosition
                plng1 = CLng(str6)
                str7 = "Contribution Analysis Overall Vs. Party From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(plng1) = 1 Then
                    Procid1 = pmsSetProcess("Please Wait !!! Preparing Report.....", str7)
                Else
                    If pmsProcessStatus(Procid1, "") Then
                        Rs.Close()
                        cnn2.Close()
                        Exit Sub
                    End If
                End If
                str8 = "Gathering Information....."
            End If

            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            c1 = c1 + 1
            myform.MSHFlexGrid1.set_TextMatrix(c1, 0, Rs.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(c1, 1, Rs.Fields("districtname").Value)


            ' Each party's code goes into its own per-month queries, so parties × months queries
            ' run, e.g. 40 parties over 3 months run 120.
            x = Rs.Fields("pcode").Value

            ' c2 restarts at column 2 for each party, so its cells line up with the header months.
            c2 = 2
            CDT = DateSerial(Year(cdt1), Month(cdt1), 1)
            Do While CDT <= cdt2
                If qtype = 1 Then
                    strsql = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT" & " FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE sale.pcode in(" & x & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')  AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                ElseIf qtype = 2 Then
                    strsql = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE transferout.pcode in(" & x & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')  AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"

                Else
                    strSQL1 = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 " & "FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE sale.pcode in(" & x & ") AND Format(SALE.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')  AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    strsqln = "SELECT   SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 " & "FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE transferout.pcode in(" & x & ") AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & CDT & "', 'yyMM')  AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    strsql = "SELECT  SUM(AMT1) AS AMT FROM(" & strSQL1 & " UNION ALL " & strsqln & ")"
                End If
                Rs1 = Nothing
                Rs1 = New ADODB.Recordset
                Rs1.Open(strsql, cnn2, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                CPER = 0
                TOTALAMT = 0
                If Not IsDBNull(Rs1.Fields("AMT").Value) Then
                    TOTALAMT = Rs1.Fields("AMT").Value
                Else
                    CPER = 0
                    TOTALAMT = 0
                End If
                ' AMTN(c2) adds this party's amount into the running sum for this amount column.
                AMTN(c2) = Val(AMTN(c2)) + Val(TOTALAMT)
                myform.MSHFlexGrid1.set_TextMatrix(c1, c2, Format(Val(TOTALAMT), "#######0.00"))
                c2 = c2 + 1
                ' c2 now points at the share column, the same index AMT was filled at. The share
                ' is party amount / month total, e.g. 500 / 2500 * 100 = 20.00, and a month whose
                ' total was 0 or never stored shows 0.0.
                If Val(AMT(c2)) <> 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(c1, c2, Format((Val(TOTALAMT) / Val(AMT(c2))) * 100, "#######0.00"))
                    c2 = c2 + 1


                Else
                    myform.MSHFlexGrid1.set_TextMatrix(c1, c2, "0.0")
                    c2 = c2 + 1
                End If

                If Not IsNothing(Rs1) Then

                    If Rs1.State = 1 Then
                        Rs1.Close()
                    End If
                    Rs1 = Nothing

                End If
                CDT = DateAdd("M", 1, CDT)

            Loop

            Rs.MoveNext()
        Loop
        If Not IsNothing(Rs) Then
            If Rs.State = 1 Then
                Rs.Close()
            End If
            Rs = Nothing
        End If

        ' After a full run, the report title and the first 200 characters of the header label are
        ' logged for LoginOperator, and the progress dialog is closed.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        Call pmsCloseProcess(Procid1)
        cnn2.Close()
        Rs1 = Nothing
        Rs = Nothing
        ' Forces a garbage collection so the released ADO COM wrappers can be collected.
        GC.Collect()
    End Sub
End Class
