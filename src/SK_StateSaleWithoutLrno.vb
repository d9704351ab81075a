Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds an on-screen grid of sale and transfer-out invoices in a date range whose LR number
    ''' is null or blank, grouped by state, then area, then headquarters, with subtotals at each
    ''' level and a grand total. States come from the comma-separated state numbers in P_TPROD1, and
    ''' P_RTYPE picks the source: 1 for Sale, 2 for Transferout, 3 for both. Three nested recordsets
    ''' drive the work: gBooks3 walks the states, gBooks2 walks each state's areas, and gBooks holds
    ''' that area's invoices. Grid rows are appended as the loops run. A progress dialog runs
    ''' alongside, and a user-log entry is written at the end.
    ''' </summary>
    Sub SK_StateSaleWithoutLrno(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is passed over and execution continues with the next one, so a bad
        ' query or field read does not stop the report.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim mycn As New ADODB.Connection
        mycn.Open(constring)
        Dim mysql, myheader1, myheader2 As String
        Dim myState, myArea, myStateGross, myStateCases As String
        Dim myHeadquater, myPrevHqr, myBillNo, myInvType, myInvNo As String
        Dim RowCnt, StateRecCnt, HqRowCnt, SaleRecCnt, HqCnt As Integer
        Dim dblArea, dblState, dblHqrRec As Double
        Dim SqlCasesWR, SqlCasesWslr, SqlCasesTrnf, Sqlcasestrnfwslr, mySQL2 As String
        Dim pmsMessageRowCnt As Integer

        Dim gBooks As New ADODB.Recordset
        Dim gBooks2 As New ADODB.Recordset
        Dim gBooks3 As New ADODB.Recordset

        Dim dblCases As Double
        Dim dblAreaCases As Double
        Dim dblGrandCases As Double

        Dim dblGross As Double
        Dim dblAreaGross As Double
        Dim dblGrandGross As Double

        Dim mystateTOtal As Double

        ' A letterformat of 0 shows the form and, further down, drives the progress dialog. Any
        ' other value hides the form and skips the dialog entirely.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        ' The caption shows the period as dd/MM/yy. The SQL below uses the caller's p_Dt1 and
        ' p_Dt2 strings instead, so the displayed dates and the queried dates come from different
        ' parameters.
        myform.Label3.Text = " State Wise / Bill Wise Report for Not Having LR No Lr Date from : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        myform.Text = "State Wise / Bill Wise Report for Not Having LR No Lr Date"

        With myform
            ' Setting Rows to 2 leaves row 0 as the header and row 1 as a blank spacer. Every
            ' later row is appended at the index equal to the current Rows count, starting at 2.
            .mshflexgrid1.clear()
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.Cols = 11

            .MSHFlexGrid1.TextMatrix(0, 0) = "STATE / AREA / HQtr / INV NO"
            .MSHFlexGrid1.ColWidth(0) = 3500
            .MSHFlexGrid1.ColAlignmentFixed(0) = 1
            .MSHFlexGrid1.ColAlignment(0) = 1

            .MSHFlexGrid1.TextMatrix(0, 1) = "INV DATE"
            .MSHFlexGrid1.ColWidth(1) = 1200
            .MSHFlexGrid1.ColAlignmentFixed(1) = 1
            .MSHFlexGrid1.ColAlignment(1) = 1

            .MSHFlexGrid1.TextMatrix(0, 2) = "PARTY NAME"
            .MSHFlexGrid1.ColWidth(2) = 3000
            .MSHFlexGrid1.ColAlignmentFixed(2) = 1
            .MSHFlexGrid1.ColAlignment(2) = 1

            .MSHFlexGrid1.TextMatrix(0, 3) = "CITY"
            .MSHFlexGrid1.ColWidth(3) = 2000
            .MSHFlexGrid1.ColAlignmentFixed(3) = 1
            .MSHFlexGrid1.ColAlignment(3) = 1

            .MSHFlexGrid1.TextMatrix(0, 4) = "CHALLAN NO"
            .MSHFlexGrid1.ColWidth(4) = 2000
            ' Columns 4, 6 and 10 use alignment value 7, while the other columns use 1.
            .MSHFlexGrid1.ColAlignmentFixed(4) = 7
            .MSHFlexGrid1.ColAlignment(4) = 7

            .MSHFlexGrid1.TextMatrix(0, 5) = "CH DATE"
            .MSHFlexGrid1.ColWidth(5) = 1200
            .MSHFlexGrid1.ColAlignmentFixed(5) = 1
            .MSHFlexGrid1.ColAlignment(5) = 1

            .MSHFlexGrid1.TextMatrix(0, 6) = "CASES"
            .MSHFlexGrid1.ColWidth(6) = 1000
            .MSHFlexGrid1.ColAlignmentFixed(6) = 7
            .MSHFlexGrid1.ColAlignment(6) = 7

            .MSHFlexGrid1.TextMatrix(0, 7) = "ROAD PERMIT"
            .MSHFlexGrid1.ColWidth(7) = 2000
            .MSHFlexGrid1.ColAlignmentFixed(7) = 1
            .MSHFlexGrid1.ColAlignment(7) = 1

            .MSHFlexGrid1.TextMatrix(0, 8) = "TRANSPORT"
            .MSHFlexGrid1.ColWidth(8) = 2000
            .MSHFlexGrid1.ColAlignmentFixed(8) = 1
            .MSHFlexGrid1.ColAlignment(8) = 1

            .MSHFlexGrid1.TextMatrix(0, 9) = "PVT MARK"
            .MSHFlexGrid1.ColWidth(9) = 2000
            .MSHFlexGrid1.ColAlignmentFixed(9) = 1
            .MSHFlexGrid1.ColAlignment(9) = 1

            .MSHFlexGrid1.TextMatrix(0, 10) = "GROSS"
            .MSHFlexGrid1.ColWidth(10) = 1500
            .MSHFlexGrid1.ColAlignmentFixed(10) = 7
            .MSHFlexGrid1.ColAlignment(10) = 7

            ' P_TPROD1 is placed straight inside the IN list, so it must already be a
            ' comma-separated list of state numbers such as "4,7,12". Ordering by STATENAME makes
            ' the states appear alphabetically.
            mysql = "SELECT STATE.* FROM STATE WHERE STATENO IN (" & P_TPROD1 & ") ORDER BY STATE.STATENAME"
            gBooks3 = Nothing
            gBooks3 = New ADODB.Recordset
            gBooks3.Open(mysql, mycn, CursorTypeEnum.adOpenStatic)
            While Not gBooks3.EOF

                If letterformat = 0 Then
                    ' AbsolutePosition starts at 1. The first state therefore opens the progress
                    ' dialog, and each later state polls it instead.
                    StateRecCnt = gBooks3.AbsolutePosition
                    RowCnt = StateRecCnt

                    myheader1 = "State wise / Bill wise Report for Not Having LR No Lr Date From :  " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    If Val(RowCnt) = 1 Then
                        pmsMessageRowCnt = pmsSetProcess("Please Wait !!! Preparing Report.....", myheader1)
                    Else
                        ' A true result from the status check closes the state recordset and the
                        ' connection and leaves at once. The grid keeps whatever rows were already
                        ' written, and no totals or user-log entry are produced.
                        If pmsProcessStatus(pmsMessageRowCnt, "") Then
                            If gBooks3.State = 1 Then gBooks3.Close()
                            mycn.Close()
                            Exit Sub
                        End If
                    End If

                    myheader2 = "Gathering Information....."
                End If


                ' These hold per-state values. myState is a flag that stays 0 until the state
                ' heading has been written. myArea counts areas that returned invoices. The two
                ' totals accumulate cases and gross for the whole state. All four are strings, so
                ' each is read back through Val before it is added to.
                myState = 0
                myArea = 0
                myStateGross = 0
                myStateCases = 0

                ' The state number from the current gBooks3 row limits the join, so only areas
                ' belonging to this state are walked.
                mysql = "Select Area.Areaname As GArea,Area.Areano As Areano From Area INNER JOIN State on Area.Stateno = State.Stateno Where State.StatenO = " & gBooks3.Fields("STATENO").Value & ""
                gBooks2 = Nothing
                gBooks2 = New ADODB.Recordset
                gBooks2.Open(mysql, mycn, CursorTypeEnum.adOpenStatic)

                While Not gBooks2.EOF

                    ' The area number filters every invoice query below against District.Areano.
                    dblArea = gBooks2.Fields("Areano").Value

                    ' Each source table is queried twice: once for Lrno is Null and once for an
                    ' Lrno that is empty after trimming. UNION merges the two result sets and also
                    ' drops rows that are identical in all thirteen columns. The #...# literals
                    ' are date delimiters, so p_Dt1 and p_Dt2 must be in a form the database reads
                    ' as dates.
                    If P_RTYPE = 1 Then 'Local
                        SqlCasesWR = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Lrno is Null "
                        SqlCasesWslr = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Sale.Lrno))) = '0'"
                        ' Ordering by HQR then Invdate keeps each headquarters' invoices together.
                        ' The headquarters-break logic in the row loop depends on this grouping.
                        mySQL2 = SqlCasesWR & " Union " & SqlCasesWslr & " Order By HQR,Invdate ASC"
                    ElseIf P_RTYPE = 2 Then 'Trf
                        SqlCasesWR = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.Lrno is Null"
                        SqlCasesWslr = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Transferout.Lrno))) = '0'"
                        mySQL2 = SqlCasesWR & " Union " & SqlCasesWslr & " Order By HQR,Invdate ASC"

                    ElseIf P_RTYPE = 3 Then 'Local & Trf
                        ' Type 3 unions all four queries, covering both the Sale and the
                        ' Transferout tables, into one list sorted by headquarters.
                        SqlCasesWR = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Sale.Lrno is Null "
                        SqlCasesWslr = "Select Sale.Type As Type,Sale.Invno As Invno ,Sale.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Sale.Challanno As Challanno,Sale.Challandate As Challandate,Sale.nofcases As nofcases,Sale.Rdpermit As Rdpermit,Sale.Transport As Transport,Sale.Privatemark As Privatemark,Sale.Gross As Gross  From Sale INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Sale.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Sale.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Sale.Lrno))) = '0'"
                        SqlCasesTrnf = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And Transferout.Lrno is Null"
                        Sqlcasestrnfwslr = "Select Transferout.Type As Type,Transferout.Invno As Invno ,Transferout.Invdate As Invdate ,Party.Pname As Party , Party.City As City, District.Districtname As HQR,Transferout.Challanno As Challanno,Transferout.Challandate As Challandate,Transferout.nofcases As nofcases,Transferout.Rdpermit As Rdpermit,Transferout.Transport As Transport,Transferout.Privatemark As Privatemark,Transferout.Gross As Gross  From Transferout INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On Transferout.Pcode = Party.Pcode Where Val(District.Areano) = '" & dblArea & "' And Transferout.invdate between #" & p_Dt1 & "# And #" & p_Dt2 & "# And len(ltrim(rtrim(Transferout.Lrno))) = '0'"
                        mySQL2 = SqlCasesWR & " Union " & SqlCasesWslr & " Union " & SqlCasesTrnf & " Union " & Sqlcasestrnfwslr & " Order By HQR,Invdate ASC"

                    End If

                    gBooks = Nothing
                    gBooks = New ADODB.Recordset
                    gBooks.Open(mySQL2, mycn, CursorTypeEnum.adOpenStatic)
                    ' The static cursor gives an exact RecordCount. An area with no matching
                    ' invoices therefore adds no rows at all, not even a heading.
                    SaleRecCnt = gBooks.RecordCount


                    If SaleRecCnt > 0 Then

                        ' Area-level counters start fresh. dblHqrRec counts invoices under the
                        ' current headquarters, and HqCnt counts the headquarters seen in this
                        ' area.
                        myArea = myArea + 1
                        dblHqrRec = 0
                        HqCnt = 0
                        dblState = 0
                        dblGross = 0
                        dblCases = 0
                        dblAreaGross = 0
                        dblAreaCases = 0

                        ' The state heading is written only when the state's first area that has
                        ' invoices is reached, so states without matching invoices never appear.
                        ' mystateTOtal counts the states that were printed.
                        If myState = 0 Then

                            HqRowCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = HqRowCnt + 1
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "State : " & gBooks3.Fields("STATENAME").Value
                            .MSHFlexGrid1.Row = HqRowCnt
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = Color.Yellow
                            myState = 5
                            mystateTOtal = mystateTOtal + 1

                        End If

                        ' The area heading row is made bold through the grid's current-cell
                        ' properties. That is why Row and Col are set just before CellFontBold.
                        HqRowCnt = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = HqRowCnt + 1
                        .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "Area : " & gBooks2.Fields("GArea").Value
                        .MSHFlexGrid1.Row = HqRowCnt
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellFontBold = True
                        While Not gBooks.EOF
                            ' Each invoice starts by appending one row. If a headquarters change
                            ' occurs, that row may be used for a subtotal or a heading instead,
                            ' and the invoice moves to a later row.
                            HqRowCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = HqRowCnt + 1

                            ' A blank HQR keeps the previous headquarters name, so the invoice is
                            ' listed under the group before it.
                            If gBooks.Fields("HQR").Value <> "" Then
                                myHeadquater = gBooks.Fields("HQR").Value
                            End If

                            ' The comparison ignores case, so "Pune" and "PUNE" count as one
                            ' headquarters.
                            If UCase(myHeadquater) <> UCase(myPrevHqr) Then

                                ' A subtotal is written only when the previous headquarters had
                                ' more than one invoice. For example, three invoices with 2, 5 and
                                ' 1 cases give a "HQtr TOTAL" row showing 8. A headquarters with a
                                ' single invoice gets no total row.
                                If Val(dblHqrRec) > 1 Then

                                    myform.MSHFlexGrid1.Row = HqRowCnt
                                    myform.MSHFlexGrid1.Col = 0
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "HQtr TOTAL : "

                                    .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Val(dblCases) ' TOTAL CASES
                                    myform.MSHFlexGrid1.Row = HqRowCnt
                                    myform.MSHFlexGrid1.Col = 10
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = Format(Val(dblGross), "########0.00") ' TOTAL GROSS
                                    HqRowCnt = .MSHFlexGrid1.Rows
                                    .MSHFlexGrid1.Rows = HqRowCnt + 1

                                End If


                                ' The heading takes the current row, and a further row is then
                                ' appended for the invoice itself. The headquarters counters are
                                ' then reset.
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "HQtr : " & myHeadquater

                                .MSHFlexGrid1.Row = HqRowCnt
                                .MSHFlexGrid1.Col = 0
                                .MSHFlexGrid1.CellFontBold = True
                                HqRowCnt = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = HqRowCnt + 1
                                dblHqrRec = 0
                                dblGross = 0
                                dblCases = 0
                                HqCnt = HqCnt + 1
                            End If

                            ' myPrevHqr changes only on a non-null HQR, so a null value leaves the
                            ' previous name in place for the next comparison.
                            If Not IsDBNull(gBooks.Fields("HQR").Value) Then
                                myPrevHqr = gBooks.Fields("HQR").Value
                            End If

                            ' A null Invno or Type keeps the value from the previous invoice,
                            ' because these variables are not cleared between rows.
                            If Not IsDBNull(gBooks.Fields("Invno").Value) Then
                                myBillNo = gBooks.Fields("Invno").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("Type").Value) Then
                                myInvType = gBooks.Fields("Type").Value
                            End If

                            ' The first column shows the type and the number joined by a dash, so
                            ' type "A" with number 15 becomes "A-15".
                            myInvNo = myInvType & "-" & myBillNo

                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = myInvNo

                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 1) = VB.Format(gBooks.Fields("Invdate").Value, "dd/MM/yy")
                            If Not IsDBNull(gBooks.Fields("Party").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 2) = gBooks.Fields("Party").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("City").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 3) = gBooks.Fields("City").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("Challanno").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 4) = gBooks.Fields("Challanno").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("Challandate").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 5) = VB.Format(gBooks.Fields("Challandate").Value, "dd/MM/yy")
                            End If

                            If Not IsDBNull(gBooks.Fields("nofcases").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = gBooks.Fields("nofcases").Value
                            End If

                            ' Cases are read back from the grid cell, not from the field. A null
                            ' nofcases leaves the cell empty, Val returns 0, and all four totals
                            ' stay unchanged.
                            dblCases = Val(dblCases) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6)) ' TOTAL OF CASES FOR HQTR
                            myStateCases = Val(myStateCases) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6)) ' TOTAL OF CASES FOR STATE
                            dblAreaCases = Val(dblAreaCases) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6)) ' TOTAL OF CASES FOR AREA
                            dblGrandCases = Val(dblGrandCases) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6)) ' GRAND TOTAL OF CASES

                            If Not IsDBNull(gBooks.Fields("rdpermit").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 7) = gBooks.Fields("rdpermit").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("transport").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 8) = gBooks.Fields("transport").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("Privatemark").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 9) = gBooks.Fields("Privatemark").Value
                            End If

                            If Not IsDBNull(gBooks.Fields("gross").Value) Then
                                ' Gross is shown with two decimals. The totals then sum the
                                ' displayed text, so 1234.567 enters every total as 1234.57.
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = VB.Format(gBooks.Fields("gross").Value, "########0.00")
                            End If

                            ' The same gross value feeds four running totals: headquarters, state,
                            ' area and grand total.
                            dblGross = Val(dblGross) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))
                            myStateGross = Val(myStateGross) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))
                            dblAreaGross = Val(dblAreaGross) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))
                            dblGrandGross = Val(dblGrandGross) + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))

                            dblHqrRec = dblHqrRec + 1
                            gBooks.MoveNext()
                        End While

                        ' The last headquarters in an area has no following change to trigger its
                        ' subtotal, so it is written here. The same more-than-one-invoice rule
                        ' applies.
                        If Val(dblHqrRec) > 1 Then
                            HqRowCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = HqRowCnt + 1
                            myform.MSHFlexGrid1.Row = HqRowCnt
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "HQtr TOTAL : "

                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Val(dblCases) ' TOTAL CASES
                            myform.MSHFlexGrid1.Row = HqRowCnt
                            myform.MSHFlexGrid1.Col = 10
                            myform.MSHFlexGrid1.CellFontBold = True
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = Format(Val(dblGross), "########0.00") ' TOTAL GROSS

                        End If

                        ' One blank spacer row separates each area from the next.
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1


                        ' An area total is added only when the area had at least two headquarters.
                        ' With a single headquarters, that headquarters' figures already equal the
                        ' area's.
                        If Val(HqCnt) > 1 Then

                            HqRowCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = HqRowCnt + 1
                            myform.MSHFlexGrid1.Row = HqRowCnt
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "AREA TOTAL : "

                            myform.MSHFlexGrid1.Row = HqRowCnt
                            myform.MSHFlexGrid1.Col = 6
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Val(dblAreaCases) ' TOTAL CASES

                            myform.MSHFlexGrid1.Row = HqRowCnt
                            myform.MSHFlexGrid1.Col = 10
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = Format(Val(dblAreaGross), "########0.00") ' TOTAL GROSS

                        End If

                    End If

                    ' The invoice recordset is closed and released before the next area opens a
                    ' new one in the same variable.
                    If Not IsNothing(gBooks) Then
                        If gBooks.State = 1 Then gBooks.Close()
                        gBooks = Nothing
                    End If

                    gBooks2.MoveNext()
                End While
                ' After all areas of a state are walked, the area recordset is closed so the next
                ' state can reopen it.
                If Not IsNothing(gBooks2) Then
                    If gBooks2.State = 1 Then gBooks2.Close()
                    gBooks2 = Nothing
                End If

                ' A state total appears only when more than one area in the state produced rows.
                ' It is written without bold or colour.
                If Val(myArea) > 1 Then

                    HqRowCnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = HqRowCnt + 1

                    .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "STATE TOTAL : "

                    .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Val(myStateCases) ' TOTAL OF CASES
                    .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = Format(Val(myStateGross), "########0.00") ' TOTAL OF GROSS
                End If

                ' A blank row after each printed state separates it from the next state heading.
                If myState > 0 Then
                    HqRowCnt = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = HqRowCnt + 1
                End If

                gBooks3.MoveNext()
            End While
            If Not IsNothing(gBooks3) Then
                If gBooks3.State = 1 Then gBooks3.Close()
                gBooks3 = Nothing
            End If
            ' The grand total appears only when at least two states were printed. It sums every
            ' invoice row in the grid.
            If Val(mystateTOtal) > 1 Then

                HqRowCnt = .MSHFlexGrid1.Rows
                .MSHFlexGrid1.Rows = HqRowCnt + 1

                .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = "GRAND TOTAL : "
                .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Val(dblGrandCases) ' GRAND TOTAL OF CASES
                .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = Format(Val(dblGrandGross), "########0.00") ' GRAND TOTAL OF GROSS
            End If

            ' A trailing blank row is always added. FixedRows set to 1 keeps the header row fixed
            ' at the top when the grid is scrolled.
            HqRowCnt = .MSHFlexGrid1.Rows
            .MSHFlexGrid1.Rows = HqRowCnt + 1

            If .MSHFlexGrid1.Rows > 1 Then
                .MSHFlexGrid1.FixedRows = 1
            Else
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                .MSHFlexGrid1.FixedRows = 1
            End If

        End With

        ' This closes the progress dialog opened for the first state, using the handle saved at
        ' that point.
        pmsCloseProcess(pmsMessageRowCnt)
        ' The log entry records the form title and the caption, cut to its first 200 characters.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        mycn.Close()
        ' The recordset references are dropped and a garbage collection is forced after the
        ' connection is closed.
        gBooks = Nothing
        gBooks2 = Nothing
        gBooks3 = Nothing
        GC.Collect()

    End Sub
End Class
