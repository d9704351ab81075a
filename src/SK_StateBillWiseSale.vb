Imports ADODB
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' State / bill-wise sale: every invoice of the period for the states in P_TPROD1 (a comma
    ''' list of stateno), under state, area and HQtr heads, with its LR number and date, cases and
    ''' gross, and HQtr, area, state and grand totals, as SK_StateSaleWithoutLrno lays them out
    ''' for the invoices without LR. P_RTYPE 1 takes sales, 2 transfers out, 3 both.
    ''' </summary>
    Sub SK_StateBillWiseSale(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed open or query leaves
        ' the grid as far as it got instead of stopping the report.
        On Error Resume Next
        Dim pmsErrorLog As New clsPmsErrorLog
        Dim mycn As New ADODB.Connection
        mycn.Open(constring)
        Dim mysql, myheader1, mySQL2 As String
        Dim myHeadquater, myPrevHqr As String
        Dim HqRowCnt, HqCnt, myArea, i As Integer
        Dim dblHqrRec As Double
        Dim pmsMessageRowCnt As Integer
        Dim values As List(Of Object)
        ' The eleven heads and widths line up with grid columns 0 to 10; column 6 takes cases and
        ' column 10 gross, the same two columns SK_BillWiseTotalRow writes its totals to.
        Dim heads() As String = {"STATE / AREA / HQtr / INV NO", "INV DATE", "PARTY NAME", "CITY", "LR NO", "LR DATE", "CASES", "ROAD PERMIT", "TRANSPORT", "PVT MARK", "GROSS"}
        Dim widths() As Integer = {3500, 1200, 3000, 2000, 2000, 1200, 1000, 2000, 2000, 2000, 1500}

        Dim gBooks As ADODB.Recordset
        Dim gBooks2 As ADODB.Recordset
        Dim gBooks3 As ADODB.Recordset

        Dim dblCases, dblAreaCases, myStateCases, dblGrandCases As Double
        Dim dblGross, dblAreaGross, myStateGross, dblGrandGross As Double
        Dim mystateTOtal As Double

        ' Only when letterformat is 0 is the form shown and the progress box used; otherwise
        ' pmsMessageRowCnt stays 0 when it reaches pmsCloseProcess.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "State Wise / Bill Wise Sale Report from : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
        myform.Text = "State Wise / Bill Wise Sale Report"

        With myform
            .MSHFlexGrid1.Clear()
            ' Two rows leave the header at row 0 and an empty row 1, so the first head row is
            ' appended at row 2.
            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.Cols = 11
            For i = 0 To 10
                .MSHFlexGrid1.TextMatrix(0, i) = heads(i)
                .MSHFlexGrid1.ColWidth(i) = widths(i)
                ' Columns 4, 6 and 10 (LR NO, CASES, GROSS) are right-aligned (7) and the rest
                ' left-aligned (1), for both the header and the body.
                .MSHFlexGrid1.ColAlignmentFixed(i) = IIf(i = 4 Or i = 6 Or i = 10, 7, 1)
                .MSHFlexGrid1.ColAlignment(i) = IIf(i = 4 Or i = 6 Or i = 10, 7, 1)
            Next

            values = New List(Of Object)
            ' The same values list is handed to AsmInListPlaceholders and then to
            ' AsmOpenStaticRecordset, so whatever the first call adds travels with the query;
            ' states come back in name order.
            mysql = "SELECT STATE.* FROM STATE WHERE STATENO IN (" & AsmInListPlaceholders(P_TPROD1, values) & ") ORDER BY STATE.STATENAME"
            gBooks3 = AsmOpenStaticRecordset(mycn, mysql, values)
            While Not gBooks3.EOF
                If letterformat = 0 Then
                    myheader1 = "State wise / Bill wise Sale Report From :  " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
                    ' With the form shown, the first state opens the progress box and every later
                    ' state asks pmsProcessStatus; a True answer closes the connection and ends
                    ' the report with the grid as it stands.
                    If gBooks3.AbsolutePosition = 1 Then
                        pmsMessageRowCnt = pmsSetProcess("Please Wait !!! Preparing Report.....", myheader1)
                    Else
                        If pmsProcessStatus(pmsMessageRowCnt, "") Then
                            mycn.Close()
                            Exit Sub
                        End If
                    End If
                End If

                ' myArea counts only areas of this state that have invoices, and the state gross
                ' and cases restart from zero for each state.
                myArea = 0
                myStateGross = 0
                myStateCases = 0

                gBooks2 = AsmOpenStaticRecordset(mycn, "Select Area.Areaname As GArea, Area.Areano As Areano From Area Where Area.Stateno = ? Order By Area.Areaname", New List(Of Object)(New Object() {CDbl(gBooks3.Fields("STATENO").Value)}))
                While Not gBooks2.EOF
                    values = New List(Of Object)
                    mySQL2 = ""
                    ' With P_RTYPE 1 only Sale is read, with 2 only Transferout, and with any
                    ' other value both, joined by Union All; at least one table is always used,
                    ' since P_RTYPE cannot be both 1 and 2.
                    For Each tbl As String In New String() {"Sale", "Transferout"}
                        If (tbl = "Sale" And P_RTYPE <> 2) Or (tbl = "Transferout" And P_RTYPE <> 1) Then
                            If mySQL2 <> "" Then mySQL2 = mySQL2 & " Union All "
                            mySQL2 = mySQL2 & "Select " & tbl & ".Type As Type," & tbl & ".Invno As Invno," & tbl & ".Invdate As Invdate,Party.Pname As Party,Party.City As City,District.Districtname As HQR," & tbl & ".Lrno As Lrno," & tbl & ".Lrdate As Lrdate," & tbl & ".nofcases As nofcases," & tbl & ".Rdpermit As Rdpermit," & tbl & ".Transport As Transport," & tbl & ".Privatemark As Privatemark," & tbl & ".Gross As Gross From " & tbl & " INNER JOIN (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On " & tbl & ".Pcode = Party.Pcode Where District.Areano = ? And " & tbl & ".Invdate Between ? And ?"
                            ' Each select has three placeholders, so three values are added per
                            ' table in the order area, from date, to date; with both tables the
                            ' list holds six in that repeated order.
                            values.Add(CDbl(gBooks2.Fields("Areano").Value))
                            values.Add(AsmParseQueryDate(p_Dt1))
                            values.Add(AsmParseQueryDate(p_Dt2))
                        End If
                    Next
                    ' Ordering by HQR keeps each HQtr's invoices together, which the head and
                    ' total logic below depends on, with invoices in date order inside each HQtr.
                    gBooks = AsmOpenStaticRecordset(mycn, mySQL2 & " Order By HQR,Invdate ASC", values)

                    ' Areas with no invoices add no rows; the state head is written only with the
                    ' first area that has invoices, so a state without any invoices leaves nothing
                    ' in the grid.
                    If gBooks.RecordCount > 0 Then
                        myArea = myArea + 1
                        dblHqrRec = 0
                        HqCnt = 0
                        dblGross = 0
                        dblCases = 0
                        dblAreaGross = 0
                        dblAreaCases = 0
                        myPrevHqr = Nothing

                        If myArea = 1 Then
                            SK_BillWiseHeadRow(myform, "State : " & gBooks3.Fields("STATENAME").Value, True)
                            ' mystateTOtal counts the states that produced rows and decides
                            ' whether a grand total is written.
                            mystateTOtal = mystateTOtal + 1
                        End If
                        SK_BillWiseHeadRow(myform, "Area : " & gBooks2.Fields("GArea").Value, False)

                        While Not gBooks.EOF
                            myHeadquater = gBooks.Fields("HQR").Value & ""
                            ' The comparison ignores case, so HQR names differing only in case
                            ' stay under one head.
                            If UCase(myHeadquater) <> UCase(myPrevHqr) Then
                                ' A total for the previous HQtr is written only when it had more
                                ' than one invoice; with a single invoice its one row already
                                ' shows the figures.
                                If dblHqrRec > 1 Then SK_BillWiseTotalRow(myform, "HQtr TOTAL : ", dblCases, dblGross, False)
                                SK_BillWiseHeadRow(myform, "HQtr : " & myHeadquater, False)
                                dblHqrRec = 0
                                dblGross = 0
                                dblCases = 0
                                HqCnt = HqCnt + 1
                            End If
                            myPrevHqr = myHeadquater

                            HqRowCnt = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = HqRowCnt + 1
                            ' The first column shows type and invoice number joined by a dash.
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = gBooks.Fields("Type").Value & "-" & gBooks.Fields("Invno").Value
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 1) = VB.Format(gBooks.Fields("Invdate").Value, "dd/MM/yy")
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 2) = gBooks.Fields("Party").Value & ""
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 3) = gBooks.Fields("City").Value & ""
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 4) = gBooks.Fields("Lrno").Value & ""
                            If Not IsDBNull(gBooks.Fields("Lrdate").Value) Then
                                .MSHFlexGrid1.TextMatrix(HqRowCnt, 5) = VB.Format(gBooks.Fields("Lrdate").Value, "dd/MM/yy")
                            End If
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Val(gBooks.Fields("nofcases").Value & "")
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 7) = gBooks.Fields("Rdpermit").Value & ""
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 8) = gBooks.Fields("Transport").Value & ""
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 9) = gBooks.Fields("Privatemark").Value & ""
                            ' Gross is written with two decimals and no thousands separators, for
                            ' example 1234.5 as 1234.50.
                            .MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = VB.Format(Val(gBooks.Fields("Gross").Value & ""), "########0.00")

                            ' The totals are read back from the grid text, so gross adds the
                            ' two-decimal value shown: a gross of 1234.567 is shown as 1234.57 and
                            ' adds 1234.57 to the HQtr, area, state and grand sums.
                            dblCases = dblCases + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6))
                            dblAreaCases = dblAreaCases + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6))
                            myStateCases = myStateCases + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6))
                            dblGrandCases = dblGrandCases + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 6))
                            dblGross = dblGross + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))
                            dblAreaGross = dblAreaGross + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))
                            myStateGross = myStateGross + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))
                            dblGrandGross = dblGrandGross + Val(.MSHFlexGrid1.TextMatrix(HqRowCnt, 10))

                            dblHqrRec = dblHqrRec + 1
                            gBooks.MoveNext()
                        End While

                        ' Closes the last HQtr of the area, then adds a blank row; an area total
                        ' follows only when the area had more than one HQtr, and it is shaded
                        ' yellow rather than bold.
                        If dblHqrRec > 1 Then SK_BillWiseTotalRow(myform, "HQtr TOTAL : ", dblCases, dblGross, False)
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        If HqCnt > 1 Then SK_BillWiseTotalRow(myform, "AREA TOTAL : ", dblAreaCases, dblAreaGross, True)
                    End If
                    gBooks.Close()
                    gBooks2.MoveNext()
                End While
                gBooks2.Close()

                ' A state total is written only when more than one area of the state had invoices,
                ' and a blank row follows any state that produced rows.
                If myArea > 1 Then SK_BillWiseTotalRow(myform, "STATE TOTAL : ", myStateCases, myStateGross, False)
                If myArea > 0 Then .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                gBooks3.MoveNext()
            End While
            gBooks3.Close()
            ' The grand total appears only when more than one state produced rows.
            If mystateTOtal > 1 Then SK_BillWiseTotalRow(myform, "GRAND TOTAL : ", dblGrandCases, dblGrandGross, False)

            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' Row 0 stays fixed as the column header when the grid scrolls.
            .MSHFlexGrid1.FixedRows = 1
        End With

        pmsCloseProcess(pmsMessageRowCnt)
        ' The user log gets the form title and at most the first 200 characters of the heading.
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)
        mycn.Close()
        GC.Collect()
    End Sub

    ''' <summary>Appends a state (yellow), area or HQtr (bold) head row.</summary>
    Private Sub SK_BillWiseHeadRow(ByVal myform As Object, ByVal Caption As String, ByVal Yellow As Boolean)
        On Error Resume Next
        ' Appends one row at the end and writes the caption in its column 0.
        Dim HqRowCnt As Integer = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = HqRowCnt + 1
        myform.MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = Caption
        ' Making the new row's column 0 the current cell limits the colour or bold to that one
        ' cell.
        myform.MSHFlexGrid1.Row = HqRowCnt
        myform.MSHFlexGrid1.Col = 0
        If Yellow Then
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        Else
            myform.MSHFlexGrid1.CellFontBold = True
        End If
    End Sub

    ''' <summary>Appends a total row with the cases in column 6 and the gross in column 10.</summary>
    Private Sub SK_BillWiseTotalRow(ByVal myform As Object, ByVal Caption As String, ByVal Cases As Double, ByVal Gross As Double, ByVal Yellow As Boolean)
        On Error Resume Next
        Dim c As Integer
        Dim HqRowCnt As Integer = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = HqRowCnt + 1
        myform.MSHFlexGrid1.TextMatrix(HqRowCnt, 0) = Caption
        ' Cases is written as plain number text, while gross is formatted with two decimals.
        myform.MSHFlexGrid1.TextMatrix(HqRowCnt, 6) = Cases
        myform.MSHFlexGrid1.TextMatrix(HqRowCnt, 10) = Format(Gross, "########0.00")
        ' Only the caption, cases and gross cells of the total row are shaded or made bold.
        For Each c In New Integer() {0, 6, 10}
            myform.MSHFlexGrid1.Row = HqRowCnt
            myform.MSHFlexGrid1.Col = c
            If Yellow Then
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Else
                myform.MSHFlexGrid1.CellFontBold = True
            End If
        Next
    End Sub
End Class
