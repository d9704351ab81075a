Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
	
    ''' <summary>
    ''' Builds an outstanding-amount grid on myform. It has one column per sale type plus a TOTAL
    ''' column. With stype 1 there is one row per state; with stype 2 the rows break down into
    ''' State, Area, HQtr and party, with subtotals. Each cell is the gross invoiced in the p_Dt1 to
    ''' p_Dt2 range, less debit amounts paid in that range. P_RTYPE chooses what counts as gross: 1
    ''' for sale, 2 for transfer out, 3 for both. p_Dt1 and p_Dt2 go straight into #...# date
    ''' literals. P_TPROD1 is a comma list of state numbers placed in an IN clause.
    ''' </summary>
    Public Sub SK_Saletypeutstandings(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Integer, ByVal P_TPROD1 As String, ByVal stype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors do not stop the report. A query that fails to open, or a field read on a closed
        ' recordset, is passed over, and the following statements still run with whatever values
        ' the variables already held.
        On Error Resume Next
        Dim mylog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim procno As Integer
        Dim sqlstr, sqlstr1, stxt1, TotalRecords As String
        Dim pcol As Integer
        Dim gamount, pcgross, Cashgross As Double
        Dim n, lRow As Integer
        Dim Selections, [type] As String
        Dim TAmt As Integer
        Dim moncnt, stdcnt As Integer
        Dim stdval, stdtot, MODtot, mtot1 As String
        Dim gno, mstdcnt, dno, mdlcnt As Integer
        Dim ptoamt, pstdcnt As Double
        Dim SSR, pcode As Integer
        ' These arrays are column accumulators indexed by grid column. pmoncnt holds grand totals,
        ' pcmoncnt state totals, pgmoncnt area totals and ppmoncnt HQtr totals. Only the stype 2
        ' layout uses the last three.
        Dim pmoncnt(), ppmoncnt(), pcmoncnt(), pgmoncnt() As Object
        Dim myads As New ADODB.Recordset
        Dim myads5 As New ADODB.Recordset
        Dim myads4 As New ADODB.Recordset
        Dim myads3 As New ADODB.Recordset
        Dim myads1 As ADODB.Recordset

        ' A letterformat of 0 shows the form and, further down, a progress window. Any other value
        ' builds the grid on a hidden form with no progress window.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' Keeps the label's font family and size and changes only the weight to bold.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Sale Type Outstandings From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Sale Type Outstandings"

        With myform
            ' Column headings come from every sale type linked through Partydetail to a party with
            ' a sale or transfer out in the period. This list is not narrowed by state or by
            ' P_RTYPE, so a column can be all zero for the chosen states.
            sqlstr = "Select Distinct Saletype.Saletype As Saletype From Sale,Party,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            sqlstr1 = "Select Distinct Saletype.Saletype As Saletype From Transferout,Party,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            ' The union removes names found in both tables, so each sale type appears once, sorted
            ' alphabetically.
            stxt1 = sqlstr & " Union " & sqlstr1 & " Order By Saletype ASC"
            myads = Nothing
            myads = New ADODB.Recordset
            myads.Open(stxt1, cn, ADODB.CursorTypeEnum.adOpenStatic)


            If letterformat = 0 Then
                Dim pbartitle As String = "Sale Type Outstandings From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                ' procno is set only here, so when letterformat is not 0 it keeps its default of 0
                ' when passed to pmsCloseProcess at the end.
                procno = pmsSetProcess("Please Wait !!! Preparing Report.....", pbartitle)
            End If
            ' A static cursor gives a usable RecordCount. Here it is the number of sale types, and
            ' it only affects the TOTAL column width below.
            TotalRecords = myads.RecordCount

            .MSHFlexGrid1.Clear()
            ' Row 0 is the header and row 1 is left blank. Every data row is appended at the
            ' current Rows count, so data starts at row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)

            ' Column 0 holds the row labels; alignment 1 is left-centre.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "STATE NAME : ")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)

            ' Each sale type adds one column from index 1 onward, in sorted order. The heading
            ' text is read back later as the Saletype.Saletype value in every amount query, so it
            ' must stay the exact sale type name.
            Do While myads.EOF = False
                pcol = .MSHFlexGrid1.get_Cols()
                .MSHFlexGrid1.set_Cols(pcol + 1)
                .MSHFlexGrid1.set_TextMatrix(0, pcol, myads.Fields("Saletype").Value)
                .MSHFlexGrid1.set_ColWidth(pcol, 2000)
                ' Alignment 7 is right-centre and is used for all amount columns.
                .MSHFlexGrid1.set_ColAlignment(pcol, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(pcol, 7)
                myads.MoveNext()
            Loop
            ' After the loop the TOTAL column is always the last one. With 3 sale types, Cols
            ' becomes 5: the label, three types and TOTAL.
            pcol = .MSHFlexGrid1.get_Cols()  'TOTAL WRITTEN POSITION
            .MSHFlexGrid1.set_Cols(pcol + 1)
            .MSHFlexGrid1.set_TextMatrix(0, pcol, "TOTAL : ")
            ' TotalRecords is a String holding the sale type count. More than one type widens
            ' TOTAL to 2000; otherwise it is 1500.
            If TotalRecords > 1 Then
                .MSHFlexGrid1.set_ColWidth(pcol, 2000)
            Else
                .MSHFlexGrid1.set_ColWidth(pcol, 1500)
            End If
            .MSHFlexGrid1.set_ColAlignment(pcol, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(pcol, 7)

            ' pcol is the last column index, so each accumulator array covers indices 0 through
            ' the TOTAL column. Index 0 is never filled.
            pcol = .MSHFlexGrid1.get_Cols() - 1
            ReDim pmoncnt(pcol)
            ReDim pcmoncnt(pcol)
            ReDim ppmoncnt(pcol)
            ReDim pgmoncnt(pcol)
            ' The heading recordset is closed before myads is reused for the amount queries.
            If Not IsNothing(myads) Then
                If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                    myads.Close()
                End If
                myads = Nothing
            End If

            myads1 = New ADODB.Recordset
            ' Rows come only from states whose numbers are in P_TPROD1 and that have a sale or
            ' transfer out in the period. This list is not narrowed by P_RTYPE; that filtering
            ' happens per state below.
            sqlstr = "Select Distinct State.Statename As StateNAME From Sale ,Party,District,Area,State Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND STATE.STATENO IN (" & P_TPROD1 & ")"
            sqlstr1 = "Select Distinct State.Statename As StateNAME From Transferout ,Party,District,Area,State Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND STATE.STATENO IN (" & P_TPROD1 & ")"
            stxt1 = sqlstr & " Union " & sqlstr1 & " Order By StateNAME ASC"

            myads1.Open(stxt1, cn, ADODB.CursorTypeEnum.adOpenStatic)

            ' stype 1 gives one row per state, and stype 2 gives the nested State, Area, HQtr and
            ' party layout. Any other value leaves only the header and blank rows.
            If stype = 1 Then
                Do While myads1.EOF = False

                    ' The per-state queries match states by name, not number, with the name placed
                    ' between single quotes.
                    sqlstr = "Select Sale.Gross As Gross From Sale,Party,District,Area,State Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    sqlstr1 = "Select Transferout.Gross As Gross From Transferout,Party,District,Area,State Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    ' This query only tests whether the state has any invoice of the chosen type,
                    ' so the union's removal of repeated gross values does not affect the outcome.
                    stxt1 = sqlstr & " Union " & sqlstr1 & ""

                    If P_RTYPE = 1 Then
                        myads = Nothing
                        myads = New ADODB.Recordset
                        myads.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)

                    ElseIf P_RTYPE = 2 Then
                        myads = Nothing
                        myads = New ADODB.Recordset
                        myads.Open(sqlstr1, cn, ADODB.CursorTypeEnum.adOpenStatic)

                    ElseIf P_RTYPE = 3 Then
                        myads = Nothing
                        myads = New ADODB.Recordset
                        myads.Open(stxt1, cn, ADODB.CursorTypeEnum.adOpenStatic)

                    End If
                    ' A state with no invoices of the chosen type in the period gets no row at all
                    ' and is not counted in stdcnt.
                    TotalRecords = myads.RecordCount
                    If TotalRecords > 0 Then
                        lRow = .MSHFlexGrid1.Rows    'data ENTRY POSITION
                        .MSHFlexGrid1.Rows = lRow + 1
                        .MSHFlexGrid1.set_TextMatrix(lRow, 0, myads1.Fields("STATENAME").Value)
                        ' Selecting row lRow, column 0 lets CellFontBold apply to just the state
                        ' name cell.
                        .MSHFlexGrid1.Row = lRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        ' Columns 1 to Cols-2 are the sale type columns; the TOTAL column is
                        ' filled after the loop.
                        For n = 1 To .MSHFlexGrid1.get_Cols() - 2
                            If Not IsNothing(myads) Then
                                If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                    myads.Close()
                                End If
                                myads = Nothing
                            End If
                            If P_RTYPE = 1 Then
                                myads = New ADODB.Recordset
                                myads.Open("Select Sum(Sale.Gross) As Gross From Sale,Party,District,Area,State,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                ' Sum returns Null when no invoices match. Appending "" turns that
                                ' Null into an empty string, so a missing sum becomes 0 instead of
                                ' failing.
                                If myads.Fields("Gross").Value & "" <> "" Then
                                    gamount = myads.Fields("Gross").Value
                                Else
                                    gamount = 0
                                End If
                                If Not IsNothing(myads) Then
                                    If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                        myads.Close()
                                    End If
                                    myads = Nothing
                                End If
                            ElseIf P_RTYPE = 2 Then
                                myads = Nothing
                                myads = New ADODB.Recordset
                                myads.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Party,District,Area,State,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If myads.Fields("Gross").Value & "" <> "" Then
                                    gamount = myads.Fields("Gross").Value
                                Else
                                    gamount = 0
                                End If
                                If Not IsNothing(myads) Then
                                    If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                        myads.Close()
                                    End If
                                    myads = Nothing
                                End If
                            ElseIf P_RTYPE = 3 Then
                                myads = Nothing
                                myads = New ADODB.Recordset
                                ' When both types are chosen, the sale sum goes into pcgross and
                                ' the transfer out sum into Cashgross. For example, 2000 and 500
                                ' give a gross of 2500.
                                myads.Open("Select Sum(Sale.Gross) As Gross From Sale,Party,District,Area,State,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If myads.Fields("Gross").Value & "" <> "" Then
                                    pcgross = myads.Fields("Gross").Value
                                Else
                                    pcgross = 0
                                End If
                                If Not IsNothing(myads) Then
                                    If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                        myads.Close()
                                    End If
                                    myads = Nothing
                                End If

                                myads = Nothing
                                myads = New ADODB.Recordset
                                myads.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Party,District,Area,State,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If myads.Fields("Gross").Value & "" <> "" Then
                                    Cashgross = myads.Fields("Gross").Value
                                Else
                                    Cashgross = 0
                                End If

                                gamount = Val(pcgross) + Val(Cashgross) 'Only Pc, Cash PcPlus Cash amt
                                If Not IsNothing(myads) Then
                                    If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                        myads.Close()
                                    End If
                                    myads = Nothing
                                End If
                            End If
                            Selections = ""
                            myads = Nothing
                            myads = New ADODB.Recordset
                            ' Collects the voucher numbers (Mno) dated in the period that have a
                            ' Moneydetail line for any party in this state with this sale type.
                            sqlstr = "Select [Money].Mno As Mno From [Money],Moneydetail,Party,District,Area,State,Partydetail,Saletype Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And State.Statename = '" & myads1.Fields("STATENAME").Value & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                            myads.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                            Do While myads.EOF = False
                                If Selections = "" Then
                                    ' Builds a quoted comma list for the IN clause; for example,
                                    ' vouchers 12 and 15 give '12','15'.
                                    Selections = "'" & myads.Fields("mno").Value & "'"
                                Else
                                    Selections = Selections & ",'" & myads.Fields("mno").Value & "'"
                                End If
                                myads.MoveNext()
                            Loop

                            If LTrim(RTrim(Selections)) <> "" Then
                                If Not IsNothing(myads) Then
                                    If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                        myads.Close()
                                    End If
                                    myads = Nothing
                                End If
                                ' Only debit lines of the collected vouchers whose party account
                                ' type evaluates to 16 or 17 count as paid.
                                [type] = "'16','17'"
                                myads = Nothing
                                myads = New ADODB.Recordset
                                myads.Open("Select Sum(Moneydetail.Dramount) As Paid From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mno In(" & Selections & ") And Moneydetail.Acctype = 'Dr' And Val(Party.accounttype) In (" & [type] & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                If myads.Fields("Paid").Value & "" <> "" Then
                                    TAmt = myads.Fields("Paid").Value
                                Else
                                    TAmt = 0
                                End If
                                ' Outstanding is gross less paid; for example, a gross of 5000
                                ' with 1200 paid gives 3800.
                                gamount = Val(gamount) - Val(TAmt)
                            Else
                                ' With no vouchers in the period nothing is deducted, and the cell
                                ' shows the full gross.
                                TAmt = 0
                                gamount = Val(gamount) - Val(TAmt)
                            End If
                            ' The format keeps two decimals and no thousands separators, so 3800
                            ' shows as 3800.00.
                            .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(gamount), "########0.00"))
                            ' The row total and column totals are built by reading the formatted
                            ' cell back, so they add the two-decimal values exactly as shown.
                            moncnt = Val(moncnt) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                            pmoncnt(n) = Val(pmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                        Next n

                        ' When the For loop ends, n is one past Cols-2, which is the TOTAL column.
                        ' With Cols of 5 the loop covers 1 to 3, and n is 4 here.
                        .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(moncnt), "########0.00"))
                        ' Adding the row total into pmoncnt at the TOTAL index makes the grand
                        ' total's TOTAL cell the sum of all state totals.
                        pmoncnt(n) = Val(pmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                        ' moncnt is reset so the next state's row total starts from zero.
                        moncnt = 0
                        ' stdcnt counts only states that produced a row.
                        stdcnt = stdcnt + 1

                    End If

                    If Not IsNothing(myads) Then
                        If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                            myads.Close()
                        End If
                        myads = Nothing
                    End If

                    myads1.MoveNext()

                Loop

                ' A grand total row is added only when at least two states were printed.
                If stdcnt > 1 Then
                    ' The first added row is left blank as a spacer, and the second holds the
                    ' grand total.
                    lRow = .MSHFlexGrid1.Rows      'data ENTRY POSITION
                    .MSHFlexGrid1.Rows = lRow + 1
                    lRow = .MSHFlexGrid1.Rows                    'TOTAL WRITTEN POSITION
                    .MSHFlexGrid1.Rows = lRow + 1
                    .MSHFlexGrid1.set_TextMatrix(lRow, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = lRow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    ' Runs to Cols-1 so the TOTAL column is copied too.
                    For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                        .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(pmoncnt(n)), "########0.00"))
                    Next
                End If


            ElseIf stype = 2 Then
                ' The loop walks State, then Area, then HQtr (District), then party. Each level
                ' writes its heading only when a party below it has invoices, so empty areas and
                ' HQtrs print nothing.
                Do While myads1.EOF = False
                    ' Per-state counters and the state accumulator pcmoncnt reset here. pmoncnt is
                    ' never reset, so it keeps grand totals across states.
                    stdval = 0
                    stdtot = 0
                    MODtot = 0
                    mtot1 = 0
                    stdcnt = 0
                    For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                        pcmoncnt(n) = 0
                        ppmoncnt(n) = 0
                        pgmoncnt(n) = 0
                    Next
                    myads3 = Nothing
                    myads3 = New ADODB.Recordset
                    ' Every area of the state is visited, not only those with invoices; areas
                    ' whose districts yield no parties add no rows.
                    myads3.Open("Select Area.Areaname As GArea,Area.Areano As Areano From Area INNER JOIN State on Area.Stateno = State.Stateno Where State.Statename = '" & myads1.Fields("STATENAME").Value & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                    Do While myads3.EOF = False
                        ' Per-area reset: MODtot counts HQtrs printed in this area, and pgmoncnt
                        ' holds the area total.
                        MODtot = 0
                        mtot1 = 0
                        stdcnt = 0
                        gno = myads3.Fields("Areano").Value
                        For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                            ppmoncnt(n) = 0
                            pgmoncnt(n) = 0
                        Next
                        mstdcnt = 0
                        myads4 = Nothing
                        myads4 = New ADODB.Recordset
                        ' Districts are matched to the current area by Areano, and each one
                        ' becomes an HQtr block.
                        myads4.Open("Select * From District Where Val(Areano) = '" & gno & "'", cn, ADODB.CursorTypeEnum.adOpenStatic)
                        Do While myads4.EOF = False
                            ' Per-HQtr reset: stdcnt counts parties printed in this HQtr, and
                            ' ppmoncnt holds its total.
                            mtot1 = 0
                            stdcnt = 0
                            For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                                ppmoncnt(n) = 0
                            Next
                            dno = myads4.Fields("Districtno").Value
                            mdlcnt = 0

                            ' Picks the parties in this district with invoices of the chosen type
                            ' in the period. For P_RTYPE 3 the sale and transfer out lists are
                            ' merged with a union, so a party with both appears once.
                            If P_RTYPE = 1 Then
                                stxt1 = "Select Distinct Party.Pname As Party , Party.Pcode As Pcode  From Sale, Party,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And  Val(Party.Partydistrict) = '" & dno & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Party.Pname ASC"
                            ElseIf P_RTYPE = 2 Then
                                stxt1 = "Select Distinct Party.Pname As Party ,Party.Pcode As Pcode  From Transferout ,Party,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Val(Party.Partydistrict) = '" & dno & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Party.Pname ASC"
                            ElseIf P_RTYPE = 3 Then
                                sqlstr = "Select Distinct Party.Pname As Party , Party.Pcode As Pcode  From Sale, Party,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And  Val(Party.Partydistrict) = '" & dno & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                                sqlstr1 = "Select Distinct Party.Pname As Party ,Party.Pcode As Pcode  From Transferout ,Party,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Val(Party.Partydistrict) = '" & dno & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                                stxt1 = sqlstr & " Union " & sqlstr1 & " Order By Party ASC"

                            End If
                            myads5 = Nothing
                            myads5 = New ADODB.Recordset
                            myads5.Open(stxt1, cn, ADODB.CursorTypeEnum.adOpenStatic)
                            TotalRecords = myads5.RecordCount
                            ' Headings are written lazily, only once a district yields parties.
                            If TotalRecords > 0 Then
                                stdcnt = 0
                                ptoamt = 0
                                pstdcnt = 0
                                ' stdval 0 means the state heading is not yet written, and setting
                                ' it to 5 stops repeats. SSR counts printed states for the grand
                                ' total test.
                                If stdval = 0 Then
                                    lRow = .MSHFlexGrid1.Rows
                                    .MSHFlexGrid1.Rows = lRow + 1
                                    ' Headings join the prefix and the name with no space, and the
                                    ' state heading cell gets a yellow background.
                                    .MSHFlexGrid1.set_TextMatrix(lRow, 0, "State" & myads1.Fields("STATENAME").Value)
                                    .MSHFlexGrid1.Row = lRow
                                    .MSHFlexGrid1.Col = 0
                                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                                    stdval = 5
                                    SSR = SSR + 1
                                End If


                                ' mstdcnt flags the area heading once per area, since it is reset
                                ' before each area's districts. stdtot counts areas printed in the
                                ' state.
                                If mstdcnt = 0 Then
                                    lRow = .MSHFlexGrid1.Rows    'data ENTRY POSITION
                                    .MSHFlexGrid1.Rows = lRow + 1
                                    .MSHFlexGrid1.set_TextMatrix(lRow, 0, "Area" & myads3.Fields("GArea").Value)
                                    .MSHFlexGrid1.Row = lRow
                                    .MSHFlexGrid1.Col = 0
                                    .MSHFlexGrid1.CellFontBold = True
                                    mstdcnt = 5
                                    stdtot = stdtot + 1
                                End If

                                ' mdlcnt flags the HQtr heading once per district, and MODtot
                                ' counts HQtrs printed in the area.
                                If mdlcnt = 0 Then
                                    lRow = .MSHFlexGrid1.Rows    'data ENTRY POSITION
                                    .MSHFlexGrid1.Rows = lRow + 1
                                    .MSHFlexGrid1.set_TextMatrix(lRow, 0, "HQtr" & myads4.Fields("Districtname").Value)
                                    .MSHFlexGrid1.Row = lRow
                                    .MSHFlexGrid1.Col = 0
                                    .MSHFlexGrid1.CellFontBold = True
                                    mdlcnt = 5
                                    MODtot = MODtot + 1
                                End If

                                ' Writes one row per party, labelled with the party name; its code
                                ' drives the per-cell queries.
                                Do While myads5.EOF = False
                                    lRow = .MSHFlexGrid1.Rows    'data ENTRY POSITION
                                    .MSHFlexGrid1.Rows = lRow + 1
                                    .MSHFlexGrid1.set_TextMatrix(lRow, 0, myads5.Fields("Party").Value)
                                    pcode = myads5.Fields("Pcode").Value

                                    ' Uses the same per-cell method as the state rows, but filters
                                    ' by party code instead of state name.
                                    For n = 1 To .MSHFlexGrid1.get_Cols() - 2
                                        If P_RTYPE = 1 Then
                                            myads = Nothing
                                            myads = New ADODB.Recordset
                                            myads.Open("Select Sum(Sale.Gross) As Gross From Sale,Partydetail,Saletype Where Sale.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And Val(Sale.Pcode) = '" & pcode & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If myads.Fields("Gross").Value & "" <> "" Then
                                                gamount = myads.Fields("Gross").Value
                                            Else
                                                gamount = 0
                                            End If
                                            If Not IsNothing(myads) Then
                                                If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                                    myads.Close()
                                                End If
                                                myads = Nothing
                                            End If

                                        ElseIf P_RTYPE = 2 Then
                                            myads = Nothing
                                            myads = New ADODB.Recordset
                                            myads.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Partydetail,Saletype Where Transferout.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And Val(Transferout.Pcode) = '" & pcode & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If myads.Fields("Gross").Value & "" <> "" Then
                                                gamount = myads.Fields("Gross").Value
                                            Else
                                                gamount = 0
                                            End If
                                            If Not IsNothing(myads) Then
                                                If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                                    myads.Close()
                                                End If
                                                myads = Nothing
                                            End If
                                        ElseIf P_RTYPE = 3 Then
                                            myads = Nothing
                                            myads = New ADODB.Recordset
                                            myads.Open("Select Sum(Sale.Gross) As Gross From Sale,Partydetail,Saletype Where Sale.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And Val(Sale.Pcode) = '" & pcode & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If myads.Fields("Gross").Value & "" <> "" Then
                                                pcgross = myads.Fields("Gross").Value
                                            Else
                                                pcgross = 0
                                            End If
                                            If Not IsNothing(myads) Then
                                                If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                                    myads.Close()
                                                End If
                                                myads = Nothing
                                            End If

                                            myads = Nothing
                                            myads = New ADODB.Recordset
                                            myads.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Partydetail,Saletype Where Transferout.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And Val(Transferout.Pcode) = '" & pcode & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If myads.Fields("Gross").Value & "" <> "" Then
                                                Cashgross = myads.Fields("Gross").Value
                                            Else
                                                Cashgross = 0
                                            End If
                                            If Not IsNothing(myads) Then
                                                If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                                    myads.Close()
                                                End If
                                                myads = Nothing
                                            End If

                                            gamount = Val(pcgross) + Val(Cashgross) 'Only Pc, Cash PcPlus Cash amt

                                        End If
                                        Selections = ""
                                        myads = Nothing
                                        myads = New ADODB.Recordset
                                        ' Finds vouchers in the period with a Moneydetail line for
                                        ' this party under this sale type.
                                        sqlstr = "Select [Money].Mno As Mno From [Money],Moneydetail,Party,Partydetail,Saletype Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & .MSHFlexGrid1.get_TextMatrix(0, n) & "' And Val(Moneydetail.Pcode) = '" & pcode & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                                        myads.Open(sqlstr, cn, ADODB.CursorTypeEnum.adOpenStatic)
                                        Do While myads.EOF = False
                                            If Selections = "" Then
                                                Selections = "'" & myads.Fields("mno").Value & "'"
                                            Else
                                                Selections = Selections & ",'" & myads.Fields("mno").Value & "'"
                                            End If
                                            myads.MoveNext()
                                        Loop
                                        If Not IsNothing(myads) Then
                                            If myads.State = ADODB.ObjectStateEnum.adStateOpen Then
                                                myads.Close()
                                            End If
                                            myads = Nothing
                                        End If

                                        If LTrim(RTrim(Selections)) <> "" Then
                                            [type] = "'16','17'"
                                            myads = New ADODB.Recordset
                                            ' Applies the same paid rule: debit lines of those
                                            ' vouchers whose party account type is 16 or 17.
                                            myads.Open("Select Sum(Moneydetail.Dramount) As Paid From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mno In(" & Selections & ") And Moneydetail.Acctype = 'Dr' And Val(Party.accounttype) In (" & [type] & ")", cn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If myads.Fields("Paid").Value & "" <> "" Then
                                                TAmt = myads.Fields("Paid").Value
                                            Else
                                                TAmt = 0
                                            End If
                                            gamount = Val(gamount) - Val(TAmt)
                                            myads.Close()
                                        Else
                                            TAmt = 0
                                            gamount = Val(gamount) - Val(TAmt)
                                        End If
                                        .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(gamount), "########0.00"))
                                        ' Each cell feeds the party's row total and all four level
                                        ' accumulators at once, so the HQtr, area, state and grand
                                        ' totals stay in step.
                                        moncnt = Val(moncnt) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                        pmoncnt(n) = Val(pmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                        ppmoncnt(n) = Val(ppmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                        pgmoncnt(n) = Val(pgmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                        pcmoncnt(n) = Val(pcmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                    Next
                                    ' After the loop n is the TOTAL column, which receives the
                                    ' party's row total; that total is also added to every
                                    ' accumulator.
                                    .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(moncnt), "########0.00"))
                                    pmoncnt(n) = Val(pmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                    ppmoncnt(n) = Val(ppmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                    pgmoncnt(n) = Val(pgmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                    pcmoncnt(n) = Val(pcmoncnt(n)) + Val(.MSHFlexGrid1.get_TextMatrix(lRow, n))
                                    moncnt = 0
                                    stdcnt = stdcnt + 1
                                    myads5.MoveNext()
                                Loop

                            End If
                            If Not IsNothing(myads5) Then
                                If myads5.State = ADODB.ObjectStateEnum.adStateOpen Then
                                    myads5.Close()
                                End If
                                myads5 = Nothing
                            End If
                            ' An HQtr total row appears only when the HQtr printed at least two
                            ' parties.
                            If Val(stdcnt) > 1 Then
                                lRow = .MSHFlexGrid1.Rows                    'TOTAL WRITTEN POSITION
                                .MSHFlexGrid1.Rows = lRow + 1
                                .MSHFlexGrid1.set_TextMatrix(lRow, 0, "HQtr TOTAL : ")
                                .MSHFlexGrid1.Row = lRow
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                                    .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(ppmoncnt(n)), "########0.00"))
                                Next
                            End If

                            myads4.MoveNext()
                        Loop
                        If Not IsNothing(myads4) Then
                            If myads4.State = ADODB.ObjectStateEnum.adStateOpen Then
                                myads4.Close()
                            End If
                            myads4 = Nothing
                        End If
                        ' An area total appears only when at least two HQtrs in the area printed
                        ' parties.
                        If Val(MODtot) > 1 Then
                            lRow = .MSHFlexGrid1.Rows                    'TOTAL WRITTEN POSITION
                            .MSHFlexGrid1.Rows = lRow + 1
                            .MSHFlexGrid1.set_TextMatrix(lRow, 0, "AREA TOTAL : ")
                            .MSHFlexGrid1.Row = lRow
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                                .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(pgmoncnt(n)), "########0.00"))
                            Next
                        End If
                        myads3.MoveNext()
                    Loop
                    If Not IsNothing(myads3) Then
                        If myads3.State = ADODB.ObjectStateEnum.adStateOpen Then
                            myads3.Close()
                        End If
                        myads3 = Nothing
                    End If
                    ' A state total appears only when at least two areas printed, and its values
                    ' come from pcmoncnt.
                    If Val(stdtot) > 1 Then
                        lRow = .MSHFlexGrid1.Rows                    'TOTAL WRITTEN POSITION
                        .MSHFlexGrid1.Rows = lRow + 1
                        .MSHFlexGrid1.set_TextMatrix(lRow, 0, "STATE TOTAL : ")
                        .MSHFlexGrid1.Row = lRow
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                            .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(pcmoncnt(n)), "########0.00"))
                        Next
                    End If
                    ' A blank row separates each printed state from the next.
                    If stdval > 0 Then
                        lRow = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = lRow + 1
                    End If
                    myads1.MoveNext()

                Loop
                ' The grand total needs at least two printed states; pmoncnt holds the sum over
                ' every party row.
                If Val(SSR) > 1 Then
                    lRow = .MSHFlexGrid1.Rows                    'TOTAL WRITTEN POSITION
                    .MSHFlexGrid1.Rows = lRow + 1
                    .MSHFlexGrid1.set_TextMatrix(lRow, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = lRow
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    For n = 1 To .MSHFlexGrid1.get_Cols() - 1
                        .MSHFlexGrid1.set_TextMatrix(lRow, n, Format(Val(pmoncnt(n)), "########0.00"))
                    Next
                End If
            End If
            ' Adds one trailing blank row, then fixes row 0 as the header and moves the current
            ' cell to row 1, column 0.
            lRow = .MSHFlexGrid1.Rows           'data ENTRY POSITION
            .MSHFlexGrid1.Rows = lRow + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
        End With
        Call pmsCloseProcess(procno)
        ' Logs the form caption and at most the first 200 characters of the date label for the
        ' operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' Releases the connection and recordsets, then forces a garbage collection so the released
        ' ADO objects can be finalized.
        cn.Close()
        myads = Nothing
        myads5 = Nothing
        myads4 = Nothing
        myads3 = Nothing
        System.GC.Collect()

    End Sub

End Class
