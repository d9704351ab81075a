Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Fills the form's grid with one block per ASM, listing that ASM's MSRs and, for each, the
    ''' target, primary sale, net sale, collection, stock holding and two outstanding amounts, then
    ''' a group total row and a grand total row. Every amount tied to a party is scaled by the MSR's
    ''' msrper share for that party, and only parties whose partyshare sdate falls between p_Dt1 and
    ''' p_Dt2 count. P_RTYPE picks the sale source, pss picks the amount basis and ReportDis is a
    ''' percentage taken off the sale figure. Runtime errors resume at the next statement.
    ''' </summary>
    Sub SalesAnalysisMsr(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal msrn As Object, ByVal pss As Object, ByVal ReportDis As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        ' Holds the pcode of the transaction row being read, so the matching partysharedetail row
        ' can be looked up for that party and MSR.
        Dim partycode As Integer
        Dim clsElog As New clsPmsErrorLog
        Dim p_CN As New ADODB.Connection
        p_CN.Open(constring)
        Dim adoMaster As New ADODB.Recordset
        Dim adoDetail As New ADODB.Recordset
        Dim adoSale As New ADODB.Recordset
        Dim adoIv As New ADODB.Recordset
        Dim adoAsm As New ADODB.Recordset
        Dim adoBookTbl As New ADODB.Recordset
        Dim dblgr1 As Double
        ' dblSAMTPer is reused in turn for the MSR's sale, collection, stock holding and due
        ' outstanding. Each section resets it before use, and its value is written to the grid
        ' before the next section starts.
        Dim dblSaleAmt As Double, dblSAMTPer As Double, dblPrimarysaleAmt As Double
        Dim dblDtAmt As Double, dblDtAmtPer As Double
        Dim dblCollAmt As Double, dblCollAmtPer As Double
        ' Per-ASM running totals for columns 5 to 10 of the total row. They are reset for each ASM
        ' before its MSRs are read.
        Dim dblBalOsPer As Double, dblBalOs12Per As Double
        ' dblStkHold is set to zero and never changed afterwards. It is only used as the fallback
        ' value, so every empty amount cell shows 0.00.
        Dim dblStkHold As Double, dblStkHoldPer As Double
        Dim dblMSR As Double
        Dim dy As Date
        Dim g1 As Double
        Dim g2 As Double
        ' Grand totals added up across all ASM groups. g1 counts MSRs and g2 to G10 match columns
        ' 2 to 10.
        Dim G3 As Double, G4 As Double, G5 As Double, G6 As Double, G7 As Double, G8 As Double, G9 As Double, G10 As Double
        ' The current MSR number as text, spliced into every per-MSR query below.
        Dim Bds As String

        Dim mstr As String

        ' Header captions use indices 1 to 11. Index 0 is left empty.
        Dim dq(12) As String
        Dim dt As Integer



        ' When letterformat is 0 the form is shown and a progress window is used. For any other
        ' value the form is hidden and no progress window is opened.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' Rebuilds the label font with the same name and size but bold, since a Font's style can
        ' only be changed by creating a new Font.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "MSR Wise Overall Analysis By MSR"
        ' The caption shows the date range as day/month/year, while the queries use the p_Dt1 and
        ' p_Dt2 strings exactly as the caller formatted them.
        myform.Label3.Text = "MSR Wise Overall Analysis By MSR From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        dy = CDate(Format(System.DateTime.Now, "dd/MM/yyyy"))
        ' Three rows with one fixed header row: row 0 holds the captions and data writing starts
        ' further down. Rows is grown one at a time as intTopMargin advances.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(11)
        myform.MSHFlexGrid1.fixedrows = 1
        dq(1) = "CODE"
        dq(2) = "NAME"
        dq(3) = "TARGET"
        dq(4) = "PRY SALE"
        dq(5) = "T/P(%) PER"
        dq(6) = "SECO SALE"
        dq(7) = "T/S(%) PER"
        dq(8) = "COLLECTION"
        dq(9) = "STOCK HOLDING"
        dq(10) = "OUTSTANDING"
        dq(11) = "DUE OUTSTANDING"
        ' Column dt gets caption dq(dt + 1), so column 0 is CODE and column 10 is DUE OUTSTANDING.
        For dt = 0 To 10
            myform.MSHFlexGrid1.set_TextMatrix(0, dt, dq(dt + 1))
        Next
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1500)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1600)
        myform.MSHFlexGrid1.set_ColWidth(9, 1600)
        myform.MSHFlexGrid1.set_ColWidth(10, 1600)

        ' Alignment 1 left-aligns the code and name columns and 7 right-aligns the numeric
        ' columns, for both the fixed header cell and the data cells.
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

        ' msrn is placed directly inside IN (...), so it must be one ASM number or a
        ' comma-separated list such as "3,7". ASMs are listed by name.
        mstr = "select asm.asmname,asm.asmno " & " from asm where asm.asmno in (" & msrn & ") order by asmname"

        adoMaster = Nothing
        adoMaster = New ADODB.Recordset
        adoMaster.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' On an empty result the recordset is already at EOF, so the loop below is skipped and
        ' only a grand total row of zeros is written.
        If adoMaster.RecordCount > 0 Then adoMaster.MoveFirst()

        ' intTopMargin is the grid row being written. It starts at 1 while Rows is 3, and every
        ' step below adds one to both, so Rows stays at intTopMargin + 2 and there is always a
        ' spare row under the current one.
        Dim intTopMargin As Integer
        intTopMargin = 1

        Dim lrecno As Long
        Dim vrecno As String
        Dim ttl As String
        lrecno = adoMaster.RecordCount
        Dim s1 As String
        Dim f1 As String

        Dim m As Integer, n1 As String
        Dim asmx As String

        While Not adoMaster.EOF
            If letterformat = 0 Then
                ' AbsolutePosition is 1 on the first ASM, which opens the progress window. On
                ' later ASMs the window is polled, and a true result closes both the recordset and
                ' the connection and leaves the grid partly filled.
                vrecno = adoMaster.AbsolutePosition
                lrecno = vrecno
                ttl = "MSR Wise Overall Analysis By ASM" & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(lrecno) = 1 Then
                    m = pmsSetProcess("Please Wait !!! Preparing Report.....", ttl)
                Else
                    If pmsProcessStatus(m, "") Then
                        adoMaster.Close()
                        p_CN.Close()
                        Exit Sub
                    End If
                End If
                n1 = "Gathering Information....."
            End If

            ' Starts an ASM block. Its name goes in column 1 of a new row, shown yellow and bold.
            ' CellBackColor and CellFontBold act on the cell chosen by Row and Col, so those two
            ' are set first.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            intTopMargin = intTopMargin + 1
            asmx = adoMaster.Fields("asmno").Value
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 1, adoMaster.Fields("asmname").Value)
            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True


            ' Lists every MSR whose asmno is the current ASM. The left join also carries the ASM's
            ' name and number on each row.
            mstr = "select msr.msrname,msr.msrno,asm.asmname,asm.asmno " & " from (msr left join asm on asm.asmno=msr.asmno) where msr.asmno in (" & asmx & ")"
            adoAsm = Nothing
            adoAsm = New ADODB.Recordset
            adoAsm.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If adoAsm.RecordCount > 0 Then adoAsm.MoveFirst()
            ' Clears the group totals so that each ASM's total row covers only its own MSRs.
            dblgr1 = 0
            dblSaleAmt = 0 : dblPrimarysaleAmt = 0
            dblDtAmtPer = 0
            dblCollAmt = 0 : dblCollAmtPer = 0
            dblBalOsPer = 0 : dblBalOs12Per = 0
            dblStkHold = 0 : dblStkHoldPer = 0

            ' Moves to the first MSR row. Together with the step at 470 this places the first MSR
            ' directly under the ASM heading, for example the heading on row 2 and the MSR on row
            ' 3.
            intTopMargin = intTopMargin + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            dblMSR = 0
            While Not adoAsm.EOF
                Bds = adoAsm.Fields("msrno").Value
                myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 0, Str(adoAsm.Fields("msrno").Value))
                myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 1, adoAsm.Fields("msrname").Value)
                ' Counts the MSRs in this group for the "TOTAL-n" label.
                dblMSR = dblMSR + 1
                ' Sums the MSR's target amounts for months between the two dates. The # signs
                ' delimit date literals in the SQL, so p_Dt1 and p_Dt2 must be in a form the
                ' database accepts as dates.
                mstr = "select sum(amount) as [gr1] from target where targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# and " & "msrno = (" & Bds & ")"
                adoBookTbl = Nothing
                adoBookTbl = New ADODB.Recordset
                If adoBookTbl.State = True Then adoBookTbl.Close()
                adoBookTbl = Nothing
                adoBookTbl = New ADODB.Recordset
                adoBookTbl.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                ' When no target row exists the sum is null and column 2 stays blank. A zero or
                ' negative sum shows 0.00 and is not added to the group target.
                If Not IsDBNull(adoBookTbl.Fields("gr1").Value) Then
                    If adoBookTbl.Fields("gr1").Value > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 2, Format(adoBookTbl.Fields("gr1").Value, "########0.00"))
                        dblgr1 = dblgr1 + adoBookTbl.Fields("gr1").Value
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 2, Format(dblStkHold, "########0.00"))
                    End If
                End If
                dblSAMTPer = 0
                ' P_RTYPE 1 reads sale, 2 reads transferout and 3 reads both through union all.
                ' Any other value leaves the sale amount at zero.
                If P_RTYPE = 1 Then
                    ' Takes invoices dated in the range for parties that this MSR shares in a
                    ' partyshare record dated in the same range.
                    mstr = "select sale.* from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                    adoSale = Nothing
                    adoSale = New ADODB.Recordset
                    adoSale.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If adoSale.RecordCount > 0 Then adoSale.MoveFirst()
                    Do While Not adoSale.EOF
                        partycode = adoSale.Fields("pcode").Value
                        ' Fetches the MSR's share row for this party. Only the first matching
                        ' row's msrper is used for the invoice.
                        mstr = "select partysharedetail.* from partysharedetail where msrno = (" & Bds & ") and partycode = (" & partycode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        adoDetail = Nothing
                        adoDetail = New ADODB.Recordset
                        adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        ' pss picks the amount that the share applies to: 1 uses gross, 2 uses
                        ' total and 3 uses total minus prodwisediscount. Any other value adds
                        ' nothing. For example, msrper 40 on a gross of 10000 adds 4000.
                        If pss = 1 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("gross").Value)
                        ElseIf pss = 2 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("total").Value)
                        ElseIf pss = 3 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * (adoSale.Fields("total").Value - adoSale.Fields("prodwisediscount").Value))
                        End If

                        If Not IsNothing(adoDetail) Then
                            If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                            adoDetail = Nothing
                        End If
                        adoSale.MoveNext()
                    Loop

                    If Not IsNothing(adoSale) Then
                        If adoSale.State = ADODB.ObjectStateEnum.adStateOpen Then adoSale.Close()
                        adoSale = Nothing
                    End If
                    ' The discount applies once to the MSR's whole sale figure, not to each
                    ' invoice. For example, 4000 with ReportDis 5 becomes 4000 - 200 = 3800.
                    If ReportDis > 0 Then
                        dblSAMTPer = dblSAMTPer - ((dblSAMTPer * ReportDis) / 100)
                    End If

                ElseIf P_RTYPE = 2 Then
                    mstr = "select transferout.* from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                    adoSale = Nothing
                    adoSale = New ADODB.Recordset
                    adoSale.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If adoSale.RecordCount > 0 Then adoSale.MoveFirst()
                    Do While Not adoSale.EOF
                        partycode = adoSale.Fields("pcode").Value
                        mstr = "select partysharedetail.* from partysharedetail where msrno = (" & Bds & ") and partycode = (" & partycode & " ) and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        adoDetail = Nothing
                        adoDetail = New ADODB.Recordset
                        adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If pss = 1 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("gross").Value)
                        ElseIf pss = 2 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("total").Value)
                        ElseIf pss = 3 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * (adoSale.Fields("total").Value - adoSale.Fields("prodwisediscount").Value))
                        End If

                        If Not IsNothing(adoDetail) Then
                            If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                            adoDetail = Nothing
                        End If
                        adoSale.MoveNext()
                    Loop

                    If Not IsNothing(adoSale) Then
                        If adoSale.State = ADODB.ObjectStateEnum.adStateOpen Then adoSale.Close()
                        adoSale = Nothing
                    End If
                    If ReportDis > 0 Then
                        dblSAMTPer = dblSAMTPer - ((dblSAMTPer * ReportDis) / 100)
                    End If
                ElseIf P_RTYPE = 3 Then
                    ' The union takes the same five columns from sale and transferout, so one loop
                    ' can read pcode, gross, total and prodwisediscount from either table.
                    s1 = "select sale.pcode,sale.gross,sale.total,sale.prodwisediscount,sale.invdate from sale where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) )"
                    f1 = "select transferout.pcode,transferout.gross,transferout.total,transferout.prodwisediscount,transferout.invdate from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                    mstr = s1 & " union all " & f1
                    adoSale = Nothing
                    adoSale = New ADODB.Recordset
                    adoSale.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    If adoSale.RecordCount > 0 Then adoSale.MoveFirst()
                    Do While Not adoSale.EOF
                        partycode = adoSale.Fields("pcode").Value
                        mstr = "select partysharedetail.* from partysharedetail where msrno = (" & Bds & ") and partycode = (" & partycode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                        adoDetail = Nothing
                        adoDetail = New ADODB.Recordset
                        adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        If pss = 1 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("gross").Value)
                        ElseIf pss = 2 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("total").Value)
                        ElseIf pss = 3 Then
                            dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * (adoSale.Fields("total").Value - adoSale.Fields("prodwisediscount").Value))
                        End If

                        If Not IsNothing(adoDetail) Then
                            If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                            adoDetail = Nothing
                        End If
                        adoSale.MoveNext()
                    Loop

                    If Not IsNothing(adoSale) Then
                        If adoSale.State = ADODB.ObjectStateEnum.adStateOpen Then adoSale.Close()
                        adoSale = Nothing
                    End If
                    If ReportDis > 0 Then
                        dblSAMTPer = dblSAMTPer - ((dblSAMTPer * ReportDis) / 100)
                    End If
                End If
                ' A positive sale goes to column 3 and into the group's primary sale total. Zero
                ' or less shows 0.00.
                If dblSAMTPer > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 3, Format(dblSAMTPer, "########0.00"))
                    dblPrimarysaleAmt = dblPrimarysaleAmt + dblSAMTPer
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 3, Format(dblStkHold, "########0.00"))
                End If
                If Not IsDBNull(adoBookTbl.Fields("gr1").Value) Then
                    ' Column 4 is sale as a percentage of target, for example 3800 of a 5000
                    ' target gives 76.00. The gr1 > 0 test comes first with AndAlso, so no
                    ' division by zero is attempted.
                    If adoBookTbl.Fields("gr1").Value > 0 AndAlso (((dblSAMTPer / adoBookTbl.Fields("gr1").Value) * 100) > 0 And dblSAMTPer > 0) Then
                        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 4, Format((dblSAMTPer / adoBookTbl.Fields("gr1").Value) * 100, "########0.00"))
                        dblSaleAmt = dblSaleAmt + ((dblSAMTPer / adoBookTbl.Fields("gr1").Value) * 100)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 4, Format(dblStkHold, "########0.00"))
                    End If
                End If
                ' Adds up the MSR's share of inventory amounts dated in the range for the same
                ' shared parties. The result is subtracted from the sale for columns 5 and 6.
                dblDtAmt = 0
                mstr = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                adoIv = Nothing
                adoIv = New ADODB.Recordset
                adoIv.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If adoIv.RecordCount > 0 Then adoIv.MoveFirst()
                Do While Not adoIv.EOF
                    partycode = adoIv.Fields("pcode").Value
                    mstr = "select partysharedetail.* from partysharedetail where msrno =(" & Bds & ") and partycode = (" & partycode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  )"
                    adoDetail = Nothing
                    adoDetail = New ADODB.Recordset
                    adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    dblDtAmt = dblDtAmt + ((adoDetail.Fields("msrper").Value / 100) * adoIv.Fields("amount").Value)
                    If Not IsNothing(adoDetail) Then
                        If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                        adoDetail = Nothing
                    End If
                    adoIv.MoveNext()
                Loop
                If Not IsNothing(adoIv) Then
                    If adoIv.State = ADODB.ObjectStateEnum.adStateOpen Then adoIv.Close()
                    adoIv = Nothing
                End If

                ' Column 5 is sale minus inventory share, shown only when the inventory share is
                ' positive and smaller than the sale. For example, 3800 - 1000 gives 2800. In
                ' every other case it shows 0.00 and the group total is left unchanged.
                If dblDtAmt > 0 And dblSAMTPer - dblDtAmt > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 5, Format(dblSAMTPer - dblDtAmt, "########0.00"))
                    dblCollAmt = dblCollAmt + (dblSAMTPer - dblDtAmt)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 5, Format(dblStkHold, "########0.00"))
                End If
                If Not IsDBNull(adoBookTbl.Fields("gr1").Value) Then
                    ' Column 6 is that net sale over the target, for example 2800 over 5000 gives
                    ' 56.00. The cell stays blank when there is no target row.
                    If adoBookTbl.Fields("gr1").Value > 0 AndAlso (((dblSAMTPer - dblDtAmt) / adoBookTbl.Fields("gr1").Value) * 100 > 0 And dblSAMTPer > 0 And dblDtAmt > 0) Then
                        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 6, Format(((dblSAMTPer - dblDtAmt) / adoBookTbl.Fields("gr1").Value) * 100, "########0.00"))
                        dblDtAmtPer = dblDtAmtPer + (((dblSAMTPer - dblDtAmt) / adoBookTbl.Fields("gr1").Value) * 100)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 6, Format(dblStkHold, "########0.00"))
                    End If
                End If
                ' The target recordset stays open until here because columns 4 and 6 read gr1 from
                ' it again.
                If Not IsNothing(adoBookTbl) Then
                    If adoBookTbl.State = ADODB.ObjectStateEnum.adStateOpen Then adoBookTbl.Close()
                    adoBookTbl = Nothing
                End If

                ' Collections: the MSR's share of cramount from moneydetail rows dated in the
                ' range, written to column 7 and into the group total.
                dblSAMTPer = 0
                mstr = "select moneydetail.* from moneydetail where (mdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in ((select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )))"
                adoSale = Nothing
                adoSale = New ADODB.Recordset
                adoSale.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If adoSale.RecordCount > 0 Then adoSale.MoveFirst()
                Do While Not adoSale.EOF
                    partycode = adoSale.Fields("pcode").Value
                    mstr = "select partysharedetail.* from partysharedetail where msrno = (" & Bds & ") and partycode = (" & partycode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                    adoDetail = Nothing
                    adoDetail = New ADODB.Recordset
                    adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("cramount").Value)
                    If Not IsNothing(adoDetail) Then
                        If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                        adoDetail = Nothing
                    End If
                    adoSale.MoveNext()
                Loop
                If Not IsNothing(adoSale) Then
                    If adoSale.State = ADODB.ObjectStateEnum.adStateOpen Then adoSale.Close()
                    adoSale = Nothing
                End If
                If dblSAMTPer > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 7, Format(dblSAMTPer, "########0.00"))
                    dblCollAmtPer = dblCollAmtPer + dblSAMTPer
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 7, Format(dblStkHold, "########0.00"))
                End If
                ' Stock holding runs the same inventory query as above and applies the shares
                ' again. This time the result is shown as its own amount in column 8.
                dblSAMTPer = 0
                mstr = "select inventory.* from inventory where (dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ")and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ))"
                adoSale = Nothing
                adoSale = New ADODB.Recordset
                adoSale.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If adoSale.RecordCount > 0 Then adoSale.MoveFirst()
                Do While Not adoSale.EOF
                    partycode = adoSale.Fields("pcode").Value
                    mstr = "select partysharedetail.* from partysharedetail where msrno = (" & Bds & ") and partycode = (" & partycode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                    adoDetail = Nothing
                    adoDetail = New ADODB.Recordset
                    adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    dblSAMTPer = dblSAMTPer + ((adoDetail.Fields("msrper").Value / 100) * adoSale.Fields("amount").Value)
                    If Not IsNothing(adoDetail) Then
                        If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                        adoDetail = Nothing
                    End If
                    adoSale.MoveNext()
                Loop
                If Not IsNothing(adoSale) Then
                    If adoSale.State = ADODB.ObjectStateEnum.adStateOpen Then adoSale.Close()
                    adoSale = Nothing
                End If
                If dblSAMTPer > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 8, Format(dblSAMTPer, "########0.00"))
                    dblStkHoldPer = dblStkHoldPer + dblSAMTPer
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 8, Format(dblStkHold, "########0.00"))

                End If
                ' Outstanding takes every sale with paid below gross for the shared parties. The
                ' invoice date is not limited here, only the partyshare date.
                dblSAMTPer = 0 : dblDtAmt = 0
                mstr = "select sale.* from sale where paid < gross and pcode in (select partysharedetail.partycode from partysharedetail where msrno = (" & Bds & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) order by [partycode]) order by [invdate]"
                adoSale = Nothing
                adoSale = New ADODB.Recordset
                adoSale.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                If adoSale.RecordCount > 0 Then adoSale.MoveFirst()
                Do While Not adoSale.EOF
                    partycode = adoSale.Fields("pcode").Value
                    mstr = "select partysharedetail.* from partysharedetail where msrno = (" & Bds & ") and partycode = (" & partycode & ") and sno in (select partyshare.sno from partyshare where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# )"
                    adoDetail = Nothing
                    adoDetail = New ADODB.Recordset
                    adoDetail.Open(mstr, p_CN, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    Dim dtdue As Date
                    Dim outamt As Double
                    ' The due date is lrdate plus 21 days. It is worked out before the null check
                    ' below, and its result is only used when lrdate is present.
                    dtdue = adoSale.Fields("lrdate").Value
                    dtdue = dtdue.Date.AddDays(21)
                    outamt = 0
                    ' The outstanding share is msrper percent of gross minus paid. For example, 50
                    ' percent of 10000 - 6000 gives 2000.
                    outamt = ((adoDetail.Fields("msrper").Value / 100) * (adoSale.Fields("gross").Value - adoSale.Fields("paid").Value))
                    ' Sales with no lrdate, and sales whose due date is still after today, go to
                    ' the column 10 figure. Those due on or before today go to column 9. For
                    ' example, an lrdate 30 days ago gives a due date 9 days ago, so the amount
                    ' counts in column 9.
                    If IsDBNull(adoSale.Fields("lrdate").Value) Then
                        dblDtAmt = dblDtAmt + outamt
                    Else
                        If dtdue <= Now.Date Then
                            dblSAMTPer = dblSAMTPer + outamt
                        Else
                            dblDtAmt = dblDtAmt + outamt
                        End If
                    End If
                    If Not IsNothing(adoDetail) Then
                        If adoDetail.State = ADODB.ObjectStateEnum.adStateOpen Then adoDetail.Close()
                        adoDetail = Nothing
                    End If
                    adoSale.MoveNext()
                Loop



                If Not IsNothing(adoSale) Then
                    If adoSale.State = ADODB.ObjectStateEnum.adStateOpen Then adoSale.Close()
                    adoSale = Nothing
                End If
                If dblSAMTPer > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 9, Format(dblSAMTPer, "########0.00"))
                    dblBalOsPer = dblBalOsPer + dblSAMTPer
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 9, Format(dblStkHold, "########0.00"))
                End If

                If dblDtAmt > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 10, Format(dblDtAmt, "########0.00"))
                    dblBalOs12Per = dblBalOs12Per + dblDtAmt
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 10, Format(dblStkHold, "########0.00"))
                End If
                ' Advances to the next MSR row.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                intTopMargin = intTopMargin + 1

                adoAsm.MoveNext()
            End While
            If Not IsNothing(adoAsm) Then
                If adoAsm.State = ADODB.ObjectStateEnum.adStateOpen Then adoAsm.Close()
                adoAsm = Nothing
            End If

            ' Moves one row further, leaving the row after the last MSR empty, and writes the
            ' group total there labelled with the MSR count, for example "TOTAL-3".
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            intTopMargin = intTopMargin + 1
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 1, "TOTAL-" & dblMSR)
            g1 = g1 + dblMSR
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 2, Format(dblgr1, "########0.00"))
            g2 = g2 + dblgr1
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 3, Format(dblPrimarysaleAmt, "########0.00"))
            G3 = G3 + dblPrimarysaleAmt
            ' The group's sale percentage is worked out again from the group totals rather than
            ' from the per-MSR percentages summed above. For example, total sale 9000 over total
            ' target 12000 gives 75.00.
            If dblgr1 > 0 Then dblSaleAmt = (dblPrimarysaleAmt / dblgr1) * 100 Else dblSaleAmt = 0
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 4, Format(dblSaleAmt, "########0.00"))
            G4 = G4 + dblSaleAmt
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 5, Format(dblCollAmt, "########0.00"))
            G5 = G5 + dblCollAmt
            ' Column 6 of the total row is the group's net sale total over its target total, or 0
            ' when the group has no positive target.
            If dblgr1 > 0 Then dblDtAmtPer = (dblCollAmt / dblgr1) * 100 Else dblDtAmtPer = 0
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 6, Format(dblDtAmtPer, "########0.00"))
            G6 = G6 + dblDtAmtPer
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 7, Format(dblCollAmtPer, "########0.00"))
            G7 = G7 + dblCollAmtPer
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 8, Format(dblStkHoldPer, "########0.00"))
            G8 = G8 + dblStkHoldPer
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 9, Format(dblBalOsPer, "########0.00"))
            G9 = G9 + dblBalOsPer
            myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 10, Format(dblBalOs12Per, "########0.00"))
            G10 = G10 + dblBalOs12Per
            ' The total row is made bold cell by cell, because CellFontBold changes only the cell
            ' chosen by Row and Col.
            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 3
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 4
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 5
            myform.MSHFlexGrid1.CellFontBold = True


            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 6
            myform.MSHFlexGrid1.CellFontBold = True


            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 7
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 8
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 9
            myform.MSHFlexGrid1.CellFontBold = True

            myform.MSHFlexGrid1.Row = intTopMargin
            myform.MSHFlexGrid1.Col = 10
            myform.MSHFlexGrid1.CellFontBold = True
            ' Leaves an empty row after the total, so the next ASM heading starts one row lower.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            intTopMargin = intTopMargin + 1
            adoMaster.MoveNext()
        End While

        If Not IsNothing(adoMaster) Then
            If adoMaster.State = ADODB.ObjectStateEnum.adStateOpen Then adoMaster.Close()
            adoMaster = Nothing
        End If

        ' The grand total row sits one row after the last group's spare row. Column 1 shows the
        ' total MSR count, for example "G TOTAL :7".
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        intTopMargin = intTopMargin + 1

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 1, "G TOTAL :" & g1)

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 2, Format(g2, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 3, Format(G3, "########0.00"))

        ' G4 and G6 are worked out again as the grand sale and grand net sale over the grand
        ' target. This replaces the sums of the group percentages added up in the loop.
        If g2 > 0 Then G4 = (G3 / g2) * 100 Else G4 = 0
        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 4, Format(G4, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 5, Format(G5, "########0.00"))

        If g2 > 0 Then G6 = (G5 / g2) * 100 Else G6 = 0
        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 6, Format(G6, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 7, Format(G7, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 8, Format(G8, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 9, Format(G9, "########0.00"))

        myform.MSHFlexGrid1.set_TextMatrix(intTopMargin, 10, Format(G10, "########0.00"))

        ' The grand total row is coloured yellow cell by cell, across columns 1 to 10.
        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.Row = intTopMargin
        myform.MSHFlexGrid1.Col = 10
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow


        ' When letterformat is not 0 no progress window was opened, so m is still 0 here.
        pmsCloseProcess(m)
        ' Logs the report title and at most the first 200 characters of the caption for the
        ' operator.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Closes the connection and drops every recordset reference, then forces a garbage
        ' collection.
        p_CN.Close()
        adoMaster = Nothing
        adoDetail = Nothing
        adoSale = Nothing
        adoIv = Nothing
        adoAsm = Nothing
        adoBookTbl = Nothing
        GC.Collect()
    End Sub
End Class
