Option Strict Off
Option Explicit On
Imports ADODB
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Builds a month-by-month stock reconciliation grid on the passed form from sales, transfers
    ''' out, credits and inventory counts, grouped by HQtr (district name) and party, by HQtr only,
    ''' or by party only. It first lays out twelve columns per month from the first of cdt1's month
    ''' through cdt2. It then runs one UNION query whose rows carry a Type code that picks the
    ''' column pair each quantity and amount goes to. The rows must arrive sorted by the grouping
    ''' keys: the loop inserts header rows when a key changes, adds each row's values into the
    ''' current product row and into three running-total arrays, and recomputes the derived columns.
    ''' Group and grand total rows come from those arrays when a group ends and after the last
    ''' record. Progress runs through pmsSetProcess and pmsProcessStatus, which can stop the run
    ''' early, and the finished run is recorded with WriteUserlog.
    ''' </summary>
    Public Sub SK_InvHQRPartyReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal P_Grt As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Errors do not stop the method: a failing statement is skipped and the next one runs, so
        ' a bad query or missing field leaves cells empty instead of raising.
        On Error Resume Next
        Dim tcol As String
        Dim tState As String
        Dim tCount As String
        Dim SSql As String
        Dim myErrorLog As New clsPmsErrorLog
        Dim mcon As New ADODB.Connection
        Dim Tmpchar As Long
        Dim sqlstring As String
        Dim x As String

        Dim colindex As Integer
        Dim colindex1 As Object
        Dim Qty1 As Double
        Dim amt1 As Double
        Dim str1 As String
        Dim STrfrom As String
        Dim mnthstr As String
        Dim mnthstr1 As String
        Dim mnthName1 As String
        Dim chkdwn As String
        Dim TOTALARR() As Object
        Dim BlankQtyArr() As Object
        Dim TotalArr1() As Object
        Dim process_id As Integer
        Dim ProcessCount As String
        Dim HQtrLastcol As Integer
        Dim HQr As String
        Dim PartyLastcol As Integer
        Dim PartyName As String
        Dim ProdName As String
        Dim tmpHQtr As String
        Dim tmpParty As String
        Dim tmpprod As String
        Dim y2 As Integer
        Dim loopi As Object
        Dim HtpStore As String
        Dim sale As String
        Dim transferout As String
        Dim credit As String
        Dim inventory As String
        Dim openinv As String

        ' This one connection serves the single recordset below and is closed either when the run
        ' is stopped from the progress display or at the end of the method.
        mcon.Open(constring)

        Dim RecCont As Long

        Dim rs As New ADODB.Recordset

        ' P_Grt picks the grouping: 1 groups rows by HQtr then party, 2 by HQtr only, 3 by party
        ' only. It also decides the report title, the sort order and which total rows appear.
        If P_Grt = 1 Then
            x = "HQtr / Party Wise Inventory Report"
        End If
        If P_Grt = 2 Then
            x = "HQtr Wise Inventory Report"
        End If
        If P_Grt = 3 Then
            x = "Party Wise Inventory Report"
        End If
        ' The caption keeps the label's font face and size but forces bold, then shows the title
        ' with both requested dates as dd/MM/yy.
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = x & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        myform.Text = x
        myform.Show()


        ' tcol is pasted as it stands into every query's district number IN (...) list, so
        ' P_TPROD1 has to hold one or more district numbers written as a comma-separated SQL list.
        tcol = P_TPROD1

        ' The grid restarts with only the label column and two rows. Row 0 is the fixed header and
        ' row 1 is left blank, so the first row appended later lands at row 2.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)


        myform.MSHFlexGrid1.fixedrows = 1
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PARTY / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1) 'left
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 2)

        Dim CDate11, CDate22 As Date
        Dim STrfrom1 As String
        Dim STrfrom2 As String
        Dim Cols As Integer

        ' Months are stepped from day 1 of cdt1's month, so the loop counts whole months and
        ' includes cdt2's month whenever cdt2 is on or after that first day.
        CDate11 = DateSerial(Year(cdt1), Month(cdt1), 1)
        CDate22 = cdt2

        ' Each pass adds one block of twelve columns for a month. Example: cdt1 in March and cdt2
        ' in May give three passes; columns 1-12 belong to March, 13-24 to April and 25-36 to May,
        ' and the grid ends with 37 columns.
        Do While CDate11 <= CDate22
            STrfrom1 = Format(CDate11, "MMM yy")
            STrfrom1 = UCase(STrfrom1)

            ' STrfrom2 is the month before the current one; the opening-stock query reads
            ' inventory counted in that earlier month.
            STrfrom2 = Format(DateAdd("m", -1, CDate11), "MMM yy")
            STrfrom2 = UCase(STrfrom2)

            ' Cols is read before the grid grows, so it is the index of this month's first new
            ' column, the OPENING quantity; the rest of the block is addressed as Cols + 1 to Cols
            ' + 11.
            Cols = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(Cols + 12)
            ' The block follows a fixed offset layout that the arithmetic in the record loop
            ' depends on: +0/+1 opening, +2/+3 PRY, +4/+5 CURR, +6/+7 SEC, +8/+9 CDT, +10/+11
            ' SEC-CDT, each as quantity then amount. Changing the order here means changing every
            ' offset below.
            myform.MSHFlexGrid1.set_TextMatrix(0, Cols, STrfrom1 & "-OPENING")
            myform.MSHFlexGrid1.set_ColData(Cols, 4)
            myform.MSHFlexGrid1.set_ColWidth(Cols, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(Cols, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols, 7)
            ' All twelve columns of a block share this caption, the uppercased month text. The
            ' record loop finds a month by taking the first column whose caption matches, which is
            ' therefore always the block's OPENING column.
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 1, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 1, STrfrom1)


            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 2, "PRY(Q)")
            myform.MSHFlexGrid1.set_ColData(Cols + 2, 1)
            myform.MSHFlexGrid1.set_ColWidth(Cols + 2, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 2, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 2, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 2, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 3, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 3, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 3, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 3, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 3, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 4, "CURR(Q)")
            myform.MSHFlexGrid1.set_ColData(Cols + 4, 3)
            myform.MSHFlexGrid1.set_ColWidth(Cols + 4, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 4, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 4, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 4, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 5, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 5, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 5, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 5, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 5, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 6, "SEC(Q)")
            myform.MSHFlexGrid1.set_ColData(Cols + 6, 5)
            myform.MSHFlexGrid1.set_ColWidth(Cols + 6, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 6, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 6, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 6, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 7, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 7, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 7, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 7, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 7, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 8, "CDT(Q)")
            myform.MSHFlexGrid1.set_ColData(Cols + 8, 2)
            myform.MSHFlexGrid1.set_ColWidth(Cols + 8, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 8, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 8, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 8, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 9, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 9, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 9, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 9, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 9, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 10, "SEC-CDT(Q)")
            myform.MSHFlexGrid1.set_ColData(Cols + 10, 6)
            myform.MSHFlexGrid1.set_ColWidth(Cols + 10, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 10, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 10, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 10, STrfrom1)

            myform.MSHFlexGrid1.set_TextMatrix(0, Cols + 11, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(Cols + 11, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(Cols + 11, 7) 'right
            myform.MSHFlexGrid1.set_ColAlignmentFixed(Cols + 11, 7)
            myform.MSHFlexGrid1.set_ColHeaderCaption(0, Cols + 11, STrfrom1)

            ' mnthstr collects every month of the range as quoted month strings for the IN filters
            ' of the sale, transfer, credit and inventory queries.
            If mnthstr = "" Then
                mnthstr = "'" & STrfrom1 & "'"
            Else
                mnthstr = mnthstr & ",'" & STrfrom1 & "'"
            End If

            ' mnthstr1 holds the same months shifted back by one and is used only by the
            ' opening-stock query.
            If mnthstr1 = "" Then
                mnthstr1 = "'" & STrfrom2 & "'"
            Else
                mnthstr1 = mnthstr1 & ",'" & STrfrom2 & "'"
            End If
            CDate11 = DateAdd("m", 1, CDate11)
        Loop

        ' colindex is the last grid column index, so each total array below has one slot per grid
        ' column; slot 0, the label column, is never added to.
        colindex = myform.MSHFlexGrid1.get_Cols - 1

        ' TOTALARR holds the current HQtr's totals, BlankQtyArr the current party's totals, and
        ' TotalArr1 the grand totals, which are never cleared during the run.
        ReDim TOTALARR(colindex)
        ReDim BlankQtyArr(colindex)
        ReDim TotalArr1(colindex)

        ' Only credit detail lines whose Status is in this list are counted.
        chkdwn = "'B','E','F'"

        ' Each query returns the same nine columns: a Type code that later selects the target
        ' columns, HQR, Party, Product, the month text Smonth, the document date, and summed
        ' quantity and amount. Grouping includes the date, so one product can return several rows
        ' in a month, and the loop adds them into the same cells. Sales (Type 1) and transfers
        ' (Type 2) value a line as quantity times rate minus discount.
        sale = "SELECT '1' As Type,'1' As Type1,district.districtname AS HQR,Party.Pname As Party, product.pname As Product,Format(Sale.Invdate,'MMM yy') As Smonth,Sale.Invdate As Invdate, Sum(Saledetail.quantity) AS Qty, Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt " & _
        "FROM (((Sale " & _
        "INNER JOIN Saledetail ON Sale.Invno = Saledetail.Invno) " & _
        "INNER JOIN product ON Saledetail.pno1 = product.pno1)" & _
        "INNER JOIN Party On Sale.Pcode = Party.Pcode) " & _
        "INNER JOIN district ON Party.Partydistrict = district.districtno Where Format(Sale.Invdate,'MMM yy') In (" & mnthstr & ") and district.districtnO In (" & tcol & ") GROUP BY district.districtname, product.pname,Party.Pname,Sale.Invdate"

        transferout = "SELECT '2' As Type,'1' As Type1,district.districtname AS HQR,Party.Pname As Party, product.pname As Product,Format(Transferout.Invdate,'MMM yy') As Smonth,Transferout.Invdate As Invdate, Sum(Transferoutdetail.quantity) AS Qty, Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt " & _
        "FROM (((Transferout " & _
        "INNER JOIN Transferoutdetail ON Transferout.Invno = Transferoutdetail.Invno) " & _
        "INNER JOIN product ON Transferoutdetail.pno1 = product.pno1)" & _
        "INNER JOIN Party On Transferout.Pcode = Party.Pcode) " & _
        "INNER JOIN district ON Party.Partydistrict = district.districtno Where Format(Transferout.Invdate,'MMM yy') In (" & mnthstr & ") and district.districtnO In (" & tcol & ") GROUP BY district.districtname, product.pname,Party.Pname,Transferout.Invdate"

        ' Credits are Type 3 and use Rate1 instead of Rate, besides the status filter.
        credit = "SELECT '3' As Type,'2' As Type1,district.districtname AS HQR,Party.Pname As Party, product.pname As Product,Format(Credit.Creditdate,'MMM yy') As Smonth,Credit.Creditdate As Invdate, Sum(Creditdetail.quantity) AS Qty, Sum(Creditdetail.quantity*Creditdetail.Rate1-Creditdetail.discount) AS Amt " & _
        "FROM (((Credit " & _
        "INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno) " & _
        "INNER JOIN product ON Creditdetail.pno1 = product.pno1)" & _
        "INNER JOIN Party On Credit.Pcode = Party.Pcode) " & _
        "INNER JOIN district ON Party.Partydistrict = district.districtno Where Format(Credit.Creditdate,'MMM yy') In (" & mnthstr & ") and district.districtnO In (" & tcol & ") And Creditdetail.Status In (" & chkdwn & ") GROUP BY district.districtname, product.pname,Party.Pname,Credit.Creditdate"

        ' Inventory counts of the reported months are Type 4 and are valued at quantity times
        ' rate, with no discount.
        inventory = "SELECT '4' As Type,'3' As Type1,district.districtname AS HQR,Party.Pname As Party, product.pname As Product,Format(Inventory.dateofinventory,'MMM yy') As Smonth,Inventory.dateofinventory As Invdate, Sum(inventorydetail.quantity) AS Qty, Sum(Inventorydetail.quantity*Inventorydetail.Rate) AS Amt " & _
        "FROM (((Inventory " & _
        "INNER JOIN Inventorydetail ON Inventory.Inventoryno = Inventorydetail.Inventoryno) " & _
        "INNER JOIN product ON Inventorydetail.pno = product.pno1)" & _
        "INNER JOIN Party On Inventory.Pcode = Party.Pcode) " & _
        "INNER JOIN district ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & mnthstr & ") and district.districtnO In (" & tcol & ") GROUP BY district.districtname, product.pname,Party.Pname,inventory.dateofinventory"

        ' Opening stock is Type 5: inventory counted in the previous month (mnthstr1) with its
        ' date moved one month forward, so it lands in the following month's OPENING columns. The
        ' month expression has no alias here, but a UNION takes its column names from the first
        ' SELECT, so the loop still reads it as Smonth.
        openinv = "SELECT '5' As Type,'4' As Type1,district.districtname AS HQR,Party.Pname As Party, product.pname As Product,Format((Dateadd('m',1,Inventory.dateofinventory)),'MMM yy'),(Dateadd('m',1,Inventory.dateofinventory)) As Invdate, Sum(inventorydetail.quantity) AS Qty, Sum(Inventorydetail.quantity*Inventorydetail.Rate) AS Amt " & _
        "FROM (((Inventory " & _
        "INNER JOIN Inventorydetail ON Inventory.Inventoryno = Inventorydetail.Inventoryno) " & _
        "INNER JOIN product ON Inventorydetail.pno = product.pno1)" & _
         "INNER JOIN Party On Inventory.Pcode = Party.Pcode) " & _
        "INNER JOIN district ON Party.Partydistrict = district.districtno Where Format(inventory.dateofinventory,'MMM yy') In (" & mnthstr1 & ") and district.districtnO In (" & tcol & ") GROUP BY district.districtname, product.pname,Party.Pname,inventory.dateofinventory"

        ' P_RTYPE picks the source feeding the PRY columns: 1 sales, 2 transfers out, 3 both.
        ' Credits, inventory and opening stock are included in each of the three cases.
        If P_RTYPE = 1 Then
            SSql = sale & " UNION " & credit & " UNION " & inventory & " UNION " & openinv & ""
        ElseIf P_RTYPE = 2 Then
            SSql = transferout & " UNION " & credit & " UNION " & inventory & " UNION " & openinv & ""
        ElseIf P_RTYPE = 3 Then
            SSql = sale & " UNION " & transferout & " UNION " & credit & " UNION " & inventory & " UNION " & openinv & ""
        End If

        ' The ORDER BY must match the grouping chosen by P_Grt, because the loop sees a new group
        ' only by comparing each row's key with the previous row's. Within a product, rows come in
        ' date order.
        If P_Grt = 1 Then
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(SSql & " Order By HQR,Party,Product,Invdate", mcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ElseIf P_Grt = 2 Then
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(SSql & " Order By HQR,Product,Invdate", mcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        ElseIf P_Grt = 3 Then
            rs = Nothing
            rs = New ADODB.Recordset
            rs.Open(SSql & " Order By Party,Product,Invdate", mcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        End If
        ' The static cursor opened above lets RecordCount give the real row count. With no rows,
        ' the whole body is skipped and only the cleanup below runs.
        tCount = rs.RecordCount

        If CDbl(tCount) > 0 Then
            RecCont = rs.RecordCount
            Do While Not rs.EOF

                'New key process start

                If letterformat = 0 Then
                    ' With letterformat 0, progress is driven from the recordset position.
                    ' Position 1 starts the display and stores its id in process_id; every later
                    ' row asks pmsProcessStatus whether to stop.
                    tState = CStr(rs.AbsolutePosition)
                    Tmpchar = CStr(tState)
                    sqlstring = x & " From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

                    If Val(Tmpchar) = 1 Then
                        process_id = pmsSetProcess("Please Wait !!! Preparing Report.....", sqlstring)
                    Else
                        ' A True result ends the report at once: the recordset and connection are
                        ' closed and the method returns. The grid keeps what was filled so far,
                        ' and the final blank row, pmsCloseProcess and the user log are all
                        ' skipped.
                        If pmsProcessStatus(process_id, "") Then
                            rs.Close()
                            mcon.Close()
                            Exit Sub
                        End If
                    End If
                    ProcessCount = "Gathering Information....."

                    'New key process End
                End If


                ' HQtr break handling for groupings 1 and 2. An empty district name is shown as
                ' BLANK HQR, and tmpHQtr stores the previous row's name in the same form, so the
                ' comparison is like for like.
                If P_Grt = 1 Or P_Grt = 2 Then
                    If rs("HQR").Value <> "" Then

                        HQr = rs("HQR").Value
                    Else
                        HQr = "BLANK HQR"
                    End If

                    ' When the HQtr changes, pending totals are written in order, party total
                    ' before HQtr total. Both arrays are cleared right after the new header row,
                    ' so reversing these steps would lose the totals.
                    If HQr <> tmpHQtr Then
                        ' With grouping 1, the last party of the old HQtr is still open here. Its
                        ' total row appears only if it had more than one product row, because a
                        ' single product row would repeat the same figures.
                        If PartyLastcol > 1 And P_Grt = 1 Then
                            y2 = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y2 + 1
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, 0, "PARTY TOTAL : ")

                            For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                                If myform.MSHFlexGrid1.get_TextMatrix(0, colindex1) = "AMT" Then
                                    myform.MSHFlexGrid1.Row = y2
                                    myform.MSHFlexGrid1.Col = colindex1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(BlankQtyArr(colindex1)), "########0.00"))
                                Else
                                    myform.MSHFlexGrid1.Row = y2
                                    myform.MSHFlexGrid1.Col = colindex1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(BlankQtyArr(colindex1)), "########0.0####"))

                                End If
                            Next colindex1
                        End If

                        ' HQtrLastcol counts parties under the HQtr in grouping 1 and product rows
                        ' in grouping 2, so the HQtr total is left out when there is only one of
                        ' them.
                        If HQtrLastcol > 1 Then
                            y2 = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y2 + 1
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, 0, "HQtr TOTAL : ")

                            For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                                If myform.MSHFlexGrid1.get_TextMatrix(0, colindex1) = "AMT" Then
                                    myform.MSHFlexGrid1.Row = y2
                                    myform.MSHFlexGrid1.Col = colindex1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(TOTALARR(colindex1)), "########0.00"))
                                Else
                                    myform.MSHFlexGrid1.Row = y2
                                    myform.MSHFlexGrid1.Col = colindex1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(TOTALARR(colindex1)), "########0.0####"))

                                End If
                            Next colindex1
                        End If

                        ' A blank spacer row separates a new HQtr from the previous one. It is not
                        ' added before the first HQtr, where HQtrLastcol is still 0.
                        If HQtrLastcol > 0 Then
                            y2 = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y2 + 1
                        End If
                        ' The HQtr name goes in a new row. Its label cell is made the current cell
                        ' so that CellBackColor colours only that cell.
                        y2 = myform.MSHFlexGrid1.Rows

                        myform.MSHFlexGrid1.Rows = y2 + 1
                        myform.MSHFlexGrid1.set_TextMatrix(y2, 0, HQr)
                        myform.MSHFlexGrid1.Row = y2
                        myform.MSHFlexGrid1.Col = 0

                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                        ' Clearing the party and product trackers forces the next party and
                        ' product to open new rows, even when their names equal the last ones
                        ' under the previous HQtr. This also keeps y2 from pointing at the header
                        ' row when values are added.
                        PartyName = ""
                        tmpParty = ""
                        ProdName = ""
                        tmpprod = ""
                        PartyLastcol = 0
                        HQtrLastcol = 0

                        ' HtpStore counts yellow header rows: HQtr headers here and party headers
                        ' in grouping 3. The grand total appears only when there is more than one.
                        HtpStore = HtpStore + 1

                        ' The HQtr and party totals both restart at zero; TotalArr1 keeps running.
                        For loopi = LBound(BlankQtyArr) To UBound(BlankQtyArr)
                            BlankQtyArr(loopi) = 0
                            TOTALARR(loopi) = 0
                        Next loopi

                    End If

                    If rs("HQR").Value <> "" Then

                        tmpHQtr = rs("HQR").Value
                    Else
                        tmpHQtr = "BLANK HQR"

                    End If

                End If

                ' Party break handling for groupings 1 and 3. It runs after the HQtr check, so a
                ' new HQtr has already reset tmpParty and its first party always opens a row.
                If P_Grt = 1 Or P_Grt = 3 Then

                    PartyName = rs("Party").Value

                    If PartyName <> tmpParty Then
                        ' The previous party's total row is written only when it had more than one
                        ' product row. In grouping 1, right after an HQtr change, PartyLastcol is
                        ' already 0, so the party total written above is not repeated.
                        If PartyLastcol > 1 Then
                            y2 = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y2 + 1
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = 0
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, 0, "PARTY TOTAL : ")

                            For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                                If myform.MSHFlexGrid1.get_TextMatrix(0, colindex1) = "AMT" Then
                                    myform.MSHFlexGrid1.Row = y2
                                    myform.MSHFlexGrid1.Col = colindex1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(BlankQtyArr(colindex1)), "########0.00"))
                                Else
                                    myform.MSHFlexGrid1.Row = y2
                                    myform.MSHFlexGrid1.Col = colindex1
                                    myform.MSHFlexGrid1.CellFontBold = True
                                    myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(BlankQtyArr(colindex1)), "########0.0####"))

                                End If
                            Next colindex1
                        End If

                        ' In grouping 3 parties are the top level, so a spacer row comes before
                        ' every party after the first.
                        If P_Grt = 3 And PartyLastcol > 0 Then
                            y2 = myform.MSHFlexGrid1.Rows
                            myform.MSHFlexGrid1.Rows = y2 + 1
                        End If

                        ' The party name gets its own row: yellow and counted in HtpStore in
                        ' grouping 3, bold under its HQtr in grouping 1.
                        y2 = myform.MSHFlexGrid1.Rows
                        myform.MSHFlexGrid1.Rows = y2 + 1
                        myform.MSHFlexGrid1.set_TextMatrix(y2, 0, PartyName)
                        myform.MSHFlexGrid1.Row = y2
                        myform.MSHFlexGrid1.Col = 0

                        If P_Grt = 3 Then
                            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                            HtpStore = HtpStore + 1
                        Else
                            myform.MSHFlexGrid1.CellFontBold = True
                        End If

                        ' A new party resets its product count and adds one to the HQtr's party
                        ' count. It also clears the product tracker, so its first product always
                        ' gets a new row, and restarts the party totals.
                        PartyLastcol = 0
                        HQtrLastcol = HQtrLastcol + 1
                        ProdName = ""
                        tmpprod = ""

                        For loopi = LBound(BlankQtyArr) To UBound(BlankQtyArr)
                            BlankQtyArr(loopi) = 0
                        Next loopi

                    End If
                    tmpParty = rs("Party").Value

                End If

                ' A product row is added when the product name differs from the previous row's.
                ' The sort puts dates after product, so all of a product's rows in the current
                ' group arrive together, and y2 stays on its row while they are added.
                ProdName = rs("Product").Value


                If ProdName <> tmpprod Then


                    y2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = y2 + 1
                    myform.MSHFlexGrid1.set_TextMatrix(y2, 0, rs("Product").Value)
                    ' PartyLastcol counts the product rows of the current party; in grouping 2,
                    ' products are also what HQtrLastcol counts.
                    PartyLastcol = PartyLastcol + 1
                    If P_Grt = 2 Then
                        HQtrLastcol = HQtrLastcol + 1
                    End If

                End If
                tmpprod = rs("Product").Value

                ' A null quantity or amount becomes an empty string here and is taken as 0.
                If rs("Qty").Value.ToString <> "" Then
                    Qty1 = rs("Qty").Value
                Else
                    Qty1 = 0
                End If

                If rs("Amt").Value.ToString <> "" Then
                    amt1 = rs("Amt").Value
                Else
                    amt1 = 0
                End If


                ' Smonth is the row's month text, already moved forward a month for opening stock.
                ' It is used to find the row's month block.
                str1 = rs("Smonth").Value



                ' Scans the grid columns for the first header caption equal to the month text,
                ' ignoring case; STrfrom then holds that block's OPENING column. Example: a Type 4
                ' row of the second reported month gives STrfrom 13, and its values are added into
                ' columns 17 and 18.
                For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                    mnthName1 = myform.MSHFlexGrid1.get_ColHeaderCaption(0, colindex1)

                    If UCase(str1) = UCase(mnthName1) Then
                        STrfrom = colindex1
                        Exit For
                    End If

                Next colindex1


                ' Type decides which pair receives the values; Types 1 and 2 both go to PRY at
                ' +2/+3. Each cell is added to as a number and then rewritten in display format.
                ' The same values are added to the HQtr, party and grand total arrays.
                If STrfrom > 0 Then

                    If rs("Type").Value = 1 Or rs("Type").Value = 2 Then

                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 2, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 2)) + Val(Qty1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 2, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 2)), "########0.0###"))

                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 3, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 3)) + Val(amt1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 3, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 3)), "########0.00"))

                        TOTALARR(STrfrom + 2) = Val(TOTALARR(STrfrom + 2)) + Val(Qty1)
                        TOTALARR(STrfrom + 3) = Val(TOTALARR(STrfrom + 3)) + Val(amt1)

                        BlankQtyArr(STrfrom + 2) = Val(BlankQtyArr(STrfrom + 2)) + Val(Qty1)
                        BlankQtyArr(STrfrom + 3) = Val(BlankQtyArr(STrfrom + 3)) + Val(amt1)

                        TotalArr1(STrfrom + 2) = Val(TotalArr1(STrfrom + 2)) + Val(Qty1)
                        TotalArr1(STrfrom + 3) = Val(TotalArr1(STrfrom + 3)) + Val(amt1)

                    ElseIf rs("Type").Value = 3 Then

                        ' Credits (Type 3) go to CDT at +8/+9.
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 8, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 8)) + Val(Qty1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 8, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 8)), "########0.0###"))

                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 9, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 9)) + Val(amt1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 9, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 9)), "########0.00"))

                        TOTALARR(STrfrom + 8) = Val(TOTALARR(STrfrom + 8)) + Val(Qty1)
                        TOTALARR(STrfrom + 9) = Val(TOTALARR(STrfrom + 9)) + Val(amt1)

                        BlankQtyArr(STrfrom + 8) = Val(BlankQtyArr(STrfrom + 8)) + Val(Qty1)
                        BlankQtyArr(STrfrom + 9) = Val(BlankQtyArr(STrfrom + 9)) + Val(amt1)

                        TotalArr1(STrfrom + 8) = Val(TotalArr1(STrfrom + 8)) + Val(Qty1)
                        TotalArr1(STrfrom + 9) = Val(TotalArr1(STrfrom + 9)) + Val(amt1)

                    ElseIf rs("Type").Value = 4 Then

                        ' Inventory counts (Type 4) go to CURR at +4/+5.
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 4, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 4)) + Val(Qty1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 4, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 4)), "########0.0###"))

                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 5, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 5)) + Val(amt1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 5, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 5)), "########0.00"))

                        TOTALARR(STrfrom + 4) = Val(TOTALARR(STrfrom + 4)) + Val(Qty1)
                        TOTALARR(STrfrom + 5) = Val(TOTALARR(STrfrom + 5)) + Val(amt1)

                        BlankQtyArr(STrfrom + 4) = Val(BlankQtyArr(STrfrom + 4)) + Val(Qty1)
                        BlankQtyArr(STrfrom + 5) = Val(BlankQtyArr(STrfrom + 5)) + Val(amt1)

                        TotalArr1(STrfrom + 4) = Val(TotalArr1(STrfrom + 4)) + Val(Qty1)
                        TotalArr1(STrfrom + 5) = Val(TotalArr1(STrfrom + 5)) + Val(amt1)

                    ElseIf rs("type").Value = 5 Then

                        ' Opening stock (Type 5) goes to the OPENING pair at +0/+1.
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom)) + Val(Qty1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom)), "########0.0###"))

                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 1, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 1)) + Val(amt1))
                        myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 1, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 1)), "########0.00"))

                        TOTALARR(STrfrom) = Val(TOTALARR(STrfrom)) + Val(Qty1)
                        TOTALARR(STrfrom + 1) = Val(TOTALARR(STrfrom + 1)) + Val(amt1)

                        BlankQtyArr(STrfrom) = Val(BlankQtyArr(STrfrom)) + Val(Qty1)
                        BlankQtyArr(STrfrom + 1) = Val(BlankQtyArr(STrfrom + 1)) + Val(amt1)

                        TotalArr1(STrfrom) = Val(TotalArr1(STrfrom)) + Val(Qty1)
                        TotalArr1(STrfrom + 1) = Val(TotalArr1(STrfrom + 1)) + Val(amt1)

                    End If

                    ' After any addition, the derived pairs of this month are recomputed from the
                    ' row's current cells, starting with SEC = OPENING + PRY - CURR at +6/+7.
                    ' Example: opening 10, PRY 50 and CURR 15 give SEC 45.
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 6, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom)) + Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 2)) - Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 4)))
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 6, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 6)), "########0.0###"))

                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 7, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 1)) + Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 3)) - Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 5)))
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 7, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 7)), "########0.00"))

                    ' SEC-CDT = SEC - CDT at +10/+11, reading the SEC just written. With CDT 5 the
                    ' example above gives 40. SEC has to be recomputed first, or this would use
                    ' the old value.
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 10, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 6)) - Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 8)))
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 10, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 10)), "########0.0###"))

                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 11, Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 7)) - Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 9)))
                    myform.MSHFlexGrid1.set_TextMatrix(y2, STrfrom + 11, Format(Val(myform.MSHFlexGrid1.get_TextMatrix(y2, STrfrom + 11)), "########0.00"))

                    ' The total arrays get the same derived values from their own sums. Because
                    ' the formulas only add and subtract, a total row's SEC equals the sum of its
                    ' rows' SEC values.
                    TOTALARR(STrfrom + 6) = Val(TOTALARR(STrfrom)) + Val(TOTALARR(STrfrom + 2)) - Val(TOTALARR(STrfrom + 4))
                    TOTALARR(STrfrom + 7) = Val(TOTALARR(STrfrom + 1)) + Val(TOTALARR(STrfrom + 3)) - Val(TOTALARR(STrfrom + 5))

                    BlankQtyArr(STrfrom + 6) = Val(BlankQtyArr(STrfrom)) + Val(BlankQtyArr(STrfrom + 2)) - Val(BlankQtyArr(STrfrom + 4))
                    BlankQtyArr(STrfrom + 7) = Val(BlankQtyArr(STrfrom + 1)) + Val(BlankQtyArr(STrfrom + 3)) - Val(BlankQtyArr(STrfrom + 5))

                    TotalArr1(STrfrom + 6) = Val(TotalArr1(STrfrom)) + Val(TotalArr1(STrfrom + 2)) - Val(TotalArr1(STrfrom + 4))
                    TotalArr1(STrfrom + 7) = Val(TotalArr1(STrfrom + 1)) + Val(TotalArr1(STrfrom + 3)) - Val(TotalArr1(STrfrom + 5))

                    ' These read the +6/+7 totals set just above, so these statements must stay
                    ' after those.
                    TOTALARR(STrfrom + 10) = Val(TOTALARR(STrfrom + 6)) - Val(TOTALARR(STrfrom + 8))
                    TOTALARR(STrfrom + 11) = Val(TOTALARR(STrfrom + 7)) - Val(TOTALARR(STrfrom + 9))

                    BlankQtyArr(STrfrom + 10) = Val(BlankQtyArr(STrfrom + 6)) - Val(BlankQtyArr(STrfrom + 8))
                    BlankQtyArr(STrfrom + 11) = Val(BlankQtyArr(STrfrom + 7)) - Val(BlankQtyArr(STrfrom + 9))

                    TotalArr1(STrfrom + 10) = Val(TotalArr1(STrfrom + 6)) - Val(TotalArr1(STrfrom + 8))
                    TotalArr1(STrfrom + 11) = Val(TotalArr1(STrfrom + 7)) - Val(TotalArr1(STrfrom + 9))

                End If

                rs.MoveNext()
            Loop

            ' After the last record, the open party and HQtr are closed with the same rules used
            ' on a key change: party total first, then HQtr total, each only when the group had
            ' more than one member.
            If P_Grt = 1 Or P_Grt = 3 Then

                If PartyLastcol > 1 Then
                    y2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = y2 + 1
                    myform.MSHFlexGrid1.Row = y2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(y2, 0, "PARTY TOTAL : ")

                    For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                        If myform.MSHFlexGrid1.get_TextMatrix(0, colindex1) = "AMT" Then
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = colindex1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(BlankQtyArr(colindex1)), "########0.00"))
                        Else
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = colindex1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(BlankQtyArr(colindex1)), "########0.0####"))

                        End If
                    Next colindex1
                End If

            End If

            If P_Grt = 1 Or P_Grt = 2 Then

                If HQtrLastcol > 1 Then
                    y2 = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = y2 + 1
                    myform.MSHFlexGrid1.Row = y2
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellFontBold = True
                    myform.MSHFlexGrid1.set_TextMatrix(y2, 0, "HQtr TOTAL : ")

                    For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1
                        If myform.MSHFlexGrid1.get_TextMatrix(0, colindex1) = "AMT" Then
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = colindex1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(TOTALARR(colindex1)), "########0.00"))
                        Else
                            myform.MSHFlexGrid1.Row = y2
                            myform.MSHFlexGrid1.Col = colindex1
                            myform.MSHFlexGrid1.CellFontBold = True
                            myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(TOTALARR(colindex1)), "########0.0####"))

                        End If
                    Next colindex1
                End If

            End If
            ' GRAND TOTAL uses TotalArr1, which summed every row. It is written only when there
            ' was more than one top-level group.
            If HtpStore > 1 Then

                ' The first added row stays blank as a spacer; the second holds the grand total,
                ' with every cell coloured yellow.
                y2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = y2 + 1

                y2 = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = y2 + 1


                myform.MSHFlexGrid1.Row = y2
                myform.MSHFlexGrid1.Col = 0

                myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                myform.MSHFlexGrid1.set_TextMatrix(y2, 0, "GRAND TOTAL : ")
                For colindex1 = 1 To myform.MSHFlexGrid1.get_Cols - 1

                    If myform.MSHFlexGrid1.get_TextMatrix(0, colindex1) = "AMT" Then

                        myform.MSHFlexGrid1.Row = y2
                        myform.MSHFlexGrid1.Col = colindex1

                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(TotalArr1(colindex1)), "########0.00"))
                    Else
                        myform.MSHFlexGrid1.Row = y2
                        myform.MSHFlexGrid1.Col = colindex1

                        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

                        myform.MSHFlexGrid1.set_TextMatrix(y2, colindex1, Format(Val(TotalArr1(colindex1)), "########0.0####"))

                    End If
                Next colindex1
            End If

        End If
        ' The recordset is closed only if it is still open (State 1), then released.
        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        ' Each completed run appends one blank row at the end, and the current cell goes back to
        ' row 1, column 0.
        y2 = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = y2 + 1


        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0

        mcon.Close()

        Call pmsCloseProcess(process_id)
        ' The user log gets the form title and the first 200 characters of the caption, which
        ' holds the title and date range.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        rs = Nothing
        GC.Collect()
    End Sub
End Class
