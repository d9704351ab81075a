''' <summary>Jobs R31 to R48 of JOBS.md (issue 12), run as the host runs them.</summary>
Public Class Reports31To48Tests
    ''' <summary>PUNE: an April sale with free goods, credit, collection, sample and expense; NASHIK: a May transfer-out.</summary>
    Private Function ProfitDb() As String
        Dim cs As String = NewSeededDb()
        ' These rows give the R31 figures. The free unit at rate 100 takes the 1000 gross down to
        ' 900. The 200 credit leaves 800 of the 1000. The 400 voucher at 50% gives 200 of expense.
        ' The transfer-out has postinginreport set, and its 600 shows in May only when every HQtr
        ' is taken.
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (1, 11, #04/10/2019#, 1000, 1000)",
             "INSERT INTO saledetail (invno, pno1, quantity, freequantity, rate, discount) VALUES (1, 1, 10, 1, 100, 0)",
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, postinginreport) VALUES (5, 13, #05/06/2019#, 600, 600, true)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, freequantity, rate, discount) VALUES (5, 2, 6, 0, 100, 0)",
             "INSERT INTO credit (creditno, pcode, creditdate, amount, lessdiscount) VALUES (1, 11, #04/20/2019#, 200, 0)",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount, dramount) VALUES (1, 11, #04/25/2019#, 300, 0)",
             "INSERT INTO [sample] (invno, pcode, headqtr, invdate, total, prodwisediscount) VALUES (1, 11, 1, #04/15/2019#, 50, 0)",
             "INSERT INTO voucherdetail (mno, mdate, dramount, cramount) VALUES (7, #04/30/2019#, 400, 0)",
             "INSERT INTO voucherheadadj (mno, districtno, headper) VALUES (7, 1, 50)")
        Return cs
    End Function

    ''' <summary>Inventories of PUNE (ALPHA in April, BETA in May) and NASHIK (GAMMA in May); April sales list both HQs.</summary>
    Private Function InventoryDb() As String
        Dim cs As String = NewSeededDb()
        ' Amounts are quantity times rate, and transit is valued at the same rate. Inventory 1
        ' gives 10×10 + 1×50 = 150 held and 2×10 = 20 in transit. Inventory 2 gives 5×20 = 100.
        ' Inventory 3 gives 4×10 = 40 held and 1×10 = 10 in transit. The two April sales have no
        ' detail rows; they put both HQtrs into the April sales list.
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (1, 11, #04/10/2019#, 100, 100)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (2, 13, #04/12/2019#, 200, 200)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #04/30/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, transitquantity, rate) VALUES (1, 1, 10, 2, 10)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, transitquantity, rate) VALUES (1, 2, 1, 0, 50)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (2, 12, #05/31/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, transitquantity, rate) VALUES (2, 3, 5, 0, 20)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (3, 13, #05/31/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, transitquantity, rate) VALUES (3, 1, 4, 1, 10)")
        Return cs
    End Function

    ''' <summary>PARACIP at PUNE: 10 held in March, 20 sold and 25 held in April; at NASHIK 30 sold and 2 held in April.</summary>
    Private Function NoSecDb() As String
        Dim cs As String = NewSeededDb()
        ' PUNE's expected April secondary sale of 5 is the 10 held at the end of March, plus the
        ' 20 sold, less the 25 held at the end of April. NASHIK's is 0 + 30 − 2 = 28, so its stock
        ' did move. The COUGHEX line on invoice 2 lies outside the PARACIP pick.
        Exec(cs,
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #03/31/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 10, 10)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (1, 11, #04/10/2019#, 200, 200)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (1, 1, 20, 10, 0)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (2, 11, #04/30/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (2, 1, 25, 10)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (2, 13, #04/11/2019#, 350, 350)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (2, 1, 30, 10, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (2, 2, 1, 50, 0)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (3, 13, #04/30/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (3, 1, 2, 10)")
        Return cs
    End Function

    ''' <summary>Sales: ALPHA (PUNE) 10 PARACIP in April and 2 COUGHEX in May, GAMMA (NASHIK) 5 PARACIP in April; a transfer-out of 3 VITAMAX to DELTA (SURAT) in May.</summary>
    Private Function SalesDb() As String
        Dim cs As String = NewSeededDb()
        ' The rates make each amount easy to trace: 10 PARACIP at 10 = 100, 2 COUGHEX at 50 = 100,
        ' 5 PARACIP at 10 = 50 and 3 VITAMAX at 20 = 60. The transfer-out is SURAT's only row, so
        ' SURAT has figures only when transfer-outs are included.
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (1, 11, #04/10/2019#, 100, 100)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (1, 1, 10, 10, 0)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (2, 11, #05/03/2019#, 100, 100)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (2, 2, 2, 50, 0)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (3, 13, #04/20/2019#, 50, 50)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (3, 1, 5, 10, 0)",
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, postinginreport) VALUES (4, 14, #05/15/2019#, 60, 60, true)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount) VALUES (4, 3, 3, 20, 0)")
        Return cs
    End Function

    ''' <summary>MSR targets: MSR ONE in April (PARACIP, COUGHEX) and May (PARACIP), MSR TWO in April (VITAMAX).</summary>
    Private Function TargetDb() As String
        Dim cs As String = NewSeededDb()
        ' Target 1 totals 100 + 10 in quantity and 1000 + 500 in amount, which is the April MSR
        ' TOTAL of 110 / 1500. Adding target 3's 50 / 1000 gives the April grand total of 160 /
        ' 2500.
        Exec(cs,
             "INSERT INTO [target] (targetno, msrno, districtno, targetmonth) VALUES (1, 1, 1, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 1, 100, 10, 1000)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 2, 10, 50, 500)",
             "INSERT INTO [target] (targetno, msrno, districtno, targetmonth) VALUES (2, 1, 1, #05/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (2, 1, 120, 10, 1200)",
             "INSERT INTO [target] (targetno, msrno, districtno, targetmonth) VALUES (3, 2, 3, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (3, 3, 50, 20, 1000)")
        Return cs
    End Function

    ''' <summary>
    ''' SalesDb with party shares: ALPHA 60% MSR ONE (ASM ONE) and 40% MSR TWO (ASM TWO) from April,
    ''' GAMMA 100% MSR TWO from May; and RSM TWO (of DSM ONE) with ASM THREE, and DSM TWO, who have none.
    ''' </summary>
    Private Function ShareDb() As String
        ' Builds on SalesDb so that the share percentages apply to sales whose figures are known.
        Dim cs As String = SalesDb()
        ' MSR ONE takes 60% and MSR TWO 40% of ALPHA's sales, for example 6 and 4 of the 10 April
        ' PARACIP. RSM TWO sits under DSM ONE and ASM THREE under RSM TWO, so DSM ONE has two RSMs
        ' while ASM THREE starts with no MSR.
        Exec(cs,
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (1, 11, 1, 60, #04/05/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (1, 11, 2, 40, #04/05/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (2, 13, 2, 100, #05/07/2019#)",
             "INSERT INTO dsm (dsmno, dsmname) VALUES (2, 'DSM TWO')",
             "INSERT INTO rsm (rsmno, rsmname, dsmno) VALUES (2, 'RSM TWO', 1)",
             "INSERT INTO asm (asmno, asmname, rsmno) VALUES (3, 'ASM THREE', 2)")
        Return cs
    End Function

    ''' <summary>ShareDb with the share dates, MSR ONE's target of 1000, ALPHA's collection of 50, inventory of 30 and unpaid April bill, and 10% less in the parameters.</summary>
    Private Function MsrDb() As String
        Dim cs As String = ShareDb()
        ' Invoice 1 (ALPHA, 100 gross) is left unpaid and every other sale is marked paid in full,
        ' so the only outstanding amount is ALPHA's 100, split 60 / 40. The collection of 50 and
        ' the inventory of 30 split the same way, into 30 / 20 and 18 / 12. Target number 1 does
        ' not clash, because SalesDb inserts no targets.
        Exec(cs,
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (1, 11, #04/05/2019#)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (2, 13, #05/07/2019#)",
             "INSERT INTO [target] (targetno, msrno, districtno, targetmonth, amount) VALUES (1, 1, 1, #04/01/2019#, 1000)",
             "UPDATE sale SET paid = 0, lrdate = #04/12/2019# WHERE invno = 1",
             "UPDATE sale SET paid = gross WHERE invno <> 1",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount, dramount) VALUES (1, 11, #04/25/2019#, 50, 0)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (1, 11, #04/30/2019#, 30)",
             "INSERT INTO parameter (reportlessdis) VALUES (10)")
        Return cs
    End Function

    ''' <summary>
    ''' Delegates to the row lookup of Reports01To10Tests, so every report test reads grid rows the
    ''' same way.
    ''' </summary>
    Private Shared Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        Return Reports01To10Tests.Row(w, text)
    End Function

    <Fact>
    Public Sub R31_HQtrSalesVsExpense_ShowsEachMonthsFiguresOfTheHQtr()
        Dim w As ReportWindow = Run("HeadQtrSalesExpense_mAIN", ProfitDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:PUNE"))
        Assert.Equal("HQtr Wise Sales Vs Expense Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("DESCRIPTION|Apr 2019|May 2019|TOTAL", Row(w, "DESCRIPTION"))
        Assert.Equal("Gross Sale|1000.00|0.00|1000.00", Row(w, "Gross Sale"))
        ' 900 is the 1000 gross less the one free unit, valued at its rate of 100.
        Assert.Equal("Net-Free Amt|900.00|0.00|900.00", Row(w, "Net-Free Amt"))
        ' 800 is the 1000 gross less the 200 credit note, not the 900 net of free goods.
        Assert.Equal("Net Sale-Credit Note|800.00|0.00|800.00", Row(w, "Net Sale-Credit Note"))
        Assert.Equal("Collection|300.00|0.00|300.00", Row(w, "Collection"))
        Assert.Equal("Sample/Gift Evaluation|50.00|0.00|50.00", Row(w, "Sample/Gift Evaluation"))
        ' Half of the 400 voucher, through the 50% head adjustment for district 1.
        Assert.Equal("Total Exp. In HQtr|200.00|0.00|200.00", Row(w, "Total Exp. In HQtr"))
        ' 25.00 is the 50 sample plus the 200 expense as a percentage of the 1000 gross: 250 /
        ' 1000 × 100.
        Assert.Equal("Net Sale Vs. Sample+Expense|25.00|0.00|25.00", Row(w, "Net Sale Vs. Sample+Expense"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R31_NothingTicked_TakesEveryHQtrWithItsTransferOuts()
        Dim w As ReportWindow = Run("HeadQtrSalesExpense_mAIN", ProfitDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        ' With no HQtr ticked, NASHIK's May transfer-out of 600 is added, giving 1000 + 600 =
        ' 1600.
        Assert.Equal("Gross Sale|1000.00|600.00|1600.00", Row(w, "Gross Sale"))
    End Sub

    <Fact>
    Public Sub R32_InventoryNoHQtrWise_ListsEachHQtrsInventoriesWithTotals()
        Dim w As ReportWindow = Run("InventoryHeadQtrReport_mAIN", InventoryDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:PUNE", "1:NASHIK"))
        Assert.Equal("Inventory No/HQtr Wise Report 01/04/19 To 31/05/19", w.Label3.Text)
        ' NASHIK's inventory 3: 4 × 10 = 40 held and 1 × 10 = 10 in transit, 50 together.
        Assert.Equal("3|05/2019|GAMMA STORES|NASHIK|40.00|10.00|50.00", Row(w, "GAMMA STORES"))
        Assert.Equal("1|04/2019|ALPHA MEDICALS|PUNE|150.00|20.00|170.00", Row(w, "ALPHA MEDICALS"))
        ' PUNE's subtotal over inventories 1 and 2: 150 + 100 held and 20 in transit.
        Assert.Equal("||Total||250.00|20.00|270.00", Row(w, "Total"))
        ' Adds NASHIK's 40 / 10 to PUNE's 250 / 20.
        Assert.Equal("||Grand Total||290.00|30.00|320.00", Row(w, "Grand Total"))
        Assert.NotNull(LastResult)
    End Sub

    ''' <summary>Runs an inventory report body as the host calls it: April to May, a list of district or party numbers and the report type.</summary>
    Private Function InventoryReport(ByVal body As String, ByVal list As String, ByVal qtype As Integer) As ReportWindow
        Dim w As New ReportWindow
        ' A late-bound call by method name, so the same helper drives both SK_InventoryReport
        ' variants. The dates go in twice, as month-first strings and as Date values, followed by
        ' the list, the type and the operator name.
        CallByName(New PmsMGTReportNet4.PmsMGTReportNet4, body, CallType.Method, w, InventoryDb(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, list, qtype, "ADMIN")
        Return w
    End Function

    <Fact>
    Public Sub R33_InventoryReport_ShowsEachHQtrsProductsByMonth()
        Dim w As ReportWindow = InventoryReport("SK_InventoryReport", "1,2", 1)
        Assert.Equal("HQtr Product Wise Inventory Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("HQtr / PARTY [PRODUCT]|Apr 19 (QTY)|AMT|May 19 (QTY)|AMT|TOTAL (QTY)|AMT", Row(w, "HQtr / PARTY [PRODUCT]"))
        ' The PARACIP row matched has only May stock, 4 valued at 40, which is NASHIK's inventory,
        ' so NASHIK's group comes before PUNE's.
        Assert.Equal("PARACIP|0|0.00|4|40.00|4|40.00", Row(w, "PARACIP"))
        ' PUNE: 10 + 1 held in April worth 150 and 5 in May worth 100. Transit quantities are not
        ' in these columns.
        Assert.Equal("Total : 3|11|150.00|5|100.00|16|250.00", Row(w, "Total : 3"))
        ' May adds NASHIK's 4 / 40 to PUNE's 5 / 100.
        Assert.Equal("Grand Total :|11|150.00|9|140.00|20|290.00", Row(w, "Grand Total :"))
    End Sub

    <Fact>
    Public Sub R33_PartyType_GroupsTheProductsByParty()
        Dim w As ReportWindow = InventoryReport("SK_InventoryReport", "11,12,13", 2)
        Assert.Equal("Party Product Wise Inventory Report From 01/04/19 To 31/05/19", w.Label3.Text)
        ' ALPHA's heading row, with empty cells, is directly followed by its PARACIP line: 10 held
        ' in April and none in May.
        Assert.Contains("ALPHA MEDICALS|||||||" & Environment.NewLine & "PARACIP|10|100.00|0|0.00|10|100.00|", GridText(w))
        Assert.Equal("Total : 2|11|150.00|0|0.00|11|150.00", Row(w, "Total : 2"))
        Assert.Equal("Grand Total :|11|150.00|9|140.00|20|290.00", Row(w, "Grand Total :"))
    End Sub

    <Fact>
    Public Sub R33_g24052019_ShowsEachHQtrsProductsByMonth()
        Dim w As ReportWindow = InventoryReport("SK_InventoryReport_g24052019", "1,2", 1)
        Assert.Equal("HQtr Product Wise Inventory Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("TOTAL : 3|11|150.00|5|100.00|16|250.00", Row(w, "TOTAL : 3"))
        Assert.Equal("G TOTAL :|11|150.00|9|140.00|20|290.00", Row(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub R34_InventoryWithoutSecondarySale_ListsTheHQtrsWhoseStockDidNotMove()
        Dim w As ReportWindow = Run("SK_NOSechavingInvtReport_mAIN", NoSecDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"), Pick("1:PUNE", "1:NASHIK", "2:PARACIP"))
        Assert.Equal("Having Inventory but No Secondary Sales from : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("PRODUCT / HQtr|Apr 19(SEC)|AMT|Apr 19(INVT)|AMT|May 19(SEC)|AMT|May 19(INVT)|AMT", Row(w, "PRODUCT / HQtr"))
        ' 5 = 10 + 20 − 25 secondary units at rate 10, giving 50. The 25 held give 250, and May
        ' has no rows.
        Assert.Equal("PUNE|5|50.00|25|250.00|0|0.00|0|0.00", Row(w, "PUNE"))
        ' NASHIK moved 28 units against 2 held, so it is left out.
        Assert.DoesNotContain("NASHIK", GridText(w))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R34_UntickedHQtrAndALowerPercentage_GiveNoRow()
        Dim w As ReportWindow = Run("SK_NOSechavingInvtReport_mAIN", NoSecDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"), Pick("1:PUNE", "2:PARACIP"))
        ' Only the first cell of each non-empty line is compared: the header, a line with an empty
        ' first cell, the product, PUNE, and a last line with an empty first cell.
        Assert.Equal({"PRODUCT / HQtr", "", "PARACIP", "PUNE", ""}, GridText(w).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split("|"c)(0)))
        ' Same data with 10 typed. PUNE's figures are unchanged, yet its row must vanish.
        w = Run("SK_NOSechavingInvtReport_mAIN", NoSecDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"), Pick("1:PUNE", "2:PARACIP", "text=10"))
        Assert.DoesNotContain("PUNE", GridText(w))
    End Sub

    <Fact>
    Public Sub R34_AStartDayUpToTwelve_IsNotReadAsTheMonth()
        ' If day 5 were read as the month, the range would start in May and drop the April pair,
        ' so the April figures must match the full-range run.
        Dim w As ReportWindow = Run("SK_NOSechavingInvtReport_mAIN", NoSecDb(), Dates("05/04/2019", "31/05/2019"), Pick("1:SALE"), Pick("1:PUNE", "2:PARACIP"))
        Assert.Equal("PUNE|5|50.00|25|250.00|0|0.00|0|0.00", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R34_PeriodsEndingBeforeTheMonthEnds_EndTheReport()
        ' Each period runs from the 26th to the 25th; the range ends on the 31st, after May's period.
        Dim cs As String = NoSecDb()
        ' Only these two periods exist, so the 31 May end of the range falls after the last
        ' period's 25 May end.
        Exec(cs, "INSERT INTO fyeardetail (fdate, month, todate) VALUES (#03/26/2019#, #04/01/2019#, #04/25/2019#)",
             "INSERT INTO fyeardetail (fdate, month, todate) VALUES (#04/26/2019#, #05/01/2019#, #05/25/2019#)")
        ' Calls the report body directly with its full argument list, through
        ' Reports18To30Tests.GridWithinAMinute. The resulting header must still hold both month
        ' pairs.
        Dim grid As String = Reports18To30Tests.GridWithinAMinute(Sub(w) Call New PmsMGTReportNet4.PmsMGTReportNet4().SK_NOSechavingInvtReport(w, cs, "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, 1, "", "", "1", New Object() {1, Nothing}, 100, "ADMIN"))
        Assert.Contains("PRODUCT / HQtr|Apr 19(SEC)|AMT|Apr 19(INVT)|AMT|May 19(SEC)|AMT|May 19(INVT)|AMT|", grid)
    End Sub

    <Fact>
    Public Sub R36_MonthlyComparisonForHQtr_ShowsEachHQtrsProductsByMonth()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportDistrict_mAIN", SalesDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:PUNE", "2:SURAT"))
        Assert.Equal("Monthly Past Budget Analysis Of HQtr From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' Only PUNE's PARACIP counts here. GAMMA is in NASHIK, which is not ticked, and SURAT has
        ' only a transfer-out, which a sale-only pick leaves out.
        Assert.Equal("1|PARACIP|10.0|100.00|0.0|0.00", Row(w, "PARACIP"))
        ' PUNE: 10 PARACIP worth 100 in April and 2 COUGHEX worth 100 in May. The HQtr row prints
        ' quantities as 10.00, while the grand total prints 10.0.
        Assert.Equal("|HQtr TOTAL :|10.00|100.00|2.00|100.00", Row(w, "HQtr TOTAL :"))
        Assert.Equal("|GRAND TOTAL :|10.0|100.00|2.0|100.00", Row(w, "GRAND TOTAL :"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R36_BothInvoiceTypes_AddTheTransferOutsAndTheRunIsLoggedUnderTheOperator()
        Dim cs As String = SalesDb()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportDistrict_mAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:*", "2:PUNE", "2:SURAT"))
        ' SURAT's transfer-out now counts: 3 VITAMAX at 20 = 60 in May.
        Assert.Equal("3|VITAMAX|0.0|0.00|3.0|60.00", Row(w, "VITAMAX"))
        ' May becomes 2 + 3 = 5 units and 100 + 60 = 160.
        Assert.Equal("|GRAND TOTAL :|10.0|100.00|5.0|160.00", Row(w, "GRAND TOTAL :"))
        ' The log database path is the seeded path after "Data Source=" (its 12 characters
        ' skipped), with forward slashes and pmsdemo renamed to pmsurdemo.
        Using con As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & cs.Substring(cs.IndexOf("Data Source=") + 12).Replace("\", "/").Replace("pmsdemo", "pmsurdemo"))
            con.Open()
            ' The first userlog row must carry the operator name ADMIN.
            Assert.Equal("ADMIN", New Mono.Data.Sqlite.SqliteCommand("SELECT username FROM userlog", con).ExecuteScalar())
        End Using
    End Sub

    <Fact>
    Public Sub R37_MsrTargetReport_NothingTickedShowsEveryMsrAndMonth()
        Dim w As ReportWindow = Run("TargetMsrReport_mAIN", TargetDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Product Wise Msr Wise Target Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' MSR ONE's PARACIP: 100 / 1000 in April plus 120 / 1200 in May gives 220 / 2200.
        Assert.Equal("1|PARACIP|100.0|1000.00|120.0|1200.00|220.00|2200.00", Row(w, "PARACIP"))
        ' April adds COUGHEX's 10 / 500. The total is 110 + 120 = 230 units and 1500 + 1200 =
        ' 2700.
        Assert.Equal("|MSR TOTAL|110.00|1500.00|120.00|1200.00|230.00|2700.00", Row(w, "MSR TOTAL"))
        ' Adds MSR TWO's April 50 / 1000 to MSR ONE's figures.
        Assert.Equal("|GRAND TOTAL :|160.00|2500.00|120.00|1200.00|280.00|3700.00", Row(w, "GRAND TOTAL :"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R37_TickedMsrAndMonth_LimitTheReport()
        Dim w As ReportWindow = Run("TargetMsrReport_mAIN", TargetDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR ONE", "2:Apr-19"))
        ' Only the ticked month gets a column pair, followed by the total pair.
        Assert.Equal("P NO|MSR / PRODUCT|Apr-19|AMT|TOTAL QTY|TOTAL AMT", Row(w, "P NO"))
        Assert.Equal("1|PARACIP|100.0|1000.00|100.00|1000.00", Row(w, "PARACIP"))
        Assert.DoesNotContain("MSR TWO", GridText(w))
    End Sub

    <Fact>
    Public Sub R38_AsmTargetReport_NothingTickedShowsEveryAsmAndMonth()
        Dim w As ReportWindow = Run("TargetAsmReport_mAIN", TargetDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Product Wise ASM Wise Target Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' A month with no target shows a bare 0 for quantity, unlike the decimal form of months
        ' that have a target.
        Assert.Equal("3|VITAMAX|50.0|1000.00|0|0.00|50.00|1000.00", Row(w, "VITAMAX"))
        ' The first ASM TOTAL row carries the same figures as MSR ONE's total in the MSR report.
        Assert.Equal("|ASM TOTAL :|110.00|1500.00|120.00|1200.00|230.00|2700.00", Row(w, "ASM TOTAL :"))
        Assert.Equal("|GRAND TOTAL :|160.00|2500.00|120.00|1200.00|280.00|3700.00", Row(w, "GRAND TOTAL :"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R38_TickedAsmAndMonth_LimitTheReport()
        Dim w As ReportWindow = Run("TargetAsmReport_mAIN", TargetDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:ASM ONE", "2:May-19"))
        ' With only May ticked, PARACIP's May target of 120 / 1200 is also its total.
        Assert.Equal("1|PARACIP|120.0|1200.00|120.00|1200.00", Row(w, "PARACIP"))
        Assert.DoesNotContain("ASM TWO", GridText(w))
    End Sub

    <Fact>
    Public Sub R39_SharingReportOfAsm_ListsTheSharesOfTheAsmsMsrs()
        Dim w As New ReportWindow
        ' Called directly with "2" as the selection, and the shares expected all belong to MSR
        ' TWO.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SharingReportAsm(w, ShareDb(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "2", "ADMIN")
        Assert.Equal("Sharing Report of ASM From: 01/04/19 To 31/05/19", w.Label3.Text)
        ' The party name and code are joined by three spaces, the MSR name and number by four, and
        ' the month shown is the share's start month.
        Assert.Equal("1|ALPHA MEDICALS   11|MSR TWO    2|40|Apr. 2019", Row(w, "ALPHA MEDICALS   11"))
        Assert.Equal("2|GAMMA STORES   13|MSR TWO    2|100|May. 2019", Row(w, "GAMMA STORES   13"))
        ' The TOTAL row counts the 2 share lines.
        Assert.Equal("|TOTAL|2||", Row(w, "TOTAL"))
    End Sub

    <Fact>
    Public Sub R41_ProductWiseAsmSale_TakesTheAsmsShareOfEachSale()
        Dim w As ReportWindow = Run("AsmSaleReportProd_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:ASM TWO"))
        Assert.Equal("Product Wise Asm Wise Sale Report From 01/04/2019 To 31/05/2019", w.Label3.Text)
        ' 9 = 40% of ALPHA's 10 PARACIP plus all 5 of GAMMA's, and 90 = 40 + 50.
        Assert.Equal("1|PARACIP|9|90.00", Row(w, "PARACIP"))
        ' 40% of ALPHA's 2 COUGHEX worth 100.
        Assert.Equal("2|COUGHEX|0.8|40.00", Row(w, "COUGHEX"))
        ' 2 products, 9 + 0.8 = 9.8 units and 90 + 40 = 130.
        Assert.Equal("G TOTAL|2|9.8|130.00", Row(w, "G TOTAL"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R41_ProductNumberedPastTheProductCount_IsListed()
        Dim cs As String = ShareDb()
        ' Adds product number 20 and sells 5 of it on ALPHA's invoice 1.
        Exec(cs, "INSERT INTO product (pno1, pname, groupname, salerate, mrp, pack1, saleable) VALUES (20, 'NEWPILL', 'TABLETS', 10, 15, 10, true)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (1, 20, 5, 10, 0)")
        Dim w As ReportWindow = Run("AsmSaleReportProd_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:ASM TWO"))
        ' 40% of 5 at rate 10 gives 2 units and 20.
        Assert.Equal("20|NEWPILL|2|20.00", Row(w, "NEWPILL"))
    End Sub

    <Fact>
    Public Sub R44_RsmSaleByAsm_ShowsAColumnPairPerAsmOfTheRsm()
        Dim w As ReportWindow = Run("RsmSaleReportNew_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:RSM ONE"))
        Assert.Equal("Comparison Of Sale Report Of ASM By RSM  From: 01/04/19 To 31/05/19", w.Label3.Text)
        ' One quantity / amount pair per ASM under RSM ONE. ASM THREE belongs to RSM TWO and gets
        ' no pair.
        Assert.Equal("P No|PRODUCT NAME|ASM ONE|AMT|ASM TWO|AMT|T QTY|T AMT", Row(w, "P No"))
        ' ASM ONE takes 60% of 10 = 6. ASM TWO takes 40% of 10 plus GAMMA's 5 = 9. Together that
        ' is 15 / 150.
        Assert.Equal("1|PARACIP|6.00|60.00|9.00|90.00|15.00|150.00", Row(w, "PARACIP"))
        ' ASM ONE: 6 + 1.2 COUGHEX = 7.2 units, worth 60 + 60 = 120. ASM TWO: 9 + 0.8 = 9.8 units,
        ' worth 130. Overall 17 / 250.
        Assert.Equal("|G TOTAL :3|7.20|120.00|9.80|130.00|17.00|250.00", Row(w, "G TOTAL :3"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R45_DsmSaleByRsm_ShowsAColumnPairPerRsmOfTheDsm()
        Dim cs As String = ShareDb()
        ' Moves MSR TWO under ASM THREE, and so under RSM TWO, so RSM TWO's column carries MSR
        ' TWO's shares.
        Exec(cs, "UPDATE msr SET asmno = 3 WHERE msrno = 2")
        Dim w As ReportWindow = Run("DsmSaleReportNew_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:DSM ONE"))
        Assert.Equal("Comparison Of Sale Report Of RSM By DSM From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("P NO|PRODUCT NAME|RSM ONE|AMT|RSM TWO|AMT|T QTY|T AMT", Row(w, "P NO"))
        ' COUGHEX splits 60 / 40: 1.2 and 0.8 units, 60 and 40 in amount.
        Assert.Equal("2|COUGHEX|1.20|60.00|0.80|40.00|2.00|100.00", Row(w, "COUGHEX"))
        ' The totals equal the ASM-level report, because the same shares are only grouped
        ' differently.
        Assert.Equal("|G TOTAL :3|7.20|120.00|9.80|130.00|17.00|250.00", Row(w, "G TOTAL :3"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R45_FourteenRsms_KeepTheTotalsHeaders()
        Dim cs As String = ShareDb()
        ' Adds RSMs 3 to 14 under DSM ONE, which with RSM ONE and RSM TWO gives it fourteen RSMs.
        For r As Integer = 3 To 14
            Exec(cs, "INSERT INTO rsm (rsmno, rsmname, dsmno) VALUES (" & r & ", 'RSM " & r & "', 1)")
        Next
        Dim w As ReportWindow = Run("DsmSaleReportNew_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:DSM ONE"))
        ' The last RSM's pair must still be followed by the total quantity and amount headers.
        Assert.EndsWith("|RSM 14|AMT|T QTY|T AMT", Row(w, "P NO"))
    End Sub

    <Fact>
    Public Sub R48_MsrOverallAnalysis_ShowsEachMsrsTargetSaleCollectionStockAndOutstanding()
        Dim w As ReportWindow = Run("SalesAnalysisMsr_Main", MsrDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:ASM ONE", "2:ASM TWO", "3:ON GROSS"))
        Assert.Equal("MSR Wise Overall Analysis By MSR From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' 60% of ALPHA's 200 gross is 120, and less the parameter's 10% it gives 108, which is
        ' 10.8% of the 1000 target. Less 60% of the 30 stock (18) it gives 90, or 9%. 60% of the
        ' 50 collected is 30, and 60% of the unpaid 100 is 60.
        Assert.Equal("1|MSR ONE|1000.00|108.00|10.80|90.00|9.00|30.00|18.00|60.00|0.00", Row(w, "MSR ONE"))
        ' MSR TWO has no target, so its percentage cells are empty. 40% of 200 plus GAMMA's 50 is
        ' 130, and less 10% it is 117. Less 12 of stock it is 105. Collection is 20, stock 12 and
        ' outstanding 40.
        Assert.Equal("2|MSR TWO||117.00||105.00||20.00|12.00|40.00|0.00", Row(w, "MSR TWO"))
        ' Sums of both rows, with percentages taken on the single 1000 target, for example 225 /
        ' 1000 = 22.5%.
        Assert.Equal("|G TOTAL :2|1000.00|225.00|22.50|195.00|19.50|50.00|30.00|100.00|0.00", Row(w, "G TOTAL :2"))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R48_LessPercentageTyped_ReplacesTheParametersOne()
        Dim w As ReportWindow = Run("SalesAnalysisMsr_Main", MsrDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:ASM ONE", "3:ON GROSS", "text=0"))
        ' The typed 0 replaces the parameter's 10%, so the sale stays 120 (12%) and 120 − 18 = 102
        ' (10.2%).
        Assert.Equal("1|MSR ONE|1000.00|120.00|12.00|102.00|10.20|30.00|18.00|60.00|0.00", Row(w, "MSR ONE"))
    End Sub

    <Fact>
    Public Sub R48_CollectionOfAPartyWhoseShareRowIsNotTheFirst_Counts()
        Dim cs As String = MsrDb()
        ' A May collection of 100 from GAMMA, whose share row is the second one (sno 2).
        Exec(cs, "INSERT INTO moneydetail (mno, pcode, mdate, cramount, dramount) VALUES (2, 13, #05/10/2019#, 100, 0)")
        Dim w As ReportWindow = Run("SalesAnalysisMsr_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:ASM ONE", "2:ASM TWO", "3:ON GROSS"))
        ' Cell 7 is collection: MSR TWO's 20 from ALPHA plus all 100 from GAMMA.
        Assert.Equal("120.00", RowOf(w, "MSR TWO")(7))
        ' 30 + 120 = 150.
        Assert.Equal("150.00", RowOf(w, "G TOTAL :2")(7))
    End Sub
End Class
