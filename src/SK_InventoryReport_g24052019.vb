Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a month-by-month inventory grid on the form's MSHFlexGrid1, grouped by district when
    ''' qtype is 1 or by party when qtype is 2, reading from the ADODB connection opened with
    ''' constring. It first walks every day from cdt1 to cdt2 and adds a quantity and amount column
    ''' pair for each new month. Along the way it builds two month lists: TNO1 separates the MMMyy
    ''' tokens with spaces so they can be split later, and TNO quotes them and joins them with
    ''' commas for SQL IN clauses. For each group it lists the products that have inventory in those
    ''' months, queries each month's summed quantity and quantity times rate, writes a row total,
    ''' and adds a TOTAL row when a group has at least two products. A G TOTAL row follows when more
    ''' than one group produced rows, using the party codes gathered in T_PROD. At the end it closes
    ''' the progress display, writes a user log entry, shows or hides the form according to
    ''' letterformat, and closes the connection.
    ''' </summary>
    Public Sub SK_InventoryReport_g24052019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal qtype As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a statement that raises an error is skipped and execution
        ' carries on with the next line, so a failed query or missing field leaves cells empty
        ' instead of stopping the report.
        On Error Resume Next
        ' Locals are declared As Object, so arithmetic and comparisons are late-bound; the code
        ' wraps running totals in Val to keep them numeric.
        Dim sno As Object
        Dim dtin, dtout As Object
        Dim j, USERSNO As Object
        Dim T_Pcode, T_Product, T_SPCode As Object
        Dim cnopen, srno, r1month, y1month, myDate, r1cbalance, r1cd, ry1bal, ry1cd, pro1, rmonth, rcbalance, rcd As Object
        Dim ry1month, ry1cbalance, gtot1, rmonthdrcr, otot1, finyear, text1, PCODE, product, T_main, pastdate, tmpdate As Object
        Dim tcbal, tcd As Object
        Dim SSQL, brokerrate, r1month1, tmpstr As Object
        Dim mfgname As Object
        Dim osno, ocd, ocbal, opn, onarration, ocrate, ostr, ofno, TOTALPROD, FNO, PNO, dtout1, TPROD, oc, TNO As Object
        Dim tmpdt2 As Object
        Dim clsout, opnamt, pistr, ods1, gtot, otot As Object
        Dim orate, ocr, clsoutfix As Object
        ' The connection stays open for the whole report and is used by every recordset below; it
        ' is closed just before the method returns.
        Dim dbSalesSqlServer As New ADODB.Connection
        dbSalesSqlServer.Open(constring)
        Dim mSql As String
        Dim rs As New ADODB.Recordset
        ' The form is shown before the grid is filled; letterformat decides at the end whether it
        ' stays visible.
        myform.Show()
        '-----------07072006------
        mSql = "Select PRODUCT.PNAME,Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product Inner JOin(inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 GROUP BY product.pname"
        Dim T_InvoiceDate1, T_InvoiceDate2, T_AcctNo, invoqty, TNO1 As Object
        Dim T_CLSOUT As Object
        Dim pistr1, pistr1of1, pistrdiff, pistrlen, pistrlen1, cd, rsAmount, rsqty, T_PROD, ProcessNo, mergemode, invoqty1, tmp As Object

        Dim rs5 As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset

        ' Row 0 holds the headers and column 0 the labels. Data rows are always written at the old
        ' Rows - 1 after the grid grows, so the first group header lands at row 2.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.MergeCells = mergemode

        T_InvoiceDate1 = cdt1
        T_InvoiceDate2 = cdt2

        invoqty1 = 2
        TNO1 = ""
        ' Walks one day at a time, but only the first day of each month adds columns. For a range
        ' covering three months, the pairs sit at columns 1-2, 3-4 and 5-6, and TOTAL then takes
        ' 7-8. If cdt1 is after cdt2, no month columns are added and TNO1 stays empty.
        Do While CDate(T_InvoiceDate1) <= CDate(T_InvoiceDate2)
            r1month = VB.Format(T_InvoiceDate1, "MMM yy")

            ' r1month1 holds the label of the last month that got columns, so the remaining days
            ' of the same month pass through without changes.
            If UCase(r1month) <> UCase(r1month1) Then
                r1month1 = VB.Format(T_InvoiceDate1, "MMM yy")
                ' TNO1 is a space-separated token list, such as three tokens joined by single
                ' spaces; the split loops below depend on that exact separator.
                If TNO1 = "" Then
                    TNO1 = VB.Format(T_InvoiceDate1, "MMMyy")
                Else
                    TNO1 = TNO1 & " " & VB.Format(T_InvoiceDate1, "MMMyy")
                End If


                ' TNO starts unassigned, which compares equal to an empty string, so the first
                ' month is written without a leading separator, for example 'a' followed by , 'b'
                ' for later months.
                If TNO = "" Then
                    TNO = "'" & VB.Format(T_InvoiceDate1, "MMMyy") & "'"
                Else
                    TNO = TNO & " , '" & VB.Format(T_InvoiceDate1, "MMMyy") & "'"
                End If

                ' The current column count becomes the index of the new QTY column; after growing
                ' by two, the pair occupies y1month and y1month + 1.
                y1month = myform.MSHFlexGrid1.get_Cols()
                myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 2)
                myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY [PRODUCT]")

                myform.MSHFlexGrid1.set_ColWidth(0, 3000)
                myform.MSHFlexGrid1.set_ColAlignment(0, 0)
                myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 0)

                ' Headers matter later: the TOTAL rows format a column to two decimals only when
                ' its header text is exactly AMT.
                myform.MSHFlexGrid1.set_TextMatrix(0, y1month, r1month1 & " (QTY)")
                myform.MSHFlexGrid1.set_ColWidth(y1month, 1000)
                myform.MSHFlexGrid1.set_ColAlignment(y1month, 0)
                myform.MSHFlexGrid1.set_ColAlignmentfixed(y1month, 0)

                myform.MSHFlexGrid1.set_TextMatrix(0, y1month + 1, "AMT")
                myform.MSHFlexGrid1.set_ColWidth(y1month + 1, 1500)
                myform.MSHFlexGrid1.set_ColAlignment(y1month + 1, 0)
                myform.MSHFlexGrid1.set_ColAlignmentfixed(y1month + 1, 0)

                cnopen = myform.MSHFlexGrid1.Rows
            End If


            T_InvoiceDate1 = DateAdd("d", 1, CDate(T_InvoiceDate1))
        Loop

        ' The TOTAL pair is appended after the last month pair, so it is always the final two
        ' columns. The per-product total written after the month loop lands here because j ends
        ' two past the last month's AMT column.
        y1month = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols() + 2)
        myform.MSHFlexGrid1.set_TextMatrix(0, y1month, "TOTAL (QTY)")
        myform.MSHFlexGrid1.set_ColWidth(y1month, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(y1month, 0)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(y1month, 0)

        myform.MSHFlexGrid1.set_TextMatrix(0, y1month + 1, "AMT")
        myform.MSHFlexGrid1.set_ColWidth(y1month + 1, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(y1month + 1, 0)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(y1month + 1, 0)

        ' r1month1 is reset because it is reused as scratch space in the token-splitting loops.
        r1month1 = ""

        ' The legend and progress display are only set up when letterformat is 0; otherwise
        ' ProcessNo stays unassigned when it is passed to pmsCloseProcess at the end.
        If letterformat = 0 Then
            RptLegend = "HQtr/Party Product Wise Inventory Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", RptLegend)
        End If
        '----------------29082006----------------------------
        If qtype = 1 Then
            ' District mode: one yellow header row per district, then its product rows, then an
            ' optional TOTAL row.
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "HQtr Product Wise Inventory Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            ' P_TPROD1 is pasted inside IN(...) as it is, so the caller must supply a ready list
            ' of district numbers. The results are ordered by district name.
            mSql = "SELECT district.districtname,district.districtno FROM DISTRICT WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") ORDER BY DISTRICTNAME"
            rs = New ADODB.Recordset
            ' A static cursor is used so RecordCount returns the real row count before iteration.
            rs.Open(mSql, dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            cnopen = rs.RecordCount

            If rs.RecordCount > 0 Then
                r1month = "0"
                ry1month = "0"
                ' otot marks the first row of the current group, which is the header row, and is
                ' where the TOTAL row starts summing; it starts at 2, the first row a group writes
                ' to.
                otot = 2
                rs.MoveFirst()

                Do While rs.EOF = False
                    rs1 = New ADODB.Recordset
                    ' Finds parties in this district that have an inventory record in any selected
                    ' month. The district number passes through SK_InvSqlLiteral so embedded
                    ' quotes are doubled.
                    rs1.Open("Select Distinct inventory.Pcode As Pcode From Inventory INNER JOIN Party on inventory.Pcode = Party.Pcode Where Val(Party.Partydistrict) = '" & SK_InvSqlLiteral(rs.Fields("DISTRICTNO").Value) & "' And Format(inventory.dateofinventory,'MMMyy') In(" & TNO & ")", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    ' PCODE becomes a quoted, comma-joined list of this district's party codes,
                    ' such as 'a' , 'b', ready for an IN clause.
                    PCODE = ""
                    ' Checking State first means a query that failed to open simply leaves PCODE
                    ' empty.
                    Do While rs1.State = ADODB.ObjectStateEnum.adStateOpen AndAlso rs1.EOF = False
                        If PCODE = "" Then
                            PCODE = "'" & SK_InvSqlLiteral(rs1.Fields("Pcode").Value) & "'"
                        Else
                            PCODE = PCODE & " , '" & SK_InvSqlLiteral(rs1.Fields("Pcode").Value) & "'"
                        End If
                        rs1.MoveNext()
                    Loop
                    If Not IsNothing(rs1) Then
                        If rs1.State = 1 Then rs1.Close()
                        rs1 = Nothing
                    End If

                    '----09082009---------
                    If PCODE <> "" Then
                        ' T_PROD collects every contributing district's party list across the
                        ' whole run, so the grand-total queries cover all parties that produced
                        ' rows.
                        If T_PROD = "" Then
                            T_PROD = PCODE
                        Else
                            T_PROD = T_PROD & " , " & PCODE
                        End If
                    End If

                    ' A district with no matching parties gets no rows at all and does not count
                    ' toward invoqty.
                    If PCODE <> "" Then
                        ' invoqty counts the groups that produced rows; the G TOTAL row is added
                        ' only when it exceeds 1.
                        invoqty = Val(invoqty) + 1
                        y1month = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = y1month + 1
                        myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, rs.Fields("DISTRICTNAME").Value)
                        ' Row and Col must point at the cell before CellBackColor is set, because
                        ' cell formatting applies to the current cell.
                        myform.MSHFlexGrid1.Row = y1month - 1
                        myform.MSHFlexGrid1.Col = 0

                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        rs1 = New ADODB.Recordset
                        ' Lists each product once if it has inventory detail in the selected
                        ' months for any of this district's parties.
                        rs1.Open("Select Distinct inventorydetail.Pno As Productno, Product.Pname As Productname From Product INNER JOIN (inventorydetail INNER JOIN Inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') In(" & TNO & ")  And Val(inventory.Pcode) In(" & PCODE & ")", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        ' tcbal counts the product rows in the group, both for the TOTAL label and
                        ' to decide whether a TOTAL row is needed.
                        tcbal = 0
                        Do While rs1.EOF = False
                            cd = "0"
                            tcd = "0"
                            ' j starts at 2 so the first month writes QTY to column 1 and AMT to
                            ' column 2; each month moves it two columns right.
                            j = 2
                            y1month = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y1month + 1
                            ' myDate holds the product number here and filters the per-month
                            ' query.
                            myDate = rs1.Fields("Productno").Value

                            r1month = myform.MSHFlexGrid1.get_Cols() - 1
                            myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, rs1.Fields("Productname").Value)


                            ' Splits TNO1 one token per pass. For example, the string xxxxx yyyyy
                            ' zzzzz gives xxxxx, then yyyyy, then zzzzz. The loop ends when the
                            ' remainder is empty, and it does not run at all if TNO1 is empty.
                            pistr = Len(Trim(TNO1))
                            srno = TNO1
                            Do While Not (pistr = 0)

                                pistr1 = ""

                                r1month = myform.MSHFlexGrid1.get_Cols()
                                ' Adds two columns only if j would pass the last column; with the
                                ' header pairs built above, the columns normally already exist.
                                If r1month < j Then
                                    myform.MSHFlexGrid1.set_Cols(r1month + 2)
                                End If

                                r1month1 = srno

                                pistr1of1 = Len(r1month1)
                                ' Takes the text before the first space as the current token; if
                                ' there is no space, the whole remainder becomes the token below.
                                For i = 1 To pistr1of1
                                    tmpstr = Mid(r1month1, i, 1)
                                    If tmpstr = " " Then
                                        pistr1 = VB.Left(r1month1, i - 1)
                                        Exit For
                                    End If
                                Next i
                                If pistr1 = "" Then
                                    If srno <> "" Then
                                        pistr1 = srno
                                    End If
                                End If


                                pistrlen = Len(pistr1)
                                pistrlen1 = Len(srno)
                                ' pistrdiff is the length of the remainder, including its leading
                                ' space. For 17 characters with a 5-character token, it is 12, and
                                ' Right keeps " yyyyy zzzzz", which the trim reduces to yyyyy
                                ' zzzzz.
                                pistrdiff = pistrlen1 - pistrlen

                                srno = VB.Right(srno, pistrdiff)
                                srno = LTrim(RTrim(srno))

                                rs5 = New ADODB.Recordset
                                ' Sums quantity and quantity times rate for this product and this
                                ' one month across all of the district's parties.
                                rs5.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product INNER JOIN (inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMYY') = '" & LTrim(RTrim(pistr1)) & "' and  val(inventorydetail.Pno) = '" & SK_InvSqlLiteral(myDate) & "' And Val(inventory.Pcode) In(" & PCODE & ")", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                                T_main = rs5.RecordCount

                                ' If the written cell is empty, as when no detail rows matched
                                ' that month, it is set to 0 so the TOTAL row reads a number.
                                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, rs5.Fields("Qty").Value)
                                If myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j - 1) = "" Then
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, "0")
                                End If

                                rsqty = rs5.Fields("Qty").Value
                                rsAmount = rs5.Fields("Amount").Value
                                ' cd and tcd accumulate the product's quantity and amount across
                                ' all months for the TOTAL pair.
                                cd = Val(cd) + Val(rsqty)
                                tcd = Val(tcd) + Val(rsAmount)

                                ' The amount is formatted with two decimals and no thousands
                                ' separator, because the TOTAL row reads cell text back with Val,
                                ' which stops at a comma.
                                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(rs5.Fields("Amount").Value, "########0.00"))
                                If (myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j)) = "" Then
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, "0.00")
                                End If

                                If Not IsNothing(rs5) Then
                                    If rs5.State = 1 Then rs5.Close()
                                    rs5 = Nothing
                                End If
                                ' The remainder's length drives the loop; once the last token has
                                ' been taken, it is 0.
                                pistr = Len(srno)
                                j = j + 2
                            Loop


                            r1month = myform.MSHFlexGrid1.get_Cols()
                            If r1month < j Then
                                myform.MSHFlexGrid1.set_Cols(r1month + 2)
                            End If

                            ' After the month loop, j points at the TOTAL AMT column, so j - 1 is
                            ' TOTAL (QTY). With three months, j ends at 8 and the writes go to
                            ' columns 7 and 8.
                            myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, cd)

                            myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(Val(tcd), "########0.00"))

                            tcbal = Val(tcbal) + 1
                            rs1.MoveNext()
                        Loop

                        If Not IsNothing(rs1) Then
                            If rs1.State = 1 Then rs1.Close()
                            rs1 = Nothing
                        End If

                        ' A TOTAL row is added only for two or more products, since a single
                        ' product's row would equal its total.
                        If tcbal > 1 Then
                            'gtot and amt
                            y1month = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y1month + 1

                            ' For each column, this adds every row from otot to the end using Val
                            ' on the cell text. The group header and the empty rows in that span
                            ' read as 0, so only product cells contribute.
                            For colno = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                                gtot1 = 0
                                For rowno = otot To myform.MSHFlexGrid1.Rows - 1
                                    rsAmount = myform.MSHFlexGrid1.get_TextMatrix(rowno, colno)
                                    gtot1 = Val(gtot1) + Val(rsAmount)
                                Next rowno
                                myform.MSHFlexGrid1.row = y1month - 1
                                myform.MSHFlexGrid1.col = 0
                                myform.MSHFlexGrid1.cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, "TOTAL : " & tcbal)
                                ' Columns headed AMT get two-decimal formatting; QTY and TOTAL
                                ' (QTY) columns get the plain sum.
                                If myform.MSHFlexGrid1.get_TextMatrix(0, colno) = "AMT" Then
                                    myform.MSHFlexGrid1.row = y1month - 1
                                    myform.MSHFlexGrid1.col = colno
                                    myform.MSHFlexGrid1.cellfontbold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, colno, Format(Val(gtot1), "########0.00"))
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, colno, gtot1)
                                End If
                            Next colno
                        End If

                        ' otot moves to the row the next group's header will be written to, and
                        ' the extra row leaves a blank line between groups.
                        y1month = myform.MSHFlexGrid1.Rows
                        otot = y1month
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If
                    rs.MoveNext()
                Loop
            End If

            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If

            'gtot and amt
            If Val(invoqty) > 1 Then
                ' The grand total re-queries the database per month over every party code in
                ' T_PROD instead of adding up grid cells. invoqty above 1 guarantees that T_PROD
                ' holds at least one code.
                y1month = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = y1month + 1

                cd = "0"
                tcd = "0"
                j = 2

                ' Uses the same token split as the per-product loop, writing one QTY and AMT pair
                ' per month from j = 2.
                pistr = Len(Trim(TNO1))
                srno = TNO1
                Do While Not (pistr = 0)
                    pistr1 = ""

                    r1month = myform.MSHFlexGrid1.get_Cols()
                    If r1month < j Then
                        myform.MSHFlexGrid1.set_Cols(r1month + 2)
                    End If

                    r1month1 = srno

                    pistr1of1 = Len(r1month1)
                    For i = 1 To pistr1of1
                        tmpstr = Mid(r1month1, i, 1)
                        If tmpstr = " " Then
                            pistr1 = VB.Left(r1month1, i - 1)
                            Exit For
                        End If
                    Next i
                    If pistr1 = "" Then
                        If srno <> "" Then
                            pistr1 = srno
                        End If
                    End If


                    pistrlen = Len(pistr1)
                    pistrlen1 = Len(srno)
                    pistrdiff = pistrlen1 - pistrlen

                    srno = VB.Right(srno, pistrdiff)
                    srno = LTrim(RTrim(srno))

                    rs5 = New ADODB.Recordset
                    ' Without a product filter, this sums all products for the month across the
                    ' collected parties.
                    rs5.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product Inner JOin(inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') = '" & LTrim(RTrim(pistr1)) & "' And Val(inventory.Pcode) In(" & T_PROD & ")", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    rsqty = rs5.Fields("Qty").Value

                    ' The month quantity goes through Val before it is written; an empty cell is
                    ' still replaced by 0 below.
                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, Val(rsqty))
                    If myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j - 1) = "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, "0")
                    End If

                    rsAmount = rs5.Fields("Amount").Value
                    cd = Val(cd) + Val(rsqty)
                    tcd = Val(tcd) + Val(rsAmount)

                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(Val(rsAmount), "########0.00"))

                    If (myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j)) = "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, "0.00")
                    End If

                    If Not IsNothing(rs5) Then
                        If rs5.State = 1 Then rs5.Close()
                        rs5 = Nothing
                    End If

                    pistr = Len(srno)
                    j = j + 2
                Loop

                ' j now points at the TOTAL AMT column, so cd and tcd go into the TOTAL pair.
                r1month = myform.MSHFlexGrid1.get_Cols()
                If r1month < j Then
                    myform.MSHFlexGrid1.set_Cols(r1month + 2)
                End If

                myform.MSHFlexGrid1.row = y1month - 1
                myform.MSHFlexGrid1.col = 0
                ' The label cell is highlighted yellow, and the two total cells are set to bold.
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, "G TOTAL : ")

                myform.MSHFlexGrid1.row = y1month - 1
                myform.MSHFlexGrid1.col = j - 1
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, cd)

                myform.MSHFlexGrid1.row = y1month - 1
                myform.MSHFlexGrid1.col = j
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(Val(tcd), "########0.00"))

                ' Adds one trailing row after the grand total.
                y1month = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = y1month + 1
            End If
        ElseIf qtype = 2 Then
            ' Party mode: each listed party becomes a group, with the same layout as district
            ' mode.
            myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CSng(myform.Label3.Font.size), FontStyle.Bold)
            myform.Label3.Text = "Party Product Wise Inventory Report From : " & VB.Format(cdt1, "dd/MM/yy") & " To " & VB.Format(cdt2, "dd/MM/yy")
            ' P_TPROD1 is pasted inside IN(...), so it must already be a list of party codes;
            ' parties are returned once each, ordered by name.
            mSql = "SELECT DISTINCT party.pname,party.pcode FROM party WHERE PARTY.PCODE in(" & P_TPROD1 & ") ORDER BY PARTY.PNAME"
            rs = New ADODB.Recordset
            rs.Open(mSql, dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If rs.RecordCount > 0 Then
                r1month = "0"
                ry1month = "0"
                otot = 2
                rs.MoveFirst()
                cnopen = rs.RecordCount

                Do While rs.EOF = False
                    ' PCODE holds a single party code here, not a list.
                    PCODE = rs.Fields("PCODE").Value
                    ' Every listed party is appended to T_PROD, even one that later produces no
                    ' rows; such a party adds nothing to the grand-total sums.
                    If PCODE <> "" Then
                        If T_PROD = "" Then
                            T_PROD = "'" & SK_InvSqlLiteral(PCODE) & "'"
                        Else
                            T_PROD = T_PROD & " , '" & SK_InvSqlLiteral(PCODE) & "'"
                        End If
                    End If

                    rs1 = New ADODB.Recordset
                    ' Lists the products this party has inventory detail for in the selected
                    ' months.
                    rs1.Open("Select Distinct inventorydetail.Pno As Productno, Product.Pname As Productname From Product INNER JOIN (inventorydetail INNER JOIN Inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') In(" & TNO & ")  And Val(inventory.Pcode) = '" & SK_InvSqlLiteral(PCODE) & "'", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    T_main = rs1.RecordCount
                    ' A party gets a header and rows only if it has at least one product in range;
                    ' RecordCount works because the cursor is static.
                    If T_main > 0 Then
                        invoqty = Val(invoqty) + 1
                        y1month = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = y1month + 1
                        myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, rs.Fields("PNAME").Value)
                        myform.MSHFlexGrid1.Row = y1month - 1
                        myform.MSHFlexGrid1.Col = 0

                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        tcbal = 0
                        Do While rs1.EOF = False
                            cd = "0"
                            tcd = "0"
                            j = 2
                            y1month = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y1month + 1
                            myDate = rs1.Fields("Productno").Value

                            r1month = myform.MSHFlexGrid1.get_Cols() - 1
                            myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, rs1.Fields("Productname").Value)


                            pistr = Len(Trim(TNO1))
                            srno = TNO1
                            Do While Not (pistr = 0)
                                pistr1 = ""

                                r1month = myform.MSHFlexGrid1.get_Cols()
                                If r1month < j Then
                                    myform.MSHFlexGrid1.set_Cols(r1month + 2)
                                End If

                                r1month1 = srno

                                pistr1of1 = Len(r1month1)
                                For i = 1 To pistr1of1
                                    tmpstr = Mid(r1month1, i, 1)
                                    If tmpstr = " " Then
                                        pistr1 = VB.Left(r1month1, i - 1)
                                        Exit For
                                    End If
                                Next i
                                If pistr1 = "" Then
                                    If srno <> "" Then
                                        pistr1 = srno
                                    End If
                                End If

                                pistrlen = Len(pistr1)
                                pistrlen1 = Len(srno)
                                pistrdiff = pistrlen1 - pistrlen

                                srno = VB.Right(srno, pistrdiff)
                                srno = LTrim(RTrim(srno))

                                rs5 = New ADODB.Recordset
                                ' Sums quantity and quantity times rate for this product, month
                                ' and party.
                                rs5.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product INNER JOIN (inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') = '" & LTrim(RTrim(pistr1)) & "' and  val(inventorydetail.Pno) = '" & SK_InvSqlLiteral(myDate) & "' And Val(inventory.Pcode) = '" & SK_InvSqlLiteral(PCODE) & "'", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


                                T_main = rs5.RecordCount

                                tmp = T_main

                                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, rs5.Fields("Qty").Value)
                                If myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j - 1) = "" Then
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, "0")
                                End If

                                rsqty = rs5.Fields("Qty").Value
                                rsAmount = rs5.Fields("Amount").Value
                                cd = Val(cd) + Val(rsqty)
                                tcd = Val(tcd) + Val(rsAmount)

                                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(rs5.Fields("Amount").Value, "########0.00"))

                                If (myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j)) = "" Then
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, "0.00")
                                End If

                                If Not IsNothing(rs5) Then
                                    If rs5.State = 1 Then rs5.Close()
                                    rs5 = Nothing
                                End If
                                pistr = Len(srno)
                                j = j + 2
                            Loop


                            r1month = myform.MSHFlexGrid1.get_Cols()
                            If r1month < j Then
                                myform.MSHFlexGrid1.set_Cols(r1month + 2)
                            End If

                            myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, cd)

                            myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(Val(tcd), "########0.00"))

                            tcbal = Val(tcbal) + 1
                            rs1.MoveNext()
                        Loop

                        ' Same TOTAL-row logic as district mode, except that every total cell is
                        ' set to bold before it is written.
                        If tcbal > 1 Then
                            y1month = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y1month + 1

                            For colno = 1 To myform.MSHFlexGrid1.get_Cols() - 1
                                gtot1 = 0
                                For rowno = otot To myform.MSHFlexGrid1.Rows - 1
                                    rsAmount = myform.MSHFlexGrid1.get_TextMatrix(rowno, colno)
                                    gtot1 = Val(gtot1) + Val(rsAmount)
                                Next rowno
                                myform.MSHFlexGrid1.row = y1month - 1
                                myform.MSHFlexGrid1.col = 0
                                myform.MSHFlexGrid1.cellfontbold = True
                                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, "TOTAL : " & tcbal)
                                myform.MSHFlexGrid1.row = y1month - 1
                                myform.MSHFlexGrid1.col = colno
                                myform.MSHFlexGrid1.cellfontbold = True
                                If myform.MSHFlexGrid1.get_TextMatrix(0, colno) = "AMT" Then
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, colno, Format(Val(gtot1), "########0.00"))
                                Else
                                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, colno, gtot1)
                                End If
                            Next colno
                        End If

                        ' Moves otot to the next header row and leaves one blank spacer row, as in
                        ' district mode.
                        y1month = myform.MSHFlexGrid1.Rows
                        otot = y1month
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    End If

                    ' rs1 is closed after each party, whether or not the party produced rows.
                    If Not IsNothing(rs1) Then
                        If rs1.State = 1 Then rs1.Close()
                        rs1 = Nothing
                    End If

                    rs.MoveNext()
                Loop
            End If

            'gtot and amt
            If Val(invoqty) > 1 Then
                ' Grand-total row for party mode, computed the same way from T_PROD.
                y1month = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = y1month + 1

                cd = "0"
                tcd = "0"
                j = 2

                pistr = Len(Trim(TNO1))
                srno = TNO1
                Do While Not (pistr = 0)
                    pistr1 = ""

                    r1month = myform.MSHFlexGrid1.get_Cols()
                    If r1month < j Then
                        myform.MSHFlexGrid1.set_Cols(r1month + 2)
                    End If

                    r1month1 = srno

                    pistr1of1 = Len(r1month1)
                    For i = 1 To pistr1of1
                        tmpstr = Mid(r1month1, i, 1)
                        If tmpstr = " " Then
                            pistr1 = VB.Left(r1month1, i - 1)
                            Exit For
                        End If
                    Next i
                    If pistr1 = "" Then
                        If srno <> "" Then
                            pistr1 = srno
                        End If
                    End If


                    pistrlen = Len(pistr1)
                    pistrlen1 = Len(srno)
                    pistrdiff = pistrlen1 - pistrlen

                    srno = VB.Right(srno, pistrdiff)
                    srno = LTrim(RTrim(srno))

                    rs5 = New ADODB.Recordset
                    rs5.Open("Select Sum(inventorydetail.quantity) As Qty, Sum(inventorydetail.quantity * inventorydetail.rate) As Amount From Product Inner JOin(inventorydetail INNER JOIN inventory On inventorydetail.inventoryno = inventory.inventoryno) On inventorydetail.Pno = Product.Pno1 Where Format(inventory.dateofinventory,'MMMyy') = '" & LTrim(RTrim(pistr1)) & "' And Val(inventory.Pcode) In(" & T_PROD & ")", dbSalesSqlServer, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                    rsqty = rs5.Fields("Qty").Value

                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, Val(rsqty))
                    If myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j - 1) = "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, 0)
                    End If

                    rsAmount = rs5.Fields("Amount").Value
                    cd = Val(cd) + Val(rsqty)
                    tcd = Val(tcd) + Val(rsAmount)

                    myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(Val(rsAmount), "########0.00"))

                    If (myform.MSHFlexGrid1.get_TextMatrix(y1month - 1, j)) = "" Then
                        myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, "0.00")
                    End If

                    If Not IsNothing(rs5) Then
                        If rs5.State = 1 Then rs5.Close()
                        rs5 = Nothing
                    End If

                    pistr = Len(srno)
                    j = j + 2
                Loop

                r1month = myform.MSHFlexGrid1.get_Cols()
                If r1month < j Then
                    myform.MSHFlexGrid1.set_Cols(r1month + 2)
                End If

                ' In this mode, the label and both total cells are highlighted yellow rather than
                ' bold, and no trailing row is added afterward.
                myform.MSHFlexGrid1.row = y1month - 1
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, 0, "G TOTAL : ")

                myform.MSHFlexGrid1.row = y1month - 1
                myform.MSHFlexGrid1.col = j - 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j - 1, cd)

                myform.MSHFlexGrid1.row = y1month - 1
                myform.MSHFlexGrid1.col = j
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(y1month - 1, j, Format(Val(tcd), "########0.00"))
            End If

            ' Releases the party recordset once every party has been processed.
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
        End If

        Call pmsCloseProcess(ProcessNo)
        ' Logs the form caption and the first 200 characters of the report title for the operator.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        ' When letterformat is nonzero, the form is hidden, so the grid is filled without being
        ' left on screen.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        dbSalesSqlServer.Close()
        ' Requests a garbage collection after the recordsets and connection have been dropped.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Returns an empty string for Nothing or DBNull; otherwise returns the text with each single
    ''' quote doubled, so a'b becomes a''b and can sit inside a single-quoted SQL literal.
    ''' </summary>
    Private Function SK_InvSqlLiteral(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return Replace(CStr(value), "'", "''")
    End Function
End Class
