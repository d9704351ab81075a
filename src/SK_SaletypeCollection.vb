Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Fills the form's grid with collection amounts split by sale type. There is one column for
    ''' each sale type that has credited money in the date range, plus a final total column. With
    ''' stype 1 the grid has one row per state; with stype 2 it nests state, area, headquarters and
    ''' party rows, with subtotals. Each cell takes the voucher numbers (Mno) that match its sale
    ''' type and its state or party, then sums the debit amounts on those vouchers. Four arrays, one
    ''' per level (grand, state, area, headquarters), keep running column totals while rows are
    ''' added. After filling the grid it shows the form, closes the progress window and writes a
    ''' user-log entry.
    ''' </summary>
    Public Sub SK_SaletypeCollection(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal stype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors are skipped rather than raised, so a failed query or grid call lets the next step
        ' run on whatever state was left behind.
        On Error Resume Next
        Dim pmsErrLog As New clsPmsErrorLog
        Dim Conn As New ADODB.Connection
        Conn.Open(constring)
        Dim SqlStr As String
        Dim j As Integer
        Dim Area_Pcnt As Integer
        Dim Dramount As String
        Dim Dr_Tot_Amt As String, Dr_Pcnt As Double
        Dim Cr_Tot_Amt As Double, Cr_Pcnt As String
        Dim Openbal As Double
        Dim Openbaltotal As Double
        Dim Dr_balance, Cr_balance As Double
        Dim i, Areano As String
        Dim Tbl_Cnt As String
        Dim Srlref As String
        Dim MNo As String
        Dim m As Integer
        Dim nom As String
        Dim sod1 As Double
        Dim salevalue As String
        Dim salevalue1 As String
        Dim Lineval As Integer
        Dim Dramount1, Tdramount() As Object, Tcramount() As Object, Tstateamount() As Object
        Dim Prod As String
        Dim lcol, ccol As Integer
        Dim Dramount5 As String, Tot_dramount() As Object
        Dim Headercnt, Areacnt As Double
        Dim ssino As Double
        Dim CDiscount2, CCOMMqty, CTradediscount, CSchemeeffected, Dramount2, DISCOUNTQTY As Double
        Dim ADODReport4, ADODReport, ADODReport1, ADODReport2, ADODReport3 As New ADODB.Recordset
        Dim myform1 As Object
        Dim Stat As String
        Dim ai1 As Integer
        Dim F_Pcode As Double
        Dim OPartno As Double
        Dim Pcnt_Acc_bal As Double
        Dim pbarTitle As String
        Dim pbar As Integer
        Dim ds As DataSet
        Dim dt As DataTable
        Dim dr As DataRow

        Dim dscol As DataColumn

        myform1 = myform

        ' The # delimited literals mean p_Dt1 and p_Dt2 must already be text the database reads as
        ' dates. Only sale types of parties with a positive credit in the range become columns,
        ' sorted by name.
        SqlStr = "Select Distinct Saletype.Saletype As Saletype From moneydetail,Party,Partydetail,Saletype Where moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Val(Moneydetail.Cramount) > '0' and moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Saletype.Saletype ASC"
        ADODReport = Nothing
        ADODReport = New ADODB.Recordset
        ADODReport.Open(SqlStr, Conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The static cursor makes RecordCount give the real number of sale types found.
        Tbl_Cnt = ADODReport.RecordCount

        ' Column 0 is the label column. Setting Rows to 2 leaves row 1 empty under the header, and
        ' every data row is appended after it.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "STATE / AREA / HQtr / PARTY")
        myform.MSHFlexGrid1.set_ColWidth(0, 3500)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        ' Each sale type adds one column whose header is the sale type name. Later queries read
        ' that header back with get_TextMatrix(0, lcol) to filter, so the header text must stay
        ' equal to Saletype.Saletype.
        Do While Not ADODReport.EOF

            j = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(j + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, j, ADODReport.Fields("Saletype").Value)
            myform.MSHFlexGrid1.set_ColWidth(j, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(j, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
            ADODReport.MoveNext()
        Loop
        ' The total column is always appended last. For example, three sale types give column 0
        ' for labels, columns 1 to 3 for sale types and column 4 for the total, so Cols is 5.
        j = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(j + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, j, "TOTAL : ")
        If Tbl_Cnt > 1 Then
            myform.MSHFlexGrid1.set_ColWidth(j, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(j, 1500)
        End If
        myform.MSHFlexGrid1.set_ColAlignment(j, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(j, 7)
        ' j is the index of the total column. Each accumulator is sized 0 to j, so every sale type
        ' column and the total column has a slot; slot 0 is not used.
        j = myform.MSHFlexGrid1.get_Cols() - 1
        ReDim Tdramount(j)
        ReDim Tstateamount(j)
        ReDim Tcramount(j)
        ReDim Tot_dramount(j)
        If IsNothing(ADODReport) Then
        Else
            If ADODReport.State = 1 Then
                ADODReport.Close()
            End If
            ADODReport = Nothing
        End If

        ' P_TPROD1 is placed as it stands inside IN (...), so it must be a comma list of state
        ' numbers. Only states with a positive credit in the range are returned.
        SqlStr = "Select Distinct State.Statename As Statename From moneydetail ,Party,District,Area,State Where moneydetail.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(Moneydetail.Cramount) > '0' And moneydetail.mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# AND STATE.STATENO IN (" & P_TPROD1 & ") Order By State.Statename ASC"
        ADODReport2 = Nothing
        ADODReport2 = New ADODB.Recordset
        ADODReport2.Open(SqlStr, Conn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The progress window appears only for letterformat 0; otherwise pbar stays 0 and is still
        ' passed to pmsCloseProcess at the end.
        If letterformat = 0 Then
            pbarTitle = "Sale Type Collection From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
            pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", pbarTitle)
        End If
        ' stype picks the layout. Any value other than 1 or 2 leaves only the header row and the
        ' empty row 1.
        If stype = 1 Then

            Do While Not ADODReport2.EOF
                Stat = ADODReport2.Fields("Statename").Value

                ' This first query only checks whether the state has any money voucher in the
                ' range. A state with none gets no row at all.
                SqlStr = "Select [Money].Mno As Mno From [Money],Moneydetail,Party,District,Area,State Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And State.Statename = '" & Replace(Stat, "'", "''") & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#"
                ADODReport = Nothing
                ADODReport = New ADODB.Recordset
                ADODReport.Open(SqlStr, Conn, ADODB.CursorTypeEnum.adOpenStatic)
                Tbl_Cnt = ADODReport.RecordCount
                If Tbl_Cnt > 0 Then
                    m = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = m + 1
                    myform.MSHFlexGrid1.set_TextMatrix(m, 0, ADODReport2.Fields("STATENAME").Value)
                    myform.MSHFlexGrid1.Row = m
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    ' ccol stops one short of the total column, so the cell loop fills only sale
                    ' type columns. With Cols at 5, ccol is 3.
                    ccol = myform.MSHFlexGrid1.get_Cols() - 2
                    For lcol = 1 To ccol
                        MNo = ""
                        If IsNothing(ADODReport) Then
                        Else
                            If ADODReport.State = 1 Then
                                ADODReport.Close()
                            End If
                            ADODReport = Nothing
                        End If
                        ADODReport = Nothing
                        ADODReport = New ADODB.Recordset
                        ' The voucher numbers are gathered for this cell's sale type and state.
                        ' Quotes in both names are doubled so they can sit inside the SQL
                        ' literals.
                        ADODReport.Open("Select [Money].Mno As Mno From [Money],Moneydetail,Party,District,Area,State,Partydetail,Saletype Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Party.Partydistrict = District.districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Saletype.Saletype = '" & Replace(myform.MSHFlexGrid1.get_TextMatrix(0, lcol), "'", "''") & "' And State.Statename = '" & Replace(ADODReport2.Fields("STATENAME").Value & "", "'", "''") & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Conn, ADODB.CursorTypeEnum.adOpenStatic)
                        ' The voucher numbers are built into a quoted comma list, such as
                        ' 'A1','A2', ready for the IN clause below.
                        Do While Not ADODReport.EOF
                            If MNo = "" Then
                                MNo = "'" & Replace(ADODReport.Fields("mno").Value & "", "'", "''") & "'"
                            Else
                                MNo = MNo & ",'" & Replace(ADODReport.Fields("mno").Value & "", "'", "''") & "'"
                            End If
                            ADODReport.MoveNext()
                        Loop
                        Openbal = 0
                        If MNo <> "" Then

                            If IsNothing(ADODReport) Then
                            Else
                                If ADODReport.State = 1 Then
                                    ADODReport.Close()
                                End If
                                ADODReport = Nothing
                            End If
                            ' Dr_Tot_Amt is the list of account type values that
                            ' Val(Party.accounttype) must match for a debit line to count.
                            Dr_Tot_Amt = "'16','17'"
                            ADODReport = Nothing
                            ADODReport = New ADODB.Recordset
                            ' The sum covers the Dr lines of the gathered vouchers. The party
                            ' checked here is the one on each debit line, which is not the
                            ' credited party that picked the vouchers.
                            ADODReport.Open("Select Sum(Moneydetail.Dramount) As Paid From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mno In(" & MNo & ") And Moneydetail.Acctype = 'Dr' And Val(Party.accounttype) In (" & Dr_Tot_Amt & ")", Conn, ADODB.CursorTypeEnum.adOpenStatic)
                            ' A blank sum, as when no debit line qualifies, leaves the cell at 0.
                            If ADODReport.Fields("Paid").Value <> "" Then
                                Openbal = ADODReport.Fields("Paid").Value
                            Else
                                Openbal = 0
                            End If
                        End If
                        ' The cell is written with two decimals. The row and column totals then
                        ' read the formatted text back, so they add the rounded values.
                        myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Openbal), "########0.00"))
                        Openbaltotal = Val(Openbaltotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                        Tdramount(lcol) = Val(Tdramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                    Next lcol
                    ' After the For loop, lcol is ccol + 1, the total column, so the row total is
                    ' written there and added into the grand total slot for that column.
                    myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Openbaltotal), "########0.00"))
                    Tdramount(lcol) = Val(Tdramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                    Openbaltotal = 0
                    Areacnt = Areacnt + 1
                End If
                If Not IsNothing(ADODReport) Then
                    If ADODReport.State = 1 Then
                        ADODReport.Close()
                    End If
                    ADODReport = Nothing
                End If

                ADODReport2.MoveNext()
            Loop
            ' A grand total row appears only when more than one state produced a row. Two rows are
            ' added, and the label goes in the second one, leaving a blank row above it.
            If Areacnt > 1 Then
                m = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = m + 1
                m = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = m + 1

                myform.MSHFlexGrid1.set_TextMatrix(m, 0, "GRAND TOTAL : ")
                myform.MSHFlexGrid1.Row = m
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True

                ' This loop runs to Cols - 1, so the grand total row also covers the total column.
                For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                    myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Tdramount(lcol)), "########0.00"))
                Next lcol
            End If
        ElseIf stype = 2 Then
            ' Inside each state, salevalue1 flags that the state header has been written and
            ' salevalue counts areas with data. Across all states, Dr_Pcnt counts the states that
            ' produced data.
            Do While Not ADODReport2.EOF
                salevalue1 = 0
                salevalue = 0
                nom = 0
                Srlref = 0
                Areacnt = 0
                ' The state, area and headquarters accumulators start at zero for every state;
                ' Tdramount keeps adding across all states.
                For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                    Tstateamount(lcol) = 0
                    Tcramount(lcol) = 0
                    Tot_dramount(lcol) = 0
                Next lcol
                ADODReport3 = Nothing
                ADODReport3 = New ADODB.Recordset
                ADODReport3.Open("Select Area.Areaname As GArea,Area.Areano As Areano From Area INNER JOIN State on Area.Stateno = State.Stateno Where State.Statename = '" & Replace(ADODReport2.Fields("STATENAME").Value & "", "'", "''") & "'", Conn, ADODB.CursorTypeEnum.adOpenStatic)
                Do While Not ADODReport3.EOF
                    ' nom counts headquarters shown in this area and starts at zero for each area.
                    nom = 0
                    Srlref = 0
                    Areacnt = 0
                    Areano = ADODReport3.Fields("Areano").Value
                    ' Area and headquarters totals are cleared for each area, but the state total
                    ' keeps adding.
                    For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                        Tcramount(lcol) = 0
                        Tot_dramount(lcol) = 0
                    Next lcol
                    ' Cr_Pcnt flags that the area header has been written. It is reset here so
                    ' each area gets its header once.
                    Cr_Pcnt = 0
                    ADODReport1 = Nothing
                    ADODReport1 = New ADODB.Recordset
                    ' Each row of this recordset is one headquarters (a District row) in the area.
                    ADODReport1.Open("Select * From District Where Val(Areano) = '" & Replace(Areano, "'", "''") & "'", Conn, ADODB.CursorTypeEnum.adOpenStatic)
                    Do While Not ADODReport1.EOF
                        Srlref = 0
                        Areacnt = 0
                        ' Only the headquarters total is cleared per headquarters, and
                        ' Pcnt_Acc_bal acts as the flag for its header.
                        For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                            Tcramount(lcol) = 0
                        Next lcol
                        OPartno = ADODReport1.Fields("Districtno").Value
                        Pcnt_Acc_bal = 0

                        ' These are the parties of this headquarters with a positive credit in the
                        ' range. Val on Partydistrict lets the number compare with OPartno.
                        SqlStr = "Select Distinct Party.Pname As Party , Party.Pcode As Pcode  From moneydetail INNER JOIN Party On moneydetail.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & OPartno & "' And moneydetail.mdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And val(moneydetail.Cramount) > '0' Order By Party.Pname ASC"
                        ADODReport4 = Nothing
                        ADODReport4 = New ADODB.Recordset
                        ADODReport4.Open(SqlStr, Conn, ADODB.CursorTypeEnum.adOpenStatic)
                        Tbl_Cnt = ADODReport4.RecordCount

                        ' The headers are written only when this headquarters has parties, so
                        ' areas and states with no qualifying party never appear. The state header
                        ' is shown in yellow; the area and headquarters headers are bold.
                        If Tbl_Cnt > 0 Then
                            Areacnt = 0
                            Headercnt = 0
                            Prod = 0
                            If salevalue1 = 0 Then
                                m = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = m + 1
                                myform.MSHFlexGrid1.set_TextMatrix(m, 0, "State : " & ADODReport2.Fields("STATENAME").Value)
                                myform.MSHFlexGrid1.Row = m
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                                salevalue1 = 5
                                Dr_Pcnt = Dr_Pcnt + 1
                            End If
                            If Cr_Pcnt = 0 Then
                                m = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = m + 1
                                myform.MSHFlexGrid1.set_TextMatrix(m, 0, "Area :  " & ADODReport3.Fields("GArea").Value)
                                myform.MSHFlexGrid1.Row = m
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellFontBold = True
                                Cr_Pcnt = 5
                                salevalue = salevalue + 1
                            End If
                            If Pcnt_Acc_bal = 0 Then
                                m = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = m + 1
                                myform.MSHFlexGrid1.set_TextMatrix(m, 0, "HQtr : " & ADODReport1.Fields("Districtname").Value)
                                myform.MSHFlexGrid1.Row = m
                                myform.MSHFlexGrid1.Col = 0
                                myform.MSHFlexGrid1.CellFontBold = True
                                Pcnt_Acc_bal = 5
                                nom = nom + 1
                            End If
                            ' Each party gets one row, and its cells use the same two-step voucher
                            ' lookup as the state rows.
                            Do While Not ADODReport4.EOF
                                m = myform.MSHFlexGrid1.Rows
                                myform.MSHFlexGrid1.Rows = m + 1
                                myform.MSHFlexGrid1.set_TextMatrix(m, 0, ADODReport4.Fields("Party").Value)
                                F_Pcode = ADODReport4.Fields("PCODE").Value
                                ccol = myform.MSHFlexGrid1.get_Cols() - 2
                                For lcol = 1 To ccol
                                    MNo = ""
                                    ADODReport = Nothing
                                    ADODReport = New ADODB.Recordset
                                    ' Vouchers are matched to the party through
                                    ' Val(Moneydetail.Pcode) against its numeric code, and to the
                                    ' sale type through the column header.
                                    ADODReport.Open("Select [Money].Mno As Mno From [Money],Moneydetail,Party,Partydetail,Saletype Where [Money].Mno = Moneydetail.Mno And Moneydetail.Pcode = Party.Pcode And Party.Pcode = Partydetail.Pcode And Partydetail.Saletype = Saletype.Sno And Saletype.Saletype = '" & Replace(myform.MSHFlexGrid1.get_TextMatrix(0, lcol), "'", "''") & "' And Val(Moneydetail.Pcode) = '" & F_Pcode & "' And [Money].Mdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "#", Conn, ADODB.CursorTypeEnum.adOpenStatic)
                                    Do While Not ADODReport.EOF
                                        If MNo = "" Then
                                            MNo = "'" & Replace(ADODReport.Fields("mno").Value & "", "'", "''") & "'"
                                        Else
                                            MNo = MNo & ",'" & Replace(ADODReport.Fields("mno").Value & "", "'", "''") & "'"
                                        End If
                                        ADODReport.MoveNext()
                                    Loop
                                    If Not IsNothing(ADODReport) Then
                                        If ADODReport.State = 1 Then
                                            ADODReport.Close()
                                        End If
                                        ADODReport = Nothing
                                    End If
                                    Openbal = 0
                                    If LTrim(RTrim(MNo)) <> "" Then
                                        Dr_Tot_Amt = "'16','17'"
                                        ADODReport = Nothing
                                        ADODReport = New ADODB.Recordset
                                        ADODReport.Open("Select Sum(Moneydetail.Dramount) As Paid From Moneydetail INNER JOIN Party On Moneydetail.Pcode = Party.Pcode Where Moneydetail.mno In(" & MNo & ") And Moneydetail.Acctype = 'Dr' And Val(Party.accounttype) In (" & Dr_Tot_Amt & ")", Conn, ADODB.CursorTypeEnum.adOpenStatic)
                                        If ADODReport.Fields("Paid").Value <> "" Then
                                            Openbal = ADODReport.Fields("Paid").Value
                                        Else
                                            Openbal = 0
                                        End If
                                        If Not IsNothing(ADODReport) Then
                                            If ADODReport.State = 1 Then
                                                ADODReport.Close()
                                            End If
                                            ADODReport = Nothing
                                        End If
                                    End If
                                    myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Openbal), "########0.00"))
                                    Openbaltotal = Val(Openbaltotal) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                    ' Every cell is added to four running totals at once: grand
                                    ' (Tdramount), headquarters (Tcramount), area (Tot_dramount)
                                    ' and state (Tstateamount).
                                    Tdramount(lcol) = Val(Tdramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                    Tcramount(lcol) = Val(Tcramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                    Tot_dramount(lcol) = Val(Tot_dramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                    Tstateamount(lcol) = Val(Tstateamount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                Next lcol
                                ' Again lcol has run one past ccol to the total column. The
                                ' party's row total goes there and into all four totals for that
                                ' column.
                                myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Openbaltotal), "########0.00"))
                                Tdramount(lcol) = Val(Tdramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                Tcramount(lcol) = Val(Tcramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                Tot_dramount(lcol) = Val(Tot_dramount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                Tstateamount(lcol) = Val(Tstateamount(lcol)) + Val(myform.MSHFlexGrid1.get_TextMatrix(m, lcol))
                                Openbaltotal = 0
                                ' Areacnt counts the parties listed under the current
                                ' headquarters.
                                Areacnt = Areacnt + 1
                                ADODReport4.MoveNext()
                            Loop
                        End If
                        If Not IsNothing(ADODReport4) Then
                            If ADODReport4.State = 1 Then
                                ADODReport4.Close()
                            End If
                            ADODReport4 = Nothing
                        End If
                        ' A headquarters total row is added only when more than one party was
                        ' listed, since one party's row already equals the total.
                        If Val(Areacnt) > 1 Then
                            m = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = m + 1

                            myform.MSHFlexGrid1.set_TextMatrix(m, 0, "HQtr TOTAL : ")
                            myform.MSHFlexGrid1.Row = m
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                                myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Tcramount(lcol)), "########0.00"))
                            Next lcol
                        End If
                        ADODReport1.MoveNext()
                    Loop
                    ' A blank row is added after each area's headquarters. It is added even when
                    ' the area printed nothing.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    If Not IsNothing(ADODReport1) Then
                        If ADODReport1.State = 1 Then
                            ADODReport1.Close()
                        End If
                        ADODReport1 = Nothing
                    End If
                    ' The area total, in yellow, appears only when the area showed more than one
                    ' headquarters.
                    If Val(nom) > 1 Then
                        m = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = m + 1
                        myform.MSHFlexGrid1.Row = m
                        myform.MSHFlexGrid1.Col = 0
                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        myform.MSHFlexGrid1.set_TextMatrix(m, 0, "AREA TOTAL : ")

                        For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1

                            myform.MSHFlexGrid1.Row = m
                            myform.MSHFlexGrid1.Col = lcol
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Tot_dramount(lcol)), "########0.00"))

                        Next lcol
                    End If
                    ADODReport3.MoveNext()
                Loop
                If Not IsNothing(ADODReport3) Then
                    If ADODReport3.State = 1 Then
                        ADODReport3.Close()
                    End If
                    ADODReport3 = Nothing
                End If
                ' The state total appears only when the state showed more than one area.
                If Val(salevalue) > 1 Then
                    m = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = m + 1
                    myform.MSHFlexGrid1.set_TextMatrix(m, 0, "STATE TOTAL : ")
                    myform.MSHFlexGrid1.Row = m
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                        myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Tstateamount(lcol)), "########0.00"))
                    Next lcol

                End If
                ' Each state that printed rows is followed by a blank row.
                If salevalue1 > 0 Then
                    m = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = m + 1

                End If
                ADODReport2.MoveNext()
            Loop
            ' The grand total appears only when more than one state printed rows. It reads the
            ' same Tdramount array as the stype 1 layout.
            If Val(Dr_Pcnt) > 1 Then
                m = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = m + 1

                myform.MSHFlexGrid1.set_TextMatrix(m, 0, "GRAND TOTAL : ")
                myform.MSHFlexGrid1.Row = m
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                For lcol = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                    myform.MSHFlexGrid1.set_TextMatrix(m, lcol, Format(Val(Tdramount(lcol)), "########0.00"))
                Next lcol
            End If
        End If

        ' Selecting row 1 and keeping one fixed row holds the sale type header in place while the
        ' grid scrolls.
        m = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = m
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.fixedrows = 1
        ' Label3 is set to bold, keeping the current font face and size, and its caption repeats
        ' the dates as dd/MM/yy.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Sale Type Collection From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "Sale Type Collection"
        myform.Show()

        myform1 = Nothing

        ' The progress window is closed before logging. The log gets the form title and at most
        ' the first 200 characters of the caption.
        pmsCloseProcess(pbar)
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        Conn.Close()
        ADODReport = Nothing
        ADODReport4 = Nothing
        ADODReport1 = Nothing
        ADODReport3 = Nothing
        ADODReport2 = Nothing
        ' A garbage collection is forced after the connection is closed and every recordset
        ' reference is cleared.
        System.GC.Collect()

    End Sub

End Class
