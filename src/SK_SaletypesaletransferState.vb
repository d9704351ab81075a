' Builds a sale-type report into the caller's form grid, with sale and/or transfer-out gross
' summed per party sale type for the chosen states between two dates. The main routine first makes
' one grid column per sale type plus a TOTAL column. It then fills rows either as one line per
' state or as a State > Area > HQtr > Party hierarchy with subtotal rows. Every amount is written
' to the grid as formatted text and read back with Val to feed the running totals, so the grid
' text is the shared state between steps. The three helper functions prepare dates, text literals
' and the state-number list before they are joined into Jet SQL strings.
Imports ADODB
Imports System.Drawing
Imports System.Object
Partial Public Class PmsMGTReportNet4

    Public Sub SK_SaletypesaletransferState(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' From here on, every runtime error is ignored and execution continues with the next
        ' statement, so a failing query or field read does not stop the report from being drawn or
        ' logged.
        On Error Resume Next
        Dim pmserrlog As New clsPmsErrorLog
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        ' Both dates are placed between # delimiters in every query below, so any # already in the
        ' caller's text is removed first to leave exactly one pair around each date.
        p_Dt1 = JetDateText(p_Dt1)
        p_Dt2 = JetDateText(p_Dt2)
        Dim sql1222, sql1, p_sql, p_sql1 As String
        Dim lastcolcount, lastrowcount As Integer
        Dim olerecord As String
        Dim totgross As Double
        Dim tempgross_Sale, tempgross_Sale1, tempgross_Transfer1 As Double
        Dim distno, hqno, pcode As Double
        Dim ctr1, ctr2, ctr3, ctr4 As String
        ' Flags set to 5 once the Area (D_GCTR1) or HQtr (D_GCTR2) heading row has been written,
        ' and reset to 0 when a new area or district starts, so each heading appears at most once
        ' and only above rows that exist.
        Dim D_GCTR1, D_GCTR2, D_GCTR3, D_GCTR4 As Double
        Dim store As String
        Dim pid, p1 As Integer
        ' Per-column accumulators indexed by grid column: GTOTAL for the grand total across the
        ' whole call, DTOTAL for the current HQtr, DTOTAL2 for the current area and DTOTAL1 for
        ' the current state.
        Dim TOT_COL_GTOTAL(), TOT_COL_DTOTAL(), TOT_COL_DTOTAL1(), TOT_COL_DTOTAL2() As Object
        Dim D_GROSS As Double
        Dim TRDBTYPE1, TRDBTYPE2, MsF5break As String

        Dim AdorsReport As New ADODB.Recordset
        Dim adorstemp2 As New ADODB.Recordset
        Dim Adorstemp As New ADODB.Recordset
        Dim Adorstemp1 As New ADODB.Recordset
        Dim Adorstemp4 As New ADODB.Recordset

        ' A zero letterformat shows the form and later opens a progress window; any other value
        ' keeps the form hidden and skips the progress window.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "State Wise Sale / Transferout From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        myform.Text = "State Wise Sale/Transferout"
        With myform
            ' The column set is the union of sale types seen on either sales or transfers in the
            ' period, whatever P_RTYPE asks for, so under P_RTYPE 1 or 2 a column can hold only
            ' zeros.
            sql1222 = "Select Distinct Saletype.Saletype As Saletype From Sale,Party,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            sql1 = "Select Distinct Saletype.Saletype As Saletype From Transferout,Party,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
            p_sql = sql1222 & " Union " & sql1 & " Order By Saletype ASC"
            AdorsReport = Nothing
            AdorsReport = New ADODB.Recordset
            AdorsReport.Open(p_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
            olerecord = AdorsReport.RecordCount
            ' Rows = 2 keeps the header row plus one empty row 1, so the first data row is
            ' appended at index 2; column 0 holds the row labels.
            .MSHFlexGrid1.Clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(1)
            .MSHFlexGrid1.set_TextMatrix(0, 0, "STATE / AREA / HQtr / PARTY ")
            .MSHFlexGrid1.set_ColWidth(0, 3500)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_ColAlignment(0, 1)

            ' Each distinct sale type becomes one column, and its header text is what the later
            ' Sum queries read back with get_TextMatrix(0, p1) as their Saletype filter, so header
            ' text and column order must stay in step.
            Do While Not AdorsReport.EOF
                lastcolcount = .MSHFlexGrid1.get_Cols
                .MSHFlexGrid1.set_Cols(lastcolcount + 1)
                .MSHFlexGrid1.set_TextMatrix(0, lastcolcount, AdorsReport.Fields("Saletype").Value)
                .MSHFlexGrid1.set_ColWidth(lastcolcount, 1500)
                .MSHFlexGrid1.set_ColAlignment(lastcolcount, 7)
                .MSHFlexGrid1.set_ColAlignmentFixed(lastcolcount, 1)

                AdorsReport.MoveNext()
            Loop

            ' The TOTAL column is always appended last, so sale-type columns run from 1 to Cols-2
            ' and the total sits at Cols-1; with three sale types, Cols is 5 and TOTAL is column
            ' 4.
            lastcolcount = .MSHFlexGrid1.get_Cols
            .MSHFlexGrid1.set_Cols(lastcolcount + 1)
            .MSHFlexGrid1.set_TextMatrix(0, lastcolcount, "TOTAL : ")
            .MSHFlexGrid1.set_ColAlignment(lastcolcount, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(lastcolcount, 7)
            If olerecord > 1 Then
                .MSHFlexGrid1.set_ColWidth(lastcolcount, 1500)
            Else
                .MSHFlexGrid1.set_ColWidth(lastcolcount, 1500)
            End If

            ' The arrays are sized to the last column index, so indexes 1 to Cols-1 map one to one
            ' onto grid columns and index 0, the label column, is left unused.
            lastcolcount = .MSHFlexGrid1.get_Cols - 1
            ReDim TOT_COL_GTOTAL(lastcolcount)
            ReDim TOT_COL_DTOTAL1(lastcolcount)
            ReDim TOT_COL_DTOTAL(lastcolcount)
            ReDim TOT_COL_DTOTAL2(lastcolcount)

            If Not IsNothing(AdorsReport) Then
                If AdorsReport.State = 1 Then AdorsReport.Close()
                AdorsReport = Nothing
            End If

            ' States come from the caller's list, passed through SqlQuotedInList, and are
            ' processed in state-name order, which fixes the row order of the report.
            p_sql1 = "SELECT * FROM STATE WHERE STATE.STATENO IN (" & SqlQuotedInList(P_TPROD1) & ") ORDER BY STATENAME"
            Adorstemp4 = Nothing
            Adorstemp4 = New ADODB.Recordset
            Adorstemp4.Open(p_sql1, conn, ADODB.CursorTypeEnum.adOpenStatic)
            If letterformat = 0 Then
                MsF5break = "State Wise Sale / Transferout From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                pid = pmsSetProcess("Please Wait !!! Preparing Report.....", MsF5break)
            End If
            ' stype 1 gives one summary row per state, stype 2 gives the full hierarchy with
            ' subtotals, and any other value adds no data rows, leaving only the header and the
            ' trailing rows.
            If stype = 1 Then
                Do While Not Adorstemp4.EOF
                    TRDBTYPE1 = "Select Sale.Gross As Gross From Sale,Party,District,Area,State Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    TRDBTYPE2 = "Select Transferout.Gross As Gross From Transferout,Party,District,Area,State Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                    ' Only whether this query returns any row matters (the row count test below),
                    ' so Union dropping repeated gross values has no effect on which states
                    ' appear.
                    sql1 = TRDBTYPE1 & " Union " & TRDBTYPE2 & ""
                    If P_RTYPE = 1 Then
                        AdorsReport = Nothing
                        AdorsReport = New ADODB.Recordset
                        AdorsReport.Open(TRDBTYPE1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    ElseIf P_RTYPE = 2 Then
                        AdorsReport = Nothing
                        AdorsReport = New ADODB.Recordset
                        AdorsReport.Open(TRDBTYPE2, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    ElseIf P_RTYPE = 3 Then
                        AdorsReport = Nothing
                        AdorsReport = New ADODB.Recordset
                        AdorsReport.Open(sql1, conn, ADODB.CursorTypeEnum.adOpenStatic)
                    End If
                    ' A state gets a row only when it has at least one sale or transfer, per
                    ' P_RTYPE, in the period; otherwise it is skipped and not counted in totgross.
                    olerecord = AdorsReport.RecordCount
                    If olerecord > 0 Then
                        lastrowcount = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = lastrowcount + 1
                        .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, Adorstemp4.Fields("statename").Value)
                        .MSHFlexGrid1.Row = lastrowcount
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        For p1 = 1 To .MSHFlexGrid1.get_Cols - 2
                            ' Closes the recordset left over from the previous column, or from the
                            ' existence check when p1 is 1, before a new one is opened in the same
                            ' variable.
                            If Not IsNothing(AdorsReport) Then
                                If AdorsReport.State = 1 Then AdorsReport.Close()
                                AdorsReport = Nothing
                            End If
                            If P_RTYPE = 1 Then
                                AdorsReport = Nothing
                                AdorsReport = New ADODB.Recordset
                                AdorsReport.Open("Select Sum(Sale.Gross) As Gross From Sale,Party,District,Area,State,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                ' Sum over no matching rows gives a Null field, whose ToString is
                                ' empty, so a sale type with no activity is shown as 0.
                                If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                    tempgross_Sale = AdorsReport.Fields("Gross").Value
                                Else
                                    tempgross_Sale = 0
                                End If

                            ElseIf P_RTYPE = 2 Then
                                AdorsReport = Nothing
                                AdorsReport = New ADODB.Recordset
                                AdorsReport.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Party,District,Area,State,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                    tempgross_Sale = AdorsReport.Fields("Gross").Value
                                Else
                                    tempgross_Sale = 0
                                End If

                            ElseIf P_RTYPE = 3 Then
                                AdorsReport = Nothing
                                AdorsReport = New ADODB.Recordset
                                ' For P_RTYPE 3 the sale sum and the transfer sum are fetched by
                                ' two separate queries and added, rather than summed over a union.
                                AdorsReport.Open("Select Sum(Sale.Gross) As Gross From Sale,Party,District,Area,State,Partydetail,Saletype Where Sale.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                    tempgross_Sale1 = AdorsReport.Fields("Gross").Value
                                Else
                                    tempgross_Sale1 = 0
                                End If

                                If Not IsNothing(AdorsReport) Then
                                    If AdorsReport.State = 1 Then AdorsReport.Close()
                                    AdorsReport = Nothing
                                End If

                                AdorsReport = Nothing
                                AdorsReport = New ADODB.Recordset
                                AdorsReport.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Party,District,Area,State,Partydetail,Saletype Where Transferout.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                    tempgross_Transfer1 = AdorsReport.Fields("Gross").Value
                                Else
                                    tempgross_Transfer1 = 0
                                End If
                                ' Example: a sale sum of 100 and a transfer sum of 25.5 give 125.5
                                ' in the cell.
                                tempgross_Sale = Val(tempgross_Sale1) + Val(tempgross_Transfer1)
                            End If
                            ' The row total and the column total are built from the formatted cell
                            ' text, not from tempgross_Sale, so they add rounded two-decimal
                            ' values; a raw 10.006 is written as 10.01 and adds 10.01. The format
                            ' has no thousands grouping, which lets Val read the text back in
                            ' full.
                            .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(tempgross_Sale), "########0.00"))
                            D_GROSS = Val(D_GROSS) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                            TOT_COL_GTOTAL(p1) = Val(TOT_COL_GTOTAL(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                        Next p1
                        ' When the For loop ends, p1 is one past its last value, that is Cols-1,
                        ' the TOTAL column; with Cols of 5 the loop runs 1 to 3 and exits with p1
                        ' = 4.
                        .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(D_GROSS), "########0.00"))
                        ' The grand-total slot of the TOTAL column collects the sum of all state
                        ' row totals.
                        TOT_COL_GTOTAL(p1) = Val(TOT_COL_GTOTAL(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                        D_GROSS = 0
                        ' totgross counts the state rows written; it is never reset in this
                        ' branch, so it gates the grand total below.
                        totgross = totgross + 1
                    End If
                    If Not IsNothing(AdorsReport) Then
                        If AdorsReport.State = 1 Then AdorsReport.Close()
                        AdorsReport = Nothing
                    End If
                    Adorstemp4.MoveNext()
                Loop
                ' A grand total is only added when at least two state rows were written; the first
                ' added row stays empty as a spacer and the total goes on the second.
                If totgross > 1 Then
                    lastrowcount = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = lastrowcount + 1
                    lastrowcount = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = lastrowcount + 1
                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = lastrowcount
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    ' This loop runs through Cols-1, so the TOTAL column is included in the
                    ' grand-total row.
                    For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(TOT_COL_GTOTAL(p1)), "########0.00"))

                    Next p1

                End If
            ElseIf stype = 2 Then
                Do While Not Adorstemp4.EOF
                    ' ctr1 marks whether this state's heading is written yet, and ctr2 counts
                    ' areas of this state that produced output; both are held as text and read
                    ' through Val.
                    ctr1 = 0
                    ctr2 = 0
                    ctr3 = 0
                    ctr4 = 0
                    totgross = 0
                    ' All three lower-level accumulators start at zero for each state;
                    ' TOT_COL_GTOTAL is left alone so it keeps running across states.
                    For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                        TOT_COL_DTOTAL1(p1) = 0
                        TOT_COL_DTOTAL(p1) = 0
                        TOT_COL_DTOTAL2(p1) = 0
                    Next p1

                    Adorstemp1 = Nothing
                    Adorstemp1 = New ADODB.Recordset
                    ' Areas are matched to the current state by state name through the join, not
                    ' by state number.
                    Adorstemp1.Open("Select Area.Areaname As GArea,Area.Areano As Areano From Area INNER JOIN State on Area.Stateno = State.Stateno Where State.Statename = '" & SqlText(Adorstemp4.Fields("statename").Value) & "'", conn, ADODB.CursorTypeEnum.adOpenStatic)

                    Do While Not Adorstemp1.EOF
                        ' ctr3 counts districts (HQtrs) in this area that produced party rows; it
                        ' decides whether an AREA TOTAL row is added.
                        ctr3 = 0
                        ctr4 = 0
                        totgross = 0
                        distno = Adorstemp1.Fields("Areano").Value
                        For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                            TOT_COL_DTOTAL(p1) = 0
                            TOT_COL_DTOTAL2(p1) = 0
                        Next p1
                        D_GCTR1 = 0
                        Adorstemp = Nothing
                        Adorstemp = New ADODB.Recordset
                        ' distno holds the current area number, and the districts of that area are
                        ' taken from District by comparing Val(Areano) with it.
                        Adorstemp.Open("Select * From District Where Val(Areano) = '" & distno & "'", conn, ADODB.CursorTypeEnum.adOpenStatic)
                        Do While Not Adorstemp.EOF
                            ctr4 = 0
                            ' The HQtr accumulator and the party counter restart for every
                            ' district so the HQtr TOTAL row covers only this district's parties.
                            totgross = 0
                            For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                                TOT_COL_DTOTAL(p1) = 0
                            Next p1
                            ' hqno holds the district number and is matched against
                            ' Party.Partydistrict to find the parties of this HQtr.
                            hqno = Adorstemp.Fields("Districtno").Value
                            D_GCTR2 = 0

                            ' The party list depends on P_RTYPE: parties with sales, parties with
                            ' transfers, or both. In case 3, Union removes duplicates so a party
                            ' with both kinds of documents appears once, ordered by its name
                            ' alias.
                            If P_RTYPE = 1 Then
                                p_sql = "Select Distinct Party.Pname As Party , Party.Pcode As Pcode  From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & hqno & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Party.Pname ASC"
                            ElseIf P_RTYPE = 2 Then
                                p_sql = "Select Distinct Party.Pname As Party ,Party.Pcode As Pcode  From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & hqno & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Party.Pname ASC"
                            ElseIf P_RTYPE = 3 Then
                                p_sql1 = "Select Distinct Party.Pname As Party ,Party.Pcode As Pcode From Sale INNER JOIN Party On Sale.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & hqno & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                                p_sql = "Select Distinct Party.Pname As Party ,Party.Pcode As Pcode  From Transferout INNER JOIN Party On Transferout.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & hqno & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                                p_sql = p_sql1 & " Union " & p_sql & " Order By Party ASC"

                            End If

                            adorstemp2 = Nothing
                            adorstemp2 = New ADODB.Recordset
                            adorstemp2.Open(p_sql, conn, ADODB.CursorTypeEnum.adOpenStatic)
                            olerecord = adorstemp2.RecordCount
                            ' Headings and party rows are produced only for districts that have at
                            ' least one party with documents in the period, so empty areas and
                            ' districts leave no heading.
                            If olerecord > 0 Then
                                totgross = 0
                                D_GCTR3 = 0
                                D_GCTR4 = 0
                                ' The state heading is written once, just before the first
                                ' district of the state that has parties, and is shaded yellow;
                                ' store counts states that produced output and gates the grand
                                ' total.
                                If ctr1 = 0 Then
                                    lastrowcount = .MSHFlexGrid1.Rows
                                    .MSHFlexGrid1.Rows = lastrowcount + 1
                                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "State : " & Adorstemp4.Fields("statename").Value)
                                    .MSHFlexGrid1.Row = lastrowcount
                                    .MSHFlexGrid1.Col = 0
                                    .MSHFlexGrid1.CellBackColor = Color.Yellow
                                    ctr1 = 5
                                    store = store + 1

                                End If
                                ' The area heading is written once per area, before its first
                                ' district with parties; ctr2 then counts this area toward the
                                ' state's area count.
                                If D_GCTR1 = 0 Then
                                    lastrowcount = .MSHFlexGrid1.Rows
                                    .MSHFlexGrid1.Rows = lastrowcount + 1
                                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "Area : " & Adorstemp1.Fields("GArea").Value)
                                    .MSHFlexGrid1.Row = lastrowcount
                                    .MSHFlexGrid1.Col = 0
                                    .MSHFlexGrid1.CellFontBold = True
                                    D_GCTR1 = 5
                                    ctr2 = ctr2 + 1
                                End If
                                ' The HQtr heading is written once per district with parties, and
                                ' ctr3 counts it toward the area's HQtr count.
                                If D_GCTR2 = 0 Then
                                    lastrowcount = .MSHFlexGrid1.Rows
                                    .MSHFlexGrid1.Rows = lastrowcount + 1
                                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "HQtr : " & Adorstemp.Fields("Districtname").Value)
                                    .MSHFlexGrid1.Row = lastrowcount
                                    .MSHFlexGrid1.Col = 0
                                    .MSHFlexGrid1.CellFontBold = True
                                    D_GCTR2 = 5
                                    ctr3 = ctr3 + 1
                                End If
                                Do While Not adorstemp2.EOF
                                    lastrowcount = .MSHFlexGrid1.Rows
                                    .MSHFlexGrid1.Rows = lastrowcount + 1
                                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, adorstemp2.Fields("Party").Value)

                                    pcode = adorstemp2.Fields("Pcode").Value
                                    ' For each sale-type column, the party's gross is summed by
                                    ' party code and by the sale type taken from the column
                                    ' header.
                                    For p1 = 1 To .MSHFlexGrid1.get_Cols - 2
                                        If P_RTYPE = 1 Then
                                            AdorsReport = Nothing
                                            AdorsReport = New ADODB.Recordset
                                            AdorsReport.Open("Select Sum(Sale.Gross) As Gross From Sale,Partydetail,Saletype Where Sale.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And Val(Sale.Pcode) = '" & pcode & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                                tempgross_Sale = AdorsReport.Fields("Gross").Value
                                            Else
                                                tempgross_Sale = 0
                                            End If
                                            ' This recordset is closed here, right after its value
                                            ' is read, because the party loop does not close it at
                                            ' the start of the next column.
                                            If Not IsNothing(AdorsReport) Then
                                                If AdorsReport.State = 1 Then AdorsReport.Close()
                                                AdorsReport = Nothing
                                            End If

                                        ElseIf P_RTYPE = 2 Then
                                            AdorsReport = Nothing
                                            AdorsReport = New ADODB.Recordset
                                            AdorsReport.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Partydetail,Saletype Where Transferout.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And Val(Transferout.Pcode) = '" & pcode & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                                tempgross_Sale = AdorsReport.Fields("Gross").Value
                                            Else
                                                tempgross_Sale = 0
                                            End If

                                            If Not IsNothing(AdorsReport) Then
                                                If AdorsReport.State = 1 Then AdorsReport.Close()
                                                AdorsReport = Nothing
                                            End If

                                        ElseIf P_RTYPE = 3 Then
                                            AdorsReport = Nothing
                                            AdorsReport = New ADODB.Recordset
                                            AdorsReport.Open("Select Sum(Sale.Gross) As Gross From Sale,Partydetail,Saletype Where Sale.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And Val(Sale.Pcode) = '" & pcode & "' And Sale.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                                tempgross_Sale1 = AdorsReport.Fields("Gross").Value
                                            Else
                                                tempgross_Sale1 = 0
                                            End If

                                            If Not IsNothing(AdorsReport) Then
                                                If AdorsReport.State = 1 Then AdorsReport.Close()
                                                AdorsReport = Nothing
                                            End If
                                            AdorsReport = Nothing
                                            AdorsReport = New ADODB.Recordset
                                            AdorsReport.Open("Select Sum(Transferout.Gross) As Gross From Transferout,Partydetail,Saletype Where Transferout.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & SqlText(.MSHFlexGrid1.get_TextMatrix(0, p1)) & "' And Val(Transferout.Pcode) = '" & pcode & "' And Transferout.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", conn, ADODB.CursorTypeEnum.adOpenStatic)
                                            If Not AdorsReport.Fields("Gross").Value.ToString = "" Then
                                                tempgross_Transfer1 = AdorsReport.Fields("Gross").Value
                                            Else
                                                tempgross_Transfer1 = 0
                                            End If


                                            If Not IsNothing(AdorsReport) Then
                                                If AdorsReport.State = 1 Then AdorsReport.Close()
                                                AdorsReport = Nothing
                                            End If

                                            tempgross_Sale = Val(tempgross_Sale1) + Val(tempgross_Transfer1)


                                        End If

                                        ' The cell text is read back and added to five totals at
                                        ' once: the party row total D_GROSS, the grand total, the
                                        ' HQtr total, the area total and the state total for the
                                        ' column.
                                        .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(tempgross_Sale), "########0.00"))
                                        D_GROSS = Val(D_GROSS) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                        TOT_COL_GTOTAL(p1) = Val(TOT_COL_GTOTAL(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                        TOT_COL_DTOTAL(p1) = Val(TOT_COL_DTOTAL(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                        TOT_COL_DTOTAL2(p1) = Val(TOT_COL_DTOTAL2(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                        TOT_COL_DTOTAL1(p1) = Val(TOT_COL_DTOTAL1(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))

                                    Next p1
                                    ' After the loop p1 equals Cols-1, so the party's row total
                                    ' goes into the TOTAL column and is rolled into all four level
                                    ' totals there as well.
                                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(D_GROSS), "########0.00"))
                                    TOT_COL_GTOTAL(p1) = Val(TOT_COL_GTOTAL(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                    TOT_COL_DTOTAL(p1) = Val(TOT_COL_DTOTAL(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                    TOT_COL_DTOTAL2(p1) = Val(TOT_COL_DTOTAL2(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                    TOT_COL_DTOTAL1(p1) = Val(TOT_COL_DTOTAL1(p1)) + Val(.MSHFlexGrid1.get_TextMatrix(lastrowcount, p1))
                                    D_GROSS = 0
                                    ' totgross counts party rows in the current district; it was
                                    ' reset at the start of the district.
                                    totgross = totgross + 1
                                    adorstemp2.MoveNext()
                                Loop
                            End If
                            If Not IsNothing(adorstemp2) Then
                                If adorstemp2.State = 1 Then adorstemp2.Close()
                                adorstemp2 = Nothing
                            End If

                            ' An HQtr TOTAL row is added only when the district has two or more
                            ' party rows; with a single party that party's row already shows the
                            ' same figures.
                            If Val(totgross) > 1 Then
                                lastrowcount = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = lastrowcount + 1
                                .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "HQtr TOTAL : ")
                                .MSHFlexGrid1.Row = lastrowcount
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                                    myform.MSHFlexGrid1.Row = lastrowcount
                                    myform.MSHFlexGrid1.Col = p1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(TOT_COL_DTOTAL(p1)), "########0.00"))
                                Next p1
                            End If
                            ' One empty row is appended after every district processed, including
                            ' districts with no parties.
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1

                            Adorstemp.MoveNext()
                        Loop

                        If Not IsNothing(Adorstemp) Then
                            If Adorstemp.State = 1 Then Adorstemp.Close()
                            Adorstemp = Nothing
                        End If

                        ' An AREA TOTAL row is added only when two or more districts of the area
                        ' produced rows, and every cell of that row is shaded yellow.
                        If Val(ctr3) > 1 Then
                            lastrowcount = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = lastrowcount + 1
                            myform.MSHFlexGrid1.Row = lastrowcount
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "AREA TOTAL : ")
                            .MSHFlexGrid1.Row = lastrowcount
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                                myform.MSHFlexGrid1.Row = lastrowcount
                                myform.MSHFlexGrid1.Col = p1
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(TOT_COL_DTOTAL2(p1)), "########0.00"))
                            Next p1
                        End If
                        Adorstemp1.MoveNext()
                    Loop
                    If Not IsNothing(Adorstemp1) Then
                        If Adorstemp1.State = 1 Then Adorstemp1.Close()
                        Adorstemp1 = Nothing
                    End If

                    ' A STATE TOTAL row is added only when two or more areas of the state produced
                    ' rows.
                    If Val(ctr2) > 1 Then

                        lastrowcount = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = lastrowcount + 1
                        .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "STATE TOTAL : ")
                        .MSHFlexGrid1.Row = lastrowcount
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                            .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(TOT_COL_DTOTAL1(p1)), "########0.00"))
                        Next p1
                    End If
                    If ctr1 > 0 Then
                        lastrowcount = .MSHFlexGrid1.Rows
                    End If
                    Adorstemp4.MoveNext()
                Loop
                If Not IsNothing(Adorstemp4) Then
                    If Adorstemp4.State = 1 Then Adorstemp4.Close()
                    Adorstemp4 = Nothing
                End If
                ' The grand total is added only when two or more states produced output; unlike
                ' the stype 1 branch, no spacer row is inserted before it.
                If Val(store) > 1 Then
                    lastrowcount = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = lastrowcount + 1
                    .MSHFlexGrid1.set_TextMatrix(lastrowcount, 0, "GRAND TOTAL : ")
                    .MSHFlexGrid1.Row = lastrowcount
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellFontBold = True
                    For p1 = 1 To .MSHFlexGrid1.get_Cols - 1
                        .MSHFlexGrid1.set_TextMatrix(lastrowcount, p1, Format(Val(TOT_COL_GTOTAL(p1)), "########0.00"))
                    Next p1
                End If
            End If
            ' One trailing empty row is added, row 0 is made the fixed header, and the current
            ' cell is moved back to row 1, column 0.
            lastrowcount = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = lastrowcount + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            pmsCloseProcess(pid)
            ' The log entry records the form title and at most the first 200 characters of the
            ' heading label text.
            WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        End With
        ' The connection is closed and every recordset reference is released before a garbage
        ' collection is run.
        conn.Close()
        AdorsReport = Nothing
        adorstemp2 = Nothing
        Adorstemp = Nothing
        Adorstemp1 = Nothing
        Adorstemp4 = Nothing
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Converts the value to text and doubles each single quote so it can sit inside a '...'
    ''' literal in the SQL; a value A'B becomes A''B, and Nothing becomes empty text.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Nothing is returned as is; otherwise every # is removed, so a date passed already wrapped in
    ''' # ends up with only the pair the queries add.
    ''' </summary>
    Private Function JetDateText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("#", "")
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into the body of an SQL IN clause. Each item is trimmed and
    ''' then kept bare if it parses as a number under the invariant culture, for example ' 12 '
    ''' becomes 12; any other item is quoted with its quotes doubled, so ABC becomes 'ABC'.
    ''' </summary>
    Private Function SqlQuotedInList(ByVal values As Object) As String
        Dim items() As String = Convert.ToString(values).Split(","c)
        Dim number As Double
        For i As Integer = 0 To items.Length - 1
            Dim item As String = items(i).Trim()
            ' An item already wrapped in single quotes is unwrapped, its doubled quotes are
            ' collapsed and then all quotes are doubled again before rewrapping, so 'A''B' and
            ' 'A'B' both come out as 'A''B'.
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                items(i) = "'" & item.Substring(1, item.Length - 2).Replace("''", "'").Replace("'", "''") & "'"
            ElseIf Double.TryParse(item, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, number) Then
                items(i) = item
            Else
                items(i) = "'" & item.Replace("'", "''") & "'"
            End If
        Next
        ' Items keep their input order and are rejoined with commas; empty input still yields one
        ' quoted empty item, so the IN clause is never empty.
        Return String.Join(",", items)
    End Function

End Class
