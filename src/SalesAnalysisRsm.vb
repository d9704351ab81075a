Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a four-level performance grid: for each DSM number in rsmn it lists the RSMs under
    ''' that DSM, the ASMs under each RSM and the MSRs under each ASM, with one row of figures per
    ''' MSR for the period. Every MSR figure is the MSR's percentage share (msrper in
    ''' partysharedetail) of amounts booked against the parties shared with it in a partyshare dated
    ''' in the period. MSR rows roll up into an ASM "TOTAL" row, ASM totals into an RSM "G Total
    ''' ASM" row, and RSM totals into one closing "G TOTAL RSM" row. The grid and labels on myform
    ''' are the output, followed by a user-log entry.
    ''' </summary>
    Public Sub SalesAnalysisRsm(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal rsmn As Object, ByVal pss As Object, ByVal ReportDis As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        Dim colNo As Object
        ' Any failing statement is skipped and execution continues with the next one, so a failed
        ' query or grid call never reaches the caller and the loops simply carry on.
        On Error Resume Next
        Dim ErrorLog As New clsPmsErrorLog
        Dim adoCon As ADODB.Connection = New ADODB.Connection
        ' The connection string is also copied into the shared ADOStrcnn member before this
        ' method's own connection is opened.
        ADOStrcnn = constring
        adoCon.Open(constring)
        Dim cn As ADODB.Recordset
        Dim temptc As ADODB.Recordset
        Dim temptar As ADODB.Recordset
        Dim tempstk As ADODB.Recordset
        Dim temptps As ADODB.Recordset
        Dim tempsf1 As ADODB.Recordset
        Dim tempcol1 As ADODB.Recordset
        Dim tempcol As ADODB.Recordset
        Dim temptsd As ADODB.Recordset
        Dim temptsd1 As ADODB.Recordset
        Dim cdt As Date
        ' Today's date without a time part; it is used only as the reference day that splits
        ' unpaid balances into due and open.
        cdt = Now.Date
        cn = New ADODB.Recordset
        temptc = New ADODB.Recordset
        temptar = New ADODB.Recordset
        tempstk = New ADODB.Recordset
        temptps = New ADODB.Recordset
        tempsf1 = New ADODB.Recordset
        tempcol1 = New ADODB.Recordset
        tempcol = New ADODB.Recordset
        temptsd = New ADODB.Recordset
        temptsd1 = New ADODB.Recordset
        ' Captions sit in slots 1 to 13 and slot 0 is never filled; the header loop writes colw(c
        ' + 1) into column c, so column 0 reads "CODE" and column 12 reads "OPEN OUT".
        Dim colw(14) As String
        Dim cmno As Integer
        ' The grid starts with rows 0 to 2, row 0 being the fixed header; the row pointer ist
        ' starts at 1 and is advanced before each heading is written, so the first DSM name lands
        ' on row 2.
        cmno = 3
        myform.MSHFlexGrid1.Rows = cmno
        myform.MSHFlexGrid1.set_Cols(13)
        myform.MSHFlexGrid1.fixedrows = 1
        colw(1) = "CODE"
        colw(2) = "NAME"
        colw(3) = "TARGET"
        colw(4) = "PRY (GROSS)"
        colw(5) = "PRY (Q*R)"
        colw(6) = "NET SALE"
        colw(7) = "T/NET(%)"
        colw(8) = "SEC SALE"
        colw(9) = "T/SEC(%)"
        colw(10) = "COLLECTION"
        colw(11) = "STOCK HOLDING"
        colw(12) = "DUE OUT"
        colw(13) = "OPEN OUT"
        ' The label keeps its current font face and size and only turns bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "MSR, ASM & RSM Wise Overall Analysis By DSM"
        ' The label doubles the ampersand because a Windows Forms label treats a single & as a
        ' mnemonic marker; the form title needs only one. The period is shown as dd/MM/yy.
        myform.Label3.Text = "MSR, ASM && RSM Wise Overall Analysis By DSM From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' Every column first gets width 1500 and its caption; the explicit widths below then
        ' override them, leaving only column 9 at 1500 and widening the name column to 3000.
        For colNo = 0 To 12
            myform.MSHFlexGrid1.set_ColWidth(colNo, 1500)
            myform.MSHFlexGrid1.set_TextMatrix(0, colNo, colw(colNo + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1800)
        myform.MSHFlexGrid1.set_ColWidth(3, 1800)
        myform.MSHFlexGrid1.set_ColWidth(4, 1800)
        myform.MSHFlexGrid1.set_ColWidth(5, 1800)
        myform.MSHFlexGrid1.set_ColWidth(6, 1800)
        myform.MSHFlexGrid1.set_ColWidth(7, 1800)
        myform.MSHFlexGrid1.set_ColWidth(8, 1800)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1800)
        myform.MSHFlexGrid1.set_ColWidth(11, 1800)
        myform.MSHFlexGrid1.set_ColWidth(12, 1800)


        ' Columns 2 to 12 hold amounts and percentages and are right-aligned (alignment 7) in both
        ' the fixed header and the body; columns 0 and 1 keep their default alignment.
        myform.MSHFlexGrid1.set_ColAlignmentfixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)

        myform.MSHFlexGrid1.set_ColAlignmentfixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(11, 7)
        myform.MSHFlexGrid1.set_ColAlignment(11, 7)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(12, 7)
        myform.MSHFlexGrid1.set_ColAlignment(12, 7)

        ' ts1 to ts12 are report-wide sums fed from each RSM total row. ts6 and ts8 collect summed
        ' percentages that the closing row never shows, because that row recomputes its
        ' percentages from the amount sums instead.
        Dim ts1 As Double
        Dim ts2 As Double
        Dim ts3 As Double
        Dim ts4 As Double
        Dim ts6 As Double
        Dim ts7 As Double
        Dim ts8 As Double
        Dim ts5 As Double
        Dim ts9 As Double
        Dim ts10 As Double
        Dim ts11 As Double
        Dim ts12 As Double
        ' GT1 is raised once per MSR row across the whole run and is never reset, so each "G Total
        ' ASM" label shows the running MSR count so far; rsmcount counts RSM headings for the
        ' closing row.
        Dim GT1 As Double
        Dim rsmcount As Integer
        ts1 = 0
        ts2 = 0
        ts3 = 0
        ts4 = 0
        ts6 = 0
        ts7 = 0
        ts8 = 0
        ts5 = 0
        ts9 = 0
        ts10 = 0
        ts11 = 0
        ts12 = 0

        ' With letterformat 0 the form is shown and the progress dialog below is used; any other
        ' value fills the grid on a hidden form with no progress dialog.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' ist is the grid row being written. Each block raises Rows alongside ist so the row about
        ' to be written already exists.
        Dim ist As Integer
        ist = 1
        Dim TempCat As String
        ' rsmn is spliced straight into an IN list, so it must be a comma-separated list of DSM
        ' numbers such as "3,7". With no ORDER BY, DSMs appear in whatever order the database
        ' returns them.
        TempCat = "select dsmname,dsmno from dsm where dsmno in (" & rsmn & ")"
        cn = Nothing


        cn = New ADODB.Recordset
        ' The arguments 3 and -1 are adOpenStatic and adLockUnspecified; a static cursor is what
        ' makes RecordCount and AbsolutePosition usable here. Every query below is opened the same
        ' way.
        cn.Open(TempCat, adoCon, 3, -1)
        ' MoveFirst is called only when rows exist, since moving on an empty recordset raises an
        ' error; the same guard is repeated for each recordset below.
        If cn.RecordCount > 0 Then
            cn.MoveFirst()
        End If
        Dim mx As Long
        Dim maxcount As Integer
        Dim tts As String
        Dim pbstr As String
        Dim pbstr1 As String
        Dim pbmax As Long
        mx = cn.RecordCount
        Do While Not cn.EOF
            ' On the first DSM (AbsolutePosition 1) the progress dialog is opened and its handle
            ' kept in maxcount; for each later DSM pmsProcessStatus is polled, and a True result
            ' closes the DSM recordset and the connection and returns with the grid only partly
            ' filled.
            If letterformat = 0 Then
                tts = cn.AbsolutePosition
                pbmax = tts
                pbstr1 = "MSR, ASM & RSM Wise Overall Analysis By DSM" & cdt1 & " To " & cdt2
                If Val(pbmax) = 1 Then
                    maxcount = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", pbstr1)
                Else
                    If SK_ModGlobal.pmsProcessStatus(maxcount, "") = True Then
                        If cn.State = 1 Then cn.Close()
                        adoCon.Close()
                        Return
                    End If
                End If
                pbstr = "Gathering Information....."
            End If
            Dim mtempdsmno As String
            ' The DSM number is read as text and spliced into the RSM query below.
            mtempdsmno = cn.Fields("dsmno").Value
            ' The DSM heading takes a new row, drawn bold on a yellow cell in column 1.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            ist = ist + 1
            myform.MSHFlexGrid1.Row = ist
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(ist, 1, cn.Fields("dsmname").Value)
            ' Lists the RSM records whose dsmno matches the current DSM.
            TempCat = "select rsm.* from rsm where dsmno in (" & mtempdsmno & ")"
            tempcol = Nothing
            tempcol = New ADODB.Recordset
            tempcol.Open(TempCat, adoCon, 3, -1)
            If tempcol.RecordCount > 0 Then
                tempcol.MoveFirst()
            End If
            Dim m9 As Integer
            m9 = 0
            ' For each RSM, rs1, rk1, e1 to e9, try1 and try2 restart at zero and then collect
            ' that RSM's ASM totals.
            Do While Not tempcol.EOF
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' ist moves two rows so a blank line separates the DSM heading from the RSM name;
                ' with the starting values the first RSM name lands on row 4.
                ist = ist + 2
                Dim rs1 As Double
                Dim rk1 As Double
                Dim e2 As Double
                Dim e1 As Double
                Dim try1 As Double
                Dim try2 As Double
                Dim e4 As Double
                Dim e5 As Double
                Dim e6 As Double
                Dim e7 As Double
                Dim e8 As Double
                Dim e9 As Double
                rs1 = 0
                rk1 = 0
                e6 = 0
                e7 = 0
                e4 = 0
                e5 = 0
                e8 = 0
                e9 = 0
                e1 = 0
                try1 = 0
                try2 = 0
                e2 = 0
                Dim tanyasm As Integer
                ' The RSM number is held as an Integer and spliced into the ASM query.
                tanyasm = tempcol.Fields("rsmno").Value

                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(ist, 1, tempcol.Fields("rsmname").Value)

                rsmcount = rsmcount + 1
                ist = ist + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' Lists the ASM records belonging to the current RSM.
                TempCat = "select asm.* from asm where rsmno in (" & tanyasm & ")"
                tempcol1 = Nothing
                tempcol1 = New ADODB.Recordset
                tempcol1.Open(TempCat, adoCon, 3, -1)
                If tempcol1.RecordCount > 0 Then
                    tempcol1.MoveFirst()
                End If

                Dim mk9 As Integer
                mk9 = 0
                Do While Not tempcol1.EOF
                    Dim asma As Integer
                    ' Each ASM writes its name on a plain row, and the row after it is where its
                    ' first MSR goes; for the first ASM of the first RSM that is row 6 then row 7.
                    asma = tempcol1.Fields("asmno").Value
                    ist = ist + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 1, tempcol1.Fields("asmname").Value)

                    ist = ist + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    ' Lists the MSR records belonging to the current ASM.
                    TempCat = "select msr.* from msr where asmno in (" & asma & ")"
                    temptc = Nothing
                    temptc = New ADODB.Recordset
                    temptc.Open(TempCat, adoCon, 3, -1)
                    If temptc.RecordCount > 0 Then
                        temptc.MoveFirst()
                    End If

                    ' G1 and T1 to T12 are this ASM's column sums, reset per ASM. T4 and T8 sum
                    ' per-MSR percentages and are passed upward but never displayed. T7 is never
                    ' assigned and stays 0, which is why every fallback below prints 0.00.
                    Dim G1 As Double
                    Dim T1 As Double
                    Dim T2 As Double
                    Dim T3 As Double
                    Dim T4 As Double
                    Dim T5 As Double
                    Dim T8 As Double
                    Dim T6 As Double
                    Dim T7 As Double
                    Dim T9 As Double
                    Dim T10 As Double
                    Dim T12 As Double
                    Dim msrcount As Double
                    G1 = 0
                    T2 = 0
                    T1 = 0
                    T3 = 0
                    T4 = 0
                    T5 = 0
                    T8 = 0
                    T7 = 0
                    T12 = 0
                    T6 = 0
                    T9 = 0
                    T10 = 0
                    msrcount = 0


                    ' Each MSR fills one grid row: its number and name in columns 0 and 1, then
                    ' columns 2 to 12 from the queries below, all on row ist until ist advances at
                    ' the end of the loop.
                    Do While Not temptc.EOF
                        Dim msrno As String
                        msrno = temptc.Fields("msrno").Value
                        ' Str reserves a leading place for the sign, so a positive number such as
                        ' 12 appears as " 12" in the code column.
                        myform.MSHFlexGrid1.set_TextMatrix(ist, 0, Str(temptc.Fields("msrno").Value))
                        GT1 = GT1 + 1
                        myform.MSHFlexGrid1.set_TextMatrix(ist, 1, temptc.Fields("msrname").Value)
                        'Getting Traget...
                        TempCat = "select sum(amount) as [gr1] from target where targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and msrno in (" & msrno & ")"
                        temptar = Nothing
                        temptar = New ADODB.Recordset
                        temptar.Open(TempCat, adoCon, 3, -1)
                        ' With no target rows SUM yields NULL, so column 2 is left blank and G1 is
                        ' unchanged; a zero or negative target prints 0.00. temptar stays open
                        ' until after column 8 because the percentage columns reread gr1.
                        If IsDBNull(temptar.Fields("gr1").Value) <> True Then
                            If temptar.Fields("gr1").Value > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(ist, 2, Format(temptar.Fields("gr1").Value, "########0.00"))
                                G1 = G1 + temptar.Fields("gr1").Value
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(ist, 2, Format(T7, "########0.00"))
                            End If
                        End If
                        Dim QtyRate As Double
                        QtyRate = 0
                        Dim salesql As String
                        ' P_RTYPE picks the invoice source: 1 reads sale, 2 reads transferout, 3
                        ' reads both. Only invoices dated in the period whose party is shared with
                        ' this MSR under a partyshare dated in the period are taken.
                        If P_RTYPE = 1 Then
                            salesql = "select type,invno,pcode,gross,invdate,total,prodwisediscount from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#))"
                        ElseIf P_RTYPE = 2 Then
                            salesql = " select type,invno,pcode,gross,invdate,total,prodwisediscount from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ")and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )) order by [invdate]"
                        ElseIf P_RTYPE = 3 Then
                            Dim asmsql As String
                            Dim tonsql As String
                            asmsql = "select type,invno,pcode,gross,invdate,total,prodwisediscount from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#))"
                            tonsql = " select type,invno,pcode,gross,invdate,total,prodwisediscount from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ")and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )) order by [invdate]"
                            Dim tempglo As String
                            ' UNION drops rows identical in all seven selected columns, so an
                            ' identical sale row and transferout row would count once.
                            tempglo = asmsql & " union " & tonsql
                            salesql = "" & tempglo & ""
                        End If
                        tempsf1 = Nothing
                        tempsf1 = New ADODB.Recordset
                        tempsf1.Open(salesql, adoCon, 3, -1)
                        If tempsf1.RecordCount > 0 Then
                            tempsf1.MoveFirst()
                        End If
                        ' First pass, column 3 "PRY (GROSS)": for each invoice the MSR's share row
                        ' gives msrper, and pss chooses the amount it applies to: 1 gross, 2
                        ' total, 3 total minus prodwisediscount. A 40 percent share of a 2500
                        ' gross adds 1000.
                        Do While Not tempsf1.EOF
                            Dim tppc As Integer
                            tppc = tempsf1.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)
                            ' When several share rows match the same MSR and party in the period,
                            ' only the first one's msrper is used.
                            If temptps.RecordCount > 0 Then
                                temptps.MoveFirst()
                            End If
                            If pss = 1 Then
                                QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * (tempsf1.Fields("gross").Value))
                            ElseIf pss = 2 Then
                                QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * (tempsf1.Fields("total").Value))
                            ElseIf pss = 3 Then
                                QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * (tempsf1.Fields("total").Value - tempsf1.Fields("prodwisediscount").Value))
                            End If
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempsf1.MoveNext()
                        Loop
                        ' ReportDis is a percentage taken off this gross figure only, so 10000
                        ' with ReportDis 5 becomes 9500; columns 4 onward are not reduced.
                        If ReportDis > 0 Then
                            QtyRate = QtyRate - ((QtyRate * ReportDis) / 100)
                        End If
                        ' Only a positive amount is written and added to T2; zero or negative
                        ' prints 0.00.
                        If QtyRate > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 3, Format(QtyRate, "########0.00"))
                            T2 = T2 + QtyRate
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 3, Format(T7, "########0.00"))
                        End If
                        ' QtyRate is cleared and the same invoice recordset is rewound so the next
                        ' column walks the same invoices again.
                        QtyRate = 0
                        If tempsf1.RecordCount > 0 Then
                            tempsf1.MoveFirst()
                        End If
                        ' Second pass, column 4 "PRY (Q*R)": each invoice's detail lines are
                        ' summed as quantity times rate minus discount, from saledetail when type
                        ' is "SALE" and from transferoutdetail otherwise, then multiplied by
                        ' msrper / 100.
                        Do While Not tempsf1.EOF
                            Dim tppc As Integer
                            tppc = tempsf1.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)
                            If tempsf1.Fields("type").Value = "SALE" Then
                                Dim invst As String
                                ' The invoice number is quoted with any embedded single quote
                                ' doubled, so O'12 becomes 'O''12' and stays one string literal.
                                invst = "'" & Replace(tempsf1.Fields("invno").Value & "", "'", "''") & "'"
                                TempCat = "select sum((quantity*rate)-discount) as mytempqr from saledetail where invno in (" & invst & ")"
                            Else
                                Dim invst As String
                                invst = "'" & Replace(tempsf1.Fields("invno").Value & "", "'", "''") & "'"
                                TempCat = "select sum((quantity*rate)-discount) as mytempqr from transferoutdetail where invno in (" & invst & ")"
                            End If
                            temptsd = Nothing
                            temptsd = New ADODB.Recordset
                            temptsd.Open(TempCat, adoCon, 3, -1)
                            If temptsd.RecordCount > 0 Then
                                temptsd.MoveFirst()
                            End If
                            QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * temptsd.Fields("mytempqr").Value)
                            If IsNothing(temptsd) = False Then
                                If temptsd.State = 1 Then temptsd.Close()
                                temptsd = Nothing
                            End If
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempsf1.MoveNext()
                        Loop
                        If QtyRate > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 4, Format(QtyRate, "########0.00"))
                            T1 = T1 + QtyRate
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 4, Format(T7, "########0.00"))
                        End If
                        QtyRate = 0
                        If tempsf1.RecordCount > 0 Then
                            tempsf1.MoveFirst()
                        End If
                        ' Third pass repeats the quantity-times-rate sum for column 5 "NET SALE";
                        ' the value left in QtyRate afterwards is reused as the net sale for
                        ' columns 6 to 8.
                        Do While Not tempsf1.EOF
                            Dim tppc As Integer
                            tppc = tempsf1.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)
                            If tempsf1.Fields("type").Value = "SALE" Then
                                Dim invst As String
                                invst = "'" & Replace(tempsf1.Fields("invno").Value & "", "'", "''") & "'"
                                TempCat = "select sum((quantity*rate)-discount) as mytempqrd from saledetail where invno in (" & invst & ")"
                            Else
                                Dim invst As String
                                invst = "'" & Replace(tempsf1.Fields("invno").Value & "", "'", "''") & "'"
                                TempCat = "select sum((quantity*rate)-discount) as mytempqrd from transferoutdetail where invno in (" & invst & ")"
                            End If
                            temptsd1 = Nothing
                            temptsd1 = New ADODB.Recordset
                            temptsd1.Open(TempCat, adoCon, 3, -1)

                            QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * temptsd1.Fields("mytempqrd").Value)
                            If IsNothing(temptsd1) = False Then
                                If temptsd1.State = 1 Then temptsd1.Close()
                                temptsd1 = Nothing
                            End If
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempsf1.MoveNext()
                        Loop
                        ' The invoice recordset is finished here; tempsf1 is reused for the
                        ' collection, stock and outstanding queries.
                        If IsNothing(tempsf1) = False Then
                            If tempsf1.State = 1 Then tempsf1.Close()
                            tempsf1 = Nothing
                        End If
                        If QtyRate > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 5, Format(QtyRate, "########0.00"))
                            T3 = T3 + QtyRate
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 5, Format(T7, "########0.00"))
                        End If
                        ' Column 6 is net sale as a percentage of target, for example 4500 against
                        ' 6000 gives 75.00. It is written only when the target is not NULL; a zero
                        ' result prints 0.00.
                        If IsDBNull(temptar.Fields("gr1").Value) <> True Then
                            If temptar.Fields("gr1").Value > 0 AndAlso (((QtyRate / temptar.Fields("gr1").Value) * 100) > 0) And QtyRate > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(ist, 6, Format(((QtyRate / temptar.Fields("gr1").Value) * 100), "########0.00"))
                                T4 = T4 + ((QtyRate / temptar.Fields("gr1").Value) * 100)
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(ist, 6, Format(T7, "########0.00"))
                            End If
                        End If

                        ' t11 collects the MSR's share of inventory amounts dated in the period
                        ' for its shared parties, using the same per-party msrper lookup as the
                        ' sales passes.
                        Dim t11 As Double
                        t11 = 0
                        TempCat = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                        tempstk = Nothing
                        tempstk = New ADODB.Recordset
                        tempstk.Open(TempCat, adoCon, 3, -1)
                        If tempstk.RecordCount > 0 Then
                            tempstk.MoveFirst()
                        End If
                        Do While Not tempstk.EOF
                            Dim tppc As Integer
                            tppc = tempstk.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)
                            t11 = t11 + ((temptps.Fields("msrper").Value / 100) * tempstk.Fields("amount").Value)
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempstk.MoveNext()
                        Loop
                        If IsNothing(tempstk) = False Then
                            If tempstk.State = 1 Then tempstk.Close()
                            tempstk = Nothing
                        End If
                        ' Column 7 "SEC SALE" is net sale minus that stock share, so 8000 net and
                        ' 3000 stock give 5000. A zero stock share, or stock at or above net,
                        ' prints 0.00 and leaves T5 unchanged.
                        If ((t11 > 0) And ((QtyRate - t11) > 0)) Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 7, Format(QtyRate - t11, "########0.00"))
                            T5 = T5 + (QtyRate - t11)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 7, Format(T7, "########0.00"))
                        End If

                        ' Column 8 is secondary sale as a percentage of target under the same
                        ' conditions, so 5000 against 6000 gives 83.33.
                        If IsDBNull(temptar.Fields("gr1").Value) <> True Then
                            If temptar.Fields("gr1").Value > 0 AndAlso ((((QtyRate - t11) / temptar.Fields("gr1").Value) * 100) > 0) And QtyRate > 0 And t11 > 0 Then
                                myform.MSHFlexGrid1.set_TextMatrix(ist, 8, Format(((QtyRate - t11) / temptar.Fields("gr1").Value) * 100, "########0.00"))
                                T8 = T8 + ((QtyRate - t11) / temptar.Fields("gr1").Value) * 100
                            Else
                                myform.MSHFlexGrid1.set_TextMatrix(ist, 8, Format(T7, "########0.00"))
                            End If
                        End If
                        If IsNothing(temptar) = False Then
                            If temptar.State = 1 Then temptar.Close()
                            temptar = Nothing
                        End If

                        ' Column 9 "COLLECTION" is the MSR's share of cramount from moneydetail
                        ' rows dated in the period.
                        QtyRate = 0
                        TempCat = "select moneydetail.* from moneydetail where (mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                        tempsf1 = Nothing
                        tempsf1 = New ADODB.Recordset
                        tempsf1.Open(TempCat, adoCon, 3, -1)
                        If tempsf1.RecordCount > 0 Then
                            tempsf1.MoveFirst()
                        End If
                        Do While Not tempsf1.EOF
                            Dim tppc As Integer
                            tppc = tempsf1.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)

                            QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * tempsf1.Fields("cramount").Value)
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempsf1.MoveNext()
                        Loop
                        If IsNothing(tempsf1) = False Then
                            If tempsf1.State = 1 Then tempsf1.Close()
                            tempsf1 = Nothing
                        End If
                        If QtyRate > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 9, Format(QtyRate, "########0.00"))
                            T6 = T6 + QtyRate
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 9, Format(T7, "########0.00"))
                        End If

                        QtyRate = 0
                        ' Column 10 "STOCK HOLDING" reruns the inventory query used for column 7
                        ' and shows the share on its own, so it matches t11 above whenever both
                        ' queries return the same rows.
                        TempCat = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                        tempsf1 = Nothing
                        tempsf1 = New ADODB.Recordset
                        tempsf1.Open(TempCat, adoCon, 3, -1)
                        If tempsf1.RecordCount > 0 Then
                            tempsf1.MoveFirst()
                        End If
                        Do While Not tempsf1.EOF
                            Dim tppc As Integer
                            tppc = tempsf1.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)

                            QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * tempsf1.Fields("amount").Value)
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempsf1.MoveNext()
                        Loop
                        If IsNothing(tempsf1) = False Then
                            If tempsf1.State = 1 Then tempsf1.Close()
                            tempsf1 = Nothing
                        End If
                        If QtyRate > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 10, Format(QtyRate, "########0.00"))
                            T12 = T12 + QtyRate
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 10, Format(T7, "########0.00"))
                        End If
                        ' For the outstanding columns QtyRate now collects due balances and t11,
                        ' reset here, collects open balances.
                        QtyRate = 0
                        t11 = 0
                        Dim tql As String
                        Dim tql1 As String
                        ' Outstanding invoices are those with paid below gross, with no
                        ' invoice-date filter, so older unpaid invoices count as long as the party
                        ' is shared with the MSR in the period. For P_RTYPE 3, UNION ALL keeps
                        ' duplicates and only five columns are read.
                        If P_RTYPE = 1 Then
                            TempCat = "select sale.* from sale where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                        ElseIf P_RTYPE = 2 Then
                            TempCat = "select transferout.* from transferout where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                        ElseIf P_RTYPE = 3 Then
                            tql = "select sale.pcode,sale.gross,sale.paid,sale.lrdate,sale.invdate from sale where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                            tql1 = "select transferout.pcode,transferout.gross,transferout.paid,transferout.lrdate,transferout.invdate from transferout where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & msrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                            Dim templk As String
                            templk = "" & tql & " union all " & tql1 & ""
                            TempCat = "" & templk & ""
                        End If
                        tempsf1 = Nothing
                        tempsf1 = New ADODB.Recordset
                        tempsf1.Open(TempCat, adoCon, 3, -1)
                        If tempsf1.RecordCount > 0 Then
                            tempsf1.MoveFirst()
                        End If
                        Do While Not tempsf1.EOF
                            Dim tppc As Integer
                            tppc = tempsf1.Fields("pcode").Value
                            TempCat = "select partysharedetail.* from partysharedetail where msrno in (" & msrno & ") and partycode in (" & tppc & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                            temptps = Nothing
                            temptps = New ADODB.Recordset
                            temptps.Open(TempCat, adoCon, 3, -1)
                            ' Each unpaid balance, gross minus paid times msrper, is split by
                            ' lrdate plus 21 days against today: a cutoff of today or earlier is
                            ' due (column 11), a later one is open (column 12). An lrdate 30 days
                            ' ago gives a cutoff 9 days ago, so due.
                            Dim tempday1 As Date
                            tempday1 = tempsf1.Fields("lrdate").Value
                            tempday1 = tempday1.AddDays(21)
                            ' An invoice with no lrdate is always counted as open.
                            If IsDBNull(tempsf1.Fields("lrdate").Value) = True Then
                                t11 = t11 + ((temptps.Fields("msrper").Value / 100) * (tempsf1.Fields("gross").Value - tempsf1.Fields("paid").Value))
                            Else
                                If (DateTime.Compare(tempday1, cdt) <= 0) Then
                                    QtyRate = QtyRate + ((temptps.Fields("msrper").Value / 100) * (tempsf1.Fields("gross").Value - tempsf1.Fields("paid").Value))
                                Else
                                    t11 = t11 + ((temptps.Fields("msrper").Value / 100) * (tempsf1.Fields("gross").Value - tempsf1.Fields("paid").Value))
                                End If
                            End If
                            If IsNothing(temptps) = False Then
                                If temptps.State = 1 Then temptps.Close()
                                temptps = Nothing
                            End If
                            tempsf1.MoveNext()
                        Loop
                        If IsNothing(tempsf1) = False Then
                            If tempsf1.State = 1 Then tempsf1.Close()
                            tempsf1 = Nothing
                        End If
                        If QtyRate > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 11, Format(QtyRate, "########0.00"))
                            T9 = T9 + QtyRate
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 11, Format(T7, "########0.00"))
                        End If
                        If t11 > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 12, Format(t11, "########0.00"))
                            T10 = T10 + t11
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(ist, 12, Format(T7, "########0.00"))
                        End If
                        msrcount = msrcount + 1
                        ' ist and Rows advance together so the next MSR has its own row.
                        ist = ist + 1
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        temptc.MoveNext()
                    Loop
                    ' The MSR recordset for this ASM is closed once every MSR row is written.
                    If IsNothing(temptc) = False Then
                        If temptc.State = 1 Then temptc.Close()
                        temptc = Nothing
                    End If
                    mk9 = mk9 + 1
                    ' After the last MSR, ist is already on an empty row, so moving once more
                    ' leaves one blank line before the ASM "TOTAL" row. Each ASM sum is written
                    ' and also added into the RSM accumulators.
                    ist = ist + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 1, "TOTAL")
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 2, Format(G1, "########0.00"))
                    rs1 = rs1 + G1
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 3, Format(T2, "########0.00"))
                    rk1 = rk1 + T2
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 4, Format(T1, "########0.00"))
                    e6 = e6 + T1
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 5, Format(T3, "########0.00"))
                    e7 = e7 + T3
                    ' The TOTAL percentages are recomputed from the sums, not averaged from the
                    ' MSR rows: net 9000 against target 12000 gives 75.00, and no target gives 0.
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 6, Format(If(G1 > 0, (T3 / G1) * 100, 0), "########0.00"))
                    e4 = e4 + T4
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 7, Format(T5, "########0.00"))
                    e5 = e5 + T5
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 8, Format(If(G1 > 0, (T5 / G1) * 100, 0), "########0.00"))
                    e8 = e8 + T8
                    ' The sums do not follow column order: collection T6 goes to column 9, stock
                    ' T12 to column 10, due T9 to column 11 and open T10 to column 12.
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 9, Format(T6, "########0.00"))
                    try1 = try1 + T6
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 10, Format(T12, "########0.00"))
                    e1 = e1 + T12
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 11, Format(T9, "########0.00"))
                    try2 = try2 + T9
                    myform.MSHFlexGrid1.set_TextMatrix(ist, 12, Format(T10, "########0.00"))
                    e2 = e2 + T10
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 1
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 3
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 4
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 5
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 6
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 7
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 8
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 9
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 10
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 11
                    myform.MSHFlexGrid1.Row = ist
                    myform.MSHFlexGrid1.Col = 12
                    ' After each TOTAL, ist and Rows move one more row, so a blank line follows
                    ' every ASM block.
                    tempcol1.MoveNext()
                    ist = ist + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                Loop
                If IsNothing(tempcol1) = False Then
                    If tempcol1.State = 1 Then tempcol1.Close()
                    tempcol1 = Nothing
                End If

                ' The RSM total row takes the next row while Rows grows by two, keeping a spare
                ' row ahead of ist.
                ist = ist + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' The label count is GT1, the running MSR count since the report began, not a
                ' count of this RSM's ASMs.
                myform.MSHFlexGrid1.set_TextMatrix(ist, 1, "G Total ASM : " & GT1)
                myform.MSHFlexGrid1.set_TextMatrix(ist, 2, Format(rs1, "########0.00"))
                ts1 = ts1 + rs1
                myform.MSHFlexGrid1.set_TextMatrix(ist, 3, Format(rk1, "########0.00"))
                ts2 = ts2 + rk1
                myform.MSHFlexGrid1.set_TextMatrix(ist, 4, Format(e6, "########0.00"))
                ts3 = ts3 + e6
                myform.MSHFlexGrid1.set_TextMatrix(ist, 5, Format(e7, "########0.00"))
                ts4 = ts4 + e7
                ' The RSM percentages again come from the amount sums, e7 over rs1 and e5 over
                ' rs1, with 0 when there is no target.
                myform.MSHFlexGrid1.set_TextMatrix(ist, 6, Format(If(rs1 > 0, (e7 / rs1) * 100, 0), "########0.00"))
                ts6 = ts6 + e4
                myform.MSHFlexGrid1.set_TextMatrix(ist, 7, Format(e5, "########0.00"))
                ts7 = ts7 + e5
                myform.MSHFlexGrid1.set_TextMatrix(ist, 8, Format(If(rs1 > 0, (e5 / rs1) * 100, 0), "########0.00"))
                ts8 = ts8 + e8
                ' Collection try1 is added into ts10 and stock e1 into ts9, so ts9 holds stock and
                ' ts10 holds collection in the closing row.
                myform.MSHFlexGrid1.set_TextMatrix(ist, 9, Format(try1, "########0.00"))
                ts10 = ts10 + try1
                myform.MSHFlexGrid1.set_TextMatrix(ist, 10, Format(e1, "########0.00"))
                ts9 = ts9 + e1
                myform.MSHFlexGrid1.set_TextMatrix(ist, 11, Format(try2, "########0.00"))
                ts11 = ts11 + try2
                myform.MSHFlexGrid1.set_TextMatrix(ist, 12, Format(e2, "########0.00"))
                ts12 = ts12 + e2
                ' Columns 1 to 12 of the RSM total row are made bold one cell at a time, since
                ' CellFontBold applies to the current Row and Col.
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 11
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = ist
                myform.MSHFlexGrid1.Col = 12
                myform.MSHFlexGrid1.CellFontBold = True
                ' Moves to the next RSM of the current DSM and leaves a blank row after this RSM's
                ' total.
                tempcol.MoveNext()
                ist = ist + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            Loop
            If IsNothing(tempcol) = False Then
                If tempcol.State = 1 Then tempcol.Close()
                tempcol = Nothing
            End If
            ' Moves to the next DSM; the RSM recordset has already been closed for this one.
            cn.MoveNext()
        Loop
        If IsNothing(cn) = False Then
            If cn.State = 1 Then cn.Close()
            cn = Nothing
        End If
        ' The closing row shows the RSM count and report-wide sums, with percentages from ts4 over
        ' ts1 and ts7 over ts1; column 9 takes ts10 and column 10 takes ts9 to match the swap
        ' above.
        ist = ist + 1
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.set_TextMatrix(ist, 1, "G TOTAL RSM : " & rsmcount)
        myform.MSHFlexGrid1.set_TextMatrix(ist, 2, Format(ts1, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 3, Format(ts2, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 4, Format(ts3, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 5, Format(ts4, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 6, Format(If(ts1 > 0, (ts4 / ts1) * 100, 0), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 7, Format(ts7, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 8, Format(If(ts1 > 0, (ts7 / ts1) * 100, 0), "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 9, Format(ts10, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 10, Format(ts9, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 11, Format(ts11, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(ist, 12, Format(ts12, "########0.00"))
        ' The closing row is highlighted yellow across columns 1 to 12, again one current cell at
        ' a time.
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 11
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = ist
        myform.MSHFlexGrid1.Col = 12
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        ' maxcount is the handle from the first DSM's progress dialog, and it is still 0 when
        ' letterformat hid the form and no dialog was opened.
        SK_ModGlobal.pmsCloseProcess(maxcount)
        ' The user log receives the form title and the first 200 characters of the heading label,
        ' which carries the report period, along with the operator name.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' The connection is closed once and every recordset variable is cleared so no ADO object
        ' stays referenced after the method returns.
        adoCon.Close()
        cn = Nothing
        temptc = Nothing
        temptar = Nothing
        tempstk = Nothing
        temptps = Nothing
        tempsf1 = Nothing
        tempcol1 = Nothing
        tempcol = Nothing
        temptsd = Nothing
        temptsd1 = Nothing


        ' A forced garbage collection lets the dropped ADO wrappers be reclaimed now rather than
        ' at some later collection.
        GC.Collect()
    End Sub
End Class
