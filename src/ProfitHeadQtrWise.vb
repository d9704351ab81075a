Imports ADODB
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a head-quarter-wise profit grid on myform: a yellow heading for each selected
    ''' district that has sales or transfers in the range, one row per party under it, a TOTAL row
    ''' when a district has two or more parties, and a GRAND TOTAL when more than one district was
    ''' selected. P_TPROD1 is placed into an SQL IN list, so it must be a comma-separated list of
    ''' district numbers. p_Dt1 and p_Dt2 go between # signs, so they need to be month-first date
    ''' text.
    ''' </summary>
    Public Sub ProfitHeadQtrWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal P_TPROD2 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so a failed query or field read
        ' does not end the report. The assignment it belonged to just does not happen, and the
        ' variable keeps its earlier value.
        On Error Resume Next


        Dim LogErr As New clsPmsErrorLog

        Dim querystring, rptlabel, parameter, strMsg As String, I, J, str3 As Integer
        Dim TrfRateA, M5Total, M6Total, M7Total, M8Total, M9Total, M10Total, TotalSale, M11Total As Double
        Dim StockItem As String, RcptDistrict As String, CurDispCode As String
        Dim RetQty, ReturnValue, GrossTotal As Double, CENTRALVAT As Double
        Dim RegVatA As Double
        Dim DiffVal As Double, CurDistCode As String
        Dim DeurProd, DeurAmt As String, Chk As Integer, PTR As Double
        Dim Davg, ECP, ProductCost, MRP As Double, Dbatchno, DPcode, Dpno1, String2, String3 As String
        Dim TaxAmt, TaxPer As Double, TaxModVat As Double
        Dim BatchNo, Ccode, DistrictWise As String, Req As Integer, DCcode As Integer
        Dim PKgsz, AvgCost, ProductCode, AvgPay, CurProd As Integer
        Dim MainTot, NetTotal As Double, Head, CentralProd As Boolean, TodayDate1, Text, NewText As String, Desig As String
        Dim Item, Discper, GrossRev, NetGrossRev, TotRev, TotRed, TRNo, TotReturn, RetTotal, TotLooseSal, StQty, OpnVal, StdPtr, StdRate, OpnStv, RetQty39, SaleValue As Double
        Dim CloseVal, ReturnVal, PrevDate, TodayDate, TotRatediff, TotRateDiffQty, TOTCLOSEQTY, TotRATEDIFFVAL, TotMarginQty, TotMarginVal, TotExciseOpn, ExciseOpn, ExciseOpnVal, ExciseReversed, NetStockQty As Double
        Dim TotNET, TotNETVAL, OtherRecp, OtherRecpVal, Netsale, netsaleval, MTotNetQty, MTotNetVal, TotMrgn, TotMrgnVal, xcisett, ExciseOwn, ExciseOwnVal As Double
        Dim RcptItem, QtyTotal, LotQty, LotValue, LotValueTotal, OpnRatediff, RateDiffQty, RateDiffQtyTotal, OpnRateDiffVal As Double
        Dim RateDiffVal, RateDiffValTotal, LotMargin, LotMarginTotal, OpnMrgnVal, TotLotRep, TotLotRepVal, TotLotIss, TotLotIssVal As Double
        Dim LotQty39, OtherAdj, TotLotOth, USSTotqty, USSTotVal, TotLotOthVal, LotNet, OpnNetVal, TOTLOTCLOSE, TOTLOTCLOSEVAL As Double
        Dim A, A1, LoadPercent, loc, LastDate, LastCode As Double, RSC As Double, RSQ1 As Double, RSC1 As Double, RST As Double
        Dim I1, J1 As Integer, CustType As String, CustTypeN As String, B As Integer
        Dim Sign, Sign2, Sign3, IRC, AvgQty, AvgRate, ROAvgQty, LotCloseQty, LotCloseValue, LotCloseVatQty, LotCloseVatVal, LotCloseCForm, LotCloseCFormVal, StkbfradjpostVal, Stkbfradjpostqty, Stkbfradjpreqty, Stkbfradjpreval As Double
        Dim Stkbfrrepid, Stkbfrissid, Stkbfradjval, Stkbfradjqty, LotCloseExcise, LotCloseExciseVal, LotExcise, LotExciseVal, StockItemW, OivVal As String
        Dim Avgqty11, avgqty12, Stkqtyadjputtoct, Stkvaladjputtoct, Stkvatvaladjputtoct, Stkvatqtyadjputtoct As Double
        Dim LotOivValue As Double, LotOivQty As Double, StkbfrrepvatVal As String, Stkbfrrepvatqty As String, StkbfrrepexciseID As String, StkbfrrepexciseVal As String, StkbfrrepexciseQty As String
        Dim SupCode, EnteredQty, BFClosingBal, BFClosingVal, ProdType As Integer
        Dim OivVat As Double, OivExcise As Double, OivCForm As Double
        Dim OivVatVal As Double, OivExciseVal As Double, OivCFormVal As Double
        Dim Stkbfrrepcform As String, Stkbfrrepcformval As String, Stkbfrrepcformqty As String
        Dim StkBFRepOivID As String, StkBFRepOivVal As Double, StkBFRepOivQty As Double
        Dim OpnOivStkVal As Double, StkBFRepOIV As String, EligibleRPTQty As Double, AdjValNotput As Double, AdjQtyNotput As Double
        Dim OpnOivStvOthVal, OPnOivCloseVal, LotCFormQty, LotCFormVal As Double
        Dim ProductType, String1, UserWiseChk As String
        Dim VatAmt, CForm, CFormAmt, EXCISE, EXCISEAMT As Double, AssVal As Double
        Dim ModInd, StockIsPresent As Boolean
        Dim MainItem As Double, mProdWiseTax As Double, mDisc As Double, mCST As Double, MTot As Double
        Dim NetQty As Double, TotQty33 As Double
        Dim tempNetQty As Double, Pname As String, BreakFlag As Boolean, BreakFlag1 As Boolean, BreakFlagQty As Boolean, BreakFlagVal As Boolean, ReplFlag As Boolean, ReplFlag1 As Boolean, ReplFlagQty As Boolean, ReplFlagVal As Boolean, BreakReplQty As Double, BreakReplVal As Double, ReplItem As Double, ReplSign As Double, BreakSign As Double, ReplNetQty As Double, tempNetVal As Double
        Dim StockItemRep As Double, StockItemBreak As Double, SpecialDiscPer As Double, SpecialDiscVal As Double, TotSDVAL As Double, TotSDQTY As Double, GTotSDVAL As Double, GTotSDQTY As Double, NetTotQty As Double, NetTotVal As Double, Netsaleval1 As Double, netsaleval2 As Double, netsaleval3 As Double, NetsalePTR As Double, Tot1Sale As Double, Tot11Sale As Double, Tot111Sale As Double, LoadExpense As Double, Avgqty15 As Double, TotQty As Double, NetCCQty As Double, CCRate As Double, NetCCVal As Double
        Dim cnt As Integer, cnt1 As Integer, TCount As Double, GTCount As Double
        Dim totmell As Double, TOTMEGR As Double, TOTGMEGR As Double, PareTo As String, NetTotQ As Double, NetTotv As Double
        Dim Qty15MTotal As Double, SignOpn As Double, TotExciseQty As Double, DistCode As String, p_SubTitle1 As String
        Dim AccDiv As String, AccDivName As String, I11 As Integer
        Dim Sign1, totrgpd, totrgpdVal, totrgogval, grgqrg, grgqrgval As Double
        Dim ADate11, TDate11 As Date
        Dim RS1 As ADODB.Recordset
        Dim Dis21 As String
        Dim Dis22 As String
        Dim Dis31 As String
        Dim cntcon As ADODB.Connection = New ADODB.Connection
        ADOStrcnn = constring
        cntcon.Open(constring)

        With myform
            ' Clearing the rows and columns first drops whatever an earlier run left in the grid
            ' before the layout is rebuilt.
            .MSHFlexGrid1.Rows = 0
            .MSHFlexGrid1.set_Cols(0)


            Dim xA As Integer
            Dim Heading(11) As String

            Heading(1) = "Party Name"
            Heading(2) = "City"
            Heading(3) = "Gross Value"
            Heading(4) = "Sales Value"
            Heading(5) = "Cost Value"
            Heading(6) = "Margin Value"
            Heading(7) = "Margin %"
            Heading(8) = "Tax Value"
            Heading(9) = "Net Sale Value"
            Heading(10) = "Net Margin %"
            Heading(11) = "Margin Amt."

            .Label3.Font = New Font(.Label3.Font.name.ToString, .Label3.Font.size, FontStyle.Bold)
            .Text = "Head Qtr. Profit Analysis"
            .Label3.Text = "Head Qtr. Wise Profit Analysis From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            ' Row 0 holds the titles. Since str3 starts at 1, the first district heading goes into
            ' row 2 and row 1 stays blank.
            .MSHFlexGrid1.Rows = 3
            .MSHFlexGrid1.set_Cols(11)
            '* Freezing the Top Row for showing heading even while scrolling *
            .MSHFlexGrid1.FixedCols = 1
            ' Together with FixedCols, this keeps both the title row and the party name column in
            ' place while the grid scrolls.
            .MSHFlexGrid1.FixedRows = 1
            .Show()
            ' Heading is filled from index 1 and entry xA goes into column xA - 1, so index 0 is
            ' never used and the eleven titles cover columns 0 to 10.
            For xA = 1 To 11
                .MSHFlexGrid1.set_TextMatrix(0, xA - 1, Heading(xA))
            Next xA
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColWidth(1, 2000)
            .MSHFlexGrid1.set_ColWidth(2, 1800)
            .MSHFlexGrid1.set_ColWidth(3, 1800)
            .MSHFlexGrid1.set_ColWidth(4, 1800)
            .MSHFlexGrid1.set_ColWidth(5, 1800)
            .MSHFlexGrid1.set_ColWidth(6, 1800)
            .MSHFlexGrid1.set_ColWidth(7, 1800)
            .MSHFlexGrid1.set_ColWidth(8, 1800)
            .MSHFlexGrid1.set_ColWidth(9, 1800)
            .MSHFlexGrid1.set_ColWidth(10, 1800)
            '* Justifying the Columns of the MSHFlexGrid *
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            ' Value 1 left-aligns the name and city columns; value 7 right-aligns columns 2 to 10,
            ' which all hold numbers.
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)
            .MSHFlexGrid1.set_ColAlignment(7, 7)
            .MSHFlexGrid1.set_ColAlignment(8, 7)
            .MSHFlexGrid1.set_ColAlignment(9, 7)
            .MSHFlexGrid1.set_ColAlignment(10, 7)

            ' str3 is the grid row written next. Every time it moves, Rows grows by one as well,
            ' so the grid always holds str3 + 2 rows and the row at str3 can be written without
            ' another resize.
            str3 = 1
            Dim myTransRs1 As New ADODB.Recordset
            Dim myTransRs11 As New Recordset
            Dim pCODEDET As New Recordset
            Dim Parties As New Recordset
            Dim MAINQTRS As New ADODB.Recordset


            ' The district numbers come straight from P_TPROD1, for example "3,7,12". Ordering by
            ' district name sets the order of the sections in the grid.
            querystring = "select distinct district.districtno,district.districtname from district WHERE DISTRICT.DISTRICTNO IN (" & P_TPROD1 & ") ORDER BY DISTRICT.DISTRICTNAME"

            If MAINQTRS.State = 1 Then MAINQTRS.Close()
            ' A static cursor makes RecordCount return the real number of rows. A forward-only
            ' cursor would report -1, and the count checks below would not hold.
            MAINQTRS.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            If MAINQTRS.RecordCount > 0 Then
                MAINQTRS.MoveFirst()
            End If

            Dim n As Long
            Dim RCnt As Long
            Dim RecNo As Integer
            Dim pid As Integer
            Dim msgid As String
            Dim PARTYCCODE As String
            Dim QTRNAME As String
            Dim SDATE1 As Date
            Dim sdate2 As Date
            Dim VAL11 As Double
            Dim GROSSVAL11 As Double
            Dim SALEVAL11 As Double
            Dim COSTVAL11 As Double
            Dim MARGINVAL11 As Double
            Dim MARGIN11 As Double
            Dim TAXVAL11 As Double
            Dim NETSALEVAL11 As Double
            Dim NETMARGIN11 As Double
            Dim MARGINAMT11 As Double
            Dim NetTotalSaleValue As Double
            Dim sqlstr11 As String
            Dim sqlstr12 As String

            n = MAINQTRS.RecordCount

            ' Each pass builds one district section. A district with no matching party in the
            ' range adds nothing to the grid.
            Do Until MAINQTRS.EOF

                ' AbsolutePosition is 1 on the first district, which starts the progress display
                ' and sets pid. On later districts pmsProcessStatus is checked, and a True result
                ' leaves at once, skipping the grand total, pmsCloseProcess and the user log. With
                ' a single district the status is never checked.
                RecNo = MAINQTRS.AbsolutePosition
                n = RecNo
                msgid = "Debit Note Register " & cdt1 & " To " & cdt2
                If Val(n) = 1 Then

                    pid = pmsSetProcess("Please Wait !!! Preparing Report.....", msgid)

                Else
                    If pmsProcessStatus(pid, "") Then cntcon.Close() : Exit Sub

                End If

                Text = "Gathering Information....."

                ' These per-district sums are reset on each pass, so a TOTAL row covers only its
                ' own district. The grand sums below are never reset inside the loop and add up
                ' across all districts.
                GrossTotal = 0
                M10Total = 0
                M5Total = 0
                M6Total = 0
                M8Total = 0
                M9Total = 0
                M11Total = 0
                TotalSale = 0
                MARGINAMT11 = 0
                TotMrgnVal = 0
                ' DistrictWise holds one district number, which serves as a one-item IN list in
                ' the party query.
                DistrictWise = MAINQTRS.Fields("DISTRICTNO").Value

                ' Parties come from both sales and transfers out in the range, limited to account
                ' type 1 and this district. UNION drops the duplicate when a party has both, so
                ' each party gets one row. Transfers are not filtered on postinginreport here, so
                ' a party whose only transfers have it false still gets a row, filled with zeros
                ' by the sums below.
                querystring = "SELECT DISTINCT party.pname,party.CITY,party.pcode FROM (party RIGHT JOIN sale ON sale.pcode=party.pcode) " & _
                           "WHERE party.accounttype=1 AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  AND PARTY.PARTYDISTRICT IN (" & DistrictWise & ") " & _
                           "UNION " & _
                           "SELECT DISTINCT party.pname,party.CITY,party.pcode FROM (party RIGHT JOIN TRANSFEROUT ON TRANSFEROUT.pcode=party.pcode) " & _
                           "WHERE party.accounttype=1 AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND PARTY.PARTYDISTRICT IN (" & DistrictWise & ") " & _
                           "ORDER BY party.pname,party.city"

                If myTransRs1.State = 1 Then myTransRs1.Close()
                myTransRs1.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                If myTransRs1.RecordCount > 0 Then

                    ' Setting Row and Col selects column 0 of the heading row, so CellBackColor
                    ' paints only that cell yellow. str3 then moves on to the first party row.
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    str3 = str3 + 1
                    .MSHFlexGrid1.Row = str3
                    .MSHFlexGrid1.Col = 0
                    .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    .MSHFlexGrid1.set_TextMatrix(str3, 0, MAINQTRS.Fields("DISTRICTNAME").Value)
                    .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                    str3 = str3 + 1

                    myTransRs1.MoveFirst()
                    Do Until myTransRs1.EOF
                        ' The pcode is passed through Str and LTrim into the SQL. Str puts a
                        ' leading space before positive numbers, and LTrim removes it, so the code
                        ' must be numeric.
                        PARTYCCODE = myTransRs1.Fields("pcode").Value
                        ' Gross and product-wise tax are summed for the party's sales, and for its
                        ' transfers only where postinginreport is true.
                        sqlstr11 = "select sum(gross) as m11A,sum(prodwisetax) as m12A from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pcode = " & (LTrim(Str(PARTYCCODE)))
                        sqlstr12 = "select sum(gross) as m11A,sum(prodwisetax) as m12A from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and postinginreport=true and pcode = " & (LTrim(Str(PARTYCCODE))) & ")"

                        ' UNION ALL keeps both partial sums even when they are equal, where UNION
                        ' would merge them into one row. The outer SUM then adds them and skips a
                        ' Null half. For example, sales gross 1000 with tax 50 and transfers gross
                        ' 200 with tax 10 give M11 1200 and M12 60.
                        querystring = "SELECT SUM(M11A)AS M11, SUM(M12A) AS M12 FROM (" & sqlstr11 & " UNION ALL " & sqlstr12 & ")"

                        If myTransRs11.State = 1 Then myTransRs11.Close()
                        myTransRs11.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)


                        SaleValue = 0
                        TaxAmt = 0

                        ' When both halves are Null the outer SUM is Null as well, and the value
                        ' then stays 0.
                        If Not (IsDBNull(myTransRs11.Fields("m11").Value)) Then
                            SaleValue = myTransRs11.Fields("m11").Value
                        End If

                        If Not (IsDBNull(myTransRs11.Fields("m12").Value)) Then
                            TaxAmt = myTransRs11.Fields("m12").Value
                        End If


                        .MSHFlexGrid1.set_TextMatrix(str3, 0, myTransRs1.Fields("pname").Value)
                        .MSHFlexGrid1.set_TextMatrix(str3, 1, myTransRs1.Fields("city").Value)
                        ' Amounts are written with two decimals and no thousands separator, so
                        ' 1234.5 shows as 1234.50.
                        .MSHFlexGrid1.set_TextMatrix(str3, 2, Format((SaleValue), "########0.00"))
                        GrossTotal = GrossTotal + SaleValue

                        myTransRs11.Close()

                        ' Sales value is built from the detail lines of the same invoices as
                        ' quantity times rate less discount. For example, 10 at 5.00 with 2.00
                        ' discount gives 48.00. It fills column 3 and is the base of the margin
                        ' figures.
                        sqlstr11 = "select sum((quantity*rate)-discount) as m11A from saledetail where invno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pcode = " & (LTrim(Str(PARTYCCODE))) & ")"
                        sqlstr12 = "select sum((quantity*rate)-discount) as m11A from transferoutdetail where invno in (select transferout.invno from transferout where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and postinginreport=true and pcode = " & (LTrim(Str(PARTYCCODE))) & "))"

                        querystring = "SELECT SUM(M11A) AS M11 FROM (" & sqlstr11 & " UNION ALL " & sqlstr12 & ")"

                        If myTransRs11.State = 1 Then myTransRs11.Close()
                        myTransRs11.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        Avgqty11 = 0
                        If Not (IsDBNull(myTransRs11.Fields("m11").Value)) Then
                            Avgqty11 = myTransRs11.Fields("m11").Value
                        End If
                        .MSHFlexGrid1.set_TextMatrix(str3, 3, Format((Avgqty11), "########0.00"))
                        M10Total = M10Total + Avgqty11

                        myTransRs11.Close()

                        Dim result5 As Double
                        result5 = 0
                        ' Cost is worked out line by line. Each sale detail line is matched to its
                        ' stock row by pno1 and batch number, and (quantity + free quantity) times
                        ' that row's netrate is added to result5. Free goods therefore raise cost
                        ' but not sales value: 10 paid plus 2 free at netrate 3.00 adds 36.00.
                        querystring = "select saledetail.* from saledetail where invno in (select sale.invno from sale where invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  and pcode = " & (LTrim(Str(PARTYCCODE))) & ")"

                        If myTransRs11.State = 1 Then myTransRs11.Close()
                        myTransRs11.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        If myTransRs11.RecordCount > 0 Then
                            myTransRs11.MoveFirst()
                        End If

                        Do Until myTransRs11.EOF
                            Dpno1 = myTransRs11.Fields("pno1").Value
                            Dbatchno = myTransRs11.Fields("batchno").Value
                            ' Quotes in the batch number are doubled so that it stays a single SQL
                            ' text literal.
                            querystring = "select stock.* from stock where pno1=" & (LTrim(RTrim(Str(Dpno1)))) & " and batchno='" & (Replace(LTrim(Dbatchno), "'", "''")) & "'"

                            If pCODEDET.State = 1 Then pCODEDET.Close()
                            pCODEDET.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                            ' Only the netrate of the first matching stock row is used. A line
                            ' with no stock row adds nothing to cost, which raises the margin
                            ' shown for that party.
                            If pCODEDET.RecordCount > 0 Then
                                result5 = result5 + ((myTransRs11.Fields("quantity").Value + myTransRs11.Fields("freequantity").Value) * pCODEDET.Fields("netrate").Value)

                            End If
                            pCODEDET.Close()
                            myTransRs11.MoveNext()
                        Loop

                        myTransRs11.Close()

                        ' Transfer lines go through the same cost lookup, limited to transfers
                        ' with postinginreport true, and add to the same result5.
                        querystring = "select transferoutdetail.* from transferoutdetail where invno in (select transferout.invno from transferout where (invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and postinginreport = true and pcode = " & (LTrim(Str(PARTYCCODE))) & ")"

                        If myTransRs11.State = 1 Then myTransRs11.Close()
                        myTransRs11.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                        If myTransRs11.RecordCount > 0 Then
                            myTransRs11.MoveFirst()
                        End If

                        Do Until myTransRs11.EOF
                            ' DeurProd and DeurAmt hold the transfer line's pno1 and batch number
                            ' for the stock lookup.
                            DeurProd = myTransRs11.Fields("pno1").Value
                            DeurAmt = myTransRs11.Fields("batchno").Value
                            querystring = "select stock.* from stock where pno1=" & (LTrim(RTrim(Str(DeurProd)))) & " and batchno='" & (Replace(LTrim(DeurAmt), "'", "''")) & "'"

                            If pCODEDET.State = 1 Then pCODEDET.Close()
                            pCODEDET.Open(querystring, cntcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                            If pCODEDET.RecordCount > 0 Then
                                result5 = result5 + ((myTransRs11.Fields("quantity").Value + myTransRs11.Fields("freequantity").Value) * pCODEDET.Fields("netrate").Value)

                            End If
                            pCODEDET.Close()
                            myTransRs11.MoveNext()
                        Loop

                        myTransRs11.Close()

                        .MSHFlexGrid1.set_TextMatrix(str3, 4, Format((result5), "########0.00"))
                        M5Total = M5Total + result5
                        TotalSale = 0
                        ' Margin Value is sales value less cost, and Margin % divides it by sales
                        ' value. With sales 48.00 and cost 36.00, the margin is 12.00 and the
                        ' percent is 25.00.
                        TotalSale = Avgqty11 - result5
                        .MSHFlexGrid1.set_TextMatrix(str3, 5, Format((TotalSale), "########0.00"))
                        M6Total = M6Total + TotalSale
                        MainTot = 0
                        MainTot = TotalSale / Avgqty11 * 100
                        .MSHFlexGrid1.set_TextMatrix(str3, 6, Format((MainTot), "########0.00"))
                        ' M8Total adds up the party percentages. The TOTAL row does not show this
                        ' sum; it recomputes the percent from the column totals instead.
                        M8Total = M8Total + MainTot

                        .MSHFlexGrid1.set_TextMatrix(str3, 7, Format((TaxAmt), "########0.00"))
                        M9Total = M9Total + TaxAmt
                        ' Net Sale Value is sales value plus tax, not gross plus tax. With 48.00
                        ' and tax 2.40 it is 50.40.
                        NetTotalSaleValue = Avgqty11 + TaxAmt
                        .MSHFlexGrid1.set_TextMatrix(str3, 8, Format((NetTotalSaleValue), "########0.00"))
                        M11Total = M11Total + Avgqty11 + TaxAmt

                        MARGINAMT11 = 0
                        ' MARGINAMT11 is reset just above, so it holds only this party's net sale
                        ' less cost. TotMrgnVal carries the district sum for the TOTAL row.
                        MARGINAMT11 = MARGINAMT11 + (NetTotalSaleValue - result5)
                        TotMrgnVal = TotMrgnVal + (NetTotalSaleValue - result5)

                        NetTotal = 0
                        ' Net Margin % is taken on cost, not on sales: net sale 50.40 with cost
                        ' 36.00 gives 14.40 / 36.00 * 100 = 40.00. A zero cost leaves it at 0
                        ' instead of dividing by zero.
                        If result5 <> 0 Then
                            NetTotal = (NetTotalSaleValue - result5) / result5 * 100
                        End If

                        .MSHFlexGrid1.set_TextMatrix(str3, 9, Format((NetTotal), "########0.00"))
                        M7Total = M7Total + NetTotal

                        .MSHFlexGrid1.set_TextMatrix(str3, 10, Format((MARGINAMT11), "########0.00"))

                        ' After each party row the grid grows and str3 moves on, so a TOTAL row
                        ' lands directly after the last party.
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        str3 = str3 + 1
                        myTransRs1.MoveNext()

                    Loop

                    If myTransRs1.RecordCount > 1 Then

                        .MSHFlexGrid1.set_TextMatrix(str3, 0, "TOTAL")

                        .MSHFlexGrid1.set_TextMatrix(str3, 1, Val((myTransRs1.RecordCount)))
                        I = I + Val((myTransRs1.RecordCount))

                        .MSHFlexGrid1.set_TextMatrix(str3, 2, Format(GrossTotal, "########0.00"))
                        TotRed = TotRed + GrossTotal
                        .MSHFlexGrid1.set_TextMatrix(str3, 3, Format(M10Total, "########0.00"))
                        Qty15MTotal = Qty15MTotal + M10Total
                        .MSHFlexGrid1.set_TextMatrix(str3, 4, Format(M5Total, "########0.00"))
                        QtyTotal = QtyTotal + M5Total

                        .MSHFlexGrid1.set_TextMatrix(str3, 5, Format(M6Total, "########0.00"))
                        CCRate = CCRate + M6Total
                        ' The TOTAL percents are recomputed from the summed columns, not averaged.
                        ' Margin % here is the total margin over the total sales value.
                        .MSHFlexGrid1.set_TextMatrix(str3, 6, Format((M6Total / Val(M10Total) * 100), "########0.00"))
                        TotSDVAL = TotSDVAL + M8Total

                        .MSHFlexGrid1.set_TextMatrix(str3, 7, Format(M9Total, "########0.00"))
                        TotSDQTY = TotSDQTY + M9Total

                        .MSHFlexGrid1.set_TextMatrix(str3, 8, Format(M11Total, "########0.00"))
                        NetCCQty = NetCCQty + M11Total

                        ' Net Margin % on the TOTAL row divides the summed net margin by the
                        ' summed cost, the same cost base the party rows use.
                        .MSHFlexGrid1.set_TextMatrix(str3, 9, Format((TotMrgnVal / M5Total * 100), "########0.00"))
                        GTotSDVAL = GTotSDVAL + TotMrgnVal

                        .MSHFlexGrid1.set_TextMatrix(str3, 10, Format((TotMrgnVal), "########0.00"))

                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        str3 = str3 + 1
                    Else
                        ' A lone party gets no TOTAL row, but still counts in the grand total.
                        I = I + Val((myTransRs1.RecordCount))
                        TotRed = TotRed + GrossTotal
                        Qty15MTotal = Qty15MTotal + M10Total
                        QtyTotal = QtyTotal + M5Total
                        CCRate = CCRate + M6Total
                        TotSDVAL = TotSDVAL + M8Total
                        TotSDQTY = TotSDQTY + M9Total
                        NetCCQty = NetCCQty + M11Total
                        GTotSDVAL = GTotSDVAL + TotMrgnVal
                    End If

                End If

                ' The party recordset is closed for every district, whether or not it had rows, so
                ' it can be opened again on the next pass.
                myTransRs1.Close()
                MAINQTRS.MoveNext()

            Loop


            ' Whether a grand total appears depends on how many districts were selected, not on
            ' how many produced rows. It therefore also appears when only one selected district
            ' had parties.
            If MAINQTRS.RecordCount > 1 Then


                ' Adding this row first leaves one blank row between the last district section and
                ' the GRAND TOTAL row.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                str3 = str3 + 1

                .MSHFlexGrid1.set_TextMatrix(str3, 0, "GRAND TOTAL")
                .MSHFlexGrid1.set_TextMatrix(str3, 1, Val(I))
                .MSHFlexGrid1.set_TextMatrix(str3, 2, Format(TotRed, "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 3, Format(Qty15MTotal, "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 4, Format(QtyTotal, "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 5, Format(CCRate, "########0.00"))
                ' As on the TOTAL rows, both percents are recomputed from the grand sums: margin
                ' over sales value, and net margin over cost.
                .MSHFlexGrid1.set_TextMatrix(str3, 6, Format((CCRate / Val(Qty15MTotal) * 100), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 7, Format(TotSDQTY, "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 8, Format(NetCCQty, "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 9, Format((GTotSDVAL / QtyTotal * 100), "########0.00"))
                .MSHFlexGrid1.set_TextMatrix(str3, 10, Format((GTotSDVAL), "########0.00"))
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                str3 = str3 + 1

            End If
            ' pid was set on the first district; this closes the progress display once all
            ' sections are written.
            pmsCloseProcess(pid)

        End With
        ' The log entry records the window title and at most the first 200 characters of the range
        ' label.
        Call WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cntcon.Close()

    End Sub


End Class
