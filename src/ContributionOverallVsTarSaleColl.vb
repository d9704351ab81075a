' Builds a target, sales and collection contribution report into the grid on the form passed in.
' Row 0 holds the headers and rows 1 to 3 hold the overall totals. From row 4 there is one row per
' district, giving its target, sales, collection and three percentage ratios. Every date-bounded
' query goes through DateRangeCommand, which binds the parsed from/to dates to the "?"
' placeholders in order. One connection serves the whole run, and the recordsets rsps, rstmoney
' and rsTotcr are reused, each one closed before it is opened again.
Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4
    Public Sub ContributionOverallVsTarSaleColl(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Under On Error Resume Next, any statement that raises an error is skipped and execution
        ' carries on with the next statement.
        On Error Resume Next
        Dim c As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        Dim rs As ADODB.Recordset
        Dim SQL As String
        ADOStrcnn = constring
        cn.Open(constring)
        ' Parsing with the invariant culture keeps the reading of p_Dt1/p_Dt2 independent of the
        ' machine locale. These parsed dates bound every query, while cdt1/cdt2 appear only in
        ' captions.
        Dim dtFrom As Date = Date.Parse(p_Dt1.Trim(), System.Globalization.CultureInfo.InvariantCulture)
        Dim dtTo As Date = Date.Parse(p_Dt2.Trim(), System.Globalization.CultureInfo.InvariantCulture)

        Dim cnt As Integer
        Dim i As Integer = 0
        Dim oprow As Integer
        Dim d
        Dim HDR() As String
        Dim hidr As Integer
        Dim lgText, lgIndx, lgId As String
        Dim tqty, featuretotamt, featuretotamtx As Double
        Dim rstmoney As New ADODB.Recordset
        Dim rsTotcr, rsps As ADODB.Recordset
        Dim qtarray(), qamount() As Double
        Dim IncPrcPB As Integer
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CType(myform.Label3.Font.Size, Single), System.Drawing.FontStyle.Bold)
        myform.Text = "Contribution Analysis Overall Vs. Head Qtr. (Target/Sales/Collection)"
        myform.Label3.Text = "Contribution Analysis Overall Vs. Head Qtr. (Target/Sales/Collection), From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")

        ' HDR is used from index 1, and hidr is both the header count and the grid column count.
        ' Header k goes to column k-1, so HDR(3) "Target" lands in column 2.
        ReDim HDR(8)
        hidr = 8
        HDR(1) = "Head Qtr."
        HDR(2) = "Area Name"

        HDR(3) = "Target"
        HDR(4) = "Sales"
        HDR(5) = "Collection"
        HDR(6) = "T/S%"
        HDR(7) = "T/C%"
        HDR(8) = "S/C%"
        ReDim qtarray(oprow), qamount(oprow + 4)
        myform.MSHFlexGrid1.Cols = hidr
        myform.MSHFlexGrid1.FixedCols = 2
        myform.MSHFlexGrid1.TextMatrix(0, 0) = HDR(1)
        myform.MSHFlexGrid1.ColWidth(0) = 3000
        myform.MSHFlexGrid1.ColAlignment(0) = 1
        myform.MSHFlexGrid1.TextMatrix(0, 1) = HDR(2)
        myform.MSHFlexGrid1.ColWidth(1) = 3000
        myform.MSHFlexGrid1.ColAlignment(1) = 1

        ' Columns 2 to 7 take the numeric headers HDR(3) to HDR(8), each 1500 wide.
        For cnt = 3 To hidr
            myform.MSHFlexGrid1.TextMatrix(0, cnt - 1) = HDR(cnt)
            myform.MSHFlexGrid1.ColWidth(cnt - 1) = 1500
            myform.MSHFlexGrid1.ColAlignment(cnt - 1) = 7

        Next

        rs = New ADODB.Recordset
        rsps = New ADODB.Recordset
        rsTotcr = New ADODB.Recordset
        ' The left join keeps districts that have no matching area, and for those areaname comes
        ' back Null. The static cursor makes RecordCount available for sizing the grid.
        SQL = "select district.*,area.areaname from (district left join area on area.areano=district.AREANO) order by districtname"
        rs.Open(SQL, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' Row 0 is the header, rows 1 to 3 are totals and districts start at row 4, so count + 5
        ' leaves one spare row. With 10 districts the grid gets 15 rows and the districts fill
        ' rows 4 to 13.
        myform.MSHFlexGrid1.Rows = Val(rs.RecordCount) + 5
        featuretotamt = 0
        ' SUM over no matching rows returns Null. The IsDBNull check then leaves featuretotamt at
        ' 0, so the cell shows 0.00.
        SQL = "select sum(targetdetail.quantity*targetdetail.rate) as sss from targetdetail left join [target] on [target].targetno=targetdetail.targetno where [target].targetmonth between ? and ? "
        rsps.Open(DateRangeCommand(cn, SQL, dtFrom, dtTo), , ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rsps.Fields("SSS").Value) = False Then
            featuretotamt = rsps.Fields("SSS").Value
        End If
        rsps.Close()
        myform.MSHFlexGrid1.TextMatrix(1, 1) = "Total Target Value :"
        myform.MSHFlexGrid1.TextMatrix(1, 2) = Format(featuretotamt, "########0.00")

        featuretotamt = 0
        ' qtype 1 reports sales, qtype 2 reports transfers out, and any other value adds both
        ' together.
        If qtype = 1 Then
            'sale
            SQL = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  SALE.INVDATE between ? and ?  "
        ElseIf qtype = 2 Then
            'transferout
            SQL = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE TRANSFEROUT.INVDATE between ? and ? "
        Else
            Dim qsql, rsql As String
            qsql = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE  SALE.INVDATE between ? and ? "
            rsql = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE  TRANSFEROUT.INVDATE between ? and ?  "
            ' UNION ALL keeps both subtotal rows even when their amounts are equal, whereas plain
            ' UNION would drop one of them. The outer SUM ignores a Null branch.
            SQL = "SELECT SUM(AMT1) AS AMT FROM(" & qsql & " UNION ALL " & rsql & ")"

        End If
        rstmoney.Open(DateRangeCommand(cn, SQL, dtFrom, dtTo), , ADODB.CursorTypeEnum.adOpenStatic)
        ' Unlike the target and collection rows, the sales label and value are written only when
        ' the sum is not Null, so row 2 stays blank when there are no sales.
        If IsDBNull(rstmoney.Fields("AMT").Value) = False Then
            featuretotamt = rstmoney.Fields("AMT").Value
            myform.MSHFlexGrid1.TextMatrix(2, 1) = "Total Sale Value "
            myform.MSHFlexGrid1.TextMatrix(2, 2) = Format(featuretotamt, "######0.00")
        End If
        rstmoney.Close()

        featuretotamt = 0
        SQL = "select sum(cramount) as m7 from moneydetail where mdate between ? and ? "
        rsTotcr.Open(DateRangeCommand(cn, SQL, dtFrom, dtTo), , ADODB.CursorTypeEnum.adOpenStatic)
        If IsDBNull(rsTotcr.Fields("m7").Value) = False Then
            featuretotamt = rsTotcr.Fields("m7").Value
        End If
        rsTotcr.Close()
        myform.MSHFlexGrid1.TextMatrix(3, 1) = "Total Collection   :"
        myform.MSHFlexGrid1.TextMatrix(3, 2) = Format(featuretotamt, "########0.00")

        Dim prcent As Double
        Dim saleamtOverall, CollOverall, TargetOverall As Double
        Dim tsp, tcp As Double
        Dim scp As Double
        TargetOverall = 0
        saleamtOverall = 0
        CollOverall = 0
        ' i is the grid row cursor and advances once per district record.
        i = 4
        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If
        Dim fcount As Long
        fcount = rs.RecordCount
        While rs.EOF = False
            ' A letterformat of 0 means interactive mode with a progress dialog. On the first
            ' record (AbsolutePosition 1) pmsSetProcess creates the process. On later records
            ' pmsProcessStatus is polled, and when it returns True the method closes rs and cn and
            ' exits with the grid partly filled.
            If letterformat = 0 Then
                Dim st As String
                st = rs.AbsolutePosition
                Dim kst As Long = CLng(st)
                lgText = "Contribution Analysis Overall Vs. Head Qtr. (Target/Sales/Collection) From " & cdt1 & " To " & cdt2 & ""
                If Val(kst) = 1 Then
                    IncPrcPB = pmsSetProcess("Please Wait !!! Preparing Report.....", lgText)
                Else
                    If pmsProcessStatus(IncPrcPB, "") Then
                        rs.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If
                lgIndx = "Gathering Information....."
            End If
            Dim hdrr, lpcode, lHDRIDr As String
            Dim den As Double
            ' The districtno value is placed inside IN(...), so each per-district query filters on
            ' this one district. The dates are still bound as parameters.
            hdrr = rs.Fields("districtno").Value
            myform.MSHFlexGrid1.TextMatrix(i, 0) = rs.Fields("districtname").Value
            myform.MSHFlexGrid1.TextMatrix(i, 1) = rs.Fields("areaname").Value
            den = 0
            ' This is the same target sum as the overall row, narrowed to targets recorded against
            ' this district.
            SQL = "select sum(targetdetail.quantity*targetdetail.rate) as sss from targetdetail left join [target] on [target].targetno=targetdetail.targetno where [target].targetmonth between ? and ? and [target].districtno in(" & hdrr & ")"
            rsps.Open(DateRangeCommand(cn, SQL, dtFrom, dtTo), , ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsps.Fields("SSS").Value) = False Then
                den = rsps.Fields("SSS").Value
            End If
            rsps.Close()
            myform.MSHFlexGrid1.TextMatrix(i, 2) = Format(den, "########0.00")
            Dim Ri2 As Double
            Ri2 = 0
            featuretotamt = 0
            ' Sales are assigned to a district through the buying party's partydistrict, by
            ' joining party on pcode.
            If qtype = 1 Then
                'sale
                SQL = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode  WHERE  SALE.INVDATE between ? and ? and party.partydistrict in (" & hdrr & ")"
            ElseIf qtype = 2 Then
                'transferout
                SQL = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=transferout.pcode WHERE TRANSFEROUT.INVDATE between ? and ? and party.partydistrict in (" & hdrr & ")"
            Else
                Dim qsql, rsql As String
                qsql = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode WHERE  SALE.INVDATE between ? and ? and party.partydistrict in (" & hdrr & ")"
                rsql = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)left join party on party.pcode=transferout.pcode WHERE  TRANSFEROUT.INVDATE between ? and ? and party.partydistrict in (" & hdrr & ") "
                SQL = "SELECT SUM(AMT1) AS AMT FROM(" & qsql & " UNION ALL " & rsql & ")"
            End If
            ' The statement chosen above always contains exactly two "?" (one BETWEEN) or four
            ' (two BETWEENs), and DateRangeCommand pairs them as from/to.
            rstmoney.Open(DateRangeCommand(cn, SQL, dtFrom, dtTo), , ADODB.CursorTypeEnum.adOpenStatic)
            featuretotamt = 0
            If IsDBNull(rstmoney.Fields("amt").Value) = False Then
                featuretotamt = rstmoney.Fields("amt").Value
            End If
            rstmoney.Close()
            myform.MSHFlexGrid1.TextMatrix(i, 3) = Format(featuretotamt, "########0.00")
            featuretotamtx = 0
            ' Collections are likewise assigned to the district through the party that the money
            ' detail belongs to.
            SQL = "select sum(cramount) as m7 from (moneydetail left join party on moneydetail.pcode=party.pcode) where mdate between ? and ? AND party.partydistrict in (" & hdrr & ") "
            rsTotcr.Open(DateRangeCommand(cn, SQL, dtFrom, dtTo), , ADODB.CursorTypeEnum.adOpenStatic)
            If IsDBNull(rsTotcr.Fields("m7").Value) = False Then
                featuretotamtx = rsTotcr.Fields("m7").Value
            End If
            rsTotcr.Close()
            myform.MSHFlexGrid1.TextMatrix(i, 4) = Format(featuretotamtx, "########0.00")
            ' The ratios are T/S% = sales/target, T/C% = collection/target and S/C% =
            ' collection/sales, each multiplied by 100. Each is computed only when both operands
            ' are positive, otherwise it shows 0. For example, target 2000 and sales 1500 give 75.
            tsp = 0
            If den > 0 And featuretotamt > 0 Then
                ' Format rounds to two decimals and returns a string, which is converted back to
                ' Double on assignment. The cell therefore shows 75 rather than 75.00.
                tsp = Format((featuretotamt / den) * 100, "########0.00")

                myform.MSHFlexGrid1.TextMatrix(i, 5) = tsp
            Else
                myform.MSHFlexGrid1.TextMatrix(i, 5) = tsp
            End If
            tcp = 0
            If den > 0 And featuretotamtx > 0 Then
                ' With target 2000 and collection 600, T/C% comes to 30.
                tcp = Format((featuretotamtx / den) * 100, "########0.00")
                myform.MSHFlexGrid1.TextMatrix(i, 6) = tcp
            Else
                myform.MSHFlexGrid1.TextMatrix(i, 6) = tcp
            End If
            scp = 0
            If featuretotamt > 0 And featuretotamtx > 0 Then
                ' With sales 1500 and collection 600, S/C% comes to 40.
                scp = Format((featuretotamtx / featuretotamt) * 100, "########0.00")
                myform.MSHFlexGrid1.TextMatrix(i, 7) = scp
            Else
                myform.MSHFlexGrid1.TextMatrix(i, 7) = scp
            End If
            i = i + 1

            rs.MoveNext()
        End While

        ' When letterformat is non-zero the grid is still filled, but the form is hidden and no
        ' progress dialog was shown.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' The log entry records the form title and at most the first 200 characters of the
        ' caption.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        ' If no progress process was started, IncPrcPB still holds its default of 0 when it is
        ' passed here.
        pmsCloseProcess(IncPrcPB)
        rs.Close()
        cn.Close()

    End Sub

    ''' <summary>
    ''' Builds a text Command on the given connection and appends one adDate input parameter for
    ''' each "?" character found in the SQL.
    ''' </summary>
    Private Function DateRangeCommand(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal fromDate As Date, ByVal toDate As Date) As ADODB.Command
        Dim cmd As New ADODB.Command
        Dim n As Integer = 0
        cmd.ActiveConnection = cn
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmd.CommandText = sql
        ' Every "?" in the text is counted, including one inside a string literal, so the SQL must
        ' use "?" only as a placeholder.
        For Each ch As Char In sql
            If ch = "?"c Then
                ' Even-numbered placeholders get fromDate and odd-numbered ones get toDate. For
                ' the four-placeholder UNION query, p0 = from, p1 = to, p2 = from and p3 = to,
                ' which matches the two BETWEEN clauses.
                cmd.Parameters.Append(cmd.CreateParameter("p" & n, ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , If(n Mod 2 = 0, fromDate, toDate)))
                n += 1
            End If
        Next
        Return cmd
    End Function

End Class
