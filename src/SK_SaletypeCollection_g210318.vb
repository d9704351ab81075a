Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds the sale-type collection report in the given form's grid for the period p_Dt1 to
    ''' p_Dt2, and then shows the form. Those two strings must be MM/dd/yyyy because they go into
    ''' #...# date literals. There is one column per sale type that has a positive credit in the
    ''' period, then a TOTAL column. Rows are laid out in one of two ways: one per chosen state when
    ''' stype is 1, or a State, Area, HQR and party breakdown when stype is 2. For each cell the
    ''' code gathers the matching [Money].Mno values into a quoted list and sums the Dr amounts of
    ''' those entries whose party account type is listed in tstr. The arrays itotal, jtotal, ktotal
    ''' and ltotal hold running grand, district, area and state totals per column. P_TPROD1 is a
    ''' comma list of state numbers placed unquoted into an IN clause.
    ''' </summary>
    Public Sub SK_SaletypeCollection_g210318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal stype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim Mrs As New ADODB.Recordset
        Dim Lrs As New ADODB.Recordset
        Dim Irs As New ADODB.Recordset
        Dim Hrs As New ADODB.Recordset
        Dim Prs As New ADODB.Recordset
        Dim BCnn As New ADODB.Connection
        BCnn.Open(constring)
        ADOStrcnn = constring
        Dim rptfrm As Object
        Dim Msql As Object, Lsql As Object, Psql As Object, partypd As Object
        Dim gtotal As Object, gtotalcount As Object, dplamt As Object
        Dim gtotal1 As Object, gtotal2 As Object, SclSum As Object, SbtSum As Object
        Dim Mslno As Object
        Dim Mcols As Object
        Dim x As Object
        Dim ctlop As Integer, found As Object, Ctlcop As Object
        Dim tstr As Object, Astr As Object, Astr1 As Object
        Dim asno As Object, dsno As Object, csno As Object
        Dim itotal() As Object, jtotal() As Object, ktotal() As Object, ltotal() As Object
        rptfrm = myform
        ' After the reset, row 0 is the header and row 1 stays empty, so every data row is
        ' appended from row 2 onward.
        rptfrm.MSHFlexGrid1.Clear()
        rptfrm.MSHFlexGrid1.Rows = 2
        rptfrm.MSHFlexGrid1.set_Cols(1)

        rptfrm.MSHFlexGrid1.set_TextMatrix(0, 0, "STATE NAME")
        rptfrm.MSHFlexGrid1.set_ColWidth(0, 3000)

        ' In flex grid alignment settings, 1 is left-centre and 7 (used for the amount columns) is
        ' right-centre.
        rptfrm.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        rptfrm.MSHFlexGrid1.set_ColAlignment(0, 1)

        ' Each distinct sale type becomes a header column, in alphabetical order, so a column's
        ' index is fixed by this query's order.
        Msql = "Select Distinct Saletype.Saletype As Saletype From moneydetail,Party,Partydetail,Saletype Where moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Val(Moneydetail.Cramount) > '0' and moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Saletype.Saletype ASC"
        Mrs.Open(Msql, BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' The static cursor gives a real RecordCount here, which is the number of sale-type
        ' columns; Mslno is reused later for other counts.
        Mslno = Mrs.RecordCount
        Do Until Mrs.EOF = True
            Mcols = rptfrm.MSHFlexGrid1.get_Cols()
            rptfrm.MSHFlexGrid1.set_Cols(Mcols + 1)

            rptfrm.MSHFlexGrid1.set_TextMatrix(0, Mcols, Mrs.Fields("Saletype").Value)
            rptfrm.MSHFlexGrid1.set_ColWidth(Mcols, 1500)
            rptfrm.MSHFlexGrid1.set_ColAlignment(Mcols, 7)
            Mrs.MoveNext()
        Loop

        ' The TOTAL column is always the last one, and the loops below rely on that position.
        Mcols = rptfrm.MSHFlexGrid1.get_Cols()
        rptfrm.MSHFlexGrid1.set_Cols(Mcols + 1)

        rptfrm.MSHFlexGrid1.set_TextMatrix(0, Mcols, "TOTAL")
        ' With one sale type or none, TOTAL would only repeat the single column, so it gets width
        ' 1 and is effectively hidden.
        If Mslno > 1 Then
            rptfrm.MSHFlexGrid1.set_ColWidth(Mcols, 1500)
        Else
            rptfrm.MSHFlexGrid1.set_ColWidth(Mcols, 1)
        End If
        rptfrm.MSHFlexGrid1.set_ColAlignment(Mcols, 7)
        ' Mcols becomes the last column index, so each total array has a slot for every column
        ' including TOTAL; with 3 sale types the columns are 0 to 4 and the arrays are 0 to 4.
        Mcols = rptfrm.MSHFlexGrid1.get_Cols() - 1
        ReDim itotal(Mcols)
        ReDim ltotal(Mcols)
        ReDim jtotal(Mcols)
        ReDim ktotal(Mcols)
        Mrs.Close()
        Lrs = New ADODB.Recordset
        ' States are limited to those whose numbers are in P_TPROD1 and that have a positive
        ' credit in the period, in alphabetical order.
        Lsql = "Select Distinct State.Statename As Statename From moneydetail ,Party,District,Area,State Where moneydetail.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(Moneydetail.Cramount) > '0' " & _
               "And moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND STATE.STATENO IN (" & P_TPROD1 & ") Order By State.Statename ASC"
        Lrs.Open(Lsql, BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Only 1 (summary) and 2 (detail) build rows; any other value leaves just the header and
        ' the trailing blank row.
        If stype = 1 Then

            Do While Not Lrs.EOF
                ' Checks whether the state has any money entry in the period at all; a state with
                ' none gets no row.
                Mrs.Open("Select [Money].Mno As Mno From [Money],Moneydetail,Party,District,Area,State Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And State.Statename = '" & Replace(Lrs.Fields("Statename").Value & "", "'", "''") & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Mslno = Mrs.RecordCount
                If Mslno > 0 Then
                    ' Mcols is reused here as the index of the row being appended.
                    Mcols = rptfrm.MSHFlexGrid1.Rows
                    rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                    rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, Lrs.Fields("STATENAME").Value)
                    rptfrm.MSHFlexGrid1.Row = Mcols

                    rptfrm.MSHFlexGrid1.Col = 0
                    rptfrm.MSHFlexGrid1.CellFontBold = True
                    ' The loop runs to Cols-2 so it covers the sale-type columns but skips TOTAL;
                    ' when it finishes, ctlop equals Cols-1, which is the TOTAL column used just
                    ' after the loop. With 5 columns, ctlop runs 1 to 3 and ends at 4.
                    For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 2
                        x = ""
                        Mrs.Close()
                        ' Picks every money number for this sale type (taken from the header text)
                        ' and this state within the period; quotes are doubled so names containing
                        ' an apostrophe stay valid SQL.
                        Mrs.Open("Select [Money].Mno As Mno From [Money],Moneydetail,Party,District,Area,State,Partydetail,Saletype Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & Replace(rptfrm.MSHFlexGrid1.get_TextMatrix(0, ctlop) & "", "'", "''") & "' And State.Statename = '" & Replace(Lrs.Fields("STATENAME").Value & "", "'", "''") & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        Do While Not Mrs.EOF
                            If x = "" Then
                                ' x becomes a quoted comma list such as '12','15' and is used
                                ' directly in the IN clause below.
                                x = "'" & Mrs.Fields("mno").Value & "'"
                            Else
                                x = x & ",'" & Mrs.Fields("mno").Value & "'"
                            End If
                            Mrs.MoveNext()
                        Loop
                        ' A cell with no matching money numbers shows 0.00 without running the sum
                        ' query.
                        dplamt = 0
                        If x <> "" Then
                            Mrs.Close()
                            tstr = "'16','17'"
                            ' Totals the Dr side of those money entries, counting only parties
                            ' whose accounttype is one of the values in tstr.
                            Mrs.Open("Select Sum(Moneydetail.Dramount) As Paid From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mno In(" & x & ") And Moneydetail.Acctype = 'Dr' And Val(Party.accounttype) In (" & tstr & ")", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                            If Mrs.Fields("Paid").Value <> "" Then
                                dplamt = Mrs.Fields("Paid").Value
                            Else
                                dplamt = 0
                            End If
                        End If

                        ' Totals are added from the formatted cell text, so row and column sums
                        ' match the two-decimal figures shown.
                        rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(dplamt), "########0.00"))
                        gtotal = Val(gtotal) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                        itotal(ctlop) = Val(itotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                    Next
                    ' The TOTAL cell uses the ctlop value left by the loop, and itotal gets this
                    ' value too so the grand total row can fill the TOTAL column.
                    rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(gtotal), "########0.00"))
                    itotal(ctlop) = Val(itotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                    ' gtotal must be reset here because it carries the row sum across sale types;
                    ' gtotalcount counts the state rows written.
                    gtotal = 0
                    gtotalcount = gtotalcount + 1
                End If
                Mrs.Close()
                Lrs.MoveNext()
            Loop
            ' A grand total appears only when there are at least two state rows. Two rows are
            ' added and the label goes in the second, so a blank spacer sits above it: with Rows
            ' at 5, row 5 is left blank and GRAND TOTAL goes in row 6.
            If gtotalcount > 1 Then
                Mcols = rptfrm.MSHFlexGrid1.Rows
                rptfrm.MSHFlexGrid1.Rows = Mcols + 1
                Mcols = rptfrm.MSHFlexGrid1.Rows
                rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "GRAND TOTAL")
                rptfrm.MSHFlexGrid1.Row = Mcols

                rptfrm.MSHFlexGrid1.Col = 0
                rptfrm.MSHFlexGrid1.CellFontBold = True

                ' This loop runs to Cols-1, so unlike the per-cell loops it also fills TOTAL.
                For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                    rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(itotal(ctlop)), "########0.00"))
                Next
            End If
        ElseIf stype = 2 Then
            Do While Not Lrs.EOF
                ' Each state starts with its header flag, its area and district counters and its
                ' state, area and district totals cleared; itotal is never reset, so it
                ' accumulates across all states.
                found = 0
                asno = 0
                csno = 0
                dsno = 0
                gtotalcount = 0
                For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                    ltotal(ctlop) = 0
                    jtotal(ctlop) = 0
                    ktotal(ctlop) = 0
                Next

                ' Every area of the state is read, whether or not it has credits; areas without
                ' any qualifying party produce no rows.
                Irs.Open("Select Area.Areaname As GArea,Area.Areano As Areano From Area INNER JOIN State on Area.Stateno = State.Stateno Where State.Statename = '" & Replace(Lrs.Fields("STATENAME").Value & "", "'", "''") & "'", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                Do Until Irs.EOF = True
                    csno = 0
                    dsno = 0
                    gtotalcount = 0
                    gtotal1 = Irs.Fields("Areano").Value
                    For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                        jtotal(ctlop) = 0
                        ktotal(ctlop) = 0
                    Next
                    Astr1 = 0
                    ' Districts are matched to the area by number; each district is one HQR group
                    ' in the output.
                    Hrs.Open("Select * From District Where Val(Areano) = '" & gtotal1 & "'", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                    Do While Not Hrs.EOF
                        ' dsno and gtotalcount are reset for each district, and jtotal holds only
                        ' this district's column sums.
                        dsno = 0
                        gtotalcount = 0
                        For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                            jtotal(ctlop) = 0
                        Next
                        gtotal2 = Hrs.Fields("Districtno").Value
                        Astr = 0
                        ' Lists the district's parties that have a positive credit in the period,
                        ' in alphabetical order; only these parties become rows.
                        Psql = "Select Distinct Party.Pname As Party , Party.Pcode As Pcode  From moneydetail INNER JOIN Party On moneydetail.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & gtotal2 & "' And moneydetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And val(moneydetail.Cramount) > '0' Order By Party.Pname ASC"
                        Prs.Open(Psql, BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        Mslno = Prs.RecordCount
                        If Mslno > 0 Then
                            gtotalcount = 0
                            SclSum = 0
                            SbtSum = 0
                            ' The state header is written once, on the first district that has
                            ' parties, so states with no such parties leave no trace; Ctlcop
                            ' counts the states that were shown.
                            If found = 0 Then
                                Mcols = rptfrm.MSHFlexGrid1.Rows
                                rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "State" & Lrs.Fields("STATENAME").Value)
                                rptfrm.MSHFlexGrid1.Row = Mcols

                                rptfrm.MSHFlexGrid1.Col = 0
                                rptfrm.MSHFlexGrid1.CellBackColor = Color.Yellow
                                found = 5
                                Ctlcop = Ctlcop + 1
                            End If
                            ' The area header is written once per area, on its first district with
                            ' parties; asno counts such areas for the STATE TOTAL check.
                            If Astr1 = 0 Then
                                Mcols = rptfrm.MSHFlexGrid1.Rows
                                rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "Area " & Irs.Fields("GArea").Value)

                                rptfrm.MSHFlexGrid1.Row = Mcols
                                rptfrm.MSHFlexGrid1.Col = 0
                                rptfrm.MSHFlexGrid1.CellFontBold = True

                                Astr1 = 5
                                asno = asno + 1
                            End If

                            ' Writes the district header; csno counts the districts in this area
                            ' that have parties, for the AREA TOTAL check.
                            If Astr = 0 Then
                                Mcols = rptfrm.MSHFlexGrid1.Rows
                                rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "HQR" & Hrs.Fields("Districtname").Value)

                                rptfrm.MSHFlexGrid1.Row = Mcols
                                rptfrm.MSHFlexGrid1.Col = 0
                                rptfrm.MSHFlexGrid1.CellFontBold = True

                                Astr = 5
                                csno = csno + 1
                            End If

                            Do While Not Prs.EOF
                                Mcols = rptfrm.MSHFlexGrid1.Rows
                                rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, Prs.Fields("Party").Value)

                                partypd = Prs.Fields("PCODE").Value
                                ' This loop covers the same sale-type columns as the summary
                                ' branch, and ctlop again ends on the TOTAL column.
                                For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 2
                                    x = ""
                                    ' Money numbers are chosen by party code and sale type rather
                                    ' than by state, because the party already fixes the place.
                                    Mrs.Open("Select [Money].Mno As Mno From [Money],Moneydetail,Party,Partydetail,Saletype Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & Replace(rptfrm.MSHFlexGrid1.get_TextMatrix(0, ctlop) & "", "'", "''") & "' And Val(Moneydetail.Pcode) = '" & partypd & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                    Do While Not Mrs.EOF
                                        If x = "" Then
                                            x = "'" & Mrs.Fields("mno").Value & "'"
                                        Else
                                            x = x & ",'" & Mrs.Fields("mno").Value & "'"
                                        End If
                                        Mrs.MoveNext()
                                    Loop
                                    Mrs.Close()
                                    dplamt = 0
                                    ' x is trimmed before the test, so a list that is only blanks
                                    ' also counts as empty and the cell shows 0.00.
                                    If LTrim(RTrim(x)) <> "" Then
                                        tstr = "'16','17'"
                                        Mrs.Open("Select Sum(Moneydetail.Dramount) As Paid From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mno In(" & x & ") And Moneydetail.Acctype = 'Dr' And Val(Party.accounttype) In (" & tstr & ")", BCnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                                        If Mrs.Fields("Paid").Value <> "" Then
                                            dplamt = Mrs.Fields("Paid").Value
                                        Else
                                            dplamt = 0
                                        End If
                                        Mrs.Close()
                                    End If

                                    rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(dplamt), "########0.00"))
                                    gtotal = Val(gtotal) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                    itotal(ctlop) = Val(itotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                    ' Each cell feeds four totals at once: grand (itotal),
                                    ' district (jtotal), area (ktotal) and state (ltotal).
                                    jtotal(ctlop) = Val(jtotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                    ktotal(ctlop) = Val(ktotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                    ltotal(ctlop) = Val(ltotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                Next
                                ' The party's row total goes into TOTAL and is added to all four
                                ' totals, so every subtotal row also fills its TOTAL column.
                                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(gtotal), "########0.00"))
                                itotal(ctlop) = Val(itotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                jtotal(ctlop) = Val(jtotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                ktotal(ctlop) = Val(ktotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                ltotal(ctlop) = Val(ltotal(ctlop)) + Val(rptfrm.MSHFlexGrid1.get_TextMatrix(Mcols, ctlop))
                                gtotal = 0
                                ' gtotalcount counts the parties in this district for the HQR
                                ' TOTAL check.
                                gtotalcount = gtotalcount + 1
                                Prs.MoveNext()
                            Loop
                        End If
                        Prs.Close()
                        ' A district with a single party gets no HQR TOTAL, because that party's
                        ' row already equals it.
                        If Val(gtotalcount) > 1 Then
                            Mcols = rptfrm.MSHFlexGrid1.Rows
                            rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                            rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "HQR TOTAL")
                            rptfrm.MSHFlexGrid1.Row = Mcols
                            rptfrm.MSHFlexGrid1.Col = 0
                            rptfrm.MSHFlexGrid1.CellFontBold = True

                            For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(jtotal(ctlop)), "########0.00"))
                            Next
                        End If
                        Hrs.MoveNext()
                    Loop
                    Hrs.Close()
                    ' AREA TOTAL appears only when at least two districts in the area had parties;
                    ' ktotal is cleared per area, so it covers only this area.
                    If Val(csno) > 1 Then
                        Mcols = rptfrm.MSHFlexGrid1.Rows
                        rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                        rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "AREA TOTAL")
                        rptfrm.MSHFlexGrid1.Row = Mcols
                        rptfrm.MSHFlexGrid1.Col = 0
                        rptfrm.MSHFlexGrid1.CellFontBold = True

                        For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                            rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(ktotal(ctlop)), "########0.00"))
                        Next
                    End If
                    Irs.MoveNext()
                Loop
                Irs.Close()
                ' STATE TOTAL appears only when at least two areas in the state had parties.
                If Val(asno) > 1 Then
                    Mcols = rptfrm.MSHFlexGrid1.Rows
                    rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                    rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "STATE TOTAL")
                    rptfrm.MSHFlexGrid1.Row = Mcols
                    rptfrm.MSHFlexGrid1.Col = 0
                    rptfrm.MSHFlexGrid1.CellFontBold = True

                    For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                        rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(ltotal(ctlop)), "########0.00"))
                    Next
                End If

                ' A blank row separates each state that printed anything from the next one.
                If found > 0 Then
                    Mcols = rptfrm.MSHFlexGrid1.Rows
                    rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                End If
                Lrs.MoveNext()
            Loop
            ' The grand total needs at least two states shown; with one state, its own totals
            ' already cover everything.
            If Val(Ctlcop) > 1 Then
                Mcols = rptfrm.MSHFlexGrid1.Rows
                rptfrm.MSHFlexGrid1.Rows = Mcols + 1

                rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, 0, "GRAND TOTAL")
                rptfrm.MSHFlexGrid1.Row = Mcols

                rptfrm.MSHFlexGrid1.Col = 0
                rptfrm.MSHFlexGrid1.CellFontBold = True
                For ctlop = 1 To rptfrm.MSHFlexGrid1.get_Cols() - 1
                    rptfrm.MSHFlexGrid1.set_TextMatrix(Mcols, ctlop, Format(Val(itotal(ctlop)), "########0.00"))
                Next
            End If
        End If
        ' A blank row is always added at the end, and the current cell is moved back to row 1,
        ' column 0.
        Mcols = rptfrm.MSHFlexGrid1.Rows
        rptfrm.MSHFlexGrid1.Rows = Mcols + 1
        rptfrm.MSHFlexGrid1.Row = 1
        rptfrm.MSHFlexGrid1.Col = 0

        rptfrm.Label3.Font = New Font(rptfrm.Label3.Font.name.ToString, rptfrm.Label3.Font.size, FontStyle.Bold)
        ' The caption shows dd/MM/yy dates from cdt1 and cdt2, not the MM/dd/yyyy strings used in
        ' the queries.
        rptfrm.Label3.Text = "Sale Type Collection From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        rptfrm.Text = "Sale Type Collection"
        rptfrm.Show()
        ' The form variable is released only after Show, and then any open recordset and the
        ' connection are closed.
        rptfrm = Nothing
        If Lrs.State = ADODB.ObjectStateEnum.adStateOpen Then Lrs.Close()
        If BCnn.State = ADODB.ObjectStateEnum.adStateOpen Then BCnn.Close()
Exitproc:
        Exit Sub
Errsub:
        MsgBox(Err.Description & " " & Err.Number)
        Resume Next
    End Sub
End Class
