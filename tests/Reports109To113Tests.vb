''' <summary>Jobs R109 to R113 of JOBS.md, run as the host runs them.</summary>
Public Class Reports109To113Tests
    ''' <summary>
    ''' MSR ONE (salesperson code 1) books ALPHA's April sale of 100 (40 paid, 1 free) and BETA's
    ''' April transfer of 30 (1 free); MSR TWO (code 3) books GAMMA's 250 and BETA's 80 in May and DELTA's
    ''' 40 (SURAT, SOUTH GJ); ALPHA's credit note of 20, collection of 60 on MSR ONE's voucher and
    ''' stock of 20 in April; MSR ONE's samples of 15 and HQ expense of 25; PUNE's April target of
    ''' 200; April party shares of ALPHA (MSR ONE 60, MSR TWO 40) and GAMMA.
    ''' </summary>
    Private Function MasterDb() As String
        Dim cs As String = NewSeededDb()
        ' Figures the tests trace: ALPHA's April sale of 100 with 40 paid leaves 60 open, BETA's
        ' May 80 is unpaid, GAMMA and DELTA pay in full, the free units at rate 10 are worth 10 on
        ' the sale and 10 on the transfer, and the target detail of 20 at 10 makes 200.
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, gross, total, paid, prodwisediscount, salespersonno) VALUES (1, 11, #04/10/2019#, 100, 100, 40, 0, 1)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, freequantity) VALUES (1, 1, 10, 10, 0, 1)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total, paid, prodwisediscount, salespersonno) VALUES (2, 13, #05/05/2019#, 250, 250, 250, 0, 3)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, freequantity) VALUES (2, 2, 5, 50, 0, 0)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total, paid, prodwisediscount, salespersonno) VALUES (3, 12, #05/20/2019#, 80, 80, 0, 0, 3)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, freequantity) VALUES (3, 3, 4, 20, 0, 0)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total, paid, prodwisediscount, salespersonno) VALUES (4, 14, #05/07/2019#, 40, 40, 40, 0, 3)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, freequantity) VALUES (4, 3, 2, 20, 0, 0)",
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, paid, prodwisediscount, postinginreport, salespersonno) VALUES (1, 12, #04/20/2019#, 30, 30, 0, 0, true, 1)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount, freequantity) VALUES (1, 1, 3, 10, 0, 1)",
             "INSERT INTO credit (creditno, pcode, creditdate, amount, lessdiscount) VALUES (1, 11, #04/25/2019#, 20, 0)",
             "INSERT INTO creditdetail (creditno, pno1, quantity, amount, discount) VALUES (1, 1, 2, 20, 0)",
             "INSERT INTO [money] (mno, mdate, salespersonno) VALUES (1, #04/25/2019#, 1)",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount) VALUES (1, 11, #04/25/2019#, 60)",
             "INSERT INTO sample (invno, pcode, invdate, total, prodwisediscount) VALUES (1, 1, #04/12/2019#, 15, 0)",
             "INSERT INTO voucherdetail (mno, pcode, mdate, dramount) VALUES (1, 1, #04/15/2019#, 25)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (1, 11, #04/30/2019#, 20)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 2, 10)",
             "INSERT INTO [target] (targetno, districtno, targetmonth) VALUES (1, 1, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate) VALUES (1, 1, 20, 10)",
             "INSERT INTO partyshare (sno, pcode, sdate, noitem, totalper) VALUES (7, 11, #04/15/2019#, 2, 100)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (7, #04/15/2019#, 11, 1, 60)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (7, #04/15/2019#, 11, 2, 40)",
             "INSERT INTO partyshare (sno, pcode, sdate, noitem, totalper) VALUES (9, 13, #04/16/2019#, 1, 100)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (9, #04/16/2019#, 13, 2, 100)")
        Return cs
    End Function

    ''' <summary>The rows a query gives, a line a row and fields split by "|", dates day first.</summary>
    Private Function Rows(ByVal cs As String, ByVal sql As String) As String
        ' Opens a connection of its own for the query and closes it after the last row.
        Dim con As New ADODB.Connection
        con.Open(cs)
        Dim rs As New ADODB.Recordset
        rs.Open(sql, con, ADODB.CursorTypeEnum.adOpenStatic)
        Dim sb As New Text.StringBuilder
        ' Fields go in column order with "|" between them and a line feed after the last, so a
        ' non-empty result always ends with a line feed and no rows give an empty string.
        Do While Not rs.EOF
            For i As Integer = 0 To rs.Fields.Count - 1
                Dim v As Object = rs.Fields(i).Value
                ' Dates are written day first to match the dd/MM/yyyy strings in the assertions;
                ' every other value goes through CStr.
                sb.Append(If(TypeOf v Is Date, Format(v, "dd/MM/yyyy"), CStr(v))).Append(If(i < rs.Fields.Count - 1, "|", vbLf))
            Next
            rs.MoveNext()
        Loop
        con.Close()
        Return sb.ToString()
    End Function

    Private Shared Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        ' Uses the row helper of Reports01To10Tests, so rows are found and joined the same way as
        ' there.
        Return Reports01To10Tests.Row(w, text)
    End Function

    <Fact>
    Public Sub R109_PartyShareReplicate_CopiesTheMonthsSharesIntoTheTargetMonth()
        ' A March share for BETA is added so the test can show that only the source month's shares
        ' are copied.
        Dim cs As String = MasterDb()
        Exec(cs, "INSERT INTO partyshare (sno, pcode, sdate, noitem, totalper) VALUES (1, 12, #03/15/2019#, 1, 100)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (1, #03/15/2019#, 12, 1, 100)")
        ' The first date gives the month copied from, April, and the second the target month, May.
        Run("PartyShareReplicate", cs, Dates("01/04/2019", "01/05/2019"))
        ' The two April headers come back in May as snos 10 and 12 with party, item count and
        ' total percentage unchanged; March's header is not among them.
        Assert.Equal("10|11|2|100" & vbLf & "12|13|1|100" & vbLf, Rows(cs, "select sno, pcode, noitem, totalper from partyshare where sdate = #05/01/2019# order by sno"))
        ' Each copied detail keeps its MSR and percentage, ALPHA's 60 and 40 and GAMMA's 100, and
        ' carries the new sno of its header.
        Assert.Equal("10|11|1|60" & vbLf & "10|11|2|40" & vbLf & "12|13|2|100" & vbLf, Rows(cs, "select sno, partycode, msrno, msrper from partysharedetail where sdate = #05/01/2019# order by sno, msrno"))
        ' The reports find a month's details by the sno of its headers: March's share is not among May's.
        Assert.Equal("3" & vbLf, Rows(cs, "select count(*) from partysharedetail where sno in (select sno from partyshare where sdate = #05/01/2019#)"))
        Assert.Equal(2, Messages.Count)
    End Sub

    <Fact>
    Public Sub R109_TargetMonthAlreadyShared_CopiesNothingMore()
        Dim cs As String = MasterDb()
        ' The second run over the same months finds May already shared.
        Run("PartyShareReplicate", cs, Dates("01/04/2019", "01/05/2019"))
        Run("PartyShareReplicate", cs, Dates("01/04/2019", "01/05/2019"))
        ' Two April headers plus their two May copies make 4; copying again would make 6.
        Assert.Equal("4" & vbLf, Rows(cs, "select count(*) from partyshare"))
    End Sub

    <Fact>
    Public Sub R110_SalesExeSalesVsExpense_ShowsTheMsrsMonthsAndTotals()
        ' Only MSR ONE is ticked in grid 2; the report has a column for each month of the range
        ' plus a total.
        Dim w As ReportWindow = Run("SalesExeSalesExpense", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("2:MSR ONE"))
        Assert.Equal("Sales Exe Wise Sales Vs Expense Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("Description|APR 2019|MAY 2019|Total", Row(w, "Description"))
        Assert.Equal("Sale (Current)|100.00|0.00|100.00", Row(w, "Sale (Current)"))
        ' Gross Sale adds 80 in May to April's 100, 180 in all.
        Assert.Equal("Gross Sale :|100.00|80.00|180.00", Row(w, "Gross Sale :"))
        Assert.Equal("Net Sale|100.00|80.00|180.00", Row(w, "Net Sale"))
        ' Net-Free takes off the free quantity at its rate: 100 - 1 × 10 = 90 in April.
        Assert.Equal("Net-Free Amt|90.00|80.00|170.00", Row(w, "Net-Free Amt"))
        ' ALPHA's credit note of 20 brings April to 100 - 20 = 80.
        Assert.Equal("Net Sale-Credit Note|80.00|80.00|160.00", Row(w, "Net Sale-Credit Note"))
        Assert.Equal("Collection (Current Sale)|60.00|0.00|60.00", Row(w, "Collection (Current Sale)"))
        ' April's outstanding is 100 - 60 collected = 40; May's 120 adds the 80 to it, and the
        ' total column is left blank.
        Assert.Equal("Outstanding As On|40.00|120.00|", Row(w, "Outstanding As On"))
        ' Samples 15 plus expense 25 against net sale: 40 / 100 × 100 = 40.00 in April, and 40 /
        ' 180 × 100 = 22.22 in total.
        Assert.Equal("Net Sale Vs Sample+Expense|40.00|0.00|22.22", Row(w, "Net Sale Vs Sample+Expense"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R110_TransferoutTicked_AddsTheMsrsTransfers()
        Dim w As ReportWindow = Run("SalesExeSalesExpense", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:Transferout", "2:MSR ONE"))
        ' Ticking Transferout adds the transfer's 30 to April: 100 + 30 = 130, and gross becomes
        ' 130 + 80 = 210.
        Assert.Equal("Sale (Current)|130.00|0.00|130.00", Row(w, "Sale (Current)"))
        Assert.Equal("Gross Sale :|130.00|80.00|210.00", Row(w, "Gross Sale :"))
        ' The free amount is 10 from the sale's free unit and 10 from the transfer's, both at rate
        ' 10.
        Assert.Equal("Free Amt|20.00|0.00|20.00", Row(w, "Free Amt"))
        ' Credit note against sales: 20 / 130 × 100 = 15.38 in April and 20 / 210 × 100 = 9.52 in
        ' total.
        Assert.Equal("Net Sale Vs Credit Note|15.38|0.00|9.52", Row(w, "Net Sale Vs Credit Note"))
    End Sub

    <Fact>
    Public Sub R110_NoMsrTicked_EndsWithAMessageAndNoReport()
        ' With no MSR ticked there is one message, no result, and the heading label stays empty.
        Dim w As ReportWindow = Run("SalesExeSalesExpense", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Null(LastResult)
        Assert.Single(Messages)
        Assert.Equal("", w.Label3.Text)
    End Sub

    <Fact>
    Public Sub R110_SamplesAreTheMsrsOwn()
        Dim cs As String = MasterDb()
        ' A May sample under pcode 3, MSR TWO's code, is added; MSR TWO's row must show only this
        ' 9 and none of MSR ONE's 15.
        Exec(cs, "INSERT INTO sample (invno, pcode, invdate, total, prodwisediscount) VALUES (2, 3, #05/01/2019#, 9, 0)")
        Dim w As ReportWindow = Run("SalesExeSalesExpense", cs, Dates("01/04/2019", "31/05/2019"), Pick("2:MSR TWO"))
        Assert.Equal("Sample/Gift Evaluation|0.00|9.00|9.00", Row(w, "Sample/Gift Evaluation"))
    End Sub

    <Fact>
    Public Sub R110_EndOnTheFirstOfAMonth_GetsThatMonthAndTheTotal()
        ' Ending on the first of May still gives both month columns; May holds nothing, so the
        ' total equals April.
        Dim w As ReportWindow = Run("SalesExeSalesExpense", MasterDb(), Dates("01/04/2019", "01/05/2019"), Pick("2:MSR ONE"))
        Assert.Equal("Sale (Current)|100.00|0.00|100.00", Row(w, "Sale (Current)"))
    End Sub

    <Fact>
    Public Sub R110_g_ShowsTheSameFiguresWithTransfers()
        Dim w As ReportWindow = Run("SalesExeSalesExpense_g", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:Transferout", "2:MSR ONE"))
        Assert.Equal("Sale (Current)|130.00|0.00|130.00", Row(w, "Sale (Current)"))
        ' With the transfer, April's net less credit is 130 - 20 = 110, and 110 + 80 = 190 in
        ' total.
        Assert.Equal("Net Sale-Credit Note|110.00|80.00|190.00", Row(w, "Net Sale-Credit Note"))
        Assert.Equal("Outstanding As On|40.00|120.00|", Row(w, "Outstanding As On"))
        ' The voucher's 25 on MSR ONE's code is the HQtr expense, all in April.
        Assert.Equal("Total Exp In HQtr :|25.00|0.00|25.00", Row(w, "Total Exp In HQtr :"))
    End Sub

    <Fact>
    Public Sub R110_g_TransferOutAloneLeavesOutTheSalesAndSamplesAreTheMsrsOwn()
        ' Clearing the pre-ticked first row leaves Transferout as the only kind, so the current
        ' sale is the transfer's 30.
        Dim w As ReportWindow = Run("SalesExeSalesExpense_g", MasterDb(), Dates("01/04/2019", "01/05/2019"), Reports01To10Tests.Untick("1:Transferout", "2:MSR ONE"))
        Assert.Equal("Sale (Current)|30.00|0.00|30.00", Row(w, "Sale (Current)"))
        Dim cs As String = MasterDb()
        Exec(cs, "INSERT INTO sample (invno, pcode, invdate, total, prodwisediscount) VALUES (2, 3, #05/01/2019#, 9, 0)")
        w = Run("SalesExeSalesExpense_g", cs, Dates("01/04/2019", "31/05/2019"), Pick("2:MSR TWO"))
        Assert.Equal("Sample/Gift Evaluation|0.00|9.00|9.00", Row(w, "Sample/Gift Evaluation"))
    End Sub

    <Fact>
    Public Sub R111_MasterMonthlyReportParty_ShowsEachPartysPrimaryByMonth()
        ' Nothing ticked gives primary sales only, one row for each party and a column for each
        ' month.
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportParty", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("HQtr Party Wise Master Monthly Report From : Apr 19 To May 19", w.Label3.Text)
        Assert.Equal("HQtr / PARTY NAME|Apr 19|May 19|TOTAL", Row(w, "HQtr / PARTY NAME"))
        Assert.Equal("ALPHA MEDICALS|100.00|0.00|100.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("DELTA AGENCY|0.00|40.00|40.00", Row(w, "DELTA AGENCY"))
        ' May's primary is 250 + 80 + 40 = 370, so the total is 100 + 370 = 470; transfers are
        ' left out.
        Assert.Equal("PRIMARY TOTAL|100.00|370.00|470.00", Row(w, "PRIMARY TOTAL"))
        Assert.DoesNotContain("REPORT FOR NET SALE", GridText(w))
    End Sub

    <Fact>
    Public Sub R111_TransferoutNetSaleAndHQtrTotal_AddTransfersTakeCreditsOffAndTotalEachHQtr()
        ' TRANSFEROUT adds transfers, check1 adds an HQtr total row and NET SALE adds the net-sale
        ' section.
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportParty", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "check1", "4:NET SALE"))
        Dim grid As String = GridText(w)
        ' BETA gets its April transfer of 30 and its May sale of 80; PUNE's HQtr total is ALPHA's
        ' 100 + BETA's 30 = 130 in April and BETA's 80 in May.
        Assert.Contains("BETA PHARMA|30.00|80.00|110.00|" & vbLf & "HQtr TOTAL :|130.00|80.00|210.00|", grid)
        ' In the net-sale section ALPHA's April is 100 less the credit of 20.
        Assert.Contains("ALPHA MEDICALS|80.00|0.00|80.00|", grid)
        ' Net sale total: 130 - 20 = 110 in April, 370 in May, 480 overall.
        Assert.Equal("NET SALE TOTAL|110.00|370.00|480.00", Row(w, "NET SALE TOTAL"))
    End Sub

    <Fact>
    Public Sub R111_g13022019_ShowsTheChosenKindsWithHQrTotals()
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportParty_g13022019", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "check1", "4:NET SALE"))
        Dim grid As String = GridText(w)
        Assert.Equal("HQR/Party Wise Master Monthly Report From Apr 19 To May 19", w.Label3.Text)
        Assert.Contains("BETA PHARMA|30.00|80.00|110.00|" & vbLf & "HQR TOTAL|130.00|80.00|210.00|", grid)
        Assert.Contains("ALPHA MEDICALS|80.00|0.00|80.00|", grid)
        Assert.Equal("NET SALE TOTAL|110.00|370.00|480.00", Row(w, "NET SALE TOTAL"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R112_MasterMonthlyReportArea_ShowsEachKindByStateAndArea()
        ' Nothing ticked lists every kind, grouped by state and then by area.
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportAREA_Main", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("Master Monthly [State / Area] Wise From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' The target is 20 × 10 = 200, all in April, for WEST MH.
        Assert.Contains("REPORT FOR TARGET||||" & vbLf & "MAHARASHTRA||||" & vbLf & "WEST MH|200.00|0.00|200.00|", grid)
        ' DELTA's 40 sits under GUJARAT and SOUTH GJ; WEST MH has ALPHA's 100 in April and 250 +
        ' 80 = 330 in May.
        Assert.Contains("GUJARAT||||" & vbLf & "SOUTH GJ|0.00|40.00|40.00|" & vbLf & "MAHARASHTRA||||" & vbLf & "WEST MH|100.00|330.00|430.00|" & vbLf & "PRIMARY TOTAL|100.00|370.00|470.00|", grid)
        ' Without transfers, April's net sale is 100 - 20 = 80.
        Assert.Equal("NET SALE TOTAL|80.00|370.00|450.00", Row(w, "NET SALE TOTAL"))
        ' Outstandings are what is left unpaid: ALPHA's 100 - 40 = 60 in April and BETA's 80 in
        ' May, while GAMMA and DELTA paid in full.
        Assert.Contains("REPORT FOR OUTSTANDINGS||||" & vbLf & "MAHARASHTRA||||" & vbLf & "WEST MH|60.00|80.00|140.00|", grid)
    End Sub

    <Fact>
    Public Sub R112_ChosenAreaMonthAndKind_ShowOnlyThose()
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportAREA_Main", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("2:SOUTH GJ", "3:May 19", "4:PRIMARY"))
        ' One area, one month and one kind leave a single month column and a single area row, and
        ' the whole grid is compared.
        Assert.Equal(String.Join(vbLf, "STATE / AREA NAME|May 19|TOTAL|", "|||", "REPORT FOR PRIMARY|||", "GUJARAT|||", "SOUTH GJ|40.00|40.00|", "|||", ""), GridText(w))
    End Sub

    <Fact>
    Public Sub R111To113_EqualDayTotalsOfOneMonth_AreBothCounted()
        Dim cs As String = MasterDb()
        ' A second ALPHA sale of 100 on another April day is added; each report must count both
        ' equal amounts in the month.
        Exec(cs, "INSERT INTO sale (invno, pcode, invdate, gross, total, paid, prodwisediscount, salespersonno) VALUES (5, 11, #04/12/2019#, 100, 100, 100, 0, 1)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, freequantity) VALUES (5, 1, 10, 10, 0, 0)")
        Assert.Equal("ALPHA MEDICALS|200.00|0.00|200.00", Row(Run("SK_MasterMonthlyReportParty", cs, Dates("01/04/2019", "31/05/2019"), Pick()), "ALPHA MEDICALS"))
        Assert.Equal("ALPHA MEDICALS|200.00|0.00|200.00", Row(Run("SK_MasterMonthlyReportParty_g13022019", cs, Dates("01/04/2019", "31/05/2019"), Pick()), "ALPHA MEDICALS"))
        ' WEST MH becomes 200 in April and 200 + 330 = 530 in total; PUNE in the HQtr report
        ' becomes 200 + 80 = 280.
        Assert.Equal("WEST MH|200.00|330.00|530.00", Row(Run("SK_MasterMonthlyReportAREA_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("4:PRIMARY")), "WEST MH"))
        Assert.Equal("PUNE|200.00|80.00|280.00", Row(Run("SK_MasterMonthlyReportHQR_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("4:PRIMARY")), "PUNE"))
    End Sub

    <Fact>
    Public Sub R111To113_ASaleWithNoDiscount_KeepsNoAmountOfTheRowBefore()
        Dim cs As String = MasterDb()
        ' A zero sale for DELTA in April with no discount on its line; no amount may carry over
        ' from the row before, so DELTA stays at 0 in April and 40 in May in each report.
        Exec(cs, "INSERT INTO sale (invno, pcode, invdate, gross, total, paid, prodwisediscount, salespersonno) VALUES (5, 14, #04/12/2019#, 0, 0, 0, 0, 3)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, freequantity) VALUES (5, 3, 1, 20, 0)")
        Assert.Equal("DELTA AGENCY|0.00|40.00|40.00", Row(Run("SK_MasterMonthlyReportParty", cs, Dates("01/04/2019", "31/05/2019"), Pick()), "DELTA AGENCY"))
        Assert.Equal("SOUTH GJ|0.00|40.00|40.00", Row(Run("SK_MasterMonthlyReportAREA_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick()), "SOUTH GJ"))
        Assert.Equal("SURAT|0.00|40.00|40.00", Row(Run("SK_MasterMonthlyReportHQR_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick()), "SURAT"))
    End Sub

    <Fact>
    Public Sub R111To113_SecSale_IsOpeningStockAndSalesLessCreditsAndClosingStock()
        ' DELTA: 30 in stock from March, 10 counted in April, which opens May with its sale of 40.
        Dim cs As String = MasterDb()
        Exec(cs, "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (2, 14, #03/31/2019#, 30)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (2, 3, 3, 10)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (3, 14, #04/30/2019#, 10)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (3, 3, 1, 10)")
        Dim grid As String = GridText(Run("SK_MasterMonthlyReportParty", cs, Dates("01/04/2019", "31/05/2019"), Pick("4:SEC")))
        ' Secondary sale is opening stock plus sales less credits less closing stock: April 30 + 0
        ' - 10 = 20, May 10 + 40 - 0 = 50, 70 in all.
        Assert.Contains("DELTA AGENCY|20.00|50.00|70.00|", grid)
        ' ALPHA: April's sale of 100 less the credit note of 20 and the 20 left in stock.
        Assert.Contains("ALPHA MEDICALS|60.00|0.00|60.00|", grid)
        ' The same DELTA figures are expected from the party variant and, as SOUTH GJ and SURAT,
        ' from the area and HQtr reports.
        Assert.Contains("DELTA AGENCY|20.00|50.00|70.00|", GridText(Run("SK_MasterMonthlyReportParty_g13022019", cs, Dates("01/04/2019", "31/05/2019"), Pick("4:SEC"))))
        Assert.Contains("SOUTH GJ|20.00|50.00|70.00|", GridText(Run("SK_MasterMonthlyReportAREA_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("4:SEC"))))
        Assert.Contains("SURAT|20.00|50.00|70.00|", GridText(Run("SK_MasterMonthlyReportHQR_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("4:SEC"))))
    End Sub

    <Fact>
    Public Sub R113_MasterMonthlyReportHQR_ShowsEachKindByAreaAndHQ()
        ' Nothing ticked lists every kind, grouped by area and then by HQ.
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportHQR_Main", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("Master Monthly [AREA / HQtr] Wise From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("TARGET TOTAL|200.00|0.00|200.00", Row(w, "TARGET TOTAL"))
        ' Under WEST MH, NASHIK has GAMMA's 250 in May, and PUNE has ALPHA's 100 in April and
        ' BETA's 80 in May.
        Assert.Contains("WEST MH||||" & vbLf & "NASHIK|0.00|250.00|250.00|" & vbLf & "PUNE|100.00|80.00|180.00|" & vbLf & "PRIMARY TOTAL|100.00|370.00|470.00|", grid)
        ' Collection is the 60 received in April.
        Assert.Equal("COLLECTION TOTAL|60.00|0.00|60.00", Row(w, "COLLECTION TOTAL"))
        ' Outstandings by HQ match the area report: 60 in April, 80 in May, 140 in all.
        Assert.Equal("OUTSTANDINGS TOTAL|60.00|80.00|140.00", Row(w, "OUTSTANDINGS TOTAL"))
    End Sub

    <Fact>
    Public Sub R113_TransferoutAndChosenHQMonthAndKind_ShowOnlyThose()
        ' Transfers ticked and the choice narrowed to PUNE, April and primary: 100 + 30 = 130,
        ' shown once for PUNE and once as the total.
        Dim w As ReportWindow = Run("SK_MasterMonthlyReportHQR_Main", MasterDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "2:PUNE", "3:Apr 19", "4:PRIMARY"))
        Assert.Equal(String.Join(vbLf, "AREA / HQtr|Apr 19|TOTAL|", "|||", "REPORT FOR PRIMARY|||", "WEST MH|||", "PUNE|130.00|130.00|", "|||", "PRIMARY TOTAL|130.00|130.00|", "|||", ""), GridText(w))
    End Sub
End Class
