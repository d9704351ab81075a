Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' For each calendar month in the range, the sub adds up every selected representative's
    ''' percentage share of the sales, transfer-outs or both made to that representative's parties.
    ''' The totals are kept per product number, and one grid row is then written for each product
    ''' with a positive quantity.
    ''' </summary>
    Sub MsrSaleReportNew_kam(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        ' A failing statement does not stop the sub; execution goes on at the next line.
        On Error Resume Next

        Dim ss, counts, errmsg, counts1, remarksDescription, gamt
        Dim scnt As Date
        Dim Stmpcnt As Integer
        Dim rsbpTotal As ADODB.Recordset
        Dim rsbprr As ADODB.Recordset
        Dim rsbrtn_1 As ADODB.Recordset
        Dim rsbrtn As ADODB.Recordset
        Dim rsproduct As ADODB.Recordset
        Dim rsproduct1 As ADODB.Recordset
        Dim endms As Date
        Dim ADOcn As ADODB.Connection
        ADOcn = New ADODB.Connection
        ADOStrcnn = constring
        ADOcn.Open(constring)

        rsbpTotal = New ADODB.Recordset
        rsbprr = New ADODB.Recordset
        rsbrtn_1 = New ADODB.Recordset
        rsbrtn = New ADODB.Recordset
        rsproduct = New ADODB.Recordset
        ss = "SELECT PNAME  from product "
        rsbpTotal.Open(ss, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)

        ' counts1 is the number of product rows, and it sets both the array size and the last
        ' product number read back at the end.
        counts1 = rsbpTotal.RecordCount
        ' qty and amt are indexed directly by the pno1 value of a detail row, so they hold slots 0
        ' to counts1 + 10.
        Dim qty(counts1 + 10) As Double
        Dim amt(counts1 + 10) As Double

        For Stmpcnt = 1 To counts1
            qty(Stmpcnt) = 0
            amt(Stmpcnt) = 0
        Next

        Dim bdy(4) As String
        Dim gqty As Double
        gqty = 0

        bdy(1) = "NO."
        bdy(2) = "NAME"
        bdy(3) = "QTY"
        bdy(4) = "AMT"
        ' The grid starts with five rows, the header in row 0, and gains one row per product
        ' written later.
        myform.MSHFlexGrid1.Rows = 5
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.FixedCols = 0

        For Stmpcnt = 1 To 4
            myform.MSHFlexGrid1.set_TextMatrix(0, Stmpcnt - 1, bdy(Stmpcnt))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        ' Alignment 1 is flexAlignLeftCenter and 7 is flexAlignRightCenter, so the number and name
        ' columns sit left and the quantity and amount columns sit right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)

        rsproduct1 = New ADODB.Recordset
        ss = "select * from msr where msrno in ( " & msrn & " ) "
        rsproduct.Open(ss, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Product Wise Msr Wise Sale Report"
        myform.Label3.Text = "Product Wise Msr Wise Sale Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        Dim errd As Date
        Dim errc, curc As Int64
        ' scnt starts on day one of the start month, and the loop runs once per month until scnt
        ' passes cdt2. For example, 15/03 to 10/05 gives passes for 01/03, 01/04 and 01/05, and
        ' errc is 2.
        scnt = New Date(cdt1.Year, cdt1.Month, 1)
        errd = cdt2
        counts = DateDiff(DateInterval.Month, scnt, errd)
        errc = counts
        Do Until scnt > errd
            If letterformat = 0 Then
                ' This gives the 1-based pass number. With errc 2, the remaining month counts 2, 1
                ' and 0 give passes 1, 2 and 3.
                counts = errc - DateDiff(DateInterval.Month, scnt, errd) + 1
                curc = counts
                errmsg = "Product Wise Msr Wise Sale Report" & cdt1 & " To " & cdt2
                ' The first pass sets up the progress display. If pmsProcessStatus returns True on
                ' a later pass, the sub closes the connection and returns before any grid row is
                ' written.
                If Val(curc) = 1 Then
                    remarksDescription = pmsSetProcess("Please Wait !!! Preparing Report.....", errmsg)
                ElseIf pmsProcessStatus(remarksDescription, "") = True Then
                    ADOcn.Close()
                    Exit Sub
                End If


                errmsg = "Gathering Information....."
            End If


            ' ReturnDate receives scnt, and its outputs startmth and endms become this pass's
            ' query bounds.
            Call ReturnDate(scnt, startmth, endms)

            cdt1 = startmth
            cdt2 = endms
            ' cdt1 and cdt2 are overwritten with the month bounds, so the label set above keeps
            ' the caller's original dates. The MM/dd/yyyy strings go inside the #...# date
            ' literals.
            p_Dt1 = Format(cdt1, "MM/dd/yyyy") : p_Dt2 = Format(cdt2, "MM/dd/yyyy")
            Dim lestr_1 As String
            lestr_1 = ""
            ' Each share row links one party to the percentage msrper that counts for the selected
            ' representatives in this month.
            lestr_1 = " select partysharedetail.msrper,partysharedetail.partycode from partysharedetail where sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and msrno  in (" & msrn & " )"
            rsbprr.Open(lestr_1, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)
            Dim rate1
            ' P_RTYPE 1 reads sale lines, 2 reads transfer-out lines and 3 reads both. Any other
            ' value adds nothing for the month.
            If P_RTYPE = 1 Then
                If rsbprr.RecordCount > 0 Then
                    rsbprr.MoveFirst()
                End If
                Do While Not rsbprr.EOF
                    rate1 = rsbprr.Fields("partycode").Value
                    ss = "select saledetail.quantity, saledetail.rate ,saledetail.pno1 from saledetail where invno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pcode = ( " & rate1 & " ) )"
                    rsbrtn_1.Open(ss, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsbrtn_1.RecordCount > 0 Then
                        rsbrtn_1.MoveFirst()
                    End If

                    Do While Not rsbrtn_1.EOF
                        Stmpcnt = rsbrtn_1.Fields("pno1").Value
                        ' A line's quantity and value are scaled by the share percentage. For
                        ' example, quantity 10 at rate 25 with msrper 40 adds 4 to qty and 100 to
                        ' amt.
                        qty(Stmpcnt) = qty(Stmpcnt) + (rsbrtn_1.Fields("quantity").Value * rsbprr.Fields("msrper").Value) / 100
                        amt(Stmpcnt) = amt(Stmpcnt) + ((rsbrtn_1.Fields("quantity").Value * rsbrtn_1.Fields("rate").Value) * rsbprr.Fields("msrper").Value) / 100
                        rsbrtn_1.MoveNext()
                    Loop
                    ' rsbrtn_1 is closed after each party so it can be reopened with the next
                    ' party's query.
                    rsbrtn_1.Close()
                    rsbprr.MoveNext()

                Loop
                rsbprr.Close()
            End If

            If P_RTYPE = 2 Then
                If rsbprr.RecordCount > 0 Then
                    rsbprr.MoveFirst()
                End If
                Do While Not rsbprr.EOF
                    rate1 = rsbprr.Fields("partycode").Value
                    ss = "select transferoutdetail.quantity,  transferoutdetail.rate,transferoutdetail.pno1  from transferoutdetail where invno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode = ( " & rate1 & " ))  "
                    rsbrtn_1.Open(ss, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsbrtn_1.RecordCount > 0 Then
                        rsbrtn_1.MoveFirst()
                    End If

                    Do While Not rsbrtn_1.EOF
                        Stmpcnt = rsbrtn_1.Fields("pno1").Value
                        qty(Stmpcnt) = qty(Stmpcnt) + (rsbrtn_1.Fields("quantity").Value * rsbprr.Fields("msrper").Value) / 100
                        amt(Stmpcnt) = amt(Stmpcnt) + ((rsbrtn_1.Fields("quantity").Value * rsbrtn_1.Fields("rate").Value) * rsbprr.Fields("msrper").Value) / 100
                        rsbrtn_1.MoveNext()
                    Loop
                    rsbrtn_1.Close()
                    rsbprr.MoveNext()

                Loop
                rsbprr.Close()
            End If

            If P_RTYPE = 3 Then
                If rsbprr.RecordCount > 0 Then
                    rsbprr.MoveFirst()
                End If
                Dim rate2 As String
                Dim rate3 As String
                Do While Not rsbprr.EOF
                    rate1 = rsbprr.Fields("partycode").Value
                    rate2 = "select saledetail.quantity, saledetail.rate ,saledetail.pno1 from saledetail where invno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pcode = ( " & rate1 & " ) )"
                    rate3 = "select transferoutdetail.quantity,  transferoutdetail.rate,transferoutdetail.pno1  from transferoutdetail where invno in (select transferout.invno from transferout where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and pcode = ( " & rate1 & " ))  "
                    ' UNION drops duplicate rows, so lines with identical quantity, rate and pno1
                    ' are added only once per party, whether they come from sale or transfer-out.
                    ss = " " & rate2 & "  union " & rate3 & " "
                    rsbrtn_1.Open(ss, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)
                    If rsbrtn_1.RecordCount > 0 Then
                        rsbrtn_1.MoveFirst()
                    End If

                    Do While Not rsbrtn_1.EOF
                        Stmpcnt = rsbrtn_1.Fields("pno1").Value
                        qty(Stmpcnt) = qty(Stmpcnt) + (rsbrtn_1.Fields("quantity").Value * rsbprr.Fields("msrper").Value) / 100
                        amt(Stmpcnt) = amt(Stmpcnt) + ((rsbrtn_1.Fields("quantity").Value * rsbrtn_1.Fields("rate").Value) * rsbprr.Fields("msrper").Value) / 100
                        rsbrtn_1.MoveNext()
                    Loop
                    rsbrtn_1.Close()
                    rsbprr.MoveNext()

                Loop
                rsbprr.Close()
            End If

            ' The month step comes after all three type blocks so each month is read once.
            scnt = scnt.AddMonths(1)
        Loop

        ' counts now serves as the next free grid row, starting just below the header.
        Stmpcnt = 1
        counts = 1

        Do While Stmpcnt <= counts1
            ' Only a positive quantity earns a row. A product whose amount is nonzero but whose
            ' quantity is zero is left out of the grid and of both grand totals.
            If qty(Stmpcnt) > 0 Then
                ' State 1 is adStateOpen; the recordset is reused for each product, so the
                ' previous lookup is closed first.
                If rsproduct1.State = 1 Then rsproduct1.Close()
                ss = "select pname,pno1 from product where pno1 = ( " & Stmpcnt & " ) "
                rsproduct1.Open(ss, ADOcn, ADODB.CursorTypeEnum.adOpenStatic)

                myform.MSHFlexGrid1.set_TextMatrix(counts, 0, rsproduct1.Fields("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(counts, 1, rsproduct1.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(counts, 2, qty(Stmpcnt))
                gqty = gqty + qty(Stmpcnt)
                myform.MSHFlexGrid1.set_TextMatrix(counts, 3, Format(amt(Stmpcnt), "########0.00"))
                gamt = gamt + amt(Stmpcnt)
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                counts = counts + 1
            End If
            Stmpcnt = Stmpcnt + 1
        Loop

        ' The total row sits two rows below the last product row. Three products fill rows 1 to 3,
        ' so counts is 4 and the total goes in row 6 of an eight-row grid. With no products it
        ' goes in row 3 of the five-row grid.
        myform.MSHFlexGrid1.set_TextMatrix(counts + 2, 0, "G TOTAL")
        ' counts - 1 is the number of product rows written.
        myform.MSHFlexGrid1.set_TextMatrix(counts + 2, 1, counts - 1)
        myform.MSHFlexGrid1.set_TextMatrix(counts + 2, 2, Str(gqty))
        myform.MSHFlexGrid1.set_TextMatrix(counts + 2, 3, Format(gamt, "########0.00"))


        ' letterformat 0 shows the form; any other value hides it.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
            pmsCloseProcess(remarksDescription)
        End If

        ' The progress display is closed here on both paths, so with a nonzero letterformat
        ' pmsCloseProcess runs twice.
        Call pmsCloseProcess(remarksDescription)
        ' The user log gets the window title and at most the first 200 characters of the heading
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ADOcn.Close()
    End Sub
End Class
