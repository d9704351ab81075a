' Builds a monthly report on the caller's form grid, with one column per chosen month plus a TOTAL
' column, and rows grouped by report section, then by state, then by area. The date range is
' settled first, from the company year or a date dialog. Sk_LoadCusparty then collects the user's
' choices, which are read back from the checkbox grids on SK_FrmCusparty: sale or transfer-out
' source, areas, months and sections. Those choices fill in a set of UNION ALL queries that all
' share one column layout, and the sorted result is streamed once into the grid. Running arrays
' supply the state-total and section-total rows as the sort keys change.
Partial Public Class PmsMGTReportNet4
    Public Function SK_MasterMonthlyReportAREA_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        ' With this in force, a statement that fails is skipped and the next one runs, so a failed
        ' step shows up only as missing rows or unchanged values, not as an exception.
        On Error Resume Next
        Dim D, M As String
        Dim sSQLs, sSQLw, sSQLsl As String
        Dim sSQLs1, sSQLw1, sSQLsl1 As String
        Dim sSQLs2, sSQLw2, sSQLsl2 As String
        Dim sSQLs3, sSQLw3 As String
        Dim sSQLw4, sSQLsl4 As String
        Dim sSQLs5, sSQLs6, sSQLs7, sSQLs8 As String
        Dim sSQLT As String
        Dim AccBrief As String
        Dim sSQL, sSQL1, sSQL2, sSQL3, sSQL4, sSQL5, sSQL6, sSQL7, sSQL8 As String
        Dim sql As String
        Dim stitle As String
        Dim cCnt As Integer
        Dim CompGrp As String
        Dim k As Object
        Dim xcat As Integer
        Dim rsTmp1 As ADODB.Recordset
        Dim Progress As Long
        Dim A1 As String
        Dim dblamt As Double
        Dim icol As Integer
        Dim RowStart As Integer
        Dim PrTfrmStk As Integer
        Dim RowTot As Integer
        Dim ColTot As Integer
        Dim ColTot1 As Integer
        Dim TotCol As Integer
        Dim TotCol1 As Integer
        Dim Xrow As Integer
        Dim colstk As Integer
        Dim pMAmt As Double
        Dim stitle1 As String
        Dim strMon As String
        Dim strMonth As String
        Dim cloop As Date
        Dim cloopEnd As Date
        Dim smon As String
        Dim str1 As String
        Dim sTempType, stmpType As String
        Dim stmpMonth As String
        Dim sArea, stmpArea As String
        Dim sHqr, stmpHqr As String
        Dim istart As Integer
        Dim iType As Integer
        Dim icProc As Integer
        Dim pmrowno As Integer
        Dim pmnolines As Long
        Dim ct As Date
        Dim dtot() As Object
        Dim maintot() As Object

        Dim ErrLog As New clsPmsErrorLog
        Dim PmsGleCon As New ADODB.Connection
        ' PmsGleCon is closed on every return path below, including each early Exit Function.
        PmsGleCon.Open(constring)

        ' Clears the target form's grid, caption and label, so a cancelled run leaves an empty
        ' form rather than the previous report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim rst As New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, an unset or invalid range falls back to the company
        ' year from the company table, and the date dialog is always called. Otherwise the dialog
        ' is called only when a date is unset.
        If UseReportDateUniv = False Then
            rsTmp1 = New ADODB.Recordset
            sSQLs = "SELECT yearfrom, yearto,prefix From company"
            rsTmp1.Open(sSQLs, PmsGleCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A Date left at its default compares equal to the time-only value "12:00:00 AM", so
            ' this test also treats an unset date as missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rsTmp1.Fields("yearfrom").Value
                cdt2 = rsTmp1.Fields("yearto").Value
                ct = rsTmp1.Fields("yearfrom").Value
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rsTmp1.Close()
            ' A dialog result of 5 ends the report, with the connection closed and the function
            ' returning Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then PmsGleCon.Close() : Exit Function
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then PmsGleCon.Close() : Exit Function
            End If
        End If

        D = Format(cdt1, "MM/dd/yyyy")
        M = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        '1. state wise
        '2.Area wise
        '3.Hqr wise

        'COLLECTION =MONEY DEATAL
        'INVENTORY =INVENTORY

        'Sale=sale date
        'CREDIT=cREDIT DATE
        'TRANSFER OUT=TRANSFER DATE
        'INVENTORY=INVENTORY DATE

        sSQLs = "|SL|SALE,TRANSFEROUT"
        sSQLw = "1"
        sSQLsl = "3000"
        sSQLT = "SELECT SALE TYPE"

        ' The area picker lists the area names, and the checked names are later read from
        ' MSHFlexGrid2 column 2.
        sSQLs1 = "Select areaname,areano From Area Order By Areaname"
        sSQLw1 = "AREA NAME,AREA NO"
        sSQLsl1 = "3000,1000"

        ' One label is made per month from the first day of the start month, stepping by whole
        ' months while not past the end, so every month the range touches gets a label.
        cloop = DateSerial(Year(cdt1), Month(cdt1), 1)
        cloopEnd = cdt2
        Do Until cloop > cloopEnd
            strMonth = Format(cloop, "MMM yy")
            If strMon = "" Then
                strMon = strMonth
            Else
                strMon = strMon & "," & strMonth
            End If
            cloop = DateAdd("m", 1, cloop)
        Loop
        sSQLs2 = strMon
        sSQLw2 = "MONTH"
        sSQLsl2 = "3500"

        sSQLs3 = "1"
        ' The eight section names are in the same order as the rows of MSHFlexGrid4 that are
        ' matched to queries below: row 1 target, row 2 primary, and so on to row 8 outstandings.
        sSQLw3 = "TARGET,PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"

        sSQLw4 = ""
        sSQLsl4 = "3000"
        AccBrief = "Select Invoice Type Monthly Area Wise Report"
        Call Sk_LoadCusparty(sSQLs, 1, sSQLT, sSQLsl, sSQLw, 1, PmsGleCon, 0, "", "Show State Total", sSQLs1, 0, sSQLw1, sSQLsl1, sSQLw, 1, PmsGleCon, sSQLs2, 1, sSQLw2, sSQLsl2, sSQLs3, 1, PmsGleCon, sSQLw3, 1, sSQLw4, sSQLsl4, sSQLw, 1, PmsGleCon, "", 0, 0, 0, 0, 0, 0, 0, True, AccBrief, "", "", False)
        ' Rejecting the choice form ends the report with nothing drawn.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then PmsGleCon.Close() : Exit Function

        ' Ticking both sources, or neither, gives iType 3, which unions the sale and transfer-out
        ' queries. Sale alone gives 1 and transfer out alone gives 2.
        If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
            iType = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                iType = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    iType = 2
                End If
            End If
        End If

        icol = 0
        ' A grid holding only its header row means there are no areas to choose from, so the
        ' report stops.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then PmsGleCon.Close() : Exit Function
        ' Checked area names become a quoted SQL IN list with embedded quotes doubled. For
        ' example, North's and East give 'North''s','East'.
        For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then
                If A1 = "" Then
                    A1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2), "'", "''") & "'"
                Else
                    A1 = A1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2), "'", "''") & "'"
                End If
                cCnt = cCnt + 1
                icol = icol + 1
            End If

        Next
        ' When no area is ticked, every listed area is used instead.
        If icol = 0 Then
            For k = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If A1 = "" Then
                    A1 = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2), "'", "''") & "'"
                Else
                    A1 = A1 & "," & "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(k, 2), "'", "''") & "'"
                End If
                cCnt = cCnt + 1
            Next
        End If

        With myform

            icol = 0
            strMonth = ""
            .MSHFlexGrid1.Clear()
            ' The grid restarts as a header row, one spare row and a single name column. Month
            ' columns are appended after it, in the order the month grid lists them.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)

            istart = 0

            'MAKE HEADER FOR TITLE WISE
            .MSHFlexGrid1.set_TextMatrix(0, 0, "STATE / AREA NAME")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

            ' No month rows means no columns to fill, so the report stops.
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then PmsGleCon.Close() : Exit Function
            For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                ' Each ticked month becomes a grid column headed by its label. The same label is
                ' added to strMonth, the quoted list that every query filters on.
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 1) = 1 Then

                    TotCol = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(TotCol + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, TotCol, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2))
                    .MSHFlexGrid1.set_ColWidth(TotCol, 1500)
                    .MSHFlexGrid1.set_ColAlignment(TotCol, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(TotCol, 7)
                    istart = istart + 1

                    If strMonth = "" Then
                        strMonth = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"
                    Else
                        strMonth = strMonth & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"
                    End If
                    cCnt = cCnt + 1
                    icol = icol + 1
                End If


            Next

            ' When no month is ticked, all listed months become columns.
            If icol = 0 Then
                For k = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    TotCol = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(TotCol + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, TotCol, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2))
                    .MSHFlexGrid1.set_ColWidth(TotCol, 1500)
                    .MSHFlexGrid1.set_ColAlignment(TotCol, 7)
                    .MSHFlexGrid1.set_ColAlignmentFixed(TotCol, 7)
                    istart = istart + 1

                    If strMonth = "" Then
                        strMonth = "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"
                    Else
                        strMonth = strMonth & "," & "'" & SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(k, 2) & "'"
                    End If
                    cCnt = cCnt + 1

                Next
            End If

            ' TOTAL is always the last column. The amount code finds it as Cols - 1, so no column
            ' may be added after it.
            TotCol = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(TotCol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, TotCol, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(TotCol, 1500)
            .MSHFlexGrid1.set_ColAlignment(TotCol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(TotCol, 7)

            ' Array index k-1 holds column k. With three months, columns 1–3 are months and column
            ' 4 is TOTAL, so istart is 3 and the arrays run from 0 to 3. dtot keeps the current
            ' state's sums and maintot keeps the current section's sums.
            ReDim dtot(istart)
            ReDim maintot(istart)

            Dim psMonth As String
            ' smon becomes the month before the start date. For a start of 15 Apr, it is the Mar
            ' label, which the opening-stock query uses.
            psMonth = DateAdd("m", -1, cdt1)
            smon = Format(CDate(psMonth), "MMM yy")

            ' sSQL starts as this target query, with Type2 'M', which matches no amount branch
            ' below, so its rows can only add heading, state and area lines. Because sSQL is not
            ' empty, every section chosen later is appended with UNION ALL.
            sSQL = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR TARGET' As Type,'M' As Type2,Format(target.targetmonth,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                   "(target.targetmonth,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT JOIN " & vbCr & vbCrLf & _
                   "targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = " & vbCr & vbCrLf & _
                   "State.Stateno) ON target.districtno = district.districtno Where Format(target.targetmonth,'MMM YY') In (" & strMonth & ") And val(district.districtno) = '0' GROUP BY " & vbCr & vbCrLf & _
                   "target.targetmonth, State.Statename, Area.Areaname"

            ' Every query returns the same nine columns in the same order, as UNION ALL requires.
            ' UNION ALL keeps equal rows, such as two days of one month with the same amount.
            ' Type1 is the section number used for sorting, and Type2 selects how the amount is
            ' applied.
            sSQL1 = "SELECT '1' As Type3,'1' As Type1,'REPORT FOR TARGET' As Type,'A' As Type2,Format(target.targetmonth,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                   "(target.targetmonth,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(targetdetail.quantity*targetdetail.rate) AS Amount FROM (target LEFT JOIN " & vbCr & vbCrLf & _
                   "targetdetail ON target.targetno = targetdetail.targetno) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = " & vbCr & vbCrLf & _
                   "State.Stateno) ON target.districtno = district.districtno Where Format(target.targetmonth,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP " & vbCr & vbCrLf & _
                   "BY target.targetmonth, State.Statename, Area.Areaname"

            ' Primary section (Type1 2). The sale and transfer-out parts differ only in Type3, and
            ' they are combined according to iType just below.
            sSQL3 = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format(Sale.Invdate,'yyyyMM') As " & vbCr & vbCrLf & _
                    "Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCr & vbCrLf & _
                    "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On " & vbCr & vbCrLf & _
                    "Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY Sale.Invdate, State.Statename, Area.Areaname"

            sSQL2 = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCr & vbCrLf & _
                    "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCr & vbCrLf & _
                    "Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCr & vbCrLf & _
                    "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY " & vbCr & vbCrLf & _
                    "Transferout.Invdate, State.Statename, Area.Areaname"

            ' sSQL2, sSQL3 and sSQL7 are reused by later sections. Each combination must be built
            ' immediately after its parts are assigned, before they are overwritten.
            If iType = 1 Then
                sSQL4 = sSQL3
            Else
                If iType = 2 Then
                    sSQL4 = sSQL2
                Else
                    If iType = 3 Then
                        sSQL4 = sSQL3 & " UNION ALL " & sSQL2 & ""
                    End If
                End If
            End If

            ' In its own section, a credit note is Type2 'A', so its amount is added. The net-sale
            ' and secondary sections repeat the same query as 'B' so that it is subtracted there.
            sSQLs5 = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Credit.Creditdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN " & vbCr & vbCrLf & _
                    "Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = " & vbCr & vbCrLf & _
                    "area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY Credit.Creditdate, State.Statename, Area.Areaname"

            sSQL3 = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCr & vbCrLf & _
                    "As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCr & vbCrLf & _
                    "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On " & vbCr & vbCrLf & _
                    "Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY Sale.Invdate, State.Statename, Area.Areaname"

            sSQL2 = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCr & vbCrLf & _
                    "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCr & vbCrLf & _
                    "Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCr & vbCrLf & _
                    "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY " & vbCr & vbCrLf & _
                    "Transferout.Invdate, State.Statename, Area.Areaname"

            sSQL7 = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Credit.Creditdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN " & vbCr & vbCrLf & _
                    "Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = " & vbCr & vbCrLf & _
                    "area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY Credit.Creditdate, State.Statename, Area.Areaname"

            ' Net sale is sales and/or transfers, chosen by iType, less credit notes. For example,
            ' sales of 1000 and credits of 150 in one month give 850 in that month's cell.
            If iType = 1 Then
                sSQL5 = "" & sSQL3 & " UNION ALL " & sSQL7 & ""
            Else
                If iType = 2 Then
                    sSQL5 = "" & sSQL2 & " UNION ALL " & sSQL7 & ""
                Else
                    If iType = 3 Then
                        sSQL5 = "" & sSQL3 & " UNION ALL " & sSQL2 & " UNION ALL " & sSQL7 & ""
                    End If
                End If
            End If

            ' In the secondary section, sales and transfers are Type2 'A' and added, and credits
            ' 'B' and subtracted. Current-month inventory (sSQL8, 'D') is the closing stock and is
            ' subtracted, and the previous month's inventory (sql, 'C') is carried in through pMAmt.
            sSQL3 = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format(Sale.Invdate,'yyyyMM') " & vbCr & vbCrLf & _
                    "As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount FROM ((Sale LEFT JOIN Saledetail ON " & vbCr & vbCrLf & _
                    "Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On " & vbCr & vbCrLf & _
                    "Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY Sale.Invdate, State.Statename, Area.Areaname"

            sSQL2 = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-" & vbCr & vbCrLf & _
                    "Transferoutdetail.discount) AS Amount FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On " & vbCr & vbCrLf & _
                    "Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCr & vbCrLf & _
                    "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY " & vbCr & vbCrLf & _
                    "Transferout.Invdate, State.Statename, Area.Areaname"

            sSQL7 = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Credit.Creditdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount FROM ((Credit LEFT JOIN " & vbCr & vbCrLf & _
                    "Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = " & vbCr & vbCrLf & _
                    "area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY Credit.Creditdate, State.Statename, Area.Areaname"

            ' Unlike the other queries, this one filters on the single previous-month label in
            ' smon, not on strMonth. Its 'C' rows therefore supply the opening stock of the first
            ' reported month.
            sql = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                  "(inventory.dateofinventory,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCr & vbCrLf & _
                  "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN ((district " & vbCr & vbCrLf & _
                  "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                  "(inventory.dateofinventory,'MMM YY') = '" & smon & "' And Area.Areaname In (" & A1 & ") GROUP BY inventory.dateofinventory, State.Statename, Area.Areaname"
            sSQL8 = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(inventory.dateofinventory,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCr & vbCrLf & _
                    "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN ((district " & vbCr & vbCrLf & _
                    "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                    "(inventory.dateofinventory,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY inventory.dateofinventory, State.Statename, Area.Areaname"

            ' The secondary section always includes credits and both inventory queries. Only the
            ' sale and transfer-out parts depend on iType.
            If iType = 1 Then
                sSQLs6 = "" & sSQL3 & " UNION ALL " & sSQL7 & " UNION ALL " & sql & " UNION ALL " & sSQL8 & ""
            Else
                If iType = 2 Then
                    sSQLs6 = "" & sSQL2 & " UNION ALL " & sSQL7 & " UNION ALL " & sql & " UNION ALL " & sSQL8 & ""
                Else
                    If iType = 3 Then
                        sSQLs6 = "" & sSQL3 & " UNION ALL " & sSQL2 & " UNION ALL " & sSQL7 & " UNION ALL " & sql & " UNION ALL " & sSQL8 & ""
                    End If
                End If
            End If

            sSQLs7 = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                    "(Moneydetail.mdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Moneydetail.Cramount) AS Amount FROM (Moneydetail LEFT JOIN Party On " & vbCr & vbCrLf & _
                    "Moneydetail.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCr & vbCrLf & _
                    "Party.Partydistrict = district.districtno Where Format(Moneydetail.mdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY " & vbCr & vbCrLf & _
                    "Moneydetail.mdate, State.Statename, Area.Areaname"
            sSQLs8 = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                   "(inventory.dateofinventory,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount FROM " & vbCr & vbCrLf & _
                   "((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN ((district " & vbCr & vbCrLf & _
                   "LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = district.districtno Where Format" & vbCr & vbCrLf & _
                   "(inventory.dateofinventory,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") GROUP BY inventory.dateofinventory, State.Statename, Area.Areaname"

            ' Outstandings take Gross - Paid only from invoices still unpaid, where Gross > Paid,
            ' grouped by invoice date.
            sSQL3 = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
           "(Sale.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount FROM (Sale LEFT JOIN Party On Sale.Pcode = " & vbCr & vbCrLf & _
           "Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON Party.Partydistrict = " & vbCr & vbCrLf & _
           "district.districtno Where Format(Sale.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") And Sale.Gross > Sale.Paid GROUP BY Sale.Invdate, " & vbCr & vbCrLf & _
           "State.Statename, Area.Areaname"
            sSQL2 = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM YY') As sMonth,Format" & vbCr & vbCrLf & _
                  "(Transferout.Invdate,'yyyyMM') As Sdate, State.Statename As Area, Area.Areaname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount FROM (Transferout LEFT JOIN " & vbCr & vbCrLf & _
                  "Party On Transferout.Pcode = Party.Pcode) LEFT JOIN ((district LEFT JOIN area ON district.areano = area.areano) LEFT JOIN State On Area.Stateno = State.Stateno) ON " & vbCr & vbCrLf & _
                  "Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM YY') In (" & strMonth & ") And Area.Areaname In (" & A1 & ") And Transferout.Gross " & vbCr & vbCrLf & _
                  "> Transferout.Paid GROUP BY Transferout.Invdate, State.Statename, Area.Areaname"

            If iType = 1 Then
                sSQL6 = sSQL3
            Else
                If iType = 2 Then
                    sSQL6 = sSQL2
                Else
                    If iType = 3 Then
                        sSQL6 = "" & sSQL3 & " UNION ALL " & sSQL2 & ""
                    End If
                End If
            End If

            ' xcat becomes 5 when at least one section row is ticked. It stays 0 when none is
            ' ticked, which lets the next loop include every section.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1

                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(k, 1) = 1 Then
                    xcat = 5
                    Exit For
                End If
            Next

            ' Grid row k is matched to its section query by position. A section is added when it
            ' is ticked, or when nothing was ticked at all.
            For k = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If xcat = 0 Or SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(k, 1) = 1 Then
                    If k = 1 Then
                        If sSQL = "" Then
                            sSQL = sSQL1
                        Else
                            sSQL = sSQL & " UNION ALL " & sSQL1 & ""
                        End If
                    Else
                        If k = 2 Then
                            If sSQL = "" Then
                                sSQL = sSQL4
                            Else
                                sSQL = sSQL & " UNION ALL " & sSQL4 & ""
                            End If
                        Else
                            If k = 3 Then
                                If sSQL = "" Then
                                    sSQL = sSQLs5
                                Else
                                    sSQL = sSQL & " UNION ALL " & sSQLs5 & ""
                                End If
                            Else
                                If k = 4 Then
                                    If sSQL = "" Then
                                        sSQL = sSQL5
                                    Else
                                        sSQL = sSQL & " UNION ALL " & sSQL5 & ""
                                    End If
                                Else
                                    If k = 5 Then
                                        If sSQL = "" Then
                                            sSQL = sSQLs6
                                        Else
                                            sSQL = sSQL & " UNION ALL " & sSQLs6 & ""
                                        End If
                                    Else
                                        If k = 6 Then
                                            If sSQL = "" Then
                                                sSQL = sSQLs7
                                            Else
                                                sSQL = sSQL & " UNION ALL " & sSQLs7 & ""
                                            End If
                                        Else
                                            If k = 7 Then
                                                If sSQL = "" Then
                                                    sSQL = sSQLs8
                                                Else
                                                    sSQL = sSQL & " UNION ALL " & sSQLs8 & ""
                                                End If
                                            Else
                                                If k = 8 Then
                                                    If sSQL = "" Then
                                                        sSQL = sSQL6
                                                    Else
                                                        sSQL = sSQL & " UNION ALL " & sSQL6 & ""
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If
            Next

            ' PrTfrmStk = 1 makes a STATE TOTAL row print after each state that has more than one
            ' area.
            If SK_FrmCusparty.Check1.Checked = True Then
                PrTfrmStk = 1
            Else
                PrTfrmStk = 0
            End If

            '/* *** My New Logic for accessing the Report Detail *** */
            '1. Firstly retrieve the all record from the table &
            '2. Secondly handle all required Trantype & initialize the Related ColKey Variable Datail as & When required ...

            rst = Nothing
            rst = New ADODB.Recordset

            ' The sort is what the single pass below relies on: section, then state, then area,
            ' then yyyyMM month. Within a month, Type2 puts A before B before C before D, so sales
            ' come before credits and closing stock for the same month.
            rst.Open(sSQL & " Order By Type1,Area,Hqr,Sdate,Type2", PmsGleCon, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' With no records, only the header and TOTAL columns are shown.
            RowStart = rst.RecordCount
            If RowStart > 0 Then
                Progress = rst.RecordCount

                Do While Not rst.EOF

                    '#Calculate Current Loop
                    pmrowno = CInt(rst.AbsolutePosition)

                    pmnolines = pmrowno

                    '#Make A ProgressBar
                    stitle1 = "Master Monthly [STATE / AREA] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If Val(pmnolines) = 1 Then
                        icProc = pmsSetProcess("Please Wait !!! Preparing Report.....", stitle1)
                    Else
                        ' From the second record on, the progress status is polled. A True result
                        ' closes the recordset and connection and exits without showing the
                        ' report.
                        If pmsProcessStatus(icProc, "") = True Then rst.Close() : PmsGleCon.Close() : Exit Function
                    End If

                    stitle = "Gathering Information....."

                    sTempType = rst.Fields("Type").Value

                    ' A new section first writes the pending totals of the previous one. That
                    ' means the last state's total (when it had more than one area), then the
                    ' section total (when there was more than one state), then a blank spacer row
                    ' and a yellow heading.
                    If sTempType <> stmpType Then

                        If ColTot > 1 Then
                            If PrTfrmStk = 1 Then

                                Xrow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = Xrow + 1
                                .MSHFlexGrid1.row = Xrow
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(Xrow, 0, "STATE TOTAL : ")
                                For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.row = Xrow
                                    .MSHFlexGrid1.col = k
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(Xrow, k, Format(Val(dtot(k - 1)), "########0.00"))
                                Next

                            End If
                        End If

                        ' RowTot counts the states in the section, so a section total row appears
                        ' only when there are at least two states.
                        If RowTot > 1 Then
                            Xrow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Xrow + 1
                            .MSHFlexGrid1.set_TextMatrix(Xrow, 0, CompGrp)
                            For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                                .MSHFlexGrid1.set_TextMatrix(Xrow, k, Format(Val(maintot(k - 1)), "########0.00"))
                            Next

                        End If

                        ' ColTot > 0 means the previous section drew at least one area row, so a
                        ' blank row separates it from the new heading.
                        If ColTot > 0 Then
                            Xrow = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = Xrow + 1
                        End If

                        Xrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Xrow + 1
                        .MSHFlexGrid1.set_TextMatrix(Xrow, 0, rst.Fields("Type").Value)

                        .MSHFlexGrid1.Row = Xrow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow

                        ' CompGrp is the label of the total row written when this section closes,
                        ' either at the next section change or after the loop.
                        If rst.Fields("Type").Value = "REPORT FOR TARGET" Then CompGrp = "TARGET TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR PRIMARY" Then CompGrp = "PRIMARY TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then CompGrp = "CREDIT NOTE TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR NET SALE" Then CompGrp = "NET SALE TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR SEC SALE" Then CompGrp = "SEC SALE TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR COLLECTION" Then CompGrp = "COLLECTION TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR INVENTORY" Then CompGrp = "INVENTORY TOTAL"
                        If rst.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then CompGrp = "OUTSTANDINGS TOTAL"

                        ' Clearing the state and area keys makes the first record of the new
                        ' section always start a new state row and a new area row.
                        sArea = ""
                        stmpArea = ""
                        sHqr = ""
                        stmpHqr = ""
                        ColTot = 0
                        RowTot = 0

                        For k = LBound(dtot) To UBound(dtot)
                            dtot(k) = 0
                            maintot(k) = 0
                        Next

                    End If

                    stmpType = rst.Fields("Type").Value

                    ' A state name that is empty is grouped as "UNKNOWN STATE" for comparisons,
                    ' while the row itself shows the field as returned.
                    If rst.Fields("Area").Value <> "" Then
                        sArea = rst.Fields("Area").Value
                    Else
                        sArea = "UNKNOWN STATE"
                    End If

                    ' A new state flushes the previous state's total when PrTfrmStk is set and
                    ' that state had at least two areas. It then writes a bold state row and
                    ' clears only the state sums in dtot, keeping maintot.
                    If sArea <> stmpArea Then

                        If ColTot > 1 Then
                            If PrTfrmStk = 1 Then
                                Xrow = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = Xrow + 1
                                .MSHFlexGrid1.row = Xrow
                                .MSHFlexGrid1.col = 0
                                .MSHFlexGrid1.cellfontbold = True
                                .MSHFlexGrid1.set_TextMatrix(Xrow, 0, "STATE TOTAL : ")
                                For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.row = Xrow
                                    .MSHFlexGrid1.col = k
                                    .MSHFlexGrid1.cellfontbold = True
                                    .MSHFlexGrid1.set_TextMatrix(Xrow, k, Format(Val(dtot(k - 1)), "########0.00"))
                                Next
                            End If
                        End If

                        Xrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Xrow + 1
                        .MSHFlexGrid1.set_TextMatrix(Xrow, 0, rst.Fields("Area").Value)

                        .MSHFlexGrid1.Row = Xrow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True

                        sHqr = ""
                        stmpHqr = ""
                        ColTot = 0
                        ' Each state within a section is counted here, and section totals print
                        ' only when this count exceeds 1.
                        RowTot = RowTot + 1

                        For k = LBound(dtot) To UBound(dtot)
                            dtot(k) = 0
                        Next

                    End If

                    If rst.Fields("Area").Value <> "" Then
                        stmpArea = rst.Fields("Area").Value
                    Else
                        stmpArea = "UNKNOWN STATE"
                    End If

                    If rst.Fields("Hqr").Value <> "" Then
                        sHqr = rst.Fields("Hqr").Value
                    Else
                        sHqr = "UNKNOWN AREA"
                    End If

                    ' A new area gets its own row with every numeric cell set to 0.00. Its month
                    ' tracking and carried stock are reset, so stock never carries from one area
                    ' to another. Xrow then stays on this row for all of the area's records.
                    If sHqr <> stmpHqr Then
                        Xrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Xrow + 1
                        .MSHFlexGrid1.set_TextMatrix(Xrow, 0, rst.Fields("Hqr").Value)
                        smon = ""
                        stmpMonth = ""
                        ColTot1 = 0
                        TotCol1 = 0
                        pMAmt = 0
                        For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(Xrow, k, "0.00")
                        Next
                        ColTot = ColTot + 1

                    End If

                    If rst.Fields("Hqr").Value <> "" Then
                        stmpHqr = rst.Fields("Hqr").Value
                    Else
                        stmpHqr = "UNKNOWN AREA"
                    End If

                    ' The month column is set when the month label changes. It keeps its value
                    ' when a label matches no header.
                    smon = rst.Fields("sMonth").Value
                    ' The column is looked up only when the month changes. The header match
                    ' ignores case and surrounding spaces. A month with no matching header leaves
                    ' ColTot1 as it was.
                    ' Each month takes the stock carried in pMAmt as its opening stock.
                    If smon <> stmpMonth Then
                        TotCol1 = 0
                        For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                            str1 = .MSHFlexGrid1.get_TextMatrix(0, k)
                            If LTrim(RTrim(UCase(smon))) = LTrim(RTrim(UCase(str1))) Then
                                ColTot1 = k
                                Exit For
                            End If
                        Next

                    End If

                    stmpMonth = rst.Fields("sMonth").Value
                    ' A null Amount counts as 0.
                    If Not IsDBNull(rst.Fields("Amount").Value) Then
                        dblamt = rst.Fields("Amount").Value
                    Else
                        dblamt = 0
                    End If

                    ' ColTot1 is 0 only until the area's first matched month. Rows before that,
                    ' such as previous-month stock, apply no amount.
                    If ColTot1 > 0 Then

                        ' Secondary sale is the only section with a carried amount. The first
                        ' row of each month of an area for section 5 takes the opening stock held
                        ' in pMAmt into dblamt so that it is always added: added to an A row, and
                        ' taken from a B or D row, which is subtracted.
                        If rst.Fields("Type1").Value = 5 Then
                            If TotCol1 = 0 Then
                                If rst.Fields("Type2").Value = "A" Then dblamt = Val(dblamt) + Val(pMAmt) Else dblamt = Val(dblamt) - Val(pMAmt)
                                ' TotCol1 is only a flag. Setting it to 5 marks the opening stock
                                ' as used for this month, and the next month change resets it to
                                ' 0.
                                TotCol1 = 5
                                pMAmt = 0
                            End If
                        End If

                        ' An 'A' amount is added to the month cell and to the TOTAL cell. It is
                        ' added to both the state and section sums for each of those columns. For
                        ' example, a cell at 200.00 plus 50 becomes 250.00, and TOTAL rises by 50
                        ' as well.
                        If rst.Fields("Type2").Value = "A" Then

                            .MSHFlexGrid1.set_TextMatrix(Xrow, ColTot1, Val(.MSHFlexGrid1.get_TextMatrix(Xrow, ColTot1)) + Val(dblamt))
                            ' The cell is rewritten with two decimals so that the next Val read
                            ' and the display stay consistent.
                            .MSHFlexGrid1.set_TextMatrix(Xrow, ColTot1, Format(Val(.MSHFlexGrid1.get_TextMatrix(Xrow, ColTot1)), "########0.00"))

                            dtot(ColTot1 - 1) = Val(dtot(ColTot1 - 1)) + Val(dblamt)
                            maintot(ColTot1 - 1) = Val(maintot(ColTot1 - 1)) + Val(dblamt)

                            colstk = .MSHFlexGrid1.get_Cols() - 1

                            .MSHFlexGrid1.set_TextMatrix(Xrow, colstk, Val(.MSHFlexGrid1.get_TextMatrix(Xrow, colstk)) + Val(dblamt))
                            .MSHFlexGrid1.set_TextMatrix(Xrow, colstk, Format(Val(.MSHFlexGrid1.get_TextMatrix(Xrow, colstk)), "########0.00"))

                            dtot(colstk - 1) = Val(dtot(colstk - 1)) + Val(dblamt)
                            maintot(colstk - 1) = Val(maintot(colstk - 1)) + Val(dblamt)

                        Else

                            ' A 'B' amount, such as credits in net sale or secondary sale, is
                            ' subtracted from the same four places that 'A' adds to.
                            If rst.Fields("Type2").Value = "B" Then

                                .MSHFlexGrid1.set_TextMatrix(Xrow, ColTot1, Val(.MSHFlexGrid1.get_TextMatrix(Xrow, ColTot1)) - Val(dblamt))
                                .MSHFlexGrid1.set_TextMatrix(Xrow, ColTot1, Format(Val(.MSHFlexGrid1.get_TextMatrix(Xrow, ColTot1)), "########0.00"))

                                dtot(ColTot1 - 1) = Val(dtot(ColTot1 - 1)) - Val(dblamt)
                                maintot(ColTot1 - 1) = Val(maintot(ColTot1 - 1)) - Val(dblamt)

                                colstk = .MSHFlexGrid1.get_Cols() - 1

                                .MSHFlexGrid1.set_TextMatrix(Xrow, colstk, Val(.MSHFlexGrid1.get_TextMatrix(Xrow, colstk)) - Val(dblamt))
                                .MSHFlexGrid1.set_TextMatrix(Xrow, colstk, Format(Val(.MSHFlexGrid1.get_TextMatrix(Xrow, colstk)), "########0.00"))

                                dtot(colstk - 1) = Val(dtot(colstk - 1)) - Val(dblamt)
                                maintot(colstk - 1) = Val(maintot(colstk - 1)) - Val(dblamt)
                            Else

                                ' A 'C' amount (previous stock) is not shown. It only builds up
                                ' pMAmt for the first row of the next matched month.
                                If rst.Fields("Type2").Value = "C" Then
                                    pMAmt = Val(pMAmt) + Val(dblamt)

                                Else
                                    ' 'D' is closing stock for the month. For example, with
                                    ' opening stock 100, sales 500, credits 50 and closing stock
                                    ' 120, the month cell ends at 100 + 500 - 50 - 120 = 430.
                                    If rst.Fields("Type2").Value = "D" Then
                                        .MSHFlexGrid1.set_TextMatrix(Xrow, ColTot1, Val(.MSHFlexGrid1.get_TextMatrix(Xrow, ColTot1)) - Val(dblamt))
                                        .MSHFlexGrid1.set_TextMatrix(Xrow, ColTot1, Format(Val(.MSHFlexGrid1.get_TextMatrix(Xrow, ColTot1)), "########0.00"))

                                        dtot(ColTot1 - 1) = Val(dtot(ColTot1 - 1)) - Val(dblamt)
                                        maintot(ColTot1 - 1) = Val(maintot(ColTot1 - 1)) - Val(dblamt)

                                        ' Current-month inventory is taken off the column and, as
                                        ' counted, added to pMAmt for the next month.
                                        pMAmt = Val(pMAmt) + Val(rst.Fields("Amount").Value & "")

                                        colstk = .MSHFlexGrid1.get_Cols() - 1

                                        .MSHFlexGrid1.set_TextMatrix(Xrow, colstk, Val(.MSHFlexGrid1.get_TextMatrix(Xrow, colstk)) - Val(dblamt))
                                        .MSHFlexGrid1.set_TextMatrix(Xrow, colstk, Format(Val(.MSHFlexGrid1.get_TextMatrix(Xrow, colstk)), "########0.00"))

                                        dtot(colstk - 1) = Val(dtot(colstk - 1)) - Val(dblamt)
                                        maintot(colstk - 1) = Val(maintot(colstk - 1)) - Val(dblamt)

                                    End If
                                End If
                            End If
                        End If

                    Else

                        ' Previous-month stock is still collected when its month has no grid
                        ' column, which is the usual case for the month before the range.
                        If rst.Fields("Type2").Value = "C" Then
                            pMAmt = Val(pMAmt) + Val(dblamt)
                        End If
                    End If


                    rst.MoveNext()

                Loop

                ' After the last record, the final state and section totals are written under the
                ' same conditions used at a section change.
                If ColTot > 1 Then
                    If PrTfrmStk = 1 Then
                        Xrow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = Xrow + 1
                        .MSHFlexGrid1.set_TextMatrix(Xrow, 0, "STATE TOTAL : ")
                        For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(Xrow, k, Format(Val(dtot(k - 1)), "########0.00"))
                        Next

                    End If

                End If

                If RowTot > 1 Then
                    Xrow = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = Xrow + 1
                    .MSHFlexGrid1.set_TextMatrix(Xrow, 0, CompGrp)
                    For k = 1 To .MSHFlexGrid1.get_Cols() - 1
                        .MSHFlexGrid1.set_TextMatrix(Xrow, k, Format(Val(maintot(k - 1)), "########0.00"))
                    Next

                End If

            End If

            ' The recordset is closed only if it is still open, since the cancel path has already
            ' closed it and returned.
            If Not IsNothing(rst) Then
                If rst.State = 1 Then rst.Close()
                rst = Nothing
            End If

            ' One extra empty row follows the data. FixedRows = 1 keeps the month headings fixed
            ' while scrolling.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

            .MSHFlexGrid1.FixedRows = 1

            ' The current cell is set to the first data cell of the first month column.
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1

            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Label3.Text = "Master Monthly [State / Area] Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            .Text = "|| Master Monthly [State / Area] Wise (Other Report) ||"
            .Show()
            ' The user log records the form title and at most the first 200 characters of the
            ' range label.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            ' The progress window opened on the first record is closed after the form is shown.
            pmsCloseProcess(icProc)

        End With

        ' The connection is closed and the recordset reference released before the collection is
        ' forced.
        PmsGleCon.Close()
        rst = Nothing
        System.GC.Collect()

    End Function


End Class
