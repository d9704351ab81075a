' Builds a monthly contribution grid on a passed-in form. For each month from cdt1 to cdt2 it
' shows the overall amount, then, on one row per district, that district's amount and its
' percentage share of the month's total. Amounts are Jet SQL sums over sale lines, transfer-out
' lines, or both, chosen by qtype. The header loop, the month-total row and every district row
' walk the same month sequence, so their columns line up. The array arr carries each month's total
' from the total row to the district rows, and a progress panel is driven once per district.
Imports Microsoft.VisualBasic.Compatibility
Imports ADODB
Imports System.Globalization
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Rewrites a date string as month-first invariant text for use between Jet's # delimiters. The
    ''' invariant culture is tried before the current culture, so text both could parse, such as
    ''' "03/04/2024", is read month-first. Text that neither culture accepts yields an empty string.
    ''' </summary>
    Private Shared Function ToJetDateText(ByVal value As String) As String
        Dim d As Date
        If Date.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.None, d) OrElse Date.TryParse(value, CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
            Return d.ToString("MM/dd/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
        End If
        Return String.Empty
    End Function

    Public Sub ContributionOverallVsHeadQtr(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' On Error Resume Next skips any failing statement, such as a query or grid call, and
        ' carries on, so the report keeps going rather than raising an exception.
        On Error Resume Next
        Dim errlog As New clsPmsErrorLog
        Dim sqlstring As String, prosqlstring As String, tsqlstring As String
        Dim heading As String
        Dim col As Integer, arrcol As Integer, halfmonth As Integer, m As Integer, arrm As Integer, m1 As Integer
        Dim pnlProcess As Integer
        Dim curdate As Date, halfcurdate As Date, enddate As Date, totmonths As Date, lastdate As Date
        Dim amount As Double, tamount As Double, totamount As Double, fltAmount As Double, xslabel As String, damount As Double
        Dim halfqry As String, tmpquery As String, todate As String
        Dim cn As New ADODB.Connection
        ADOStrcnn = constring
        cn.Open(constring)
        ' Both bounds are rewritten once here and then pasted into every query below.
        p_Dt1 = ToJetDateText(p_Dt1)
        p_Dt2 = ToJetDateText(p_Dt2)
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString, myform.Label3.Font.Size, FontStyle.Bold)
        myform.Text = "Contribution Analysis Overall Vs. Head Qtr."
        myform.Label3.Text = "Contribution Analysis Overall Vs. Head Qtr. From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")
        Dim rs As New ADODB.Recordset, rsusrinfo As ADODB.Recordset, sts As ADODB.Recordset, distrs As ADODB.Recordset
        Dim distcode, tmpstr As String, i As Integer
        ' Columns 0 and 1 hold the headquarter and area names, and each month then adds an amount
        ' column followed by a % share column.
        myform.MSHFlexGrid1.set_Cols(2)
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "HQTR NAME")
        myform.MSHFlexGrid1.set_ColWidth(col, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(0, col, "AREA NAME")
        myform.MSHFlexGrid1.set_ColWidth(col, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(col, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(col, 1)
        col = col + 1
        curdate = cdt1
        ' Months are compared as yyMM numbers, so the loop takes each calendar month from cdt1
        ' through cdt2 whatever the day. For example, Nov 2023 to Feb 2024 gives 2311, 2312, 2401
        ' and 2402: four months and ten columns in all.
        Do While Val(Format(curdate, "yyMM")) <= Val(Format(cdt2, "yyMM"))
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, col, Format(curdate, "MMM yy") & "(AMT)")
            myform.MSHFlexGrid1.set_ColWidth(col, 1800)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(0, col, "% SHARE")
            myform.MSHFlexGrid1.set_ColWidth(col, 1200)
            myform.MSHFlexGrid1.set_ColAlignment(col, 7)
            col = col + 1
            curdate = DateAdd("M", 1, curdate)
            halfmonth = halfmonth + 1
        Loop
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' arr is indexed by each month's % share column number and holds that month's overall
        ' total. Indices run to 500, so percent columns 3, 5, 7 and so on fit for up to 249
        ' months.
        Dim arr(500) As Double
        myform.MSHFlexGrid1.FixedCols = 2
        ' From here col serves as a row index, not a column index.
        col = 1
        ' qtype 1 sums sale lines and 2 sums transfer-out lines. Any other value adds both through
        ' a UNION ALL of the two single-row sums. Each line is valued as quantity times rate minus
        ' discount.
        If qtype = 1 Then
            sqlstring = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
        ElseIf qtype = 2 Then
            sqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
        Else
            prosqlstring = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            tsqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE  TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
            sqlstring = "SELECT SUM(AMT1) AS AMT FROM(" & prosqlstring & " UNION ALL " & tsqlstring & ")"
        End If
        rs.Open(sqlstring, cn, CursorTypeEnum.adOpenStatic)
        ' The total row is added only when the sum is not null. Otherwise col stays at 1, so the
        ' month row lands one row higher, and totamount stays 0, so every % share cell becomes 0.
        ' The total is written into column 2, which is the first month's amount column.
        If Not IsDBNull(rs("AMT").Value) Then
            totamount = rs("AMT").Value
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            col = col + 1
            myform.MSHFlexGrid1.set_TextMatrix(col, 1, "TOTAL SALE VALUE: ")
            myform.MSHFlexGrid1.set_TextMatrix(col, 2, Format(totamount, "######0.00"))
        End If
        rs.Close()
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        col = col + 1
        myform.MSHFlexGrid1.set_TextMatrix(col, 1, "TOTAL SALE IN MONTH: ")
        ' halfmonth restarts at 2, the first month's amount column, and moves two columns per
        ' month, matching the header loop.
        halfmonth = 2
        curdate = cdt1
        Do While Val(Format(curdate, "yyMM")) <= Val(Format(cdt2, "yyMM"))
            If qtype = 1 Then
                ' Each monthly query keeps rows whose INVDATE formats to the same yyMM as curdate
                ' and that also fall within the overall range. curdate enters the SQL through its
                ' default string conversion.
                sqlstring = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM'))AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
            ElseIf qtype = 2 Then
                sqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE  Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM'))AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            Else
                prosqlstring = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM')) AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                tsqlstring = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE  Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM')) AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                sqlstring = "SELECT SUM(AMT1) AS AMT FROM(" & prosqlstring & " UNION ALL " & tsqlstring & ")"
            End If
            rs.Open(sqlstring, cn, CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(rs("AMT").Value) Then
                amount = rs("AMT").Value
            Else
                amount = 0
            End If

            myform.MSHFlexGrid1.set_TextMatrix(col, halfmonth, Format(amount, "########0.00"))
            halfmonth = halfmonth + 1
            ' For example, a total of 50000 and a month of 12500 show 25.00. arr is filled only in
            ' this branch, so with a zero total every district share for that month reads 0.
            If totamount <> 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(col, halfmonth, Format((amount / totamount) * 100, "########0.00"))
                arr(halfmonth) = amount
                halfmonth = halfmonth + 1
            Else
                myform.MSHFlexGrid1.set_TextMatrix(col, halfmonth, 0.0)
                halfmonth = halfmonth + 1
            End If
            ' rs is reused for every query, so it must be closed before the next Open.
            rs.Close()
            curdate = DateAdd("M", 1, curdate)
        Loop
        col = col + 1
        sts = New ADODB.Recordset
        ' Returns one row per district, sorted by name; the left join keeps districts that have no
        ' matching area. The static cursor gives a real RecordCount, which is used to size the
        ' grid.
        sqlstring = "SELECT district.districtname,district.districtno,area.areaname FROM district LEFT JOIN area ON area.areano=district.areano ORDER BY district.districtname"
        sts.Open(sqlstring, cn, CursorTypeEnum.adOpenStatic)
        If sts.RecordCount > 0 Then
            sts.MoveFirst()
            myform.MSHFlexGrid1.Rows = Val(myform.MSHFlexGrid1.Rows) + Val(sts.RecordCount) + 1
        End If
        Dim districtname As String
        Dim districtcode As String
        Dim areaname As String
        Dim areacode As String
        Dim ptyarea As String
        Dim k As Long, result, iresult As Long
        k = sts.RecordCount
        Do While sts.EOF = False
            ' AbsolutePosition is 1 only for the first record, and that value triggers the panel
            ' creation below.
            arrcol = CInt(sts.AbsolutePosition())
            iresult = arrcol
            heading = "Contribution Analysis Overall Vs. Head Qtr. From " & cdt1 & " To " & cdt2
            ' The progress panel is created only for the first district; after that, a True status
            ' (the panel is gone) closes the district recordset and the connection and ends the
            ' method before the user log is written.
            If Val(iresult) = 1 Then
                pnlProcess = pmsSetProcess("Please Wait !!! Preparing Report.....", heading)
            Else
                If pmsProcessStatus(pnlProcess, "") Then
                    sts.Close()
                    cn.Close()
                    Exit Sub
                End If
            End If
            xslabel = "Gathering Information....."
            myform.MSHFlexGrid1.set_TextMatrix(col, 0, sts.Fields("DISTRICTNAME").Value)
            myform.MSHFlexGrid1.set_TextMatrix(col, 1, sts.Fields("AREANAME").Value)
            ' The district number goes unquoted inside IN(...) in each district query, filtering
            ' on the party's district.
            ptyarea = sts.Fields("DISTRICTNO").Value
            halfmonth = 2
            curdate = cdt1
            Do While Val(Format(curdate, "yyMM")) <= Val(Format(cdt2, "yyMM"))
                If qtype = 1 Then
                    ' These queries repeat the monthly totals but join party to each header, so
                    ' only lines for this district's parties are summed.
                    sqlstring = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict IN(" & ptyarea & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM'))AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    sqlstring = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=transferout.pcode) WHERE  party.partydistrict IN(" & ptyarea & ") AND Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM'))AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                Else
                    prosqlstring = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE party.partydistrict IN(" & ptyarea & ") AND Val(Format(SALE.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM')) AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    tsqlstring = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=transferout.pcode) WHERE party.partydistrict IN(" & ptyarea & ") AND Val(Format(TRANSFEROUT.INVDATE, 'yyMM'))=Val(Format('" & curdate & "', 'yyMM')) AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sqlstring = "SELECT SUM(AMT1) AS AMT FROM(" & prosqlstring & " UNION ALL " & tsqlstring & ")"
                End If
                rs.Open(sqlstring, cn, CursorTypeEnum.adOpenStatic)
                damount = 0
                If Not IsDBNull(rs("AMT").Value) Then
                    damount = rs("AMT").Value
                Else
                    damount = 0
                End If
                myform.MSHFlexGrid1.set_TextMatrix(col, halfmonth, Format(damount, "#######0.00"))
                halfmonth = halfmonth + 1
                ' After the increment, halfmonth points at the % share column, the same index
                ' under which the month's total was stored in arr. The share is therefore relative
                ' to that month's overall total; for example, 2500 out of 12500 gives 20.00.
                If arr(halfmonth) <> 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(col, halfmonth, Format((damount / arr(halfmonth)) * 100, "#######0.00"))
                    halfmonth = halfmonth + 1
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(col, halfmonth, 0.0)
                    halfmonth = halfmonth + 1
                End If
                rs.Close()
                curdate = DateAdd("M", 1, curdate)
            Loop
            ' col advances once per district, so each district gets its own row below the
            ' month-total row.
            sts.MoveNext()
            col = col + 1
        Loop
        sts.Close()
        myform.MSHFlexGrid1.FixedCols = 2
        ' The log receives the form title and the first 200 characters of the label text.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The progress panel is closed before the connection, once every district row is filled.
        pmsCloseProcess(pnlProcess)
        cn.Close()
    End Sub
  End Class
