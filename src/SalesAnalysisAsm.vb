Option Explicit On

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds an RSM, ASM and MSR report in myform.MSHFlexGrid1: one row per MSR with target,
    ''' primary sale, secondary sale, collection, stock holding and two outstanding figures, then a
    ''' bold TOTAL row per ASM and a yellow grand-total row. Each RSM number in asmn drives an asm
    ''' query, each ASM drives an msr query, and each MSR drives a target sum plus several document
    ''' queries. Each document amount is scaled by that MSR's msrper share for the row's party.
    ''' P_RTYPE picks sale, transferout or both as the primary source, pss picks which amount is
    ''' shared, and ReportDis trims the primary figure. Sums flow from per-ASM variables into
    ''' report-wide ones while LineNo tracks the grid row being written.
    ''' </summary>
    Public Sub SalesAnalysisAsm(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal asmn As Object, ByVal pss As Object, ByVal ReportDis As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors do not stop the report. A failing statement is skipped whole, so when no
        ' partysharedetail row matches, reading msrper fails and that row adds nothing to the
        ' running sum instead of raising.
        On Error Resume Next
        Dim i As Object
        Dim objErrLog As New clsPmsErrorLog
        ' One connection serves every query in the report, including each per-row share lookup. It
        ' is closed on the early exit from the progress check or at the end.
        Dim CN As New ADODB.Connection
        CN.Open(constring)
        ' Clearing rows, columns and captions first means a grid reused from an earlier report
        ' starts empty before the new layout is applied.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim rs_rsm As New ADODB.Recordset
        Dim rs_msr As New ADODB.Recordset
        Dim rs_target As New ADODB.Recordset
        Dim rs_inv As New ADODB.Recordset
        Dim rs_partyshare As New ADODB.Recordset
        Dim rs_pur As New ADODB.Recordset
        Dim rs_asm As New ADODB.Recordset

        Dim ipcode As Integer

        '============ Variable to set pmsSetProcess. pmsProcessStatus and pmsCloseProcess --start
        Dim pStringMsg As String
        Dim pProcessId As Integer
        '============ End

        Dim LineNo As Integer
        Dim basequery As String
        Dim etrsmschemename As String

        Dim t1God, t2God, t3God, t4God, t5God, t6God As Double
        Dim g1, g2, g3, g4 As Double

        Dim mt1pl As Double
        Dim NewColpack As Double

        Dim asmno As Integer
        Dim i_Row As Integer
        Dim cmsrno As String
        Dim Srno As Double

        Dim curDate As Date
        Dim pkgname() As String

        Dim dDate As DateTime = Now()

        curDate = dDate.Date

        ' Sized 12 so the 1-based header entries 1 to 11 fit; index 0 is never filled.
        ReDim pkgname(12)

        ' letterformat 0 shows the form and, further down, drives the progress dialog. Any other
        ' value builds the grid on a hidden form with no progress checks.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Only the heading label becomes bold; its font family and size are kept.
        myform.Label3.Font = New Font((myform.Label3.Font.name.ToString), myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "MSR & ASM Wise Overall Analysis By RSM"
        ' The label needs "&&" to display one ampersand because a single & there marks a mnemonic,
        ' while the form caption above shows "&" as written. Dates appear day first with a
        ' two-digit year.
        myform.Label3.Text = "MSR && ASM Wise Overall Analysis By RSM From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        ' Row 0 is the fixed header. Four initial rows leave room for the first RSM heading, which
        ' lands on row 2 once LineNo steps up from 1.
        i_Row = 4
        myform.MSHFlexGrid1.Rows = i_Row

        myform.MSHFlexGrid1.set_Cols(11)
        ' One fixed row keeps the header in place; RSM, ASM, MSR and total rows are all body rows.
        myform.MSHFlexGrid1.fixedrows = 1
        pkgname(1) = "CODE"
        pkgname(2) = "NAME"
        pkgname(3) = "TARGET"
        pkgname(4) = "PRIMARY SALE"
        pkgname(5) = "T/P(%) PER"
        pkgname(6) = "SECO SALE"
        pkgname(7) = "T/S(%) PER"
        pkgname(8) = "COLLECTION"
        pkgname(9) = "STOCK HOLDING"
        pkgname(10) = "DUE OUTSTANDING"
        pkgname(11) = "OPEN OUTSTANDING"


        ' Grid column i takes header pkgname(i + 1), so column 0 reads CODE and column 10 reads
        ' OPEN OUTSTANDING.
        For i = 0 To 10
            myform.MSHFlexGrid1.set_TextMatrix(0, i, pkgname(i + 1))
        Next

        ' Widths are in twips. The same widths are set again on every MSR row, except that column
        ' 7 becomes 1500 there.
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1200)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1200)
        myform.MSHFlexGrid1.set_ColWidth(7, 1200)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)
        myform.MSHFlexGrid1.set_ColWidth(10, 1500)


        ' Alignment 1 left-aligns the code and name columns; 7 right-aligns the numeric columns
        ' that follow, for both the header cell and the body.
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)


        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)

        myform.MSHFlexGrid1.set_ColAlignmentFixed(10, 7)
        myform.MSHFlexGrid1.set_ColAlignment(10, 7)

        ' Report-wide sums: t1God is target, t2God primary and t4God secondary sale; t3God and
        ' t5God are percentages recomputed at the end. g1 is stock holding, g2 collection, g3 due
        ' and g4 open outstanding.
        t1God = 0
        t2God = 0
        t3God = 0
        t4God = 0
        t5God = 0
        t6God = 0

        g1 = 0
        g2 = 0
        g3 = 0
        g4 = 0

        ' LineNo is the last row written. Each heading or data row first advances it, and Rows is
        ' raised in step so the row exists before TextMatrix writes to it.
        LineNo = 1

        ' Every query wraps these texts as # ... # date literals, so any # already in the text is
        ' removed to keep it from ending the literal early.
        p_Dt1 = DateLiteralText(p_Dt1)
        p_Dt2 = DateLiteralText(p_Dt2)

        ' asmn holds RSM numbers. NumericList keeps only whole-number entries, so "2, 5" selects
        ' RSMs 2 and 5. Input with nothing usable gives IN (NULL), which matches no row, so only
        ' the grand-total row is produced.
        basequery = "select rsm.rsmname,rsm.rsmno from rsm where rsmno IN (" & NumericList(asmn) & ") "

        rs_rsm = Nothing
        rs_rsm = New ADODB.Recordset
        ' Cursor type 3 is a static cursor, which reports a real RecordCount. Every query here
        ' opens that way, and the count guards MoveFirst.
        rs_rsm.Open(basequery, CN, 3)
        ' An empty set already sits at EOF, so the loop below simply does not run.
        If rs_rsm.RecordCount > 0 Then
            rs_rsm.MoveFirst()
        End If

        Dim rA3 As Long
        rA3 = rs_rsm.RecordCount

        While Not (rs_rsm.EOF)

            ' The progress dialog is created on the first RSM (AbsolutePosition 1). On each later
            ' RSM pmsProcessStatus is polled; a True result closes the recordset and connection
            ' and leaves the grid only partly filled.
            If letterformat = 0 Then
                Dim a3 As String
                a3 = CStr(rs_rsm.AbsolutePosition)
                Dim B3 As Long
                B3 = CLng(a3)
                Dim tstitle As String
                tstitle = "MSR & ASM Wise Overall Analysis By RSM  From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                If Val(B3) = 1 Then
                    pProcessId = pmsSetProcess("Please Wait !!! Preparing Report.....", tstitle)
                Else
                    If pmsProcessStatus(pProcessId, "") Then
                        rs_rsm.Close()
                        CN.Close()
                        Exit Sub
                    End If
                End If

                pStringMsg = "Gathering Information....."

            End If

            ' The RSM number goes straight into the asm query's IN list.
            etrsmschemename = rs_rsm.Fields("rsmno").Value
            LineNo = LineNo + 1
            ' The RSM heading row holds only the name in column 1, yellow and bold. One blank row
            ' follows before the first ASM name.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            myform.MSHFlexGrid1.Row = LineNo
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 1, rs_rsm.Fields("rsmname").Value)
            LineNo = LineNo + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            'auto query for asm based on rsmno 
            basequery = "select asm.* from asm where rsmno IN (" & etrsmschemename & ")"

            rs_asm = Nothing
            rs_asm = New ADODB.Recordset
            rs_asm.Open(basequery, CN, 3)
            If rs_asm.RecordCount > 0 Then
                rs_asm.MoveFirst()
            End If

            Dim totaltsrperasm As Double
            totaltsrperasm = 0

            ' Each ASM gets a bold name row with its MSR rows directly beneath. After one blank
            ' row comes a TOTAL row.
            While Not (rs_asm.EOF)
                LineNo = LineNo + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                ' asmno becomes a single-value IN list in the msr query.
                asmno = rs_asm.Fields("asmno").Value
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 1, rs_asm.Fields("asmname").Value)
                LineNo = LineNo + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                'auto query for msr based on asm no
                basequery = "select msr.* from msr where asmno in  (" & asmno & ")"

                rs_msr = Nothing
                rs_msr = New ADODB.Recordset
                rs_msr.Open(basequery, CN, 3)
                If rs_msr.RecordCount > 0 Then
                    rs_msr.MoveFirst()
                End If

                ' Per-ASM sums, reset for every ASM: mt1 target, mtss1 primary, mtsht1 secondary,
                ' mt1ms collection, mt1sh stock, mtdol due and mtdlty open outstanding. mtlt1 and
                ' mtfc1 gather per-MSR percentages, but the total row replaces them with ratios of
                ' the sums.
                Dim mt1 As Double
                mt1 = 0
                Dim mtss1 As Double
                mtss1 = 0
                Dim mtlt1 As Double
                mtlt1 = 0
                Dim mtsht1 As Double
                mtsht1 = 0
                Dim mtfc1 As Double
                mtfc1 = 0
                NewColpack = 0
                Dim mt1sh As Double
                mt1sh = 0
                Dim mt1ms As Double
                mt1ms = 0
                Dim mtdol As Double
                mtdol = 0
                Dim mtdlty As Double
                mtdlty = 0
                Dim mtot1c As Double
                mtot1c = 0


                ' An ASM with no MSR gets no data rows, and its TOTAL row shows all zeros.
                While Not (rs_msr.EOF)
                    cmsrno = rs_msr.Fields("msrno").Value
                    ' Str puts a leading space before a positive number, so MSR 12 shows as " 12"
                    ' in the code column.
                    myform.MSHFlexGrid1.set_TextMatrix(LineNo, 0, Str(rs_msr.Fields("msrno").Value))
                    ' Srno counts MSR rows over the whole report and is shown on the grand-total
                    ' row; it is not reset per RSM or ASM.
                    Srno = Srno + 1
                    myform.MSHFlexGrid1.set_ColWidth(0, 1000)
                    myform.MSHFlexGrid1.set_ColWidth(1, 3000)
                    myform.MSHFlexGrid1.set_ColWidth(2, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(3, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(4, 1200)
                    myform.MSHFlexGrid1.set_ColWidth(5, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(6, 1200)
                    myform.MSHFlexGrid1.set_ColWidth(7, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(8, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(9, 1500)
                    myform.MSHFlexGrid1.set_ColWidth(10, 1500)

                    myform.MSHFlexGrid1.set_TextMatrix(LineNo, 1, rs_msr.Fields("msrname").Value)

                    'find target of msr during period
                    basequery = "select sum(amount) as [gr1] from target where targetmonth  between # " & p_Dt1 & "# and # " & p_Dt2 & "# and msrno in (" & cmsrno & ")"

                    ' SUM returns one row, and it is Null when no target falls in the period; then
                    ' columns 2, 4 and 6 stay blank for this MSR. The recordset stays open until
                    ' after column 6 because both percentage columns divide by gr1.
                    rs_target = Nothing
                    rs_target = New ADODB.Recordset
                    rs_target.Open(basequery, CN, 3)

                    If IsDBNull(rs_target.Fields("gr1").Value) = False Then


                        ' A zero or negative target shows 0.00 (NewColpack stays 0) and is not
                        ' added to the ASM target sum.
                        If rs_target.Fields("gr1").Value > 0 Then
                            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 2, Format(rs_target.Fields("gr1").Value, "########0.00"))
                            mt1 = mt1 + rs_target.Fields("gr1").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 2, Format(NewColpack, "########0.00"))
                        End If

                    End If

                    ' The primary source depends on P_RTYPE. 1 reads sale, 2 reads transferout
                    ' rows with postinginreport true, and 3 joins both with UNION ALL so rows from
                    ' both tables count. Parties are limited to those linked to this MSR in a
                    ' partyshare whose sdate lies in the period.
                    mt1pl = 0
                    ''Find out primary sale / transferout
                    If P_RTYPE = 1 Then
                        basequery = "select sale.pcode,sale.gross,sale.total,sale.prodwisediscount,sale.invdate from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                    Else
                        'Automatic  query formation depend on the radio button checked
                        If P_RTYPE = 2 Then
                            basequery = "select transferout.pcode,transferout.gross,transferout.total,transferout.prodwisediscount,transferout.invdate from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and postinginreport = true) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                        Else
                            If P_RTYPE = 3 Then
                                Dim DummyStr1 As String
                                Dim DummyStr2 As String
                                DummyStr1 = "select sale.pcode,sale.gross,sale.total,sale.prodwisediscount,sale.invdate from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                                DummyStr2 = "select transferout.pcode,transferout.gross,transferout.total,transferout.prodwisediscount,transferout.invdate from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and  postinginreport = true) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                                basequery = "" & DummyStr1 & " union all " & DummyStr2
                            End If

                        End If
                    End If

                    'Different type of Query according to rdotptypes 
                    rs_pur = Nothing
                    rs_pur = New ADODB.Recordset
                    rs_pur.Open(basequery, CN, 3)
                    If rs_pur.RecordCount > 0 Then
                        rs_pur.MoveFirst()
                    End If

                    ' Each document row looks up this MSR's share for the row's party and adds
                    ' msrper percent of the amount chosen by pss. pss 1 uses gross, 2 uses total,
                    ' 3 uses total less prodwisediscount, and any other value adds nothing. With
                    ' msrper 40, gross 500 and pss 1 the row adds 200. Only the first matching
                    ' share row is read.
                    While Not (rs_pur.EOF)
                        'find distinct party code 
                        ipcode = rs_pur.Fields("pcode").Value

                        'find msr per according to party code -- MAKED PER START
                        basequery = "select partysharedetail.* from partysharedetail where msrno in (" & cmsrno & ") and partycode in (" & ipcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs_partyshare = Nothing
                        rs_partyshare = New ADODB.Recordset
                        rs_partyshare.Open(basequery, CN, 3)
                        If pss = 1 Then
                            mt1pl = mt1pl + ((rs_partyshare.Fields("msrper").Value / 100) * rs_pur.Fields("gross").Value)
                        Else
                            If pss = 2 Then
                                mt1pl = mt1pl + ((rs_partyshare.Fields("msrper").Value / 100) * rs_pur.Fields("total").Value)
                            Else
                                If pss = 3 Then
                                    mt1pl = mt1pl + ((rs_partyshare.Fields("msrper").Value / 100) * (rs_pur.Fields("total").Value - rs_pur.Fields("prodwisediscount").Value))
                                End If

                            End If
                        End If


                        ' Each per-row recordset is closed and released before the next row, so
                        ' only one share lookup is open at a time.
                        If IsNothing(rs_partyshare) = False Then
                            If rs_partyshare.State = 1 Then
                                rs_partyshare.Close()
                            End If
                            rs_partyshare = Nothing
                        End If

                        rs_pur.MoveNext()
                    End While

                    If IsNothing(rs_pur) = False Then
                        If rs_pur.State = 1 Then
                            rs_pur.Close()
                        End If
                        rs_pur = Nothing
                    End If


                    '' GOD TOTAL MAKED PER
                    If ReportDis > 0 Then
                        ' ReportDis is a percentage taken off the primary figure only: 1000 with
                        ' ReportDis 5 becomes 1000 − 50 = 950.
                        mt1pl = mt1pl - ((mt1pl * ReportDis) / 100)

                    End If
                    ' Only a positive primary figure is shown and added to the ASM sum; zero or
                    ' less shows 0.00.
                    If (mt1pl > 0) Then
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 3, Format(mt1pl, "########0.00"))
                        mtss1 = mtss1 + mt1pl
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 3, Format(NewColpack, "########0.00"))
                    End If
                    If IsDBNull(rs_target.Fields("gr1").Value) = False Then
                        ' T/P% is primary over target times 100, so target 2000 and primary 950
                        ' show 47.50. AndAlso stops the division from running when the target is
                        ' not above zero.
                        If rs_target.Fields("gr1").Value > 0 AndAlso ((mt1pl / rs_target.Fields("gr1").Value) * 100 > 0) And (mt1pl > 0) Then
                            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 4, Format(((mt1pl / rs_target.Fields("gr1").Value) * 100), "########0.00"))
                            mtlt1 = mtlt1 + ((mt1pl / rs_target.Fields("gr1").Value) * 100)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 4, Format(NewColpack, "########0.00"))
                        End If
                    End If

                    Dim mt1sv As Double
                    mt1sv = 0

                    ''----------------------SECONDARY SALE PER------------------
                    ''find secondary sale according to party-msr return
                    basequery = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                    ' Inventory rows dated in the period for the MSR's linked parties are each
                    ' scaled by msrper and summed into mt1sv. Neither pss nor ReportDis applies
                    ' here.
                    rs_inv = Nothing
                    rs_inv = New ADODB.Recordset
                    rs_inv.Open(basequery, CN, 3)
                    If rs_inv.RecordCount > 0 Then
                        rs_inv.MoveFirst()
                    End If

                    While Not (rs_inv.EOF)

                        'find distinct party code 
                        ipcode = rs_inv.Fields("pcode").Value
                        'find msr per according to party code -- MAKED PER START

                        basequery = "select partysharedetail.* from partysharedetail where msrno in (" & cmsrno & ") and partycode in (" & ipcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        rs_partyshare = Nothing
                        rs_partyshare = New ADODB.Recordset
                        rs_partyshare.Open(basequery, CN, 3)

                        mt1sv = mt1sv + ((rs_partyshare.Fields("msrper").Value / 100) * rs_inv.Fields("amount").Value)

                        If IsNothing(rs_partyshare) = False Then
                            If rs_partyshare.State = 1 Then
                                rs_partyshare.Close()
                            End If
                            rs_partyshare = Nothing
                        End If

                        rs_inv.MoveNext()
                    End While

                    If IsNothing(rs_inv) = False Then
                        If rs_inv.State = 1 Then
                            rs_inv.Close()
                        End If
                        rs_inv = Nothing
                    End If


                    '' GOD TOTAL MAKED PER
                    If (mt1sv > 0 And mt1pl - mt1sv > 0) Then
                        ' SECO SALE is primary minus the shared inventory sum, shown only when
                        ' inventory is positive and below primary. Primary 950 and inventory 300
                        ' give 650; 950 and 1200 give 0.00.
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 5, Format(mt1pl - mt1sv, "########0.00"))
                        mtsht1 = mtsht1 + (mt1pl - mt1sv)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 5, Format(NewColpack, "########0.00"))
                    End If

                    If IsDBNull(rs_target.Fields("gr1").Value) = False Then
                        ' T/S% divides that same difference by the target, so 650 over 2000 gives
                        ' 32.50. Zero inventory or zero primary shows 0.00.
                        If rs_target.Fields("gr1").Value > 0 AndAlso ((((mt1pl - mt1sv) / rs_target.Fields("gr1").Value) * 100 > 0) And (mt1pl > 0) And (mt1sv > 0)) Then
                            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 6, Format(((mt1pl - mt1sv) / rs_target.Fields("gr1").Value) * 100, "########0.00"))
                            mtfc1 = mtfc1 + (((mt1pl - mt1sv) / rs_target.Fields("gr1").Value) * 100)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(LineNo, 6, Format(NewColpack, "########0.00"))
                        End If
                    End If


                    ' The target recordset is released only here, after its last use in the
                    ' percentage columns.
                    If IsNothing(rs_target) = False Then
                        If rs_target.State = 1 Then
                            rs_target.Close()
                        End If
                        rs_target = Nothing
                    End If
                    ' mt1pl is reused for collection, so it is reset once the primary figure is no
                    ' longer needed.
                    mt1pl = 0
                    'find collection amount
                    basequery = "select moneydetail.* from moneydetail where (mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                    ' Collection reads moneydetail rows dated in the period and shares each row's
                    ' cramount by the party's msrper, with no pss or ReportDis adjustment.
                    rs_pur = Nothing
                    rs_pur = New ADODB.Recordset
                    rs_pur.Open(basequery, CN, 3)
                    If rs_pur.RecordCount > 0 Then
                        rs_pur.MoveFirst()
                    End If

                    While Not (rs_pur.EOF)
                        ipcode = rs_pur.Fields("pcode").Value
                        'find party share
                        basequery = "select partysharedetail.* from partysharedetail where msrno in (" & cmsrno & ") and partycode in (" & ipcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"

                        rs_partyshare = Nothing
                        rs_partyshare = New ADODB.Recordset
                        rs_partyshare.Open(basequery, CN, 3)
                        mt1pl = mt1pl + ((rs_partyshare.Fields("msrper").Value / 100) * rs_pur.Fields("cramount").Value)
                        rs_pur.MoveNext()
                        If IsNothing(rs_partyshare) = False Then
                            If rs_partyshare.State = 1 Then
                                rs_partyshare.Close()
                            End If
                            rs_partyshare = Nothing
                        End If
                    End While
                    If IsNothing(rs_pur) = False Then
                        If rs_pur.State = 1 Then
                            rs_pur.Close()
                        End If
                        rs_pur = Nothing
                    End If


                    '' GOD TOTAL  MAKED PER
                    If mt1pl > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 7, Format(mt1pl, "########0.00"))
                        mt1ms = mt1ms + mt1pl

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 7, Format(NewColpack, "########0.00"))
                    End If

                    'find stock holding
                    mt1pl = 0
                    ' Stock holding runs the same inventory query with the same share formula as
                    ' the secondary sale, so it sums to the same figure as mt1sv above.
                    basequery = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"


                    rs_pur = Nothing
                    rs_pur = New ADODB.Recordset
                    rs_pur.Open(basequery, CN, 3)
                    If rs_pur.RecordCount > 0 Then
                        rs_pur.MoveFirst()
                    End If

                    While Not (rs_pur.EOF)

                        ipcode = rs_pur.Fields("pcode").Value
                        'find party share
                        basequery = "select partysharedetail.* from partysharedetail where msrno in (" & cmsrno & ") and partycode in (" & ipcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"

                        rs_partyshare = Nothing
                        rs_partyshare = New ADODB.Recordset
                        rs_partyshare.Open(basequery, CN, 3)
                        mt1pl = mt1pl + ((rs_partyshare.Fields("msrper").Value / 100) * rs_pur.Fields("amount").Value)
                        If IsNothing(rs_partyshare) = False Then
                            If rs_partyshare.State = 1 Then
                                rs_partyshare.Close()
                            End If
                            rs_partyshare = Nothing
                        End If
                        rs_pur.MoveNext()
                    End While

                    If IsNothing(rs_pur) = False Then
                        If rs_pur.State = 1 Then
                            rs_pur.Close()
                        End If
                        rs_pur = Nothing

                    End If

                    ''-------GOD TOTAL MAKED PER
                    If mt1pl > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 8, Format(mt1pl, "########0.00"))
                        mt1sh = mt1sh + mt1pl
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 8, Format(NewColpack, "########0.00"))
                    End If
                    ' Both accumulators are reset and reused: mt1pl for due outstanding and mt1sv
                    ' for open outstanding.
                    mt1pl = 0
                    mt1sv = 0

                    'FIND OUT TOTAL OUTSTANDING AND OVERDUE
                    Dim DueStr1 As String
                    Dim DueStr2 As String

                    ' Outstanding reads unpaid documents (paid below gross) with no invoice date
                    ' limit. P_RTYPE picks sale, transferout or both as for primary sale, and the
                    ' amount shared is gross minus paid.
                    If P_RTYPE = 1 Then
                        basequery = "select sale.pcode,sale.lrdate,sale.gross,sale.paid,sale.invdate from sale where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                    Else
                        If P_RTYPE = 2 Then
                            basequery = "select transferout.pcode,transferout.lrdate,transferout.gross,transferout.paid,transferout.invdate from transferout where paid < gross and postinginreport = true and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                        Else
                            If P_RTYPE = 3 Then
                                DueStr1 = "select sale.pcode,sale.lrdate,sale.gross,sale.paid,sale.invdate from sale where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                                DueStr2 = "select transferout.pcode,transferout.lrdate,transferout.gross,transferout.paid,transferout.invdate from transferout where paid < gross and postinginreport = true and pcode in (select partysharedetail.partycode from partysharedetail where msrno in (" & cmsrno & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                                basequery = "" & DueStr1 & " union all " & DueStr2 & " "
                            End If
                        End If
                    End If
                    ''FIRST PERCENTAGE.
                    rs_pur = Nothing
                    rs_pur = New ADODB.Recordset
                    rs_pur.Open(basequery, CN, 3)
                    If rs_pur.RecordCount > 0 Then
                        rs_pur.MoveFirst()
                    End If

                    While Not (rs_pur.EOF)
                        'find distinct party code 
                        ipcode = rs_pur.Fields("pcode").Value

                        'find msr per according to party code
                        basequery = "select partysharedetail.* from partysharedetail where msrno in (" & cmsrno & ") and partycode in (" & ipcode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"

                        rs_partyshare = Nothing
                        rs_partyshare = New ADODB.Recordset
                        rs_partyshare.Open(basequery, CN, 3)

                        ' A document is due once 21 days after its lrdate is not later than today
                        ' (curDate, the date without time); otherwise its share is open. An lrdate
                        ' 21 days ago gives today, so it is due; 20 days ago gives tomorrow, so it
                        ' stays open.
                        Dim CTDDD As Date
                        CTDDD = rs_pur.Fields("lrdate").Value
                        CTDDD = CTDDD.AddDays(21)
                        ' A Null lrdate always sends the share to open outstanding, whatever CTDDD
                        ' holds.
                        If IsDBNull(rs_pur.Fields("lrdate").Value) = True Then
                            mt1sv = mt1sv + ((rs_partyshare.Fields("msrper").Value / 100) * (rs_pur.Fields("gross").Value - rs_pur.Fields("paid").Value))
                        Else
                            If Not CTDDD > curDate Then
                                mt1pl = mt1pl + ((rs_partyshare.Fields("msrper").Value / 100) * (rs_pur.Fields("gross").Value - rs_pur.Fields("paid").Value))
                            Else
                                mt1sv = mt1sv + ((rs_partyshare.Fields("msrper").Value / 100) * (rs_pur.Fields("gross").Value - rs_pur.Fields("paid").Value))
                            End If
                        End If
                        If IsNothing(rs_partyshare) = False Then
                            If rs_partyshare.State = 1 Then
                                rs_partyshare.Close()
                            End If
                            rs_partyshare = Nothing
                        End If
                        rs_pur.MoveNext()
                    End While
                    If IsNothing(rs_pur) = False Then
                        If rs_pur.State = 1 Then
                            rs_pur.Close()
                        End If
                        rs_pur = Nothing
                    End If
                    ''END FIRST PERCENTAGE 

                    If mt1pl > 0 Then
                        ' Due outstanding goes to column 9 and open outstanding to column 10; each
                        ' shows 0.00 when not positive.
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 9, Format(mt1pl, "########0.00"))
                        mtdol = mtdol + mt1pl

                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 9, Format(NewColpack, "########0.00"))
                    End If

                    ''SECOND PERCENTAGE

                    If mt1sv > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 10, Format(mt1sv, "########0.00"))
                        mtdlty = mtdlty + mt1sv
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 10, Format(NewColpack, "########0.00"))
                    End If

                    ' Advancing LineNo here puts the next MSR on the following row.
                    mtot1c = mtot1c + 1
                    LineNo = LineNo + 1
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rs_msr.MoveNext()

                End While
                If IsNothing(rs_msr) = False Then
                    If rs_msr.State = 1 Then
                        rs_msr.Close()
                    End If
                    rs_msr = Nothing
                End If

                totaltsrperasm = totaltsrperasm + 1

                ''-------------ASM total row-------
                LineNo = LineNo + 1
                ' The TOTAL row sits two rows below the last MSR, leaving one blank row between
                ' them.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 1, "TOTAL")
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 2, Format(mt1, "########0.00"))
                t1God = t1God + mt1
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 3, Format(mtss1, "########0.00"))
                t2God = t2God + mtss1
                ' Total-row percentages come from the sums, not from adding row percentages.
                ' Targets 2000 and 3000 with primaries 950 and 1500 give 2450 / 5000 × 100 =
                ' 49.00. A zero target sum shows 0.
                If mt1 > 0 Then mtlt1 = (mtss1 / mt1) * 100 Else mtlt1 = 0
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 4, Format(mtlt1, "########0.00"))
                ' t3God and t5God are recomputed from the report sums on the grand-total row, so
                ' these additions never reach the output.
                t3God = t3God + mtlt1
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 5, Format(mtsht1, "########0.00"))
                t4God = t4God + mtsht1
                If mt1 > 0 Then mtfc1 = (mtsht1 / mt1) * 100 Else mtfc1 = 0
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 6, Format(mtfc1, "########0.00"))
                t5God = t5God + mtfc1
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 7, Format(mt1ms, "########0.00"))
                g2 = g2 + mt1ms
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 8, Format(mt1sh, "########0.00"))
                g1 = g1 + mt1sh
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 9, Format(mtdol, "########0.00"))
                g3 = g3 + mtdol
                myform.MSHFlexGrid1.set_TextMatrix(LineNo, 10, Format(mtdlty, "########0.00"))
                g4 = g4 + mtdlty

                ' CellFontBold affects only the grid's current cell, so Row and Col are moved to
                ' each cell of the total row in turn.
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = LineNo
                myform.MSHFlexGrid1.Col = 10
                myform.MSHFlexGrid1.CellFontBold = True

                ' After the TOTAL row, one more blank row separates it from the next ASM's name.
                rs_asm.MoveNext()
                LineNo = LineNo + 1
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

            End While

            If IsNothing(rs_asm) = False Then
                If rs_asm.State = 1 Then
                    rs_asm.Close()
                End If
                rs_asm = Nothing
            End If

            ' The next RSM heading lands one row below the last ASM's trailing blank row.
            rs_rsm.MoveNext()

        End While
        If IsNothing(rs_rsm) = False Then
            If rs_rsm.State = 1 Then
                rs_rsm.Close()
            End If
            rs_rsm = Nothing
        End If

        ''-------------grand total row-------
        LineNo = LineNo + 1

        ' The grand-total row follows the last blank row, and its label carries Srno, the count of
        ' MSR rows written.
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 1, "G TOTAL : " & Srno)

        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 2, Format(t1God, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 3, Format(t2God, "########0.00"))
        ' Same ratio rule as the ASM total, now over all target and primary sums; no target at all
        ' gives 0.
        If t1God > 0 Then t3God = (t2God / t1God) * 100 Else t3God = 0
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 4, Format(t3God, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 5, Format(t4God, "########0.00"))
        If t1God > 0 Then t5God = (t4God / t1God) * 100 Else t5God = 0
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 6, Format(t5God, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 7, Format(g2, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 8, Format(g1, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 9, Format(g3, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(LineNo, 10, Format(g4, "########0.00"))

        ' The yellow background is set cell by cell through the current-cell properties, as with
        ' bold above.
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = LineNo
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        ''-------------END CODE---------------
        Call pmsCloseProcess(pProcessId)
        ' The user log receives the form caption and at most the first 200 characters of the
        ' heading label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        CN.Close()
        rs_rsm = Nothing
        rs_msr = Nothing
        rs_target = Nothing
        rs_inv = Nothing
        rs_partyshare = Nothing
        rs_pur = Nothing
        rs_asm = Nothing
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Turns a comma-separated value into a clean list for an IN clause. Each entry is trimmed and
    ''' parsed with the invariant culture. Entries that are not whole numbers are dropped, and kept
    ''' numbers are rewritten in plain form, so " 3, x, 07" becomes "3,7".
    ''' </summary>
    Private Shared Function NumericList(ByVal values As Object) As String
        Dim parts As New System.Collections.Generic.List(Of String)
        Dim text As String = CStr(values)
        If text IsNot Nothing Then
            For Each item As String In text.Split(","c)
                Dim n As Long
                ' NumberStyles.Integer allows surrounding white space and a leading sign but no
                ' decimal point, so "-4" is kept while "2.5" and "1e3" are dropped.
                If Long.TryParse(item.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then
                    parts.Add(n.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
            Next
        End If
        ' An empty result becomes "NULL" so the caller's IN ( ) is still valid SQL and matches no
        ' row.
        If parts.Count = 0 Then Return "NULL"
        Return String.Join(",", parts.ToArray())
    End Function

    ''' <summary>
    ''' Removes every # so the text can sit between the # delimiters the queries place around dates;
    ''' Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function DateLiteralText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("#", "")
    End Function


End Class
