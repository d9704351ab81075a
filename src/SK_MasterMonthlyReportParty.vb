' Builds a party-wise monthly grid report on a caller-supplied form, with one column per chosen
' month plus a TOTAL column, and rows grouped by report kind, then headquarters (district), then
' party. The method settles the date range and lets Sk_LoadCusparty fill the option grids of
' SK_FrmCusparty. It then reads the user's choices from those grids and assembles one UNION query
' over an ADODB connection from the chosen report kinds. The rows come back sorted so that a
' single pass can write headings, party rows and running subtotals, while the class-level cdt1 and
' cdt2 carry the dates throughout. A progress handle from pmsSetProcess is polled during that pass
' and closed before the form is shown and the run is logged.
Partial Public Class PmsMGTReportNet4


    Public Sub SK_MasterMonthlyReportParty(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "")
        ' With this in force, a statement that raises an error is skipped and execution resumes at
        ' the next one, so the method runs on to its end unless one of its explicit Exit Sub
        ' checks fires; nothing here reads Err.
        On Error Resume Next
        Dim eLog As New clsPmsErrorLog

        Dim cn As New ADODB.Connection()
        ' This one connection stays open for the whole method and is shared by the company lookup,
        ' the option loader and the report query; every exit path below closes it.
        cn.Open(constring)

        Dim cnt1 As Integer
        ' The output grid and captions are cleared first, so any early exit below (a rejected
        ' dialog or an empty option grid) leaves the form blank rather than showing an older
        ' report.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.label3.text = ""
        myform.text = ""

        Dim requestsql As String, requestTotalSql As String
        Dim ft As Integer, FndTyp As Integer
        Dim cmnt As String, classcds As String, sctr As String, sctr1 As String, cmb As String
        Dim RptType As String, Partyname As String, PartyCmb As String, sMonList As String, CmbName1 As String
        Dim request_string2 As String, tempRequest_String As String, tempRequest_String1 As String, tempRequest_String2 As String
        Dim tempRequestString As String, NetSaleRs As String, SecSaleRs As String, SCheckArr As String
        Dim cDate1 As String, cDate2 As String, movefull As String
        Dim text1 As String, lcmnt As String, str1 As String, prevmnt2 As String, prevmnt1 As String
        Dim icolcnt As Integer, Matdate As Double, wdate As Date, dtFrom As Date, dtTo As Date
        Dim stdate1 As String, sLineBreaKCmnt2 As String, sLineBreaKCmnt1 As String
        Dim sMonFrom As String
        Dim TTRow As Integer, i As Integer, cCol As Integer, hdrCol As Integer
        Dim ndx As Integer
        Dim cnt As Long
        Dim prevTyp As String, prevAreaArea As String, PrevHqrHqr As String, prevArea As String, CatType As String
        Dim cur_amount As Double, type1 As String, SecTotal As Double
        Dim TypeCheck As Double
        Dim cellCol As Integer, PrimaryCheck As Integer
        Dim TTot() As Object, TCTot() As Object
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim s_filte As String
        ' The parameters are copied into the class-level cdt1 and cdt2, which the date checks, the
        ' month list, the opening-stock month and the final captions all read from here on.
        cdt1 = cddt1
        cdt2 = cddt2

        ' When UseReportDateUniv is False, missing dates fall back to the company table's yearfrom
        ' and yearto, and the date dialog is then shown in every case; otherwise the dialog
        ' appears only when a date is missing. Either way a dialog result of 5 closes the
        ' connection and ends the method.
        If UseReportDateUniv = False Then

            Dim rsCmp As New ADODB.Recordset
            cmnt = "SELECT yearfrom, yearto,prefix From company"
            rsCmp.Open(cmnt, cn, ADODB.CursorTypeEnum.adOpenStatic)
            ' A value that is not a date, or whose text equals "12:00:00 AM" (the text VB gives
            ' for a Date left at its default value), counts as no date given.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCmp.Fields("yearto").Value
                cdt1.AddDays(1)
                wdate = rsCmp.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCmp.Close()
            If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then If Sk_CallDateDialog(constring, 0) = 5 Then cn.Close() : Exit Sub
        End If
        cDate1 = Format(cdt1, "MM/dd/yyyy")
        cDate2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' The strings set here are arguments to Sk_LoadCusparty: option lists, captions and the
        ' party query. Later the fourth grid's row index, not its text, picks the report kind, in
        ' the same order as the list in classcds, row 1 primary through row 7 outstandings.
        cmnt = "|SL|SALE,TRANSFEROUT"
        RptType = "1"
        cmb = "3000"
        sctr1 = "SELECT SALE TYPE"
        request_string2 = "select pname, pcode from party  order by pname"
        PartyCmb = "3000,1000"
        Partyname = "SELECT PARTY NAME,PCODE"
        dtFrom = DateSerial(Year(cdt1), Month(cdt1), 1)
        dtTo = cdt2
        ' dtFrom starts on the first day of cdt1's month, so every month the range touches is
        ' listed. For example, 1 Apr 10 to 30 Jun 10 gives "Apr 10,May 10,Jun 10".
        Do Until dtFrom > dtTo
            If sMonList = "" Then
                sMonList = Format(dtFrom, "MMM yy")
            Else
                sMonList = sMonList & "," & Format(dtFrom, "MMM yy")
            End If
            dtFrom = DateAdd("m", 1, dtFrom)
        Loop
        lcmnt = "SELECT MONTHS"
        classcds = "|SL|PRIMARY,CREDIT NOTE,NET SALE,SEC,COLLECTION,INVENTORY,OUTSTANDINGS"
        sctr = "SELECT TYPE"
        CmbName1 = "Select Invoice Type Monthly Party Wise"

        ' Sk_LoadCusparty fills the grids and check boxes of SK_FrmCusparty that everything below
        ' reads: MSHFlexGrid1 for sale versus transfer, MSHFlexGrid2, MSHFlexGrid3 for the month
        ' columns, MSHFlexGrid4 for report kinds, Check1 and cbCheckReject. It must run before any
        ' of those reads.
        Call Sk_LoadCusparty(cmnt, 1, sctr1, cmb, RptType, 1, cn, 0, "", "Show HQtr Total", _
                             request_string2, 0, Partyname, cmb, RptType, 1, cn, sMonList, 1, lcmnt, _
                             requestsql, requestTotalSql, 1, cn, classcds, 1, sctr, "2000", "1", 1, _
                             Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, CmbName1, "", "", False)

        ' If cbCheckReject is checked after the dialog, the connection is closed and the method
        ' leaves without building anything.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then cn.Close() : Exit Sub

        ' PrimaryCheck selects the source tables for every sale-based block. Rows 1 and 2 of the
        ' first grid act as two ticks: both ticked or both clear gives 3 (Sale and Transferout
        ' together), only row 1 gives 1 (Sale only), only row 2 gives 2 (Transferout only). The
        ' cells are compared with numbers, so a tick reads as 1 and a clear as 0.
        If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or _
        (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
            PrimaryCheck = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                PrimaryCheck = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                PrimaryCheck = 2
            End If
        End If

        Dim SCnt As Integer
        Dim ncol As Integer
        'Type Building
        SCnt = 0

        ' An option grid holding only its header row ends the method here, with the connection
        ' closed.
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn.Close()
            Exit Sub
        End If
        For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1) = 1 Then
                If str1 = "" Then
                    str1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                Else
                    str1 = str1 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                End If
                ncol = ncol + 1
                SCnt = SCnt + 1
            End If
        Next
        If SCnt = 0 Then
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If str1 = "" Then
                    str1 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                Else
                    str1 = str1 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 2) & "'"
                End If
                ncol = ncol + 1
            Next
        End If
        SCnt = 0
        'Party Building


        With myform
            ' The output grid starts with a fixed header row and one data row; column 0 holds
            ' headings and party names, and the value columns are appended after it one at a time
            ' by growing Cols.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)

            Dim ColNo As Integer = 0
            .MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY NAME")

            .MSHFlexGrid1.set_ColWidth(0, 3000)

            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            'For Party
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                cn.Close()
                Exit Sub
            End If
            ' Each ticked row of the third grid becomes one output column whose header is the
            ' row's text. That text is later compared with each record's sMonth, so it acts as a
            ' month label in "MMM yy" form. The same labels, with any single quote doubled for the
            ' SQL literal, make up SCheckArr, the IN list that limits every query to these months.
            ' Example: ticking "Apr 10" and "May 10" gives SCheckArr = 'Apr 10','May 10'.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 1) = 1 Then
                    hdrCol = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(hdrCol + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, hdrCol, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2))
                    .MSHFlexGrid1.set_ColWidth(hdrCol, 1500)
                    .MSHFlexGrid1.set_ColAlignment(hdrCol, 1 + 6)
                    .MSHFlexGrid1.set_ColAlignmentFixed(hdrCol, 1 + 6)
                    ColNo = ColNo + 1
                    If SCheckArr = "" Then
                        SCheckArr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        SCheckArr = SCheckArr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If

                    ncol = ncol + 1
                    SCnt = SCnt + 1
                End If
            Next
            ' With nothing ticked, every row of the third grid is used instead, so the report has
            ' at least one month column.
            If SCnt = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    hdrCol = .MSHFlexGrid1.get_Cols()
                    .MSHFlexGrid1.set_Cols(hdrCol + 1)
                    .MSHFlexGrid1.set_TextMatrix(0, hdrCol, SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2))
                    .MSHFlexGrid1.set_ColWidth(hdrCol, 1500)
                    .MSHFlexGrid1.set_ColAlignment(hdrCol, 1 + 6)
                    .MSHFlexGrid1.set_ColAlignmentFixed(hdrCol, 1 + 6)
                    ColNo = ColNo + 1
                    If SCheckArr = "" Then
                        SCheckArr = "'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                    Else
                        SCheckArr = SCheckArr & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(i, 2), "'", "''") & "'"
                    End If

                    ncol = ncol + 1
                Next
            End If

            ' TOTAL is added last, so it is always column Cols - 1; the accumulation code finds it
            ' that way rather than by its header.
            hdrCol = .MSHFlexGrid1.get_Cols()
            .MSHFlexGrid1.set_Cols(hdrCol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, hdrCol, "TOTAL")
            .MSHFlexGrid1.set_ColWidth(hdrCol, 1500)
            .MSHFlexGrid1.set_ColAlignment(hdrCol, 1 + 6)
            .MSHFlexGrid1.set_ColAlignmentFixed(hdrCol, 1 + 6)

            ' TTRow = 1 turns on the "HQtr TOTAL" subtotal rows written when a headquarters ends;
            ' the report-kind total rows do not depend on it.
            If SK_FrmCusparty.Check1.Checked = True Then
                TTRow = 1
            Else
                TTRow = 0
            End If

            ' TTot holds the current headquarters subtotal and TCTot the current report-kind
            ' total, one slot per non-fixed column, indexed by grid column minus 1. ReDim(ColNo)
            ' gives ColNo + 1 slots, exactly the month columns plus TOTAL. Example: three months
            ' give Cols = 5; the third month, column 3, uses slot 2, and TOTAL, column 4, uses
            ' slot 3.
            ReDim TTot(ColNo)
            ReDim TCTot(ColNo)
            ' stdate1 is the "MMM yy" label of the month before the start date, used only by the
            ' opening-stock query; a start date in April gives the March label.
            sMonFrom = DateAdd("M", -1, cdt1)
            stdate1 = Format(Date.Parse(sMonFrom), "MMM yy")


            movefull = "Master Monthly Report Party Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            ' FndTyp is not assigned before this test, so it is 0 and the progress display is
            ' opened; ft is the handle polled by pmsProcessStatus in the read loop and closed by
            ' pmsCloseProcess at the end.
            If FndTyp = 0 Then ft = pmsSetProcess("Please Wait !!! Preparing Report.....", movefull)


            ' Every query in this method returns the same nine columns in the same order (Type3,
            ' Type1, Type, Type2, sMonth, Sdate, Area, Hqr, Amount), which UNION needs. This one
            ' seeds tempRequestString before the kind loop, so each chosen block is appended with
            ' UNION. Its Party.Pcode = (0) filter limits it to a party whose code is 0, and its
            ' Type1 of '0' sorts such rows ahead of every other block.
            tempRequestString = "SELECT '0' As Type3,'0' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
                                 "Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
                                 "FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                                 "Where Format(Sale.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                                 "And Party.Pcode = (0) " & _
                                 "GROUP BY Sale.Invdate, district.districtname, Party.Pname"


            ' Primary sale rows sum quantity × rate − discount over detail lines per month label,
            ' district and party name. The LEFT JOINs keep sales whose party or district is
            ' missing; those rows arrive with a null Area or Hqr that the read loop shows as
            ' UNKNOWN HQtr or UNKNOWN PARTY. Sdate, the yyyyMM form of the month, sorts months in
            ' date order, which the "MMM yy" label would not.
            request_string2 = "SELECT '2' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
                                 "Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
                                 "FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                                 "Where Format(Sale.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                                 " GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' This is the Transferout version of the same block, with the same Type1 and a
            ' different Type3.
            tempRequest_String1 = "SELECT '3' As Type3,'2' As Type1,'REPORT FOR PRIMARY' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
                                 "Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
                                 "FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                                 "Where Format(Transferout.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                                 " GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' PrimaryCheck picks Sale alone, Transferout alone, or both joined by UNION. UNION
            ' drops rows that match in every column, so Type3, different for each query, keeps a
            ' sale row and a transfer row with equal month, district, party and amount from
            ' merging into one.
            If PrimaryCheck = 1 Then
                tempRequest_String = request_string2
            ElseIf PrimaryCheck = 2 Then
                tempRequest_String = tempRequest_String1
            ElseIf PrimaryCheck = 3 Then
                tempRequest_String = request_string2 + " UNION " + tempRequest_String1 + ""
            End If


            ' Credit notes form their own block from detail Amount minus discount, with Type2 'A',
            ' so here they show as positive amounts; they come from the Credit table whatever
            ' PrimaryCheck holds.
            Dim CreditRs As String = "SELECT '4' As Type3,'3' As Type1,'REPORT FOR CREDIT NOTE' As Type,'A' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth," & _
                              "Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
                              "FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                              "Where Format(Credit.Creditdate,'MMM yy') In (" & SCheckArr & ") " & _
                              " GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"


            ' request_string2, tempRequest_String1 and classcds are reassigned for each block
            ' below, so each block's combined string has to be built before the next reassignment;
            ' moving a combining step later would pick up the next block's text.
            request_string2 = "SELECT '5' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
                               "Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
                               "FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                               "Where Format(Sale.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                               " GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            tempRequest_String1 = "SELECT '6' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
                               "Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
                               "FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                               "Where Format(Transferout.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                               " GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' In the net-sale block the credit rows carry Type2 'B', so the read loop subtracts
            ' them: net sale per month is sales plus transfers minus credits.
            classcds = "SELECT '7' As Type3,'4' As Type1,'REPORT FOR NET SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth," & _
                              "Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
                              "FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                              "Where Format(Credit.Creditdate,'MMM yy') In (" & SCheckArr & ") " & _
                              " GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"


            ' The credit query joins every net-sale choice; PrimaryCheck only decides whether
            ' sales, transfers or both sit beside it.
            If PrimaryCheck = 1 Then
                NetSaleRs = request_string2 + " UNION " + classcds + ""
            ElseIf PrimaryCheck = 2 Then
                NetSaleRs = tempRequest_String1 + " UNION " + classcds + ""
            ElseIf PrimaryCheck = 3 Then
                NetSaleRs = request_string2 + " UNION " + tempRequest_String1 + " UNION " + classcds + ""
            End If


            ' In the secondary-sale block, sales and transfers are Type2 'A' (added), credits
            ' 'B' (subtracted), and inventory in the listed months, the closing stock, is Type2
            ' 'D' (subtracted).
            request_string2 = "SELECT '8' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
                             "Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Saledetail.quantity*Saledetail.rate-Saledetail.discount) AS Amount " & _
                             "FROM ((Sale LEFT JOIN Saledetail ON Sale.Invno = Saledetail.Invno) Left Join Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                             "Where Format(Sale.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                             " GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            tempRequest_String1 = "SELECT '9' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
                             "Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferoutdetail.quantity*Transferoutdetail.rate-Transferoutdetail.discount) AS Amount " & _
                             "FROM ((Transferout LEFT JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) Left Join Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                             "Where Format(Transferout.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                             " GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            classcds = "SELECT '10' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'B' As Type2,Format(Credit.Creditdate,'MMM yy') As sMonth," & _
                              "Format(Credit.Creditdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Creditdetail.Amount-Creditdetail.discount) AS Amount " & _
                              "FROM ((Credit LEFT JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) Left Join Party On Credit.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                              "Where Format(Credit.Creditdate,'MMM yy') In (" & SCheckArr & ") " & _
                              " GROUP BY Format(Credit.Creditdate,'MMM yy'), Format(Credit.Creditdate,'yyyyMM'), district.districtname, Party.Pname"


            ' Opening stock is the inventory of the month before the start, with Type2 'C'. Its
            ' sMonth is normally not one of the report's columns, so the read loop adds it to
            ' SecTotal without writing a cell. It normally sorts first among each party's
            ' secondary-sale rows, because its Sdate lies before the report months.
            Dim InvRs3 As String = "SELECT '11' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'C' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth," & _
                           "Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount " & _
                           "FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                           "Where Format(inventory.dateofinventory,'MMM yy') = '" & stdate1 & "' " & _
                           " GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"


            ' Closing stock for each listed month is subtracted from that month's cell and also
            ' carried forward as the next month's opening stock.
            Dim InvRs4 As String = "SELECT '12' As Type3,'5' As Type1,'REPORT FOR SEC SALE' As Type,'D' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth," & _
                 "Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount " & _
                 "FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                 "Where Format(inventory.dateofinventory,'MMM yy') In (" & SCheckArr & ") " & _
                 " GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"


            ' Both inventory queries join the secondary-sale block under every PrimaryCheck
            ' choice.
            If PrimaryCheck = 1 Then
                SecSaleRs = request_string2 + " UNION " + classcds + " UNION " + InvRs3 + " UNION " + InvRs4 + ""
            ElseIf PrimaryCheck = 2 Then
                SecSaleRs = tempRequest_String1 + " UNION " + classcds + " UNION " + InvRs3 + " UNION " + InvRs4 + ""
            ElseIf PrimaryCheck = 3 Then
                SecSaleRs = request_string2 + " UNION " + tempRequest_String1 + " UNION " + classcds + " UNION " + InvRs3 + " UNION " + InvRs4 + ""
            End If


            ' Collection is the sum of Cramount per party per month.
            Dim InvRs2 As String = "SELECT '13' As Type3,'6' As Type1,'REPORT FOR COLLECTION' As Type,'A' As Type2,Format(Moneydetail.mdate,'MMM yy') As sMonth," & _
                  "Format(Moneydetail.mdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Moneydetail.Cramount) AS Amount " & _
                  "FROM (Moneydetail LEFT JOIN Party On Moneydetail.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                  "Where Format(Moneydetail.mdate,'MMM yy') In (" & SCheckArr & ") " & _
                  " GROUP BY Format(Moneydetail.mdate,'MMM yy'), Format(Moneydetail.mdate,'yyyyMM'), district.districtname, Party.Pname"


            ' The inventory block shows stock value (quantity × rate) per listed month as a plain
            ' addition, with none of the opening-stock carry used in the secondary-sale block.
            Dim InvRs7 As String = "SELECT '14' As Type3,'7' As Type1,'REPORT FOR INVENTORY' As Type,'A' As Type2,Format(inventory.dateofinventory,'MMM yy') As sMonth," & _
                  "Format(inventory.dateofinventory,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(inventorydetail.quantity*inventorydetail.rate) AS Amount " & _
                  "FROM ((inventory LEFT JOIN inventorydetail ON inventory.inventoryno = inventorydetail.inventoryno) Left Join Party On inventory.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                  "Where Format(inventory.dateofinventory,'MMM yy') In (" & SCheckArr & ") " & _
                  " GROUP BY Format(inventory.dateofinventory,'MMM yy'), Format(inventory.dateofinventory,'yyyyMM'), district.districtname, Party.Pname"

            ' For each invoice not fully paid (Gross > Paid), the unpaid part Gross − Paid is
            ' summed by the month of its invoice date; fully paid invoices add nothing.
            request_string2 = "SELECT '15' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Sale.Invdate,'MMM yy') As sMonth," & _
                  "Format(Sale.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Sale.gross - Sale.Paid) AS Amount " & _
                  "FROM (Sale LEFT JOIN Party On Sale.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                  "Where Format(Sale.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                  " And Sale.Gross > Sale.Paid GROUP BY Format(Sale.Invdate,'MMM yy'), Format(Sale.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            tempRequest_String1 = "SELECT '16' As Type3,'8' As Type1,'REPORT FOR OUTSTANDINGS' As Type,'A' As Type2,Format(Transferout.Invdate,'MMM yy') As sMonth," & _
                  "Format(Transferout.Invdate,'yyyyMM') As Sdate, district.districtname As Area, Party.Pname As Hqr, Sum(Transferout.Gross - Transferout.Paid) AS Amount " & _
                  "FROM (Transferout LEFT JOIN Party On Transferout.Pcode = Party.Pcode) LEFT JOIN (district LEFT JOIN area ON district.areano = area.areano) ON Party.Partydistrict = district.districtno " & _
                  "Where Format(Transferout.Invdate,'MMM yy') In (" & SCheckArr & ") " & _
                  " And Transferout.Gross > Transferout.Paid GROUP BY Format(Transferout.Invdate,'MMM yy'), Format(Transferout.Invdate,'yyyyMM'), district.districtname, Party.Pname"

            ' The outstandings block follows the same PrimaryCheck choice as the primary block.
            If PrimaryCheck = 1 Then
                tempRequest_String2 = request_string2
            ElseIf PrimaryCheck = 2 Then
                tempRequest_String2 = tempRequest_String1
            ElseIf PrimaryCheck = 3 Then
                tempRequest_String2 = request_string2 + " UNION " + tempRequest_String1 + ""
            End If


            ' SCnt is reset so it now counts the ticked report kinds in the fourth grid.
            SCnt = 0
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                cn.Close()
                Exit Sub
            End If
            ' The row index selects the block: 1 primary, 2 credit note, 3 net sale, 4 secondary
            ' sale, 5 collection, 6 inventory, 7 outstandings, and rows past 7 add nothing. Since
            ' tempRequestString already holds the seed query, the non-empty branch runs and each
            ' block is joined with UNION.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.get_TextMatrix(i, 1) = 1 Then
                    If i = 1 Then
                        If tempRequestString = "" Then
                            tempRequestString = tempRequest_String
                        Else
                            tempRequestString = tempRequestString + " UNION " + tempRequest_String + ""
                        End If
                    ElseIf i = 2 Then
                        If tempRequestString = "" Then
                            tempRequestString = CreditRs
                        Else
                            tempRequestString = tempRequestString + " UNION " + CreditRs + ""
                        End If
                    ElseIf i = 3 Then
                        If tempRequestString = "" Then
                            tempRequestString = NetSaleRs
                        Else
                            tempRequestString = tempRequestString + " UNION " + NetSaleRs + ""
                        End If
                    ElseIf i = 4 Then
                        If tempRequestString = "" Then
                            tempRequestString = SecSaleRs
                        Else
                            tempRequestString = tempRequestString + " UNION " + SecSaleRs + ""
                        End If
                    ElseIf i = 5 Then
                        If tempRequestString = "" Then
                            tempRequestString = InvRs2
                        Else
                            tempRequestString = tempRequestString + " UNION " + InvRs2 + ""
                        End If
                    ElseIf i = 6 Then
                        If tempRequestString = "" Then
                            tempRequestString = InvRs7
                        Else
                            tempRequestString = tempRequestString + " UNION " + InvRs7 + ""
                        End If
                    ElseIf i = 7 Then
                        If tempRequestString = "" Then
                            tempRequestString = tempRequest_String2
                        Else
                            tempRequestString = tempRequestString + " UNION " + tempRequest_String2 + ""
                        End If
                    End If
                    SCnt = SCnt + 1
                End If
            Next


            ' With no kind ticked, every row is taken, giving all seven blocks when the grid has
            ' seven data rows.
            If SCnt = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                    If i = 1 Then
                        If tempRequestString = "" Then
                            tempRequestString = tempRequest_String
                        Else
                            tempRequestString = tempRequestString + " UNION " + tempRequest_String + ""
                        End If
                    ElseIf i = 2 Then
                        If tempRequestString = "" Then
                            tempRequestString = CreditRs
                        Else
                            tempRequestString = tempRequestString + " UNION " + CreditRs + ""
                        End If
                    ElseIf i = 3 Then
                        If tempRequestString = "" Then
                            tempRequestString = NetSaleRs
                        Else
                            tempRequestString = tempRequestString + " UNION " + NetSaleRs + ""
                        End If
                    ElseIf i = 4 Then
                        If tempRequestString = "" Then
                            tempRequestString = SecSaleRs
                        Else
                            tempRequestString = tempRequestString + " UNION " + SecSaleRs + ""
                        End If
                    ElseIf i = 5 Then
                        If tempRequestString = "" Then
                            tempRequestString = InvRs2
                        Else
                            tempRequestString = tempRequestString + " UNION " + InvRs2 + ""
                        End If
                    ElseIf i = 6 Then
                        If tempRequestString = "" Then
                            tempRequestString = InvRs7
                        Else
                            tempRequestString = tempRequestString + " UNION " + InvRs7 + ""
                        End If
                    ElseIf i = 7 Then
                        If tempRequestString = "" Then
                            tempRequestString = tempRequest_String2
                        Else
                            tempRequestString = tempRequestString + " UNION " + tempRequest_String2 + ""
                        End If
                    End If
                    ncol = ncol + 1

                Next
            End If


            rs = Nothing
            rs = New ADODB.Recordset()
            ' The sort drives the whole pass. Type1 keeps each report kind together in block
            ' order, Area then Hqr keep each headquarters and each party's rows contiguous, Sdate
            ' puts months in date order, and Type2 orders A, B, C, D within a month. The headings,
            ' subtotals and stock carry below all depend on this order.
            rs.Open(tempRequestString + " Order By Type1,Area,Hqr,Sdate,Type2", cn, ADODB.CursorTypeEnum.adOpenStatic)
            If s_filte <> "" Then rs.Filter = s_filte
            ' A static cursor supplies RecordCount up front; with no records the pass is skipped
            ' and only the empty layout and captions follow.
            ndx = rs.RecordCount
            If ndx > 0 Then
                cnt = rs.RecordCount
                Do Until rs.EOF
                    ' When pmsProcessStatus returns True for the progress handle, the recordset
                    ' and connection are closed and the method returns with the grid partly
                    ' filled.
                    If pmsProcessStatus(ft, "") Then rs.Close() : cn.Close() : Exit Sub
                    type1 = rs.Fields("Type").Value
                    ' A new report kind closes off the previous one. The last headquarters'
                    ' subtotal is written when TTRow is on and that headquarters had more than one
                    ' party (icolcnt > 1). The previous kind's total row is written from TCTot
                    ' once at least two headings exist (cnt1 > 1), which is false before the first
                    ' kind.
                    If prevTyp <> type1 Then
                        '1st Total Row
                        If icolcnt > 1 Then
                            If TTRow = 1 Then
                                cCol = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = cCol + 1
                                .MSHFlexGrid1.Row = cCol
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(cCol, 0, "HQtr TOTAL : ")

                                For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.Row = cCol
                                    .MSHFlexGrid1.Col = i
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(cCol, i, Format(Val(TTot(i - 1)), "########0.00"))
                                Next
                            End If
                        End If
                        '2ND TOTAL ROW
                        If cnt1 > 1 Then
                            cCol = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = cCol + 1
                            .MSHFlexGrid1.set_TextMatrix(cCol, 0, PrevHqrHqr)
                            .MSHFlexGrid1.Row = cCol
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.CellFontBold = True
                            For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                                .MSHFlexGrid1.Row = cCol
                                .MSHFlexGrid1.Col = i
                                .MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(cCol, i, Format(Val(TCTot(i - 1)), "########0.00"))
                            Next
                        End If
                        ' The row count is set to just after cCol and then grown by two, leaving
                        ' one blank row above the new kind heading. On the first kind cCol is
                        ' still 0, so the grid is cut back to the header row, row 1 stays blank
                        ' and the heading lands in row 2.
                        .MSHFlexGrid1.Rows = cCol + 1
                        cCol = .MSHFlexGrid1.Rows
                        If cnt1 > 0 Then
                            cCol = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = cCol + 1
                        cCol = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = cCol + 1
                        .MSHFlexGrid1.set_TextMatrix(cCol, 0, rs.Fields("Type").Value)
                        .MSHFlexGrid1.Row = cCol
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' PrevHqrHqr keeps the caption for this kind's total row, written when the
                        ' next kind starts or after the loop; a Type text not listed here leaves
                        ' the previous caption in place.
                        If rs.Fields("Type").Value = "REPORT FOR TARGET" Then
                            PrevHqrHqr = "TARGET TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR PRIMARY" Then
                            PrevHqrHqr = "PRIMARY TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR CREDIT NOTE" Then
                            PrevHqrHqr = "CREDIT NOTE TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR NET SALE" Then
                            PrevHqrHqr = "NET SALE TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR SEC SALE" Then
                            PrevHqrHqr = "SEC SALE TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR COLLECTION" Then
                            PrevHqrHqr = "COLLECTION TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR INVENTORY" Then
                            PrevHqrHqr = "INVENTORY TOTAL"
                        End If
                        If rs.Fields("Type").Value = "REPORT FOR OUTSTANDINGS" Then
                            PrevHqrHqr = "OUTSTANDINGS TOTAL"
                        End If
                        ' Clearing the area and party trackers makes the first record of the new
                        ' kind open a fresh headquarters heading and party row, even when its
                        ' district and party match the last record of the previous kind; both
                        ' totals arrays restart at zero.
                        prevAreaArea = ""
                        prevArea = ""
                        prevmnt1 = ""
                        prevmnt2 = ""
                        icolcnt = 0
                        cnt1 = cnt1 + 1
                        For i = LBound(TTot) To UBound(TTot)
                            TTot(i) = 0
                            TCTot(i) = 0
                        Next
                    End If
                    prevTyp = rs.Fields("Type").Value
                    ' A null district becomes "UNKNOWN HQtr", so all parties without a district
                    ' are grouped under one heading.
                    If Not IsDBNull(rs.Fields("Area").Value) Then
                        prevAreaArea = rs.Fields("Area").Value
                    Else
                        prevAreaArea = "UNKNOWN HQtr"
                    End If

                    ' A changed headquarters writes the finished one's subtotal row, under the
                    ' same icolcnt and TTRow conditions as at a kind change, then an italic bold
                    ' "HQtr : " heading. Only TTot is cleared; TCTot keeps running across
                    ' headquarters until the kind ends.
                    If prevAreaArea <> prevArea Then
                        If icolcnt > 1 Then
                            If TTRow = 1 Then
                                cCol = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = cCol + 1
                                .MSHFlexGrid1.Row = cCol
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                .MSHFlexGrid1.set_TextMatrix(cCol, 0, "HQtr TOTAL : ")

                                For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.Row = cCol
                                    .MSHFlexGrid1.Col = i
                                    .MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(cCol, i, Format(Val(TTot(i - 1)), "########0.00"))
                                Next
                            End If
                        End If

                        cCol = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = cCol + 1
                        .MSHFlexGrid1.set_TextMatrix(cCol, 0, "HQtr : " + prevAreaArea)
                        .MSHFlexGrid1.Row = cCol
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontitalic = True
                        .MSHFlexGrid1.CellFontBold = True

                        ' Clearing prevmnt2 makes a party that reappears under the new
                        ' headquarters still get its own row.
                        prevmnt1 = ""
                        prevmnt2 = ""
                        icolcnt = 0
                        cnt1 = cnt1 + 1
                        For i = LBound(TTot) To UBound(TTot)
                            TTot(i) = 0
                        Next
                    End If


                    If Not IsDBNull(rs.Fields("Area").Value) Then
                        prevArea = rs.Fields("Area").Value
                    Else
                        prevArea = "UNKNOWN HQtr"
                    End If

                    If Not IsDBNull(rs.Fields("Hqr").Value) Then
                        prevmnt1 = rs.Fields("Hqr").Value
                    Else
                        prevmnt1 = "UNKNOWN PARTY"
                    End If
                    ' A party row starts only when the name changes between consecutive records,
                    ' which the sort makes equivalent to a new party. Matdate, TypeCheck and
                    ' SecTotal are reset here, so no month column or stock carries from one party
                    ' to the next.
                    If prevmnt2 <> prevmnt1 Then
                        cCol = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = cCol + 1

                        .MSHFlexGrid1.set_TextMatrix(cCol, 0, prevmnt1)
                        sLineBreaKCmnt1 = ""
                        sLineBreaKCmnt2 = ""
                        Matdate = 0.0
                        TypeCheck = 0.0
                        SecTotal = 0.0

                        ' Every numeric cell starts at "0.00", so months with no records still
                        ' show zero and the Val-based additions below start from a number.
                        For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(cCol, i, "0.00")
                        Next

                        ' icolcnt counts parties under the current headquarters; a subtotal row is
                        ' written only when it exceeds 1, where a single party's row would equal
                        ' the subtotal.
                        icolcnt = icolcnt + 1
                    End If

                    If Not IsDBNull(rs.Fields("Hqr").Value) Then
                        prevmnt2 = rs.Fields("Hqr").Value
                    Else
                        prevmnt2 = "UNKNOWN PARTY"
                    End If

                    sLineBreaKCmnt1 = rs.Fields("sMonth").Value
                    ' The header search runs only when the month changes from the previous row.
                    ' Rows of the same month reuse Matdate, which is 0 when no header matched.
                    ' Each month takes the stock carried in as its opening stock.
                    If sLineBreaKCmnt1 <> sLineBreaKCmnt2 Then
                        TypeCheck = 0.0
                        For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                            text1 = .MSHFlexGrid1.get_TextMatrix(0, i)
                            If LTrim(RTrim(UCase(sLineBreaKCmnt1))) = LTrim(RTrim(UCase(text1))) Then
                                Matdate = i
                                Exit For
                            End If
                        Next
                    End If
                    sLineBreaKCmnt2 = rs.Fields("sMonth").Value
                    ' A null Amount, as Sum gives for a header with no detail lines through the
                    ' LEFT JOIN, counts as 0.
                    If Not IsDBNull(rs.Fields("Amount").Value) Then
                        cur_amount = rs.Fields("Amount").Value
                    Else
                        cur_amount = 0
                    End If

                    If Matdate > 0 Then
                        ' Type1 5 is the secondary-sale block. The first such row of a month
                        ' column for a party (TypeCheck still 0) absorbs SecTotal, the opening
                        ' stock: the type C rows before the first month, then the D row of the
                        ' month before. It is added, so it is taken off a row that is subtracted.
                        If rs.Fields("Type1").Value = 5 Then
                            If TypeCheck = 0 Then
                                If rs.Fields("Type2").Value = "A" Then cur_amount = Val(cur_amount) + Val(SecTotal) Else cur_amount = Val(cur_amount) - Val(SecTotal)
                            End If
                            TypeCheck = 5
                            SecTotal = 0.0
                        End If
                        ' Type2 decides the sign. A adds to the month cell and to the TOTAL
                        ' column, B subtracts, C only accumulates into SecTotal, and D subtracts and
                        ' also accumulates. Each change is mirrored into TTot (the HQtr subtotal)
                        ' and TCTot (the report-kind total).
                        If rs.Fields("Type2").Value = "A" Then
                            ' Each cell is updated by reading its text back with Val, adding, and
                            ' reformatting with "########0.00". That format has no group
                            ' separators, so Val can read the whole number again on the next
                            ' update. Example: "1250.00" plus 300 gives "1550.00". Matdate is the
                            ' grid column, so its slot in TTot and TCTot is Matdate − 1.
                            .MSHFlexGrid1.set_TextMatrix(cCol, Matdate, Val(.MSHFlexGrid1.get_TextMatrix(cCol, Matdate)) + Val(cur_amount))
                            .MSHFlexGrid1.set_TextMatrix(cCol, Matdate, Format(Val(.MSHFlexGrid1.get_TextMatrix(cCol, Matdate)), "########0.00"))
                            TTot(CInt(Matdate - 1)) = Val(TTot(CInt(Matdate - 1))) + Val(cur_amount)
                            TCTot(CInt(Matdate - 1)) = Val(TCTot(CInt(Matdate - 1))) + Val(cur_amount)
                            cellCol = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(cCol, cellCol, Val(.MSHFlexGrid1.get_TextMatrix(cCol, cellCol)) + Val(cur_amount))
                            .MSHFlexGrid1.set_TextMatrix(cCol, cellCol, Format(Val(.MSHFlexGrid1.get_TextMatrix(cCol, cellCol)), "########0.00"))
                            TTot(cellCol - 1) = Val(TTot(cellCol - 1)) + Val(cur_amount)
                            TCTot(cellCol - 1) = Val(TCTot(cellCol - 1)) + Val(cur_amount)
                        ElseIf rs.Fields("Type2").Value = "B" Then
                            .MSHFlexGrid1.set_TextMatrix(cCol, Matdate, Val(.MSHFlexGrid1.get_TextMatrix(cCol, Matdate)) - Val(cur_amount))
                            .MSHFlexGrid1.set_TextMatrix(cCol, Matdate, Format(Val(.MSHFlexGrid1.get_TextMatrix(cCol, Matdate)), "########0.00"))
                            TTot(CInt(Matdate - 1)) = Val(TTot(CInt(Matdate - 1))) - Val(cur_amount)
                            TCTot(CInt(Matdate - 1)) = Val(TCTot(CInt(Matdate - 1))) - Val(cur_amount)
                            cellCol = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(cCol, cellCol, Val(.MSHFlexGrid1.get_TextMatrix(cCol, cellCol)) - Val(cur_amount))
                            .MSHFlexGrid1.set_TextMatrix(cCol, cellCol, Format(Val(.MSHFlexGrid1.get_TextMatrix(cCol, cellCol)), "########0.00"))
                            TTot(cellCol - 1) = Val(TTot(cellCol - 1)) - Val(cur_amount)
                            TCTot(cellCol - 1) = Val(TCTot(cellCol - 1)) - Val(cur_amount)
                        ElseIf rs.Fields("Type2").Value = "C" Then
                            SecTotal = Val(SecTotal) + Val(cur_amount)
                        ElseIf rs.Fields("Type2").Value = "D" Then
                            ' Worked month for one party: opening stock 100, sales 500, a credit
                            ' 50, closing stock 120. The A row gives 500 + 100 = 600, B gives 550,
                            ' D gives 430 in the month cell and in TOTAL, and SecTotal ends at 120
                            ' for the next month's first row. The raw Amount is carried rather
                            ' than cur_amount, because a D row that opens its month has already
                            ' had the previous stock taken off cur_amount.
                            .MSHFlexGrid1.set_TextMatrix(cCol, Matdate, Val(.MSHFlexGrid1.get_TextMatrix(cCol, Matdate)) - Val(cur_amount))
                            .MSHFlexGrid1.set_TextMatrix(cCol, Matdate, Format(Val(.MSHFlexGrid1.get_TextMatrix(cCol, Matdate)), "########0.00"))
                            TTot(CInt(Matdate - 1)) = Val(TTot(CInt(Matdate - 1))) - Val(cur_amount)
                            TCTot(CInt(Matdate - 1)) = Val(TCTot(CInt(Matdate - 1))) - Val(cur_amount)
                            ' The month's closing stock, as counted, opens the next month.
                            SecTotal = Val(SecTotal) + Val(rs.Fields("Amount").Value & "")
                            cellCol = .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(cCol, cellCol, Val(.MSHFlexGrid1.get_TextMatrix(cCol, cellCol)) - Val(cur_amount))
                            .MSHFlexGrid1.set_TextMatrix(cCol, cellCol, Format(Val(.MSHFlexGrid1.get_TextMatrix(cCol, cellCol)), "########0.00"))
                            TTot(cellCol - 1) = Val(TTot(cellCol - 1)) - Val(cur_amount)
                            TCTot(cellCol - 1) = Val(TCTot(cellCol - 1)) - Val(cur_amount)
                        End If
                    Else
                        ' Records reaching here write no cell; only a C row still adds to
                        ' SecTotal, which is how the stock of the month before the range reaches
                        ' the first month.
                        If rs.Fields("Type2").Value = "C" Then
                            SecTotal = Val(SecTotal) + Val(cur_amount)
                        End If
                    End If
                    CatType = prevAreaArea + "-" + prevmnt1
                    rs.MoveNext()
                Loop
                ' Inside the loop, totals are written only when a kind or headquarters changes, so
                ' the last headquarters subtotal and the last kind total are written here after
                ' the final record.
                If icolcnt > 1 Then
                    If TTRow = 1 Then
                        cCol = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = cCol + 1
                        .MSHFlexGrid1.Row = cCol
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(cCol, 0, "HQtr TOTAL : ")
                        For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.Row = cCol
                            .MSHFlexGrid1.Col = i
                            .MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.set_TextMatrix(cCol, i, Format(Val(TTot(i - 1)), "########0.00"))
                        Next
                    End If
                End If

                ' Two rows are added here, leaving one blank row above the final kind total.
                If cnt1 > 1 Then
                    cCol = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cCol + 1
                    cCol = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = cCol + 1
                    .MSHFlexGrid1.set_TextMatrix(cCol, 0, PrevHqrHqr)
                    .MSHFlexGrid1.Row = cCol
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                    .MSHFlexGrid1.CellFontBold = True
                    For i = 1 To .MSHFlexGrid1.get_Cols() - 1
                        .MSHFlexGrid1.Row = cCol
                        .MSHFlexGrid1.Col = i
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.CellFontBold = True
                        .MSHFlexGrid1.set_TextMatrix(cCol, i, Format(Val(TCTot(i - 1)), "########0.00"))
                    Next
                End If
            End If


            ' The recordset is closed only if it is still open (State 1 is adStateOpen) and is
            ' then released.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()

                rs = Nothing
            End If


            ' One empty row is appended after the report, row 0 is fixed as the header, and the
            ' current cell moves to the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 1

            ' The caption font is rebuilt in bold from its current name and size.
            .label3.Font = New Font(.label3.Font.name.ToString, .label3.Font.size, FontStyle.Bold)

            ' The captions show only the month and year of cdt1 and cdt2, matching the month-level
            ' columns.
            .label3.text = "HQtr Party Wise Master Monthly Report From : " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            .text = "|| HQtr Party Wise Master Monthly Report ||"
            ' The progress display is closed before the form is shown; WriteUserlog records the
            ' window text and at most the first 200 characters of the caption.
            Call pmsCloseProcess(ft)
            .show()
            Call WriteUserlog(.text, Mid(.label3.Text, 1, 200), constring, LoginOperator)
        End With
        cn.Close()
        rs = Nothing
        GC.Collect()
    End Sub
End Class
