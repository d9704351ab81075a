Imports System.Collections.Specialized

''' <summary>Jobs R18 to R30 of JOBS.md (R22 aside), run as the host runs them.</summary>
Public Class Reports18To30Tests
    ''' <summary>
    ''' PUNE: ALPHA buys 100 in April and 40 in May, counts stock of 30 at the end of April, has
    ''' a credit note of 10 and pays 60 in May; BETA buys 200 in May. NASHIK: GAMMA buys 50 in
    ''' April and gets a transfer of 70 in May. SURAT's DELTA does nothing.
    ''' </summary>
    Friend Shared Function Db() As String
        Dim cs As String = NewSeededDb()
        ' Each detail amount is quantity times rate (10 × 10 = 100 for bill 1). The stock netrates
        ' 6, 30 and 8 are the cost prices used by R30. Products 101 and 102 are samples that
        ' cannot be sold. Products 1 and 2 point to them through saleableno, with conversion
        ' factors 2 and 1. The three doctors sit in HQtrs 1, 2 and 3 and take the samples that R24
        ' to R29 report.
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, total, prodwisediscount) VALUES (1, 11, #04/10/2019#, 100, 0, 100, 0)",
             "INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, rate, discount, amount) VALUES (1, 1, 'B1', 10, 0, 10, 0, 100)",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, total, prodwisediscount) VALUES (2, 11, #05/12/2019#, 40, 0, 40, 0)",
             "INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, rate, discount, amount) VALUES (2, 3, 'B3', 2, 0, 20, 0, 40)",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, total, prodwisediscount) VALUES (3, 12, #05/20/2019#, 200, 0, 200, 0)",
             "INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, rate, discount, amount) VALUES (3, 2, 'B2', 4, 0, 50, 0, 200)",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, total, prodwisediscount) VALUES (4, 13, #04/15/2019#, 50, 0, 50, 0)",
             "INSERT INTO saledetail (invno, pno1, batchno, quantity, freequantity, rate, discount, amount) VALUES (4, 2, 'B2', 1, 0, 50, 0, 50)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (1, 11, #04/30/2019#, 30)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 3, 10)",
             "INSERT INTO credit (creditno, pcode, creditdate, gross, amount, lessdiscount) VALUES (1, 11, #05/02/2019#, 10, 10, 0)",
             "INSERT INTO creditdetail (creditno, pno1, quantity, rate1, discount, amount, status) VALUES (1, 1, 1, 10, 0, 10, 'B')",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount) VALUES (1, 11, #05/25/2019#, 60)",
             "INSERT INTO transferout (invno, pcode, invdate, gross, paid, total, prodwisediscount, postinginreport) VALUES (1, 13, #05/08/2019#, 70, 0, 70, 0, true)",
             "INSERT INTO transferoutdetail (invno, pno1, batchno, quantity, freequantity, rate, discount, amount) VALUES (1, 3, 'B3', 7, 0, 10, 0, 70)",
             "INSERT INTO stock (pno1, batchno, netrate) VALUES (1, 'B1', 6)",
             "INSERT INTO stock (pno1, batchno, netrate) VALUES (2, 'B2', 30)",
             "INSERT INTO stock (pno1, batchno, netrate) VALUES (3, 'B3', 8)",
             "INSERT INTO product (pno1, pname, groupname, salerate, mrp, pack1, pack2, saleable) VALUES (101, 'PARACIP SMP', 'SAMPLES', 1, 0, 10, 1, false)",
             "INSERT INTO product (pno1, pname, groupname, salerate, mrp, pack1, pack2, saleable) VALUES (102, 'COUGHEX SMP', 'SAMPLES', 2, 0, 1, 1, false)",
             "UPDATE product SET saleableno = 101, sampleconvfactor = 2 WHERE pno1 = 1",
             "UPDATE product SET saleableno = 102, sampleconvfactor = 1 WHERE pno1 = 2",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (21, 'DR RAO', 'PUNE', 1, 1, 30)",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (22, 'DR SHAH', 'NASHIK', 2, 2, 30)",
             "INSERT INTO [sample] (invno, pcode, headqtr, invdate, gross, total) VALUES (1, 21, 1, #04/20/2019#, 6, 6)",
             "INSERT INTO sampledetail (invno, pno1, quantity, freequantity, repqty, rate, discount, amount) VALUES (1, 101, 6, 1, 0, 1, 0, 6)",
             "INSERT INTO [sample] (invno, pcode, headqtr, invdate, gross, total) VALUES (2, 22, 2, #05/06/2019#, 8, 8)",
             "INSERT INTO sampledetail (invno, pno1, quantity, freequantity, repqty, rate, discount, amount) VALUES (2, 102, 4, 0, 0, 2, 1, 8)",
             "INSERT INTO party (pcode, pname, city, partydistrict, msrno, accounttype) VALUES (23, 'DR PATEL', 'SURAT', 3, 2, 30)",
             "INSERT INTO [sample] (invno, pcode, headqtr, invdate, gross, total) VALUES (3, 23, 3, #05/16/2019#, 2, 2)",
             "INSERT INTO sampledetail (invno, pno1, quantity, freequantity, repqty, rate, discount, amount) VALUES (3, 101, 2, 0, 0, 1, 0, 2)")
        Return cs
    End Function

    ''' <summary>The selection dialog's answer with the preset ticks of rows "g:r;…" taken off first.</summary>
    Friend Shared Function Untick(ByVal rows As String, ByVal answer As Action(Of Form)) As Action(Of Form)
        ' For each "g:r" entry, column 1 of row r in grid MSHFlexGrid g is set to "0", found
        ' late-bound by name; "1:1" clears the first row of MSHFlexGrid1. A row part that isn't a
        ' number makes CInt throw.
        Return Sub(f As Form)
                   ' Appending "" turns a Nothing list into an empty string, and
                   ' RemoveEmptyEntries drops empty pieces such as a trailing ";", so neither
                   ' produces a loop pass.
                   For Each gr As String In (rows & "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                       CallByName(f, "MSHFlexGrid" & gr.Split(":"c)(0), CallType.Get).TextMatrix(CInt(gr.Split(":"c)(1)), 1) = "0"
                   Next
                   ' The answer runs after the clearing, so its own picks can tick rows again and
                   ' then close the dialog.
                   answer(f)
               End Sub
    End Function

    ''' <summary>
    ''' Despite the name, the range covers both April and May 2019, in day-first strings.
    ''' </summary>
    Private Function April() As Action(Of Form)
        Return Dates("01/04/2019", "31/05/2019")
    End Function

    <Fact>
    Public Sub R18_SalesAnalysisMonthlyForHQtr_ShowsEachPartysMonths()
        Dim w As ReportWindow = Run("SalesAnalysisHead_mAIN", Db(), April(), Pick("1:PUNE"))
        Dim grid As String = GridText(w)
        Assert.Equal("Sales Analysis Monthly For HQtr From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' April: 100 bought, 30 counted in stock, and 100 − 30 = 70 sold on.
        Assert.Contains("|Apr. 2019|100.00|30.00|70.00|0.00|0.00||", grid)
        ' The PUNE total is ALPHA's 100 + 40 plus BETA's 200 = 340. Less the stock of 30 that
        ' gives 310. It also shows the credit of 10 and the payment of 60.
        Assert.Contains("|H Total :|340.00|30.00|310.00|10.00|60.00|340.00|", grid)
        Assert.DoesNotContain("NASHIK", grid)
        ' The result record's entry "1" must hold 1.
        Assert.Equal(1, CType(LastResult, ListDictionary)("1"))
    End Sub

    <Fact>
    Public Sub R18_G140318_NothingTicked_TakesEveryHQtr()
        ' With nothing ticked, the G140318 variant takes every HQtr, so NASHIK shows up as well.
        Dim w As ReportWindow = Run("SalesAnalysisHead_mAIN_G140318", Db(), April(), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("Sales Analysis Monthly For H. Qtr From Apr. 2019 To May. 2019", w.Label3.Text)
        Assert.Contains("|NASHIK    2|", grid)
        ' The G Total of 390 is PUNE's 340 plus GAMMA's 50; transfers are not counted here.
        Assert.Contains("G Total|7.00|390.00|30.00|360.00|10.00|60.00|390.00|", grid)
        ' A single run must leave exactly one entry on the host's back-navigation stack.
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R18_CancelInTheSelectionDialog_EndsWithNoReport()
        ' Cancel ends the job before any report: the result stays Nothing and the heading stays
        ' empty.
        Dim w As ReportWindow = Run("SalesAnalysisHead_mAIN", Db(), April(), Cancel())
        Assert.Null(LastResult)
        Assert.Equal("", w.Label3.Text)
    End Sub

    <Fact>
    Public Sub R19_SalesAnalysisForAllHQtr_SaleAndTransferTicked_AddsBoth()
        ' Ticking TRANSEROUT on top of the preset sale makes the sums add both types.
        Dim w As ReportWindow = Run("SalesAnalysisAllHeadQtr_mAIN", Db(), April(), Pick("1:TRANSEROUT"))
        Dim grid As String = GridText(w)
        Assert.Equal("Sales Analysis For All HQtr From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' NASHIK's 120 = 50 sale + 70 transfer, while its last column keeps only the 50 sale.
        Assert.Contains("NASHIK|WEST MH|120.00|120.00|0.00|0.00|50.00|", grid)
        Assert.Contains("PUNE|WEST MH|340.00|340.00|10.00|60.00|340.00|", grid)
        ' 460 = PUNE 340 + NASHIK 120; the last column is 340 + 50 = 390.
        Assert.Contains("Total : 3||460.00|460.00|10.00|60.00|390.00|", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R19_TypeChoice_SwitchesBetweenSaleAndTransfer()
        ' The preset tick alone counts sales only, so NASHIK has just GAMMA's 50.
        Dim w As ReportWindow = Run("SalesAnalysisAllHeadQtr_mAIN", Db(), April(), Pick())
        Assert.Contains("NASHIK|WEST MH|50.00|50.00|", GridText(w))
        ' Clearing row 1 of grid 1 and ticking TRANSEROUT leaves the transfer alone: NASHIK 70,
        ' PUNE nothing.
        w = Run("SalesAnalysisAllHeadQtr_mAIN", Db(), April(), Untick("1:1", Pick("1:TRANSEROUT")))
        Assert.Contains("NASHIK|WEST MH|70.00|70.00|", GridText(w))
        Assert.Contains("PUNE|WEST MH|0.00|0.00|", GridText(w))
    End Sub

    <Fact>
    Public Sub R19_G140318_AddsSaleAndTransfer()
        Dim w As ReportWindow = Run("SalesAnalysisAllHeadQtr_mAIN_G140318", Db(), April(), Pick("1:TRANSEROUT"))
        ' The G140318 variant words its heading differently and gives full four-digit years.
        Assert.Equal("Sales Analysis For All H. Qtr. From 01/04/2019 To 31/05/2019", w.Label3.Text)
        Assert.Contains("Total-3||460.00|460.00|10.00|60.00|390.00|", GridText(w))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R20_InvHQRPartyReport_ShowsPartyProductMonths()
        ' The ticks here live in the second grid, hence "2:" rather than "1:".
        Dim w As ReportWindow = Run("SK_InvHQRPartyReport_mAIN", Db(), April(), Pick("2:PUNE"))
        Dim grid As String = GridText(w)
        Assert.Equal("HQtr / Party Wise Inventory Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' April: 10 bought, 3 counted, 7 sold on; May: 3 open, 1 credited.
        Assert.Contains("PARACIP|||10.0|100.00|3.0|30.00|7.0|70.00|||7.0|70.00|3.0|30.00|||||3.0|30.00|1.0|10.00|2.0|20.00|", grid)
        ' BETA PHARMA is listed even though its only purchase falls in May.
        Assert.Contains("BETA PHARMA|", grid)
        Assert.DoesNotContain("NASHIK", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R20_GroupingChoice_SwitchesTheLayout()
        ' Row 1 of grid 3 is cleared so that only the chosen grouping stays ticked.
        Dim w As ReportWindow = Run("SK_InvHQRPartyReport_mAIN", Db(), April(), Untick("3:1", Pick("3:HQtr/PRODUCT WISE")))
        Assert.StartsWith("HQtr Wise Inventory Report", w.Label3.Text)
        Assert.DoesNotContain("ALPHA MEDICALS", GridText(w))
        ' The April columns add ALPHA's 10 for 100 and GAMMA's 1 for 50, giving 11 and 150.
        Assert.Contains("GRAND TOTAL :|0.0|0.00|11.0|150.00|", GridText(w))
        w = Run("SK_InvHQRPartyReport_mAIN", Db(), April(), Untick("3:1", Pick("3:PARTY/PRODUCT WISE")))
        Assert.StartsWith("Party Wise Inventory Report", w.Label3.Text)
        ' The party layout has no HQtr grouping, so no HQtr names appear.
        Assert.DoesNotContain("PUNE", GridText(w))
        Assert.Contains("GAMMA STORES|", GridText(w))
        Assert.Contains("GRAND TOTAL :|0.0|0.00|11.0|150.00|", GridText(w))
    End Sub

    <Fact>
    Public Sub R21_SalesAnalysisForHQtr_ShowsEachPartysTotals()
        Dim w As ReportWindow = Run("SalesAnalysisParty_mAIN", Db(), April(), Pick("1:PUNE"))
        Dim grid As String = GridText(w)
        Assert.Equal("Sales Analysis For HQtr From :  01/04/19 To 31/05/19", w.Label3.Text)
        ' ALPHA: 100 + 40 = 140 bought, 30 counted, 140 − 30 = 110, then the credit of 10 and the
        ' payment of 60.
        Assert.Contains("11|ALPHA MEDICALS|140.00|30.00|110.00|10.00|60.00|140.00|", grid)
        Assert.Contains("Total :|3|340.00|30.00|310.00|10.00|60.00|340.00|", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R21_G140318_NothingTicked_TakesEveryHQtr()
        Dim w As ReportWindow = Run("SalesAnalysisParty_mAIN_G140318", Db(), April(), Pick())
        ' Only sales count here, so GAMMA's May transfer of 70 is left out.
        Assert.Contains("13|GAMMA STORES|50.00|0.00|50.00|0.00|0.00|50.00|", GridText(w))
        Assert.Contains("G Total|7.00|390.00|30.00|360.00|10.00|60.00|390.00|", GridText(w))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R21_g040518_CalledWithItsEntrysValues()
        Dim w As New ReportWindow
        w.Show()
        ' Called straight, the dates come as month-first strings with their Date values, and "1"
        ' stands for the ticked HQtr.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SalesAnalysisParty_g040518(w, Db(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "1", "ADMIN")
        Assert.Contains("11|ALPHA MEDICALS|140.00|30.00|110.00|10.00|60.00|140.00|", GridText(w))
    End Sub

    <Fact>
    Public Sub R23_HqrPartyWiseInventory_ShowsEachMonthsFigures()
        Dim w As ReportWindow = Run("SK_CommonReport_mAIN", Db(), April(), Pick("2:PUNE"))
        Dim grid As String = GridText(w)
        Assert.Equal("HQtr/Party Wise Inventory Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' April: 100 bought, 30 counted; May: 30 open, 40 bought, 10 credited, 60 paid.
        Assert.Contains("ALPHA MEDICALS|0.00|100.00|30.00|70.00|0.00|70.00|0.00|30.00|40.00|0.00|70.00|10.00|60.00|60.00|", grid)
        ' May's 240 is ALPHA's 40 plus BETA's 200.
        Assert.Contains("HQtr TOTAL|0.00|100.00|30.00|70.00|0.00|70.00|0.00|30.00|240.00|", grid)
        Assert.DoesNotContain("NASHIK", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R23_g160318_NothingTickedTakesEveryHQtr_BothTypesAddTransfers()
        ' With nothing ticked, the g160318 variant takes every HQtr.
        Dim w As ReportWindow = Run("SK_CommonReport_mAIN_g160318", Db(), April(), Pick())
        Dim grid As String = GridText(w)
        Assert.Contains("GAMMA STORES|0.00|50.00|0.00|50.00|0.00|50.00|0.00|0.00|0.00|", grid)
        ' April: 100 + 50 = 150 bought, less the count of 30, gives 120. May: 30 open plus 240
        ' bought = 270, less the credit of 10 = 260, and 60 paid.
        Assert.Contains("GRAND TOTAL|0.00|150.00|30.00|120.00|0.00|120.00|0.00|30.00|240.00|0.00|270.00|10.00|260.00|60.00|", grid)
        ' The row it pushed is kept: the host's back-navigation stack grows.
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
        ' Both types: GAMMA's May transfer counts, and BETA's April, with neither, stays at nought.
        grid = GridText(Run("SK_CommonReport_mAIN_g160318", Db(), April(), Pick("1:*")))
        ' GAMMA's May column now holds its 70 transfer.
        Assert.Contains("GAMMA STORES|0.00|50.00|0.00|50.00|0.00|50.00|0.00|0.00|70.00|0.00|70.00|0.00|70.00|0.00|", grid)
        Assert.Contains("BETA PHARMA|0.00|0.00|0.00|0.00|0.00|0.00|0.00|0.00|200.00|", grid)
    End Sub

    ''' <summary>
    ''' Runs a report body on a thread of its own, in a window of its own, and gives back the grid's
    ''' text; fails if the body has not ended within a minute.
    ''' </summary>
    Friend Shared Function GridWithinAMinute(ByVal body As Action(Of ReportWindow)) As String
        ' The grid text is written by the worker and read only after Join has seen it end.
        Dim grid As String = Nothing
        ' The window is made, filled, read and disposed on the worker thread itself, so the test
        ' thread only waits.
        Dim worker As New Threading.Thread(Sub()
                                               Using w As New ReportWindow
                                                   w.Show()
                                                   body(w)
                                                   grid = GridText(w)
                                               End Using
                                           End Sub) With {.IsBackground = True}
        worker.Start()
        ' Join gives up after 60000 ms (one minute) and returns False, which fails the test rather
        ' than leaving it hanging.
        Assert.True(worker.Join(60000), "the report never ended")
        Return grid
    End Function

    <Fact>
    Public Sub R23_PeriodsEndingBeforeTheMonthEnds_EndTheReport()
        ' Each period runs from the 26th to the 25th; the range ends on the 31st, after May's period.
        Dim cs As String = Db()
        ' Two periods run from the 26th to the 25th, so the month mapped to 1 May ends on 25 May,
        ' before the 31st.
        Exec(cs, "INSERT INTO fyeardetail (fdate, month, todate) VALUES (#03/26/2019#, #04/01/2019#, #04/25/2019#)",
             "INSERT INTO fyeardetail (fdate, month, todate) VALUES (#04/26/2019#, #05/01/2019#, #05/25/2019#)")
        ' The stock counted on 30/04 falls in May's period.
        Const alpha As String = "ALPHA MEDICALS|0.00|100.00|0.00|100.00|0.00|100.00|0.00|0.00|40.00|30.00|10.00|10.00|0.00|60.00|"
        ' Both variants are called straight, with HQtr 1 "PUNE", and each must give the same ALPHA
        ' row. April's period has 100 bought and no count. May's period has 40 bought, 30 counted,
        ' the credit of 10 and 60 paid.
        Assert.Contains(alpha, GridWithinAMinute(Sub(w) Call New PmsMGTReportNet4.PmsMGTReportNet4().SK_CommonReport(w, cs, "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, 1, "PUNE", "ADMIN")))
        Assert.Contains(alpha, GridWithinAMinute(Sub(w) Call New PmsMGTReportNet4.PmsMGTReportNet4().SK_CommonReport_g160318(w, cs, "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, 1, "PUNE", "ADMIN")))
    End Sub

    <Fact>
    Public Sub R24_SaleVsSampleHQtrWise_ShowsSaleBesideSample()
        Dim w As ReportWindow = Run("SK_SaleVsSampleReport_mAIN", Db(), April(), Pick("1:PUNE"))
        Assert.Equal("Sale VS Sample Report HQtr Wise From : 01/04/19To31/05/19", w.Label3.Text)
        ' 10 sold in April against 6 samples: 60 %.
        Assert.Contains("PARACIP|PARACIP SMP|10|6|||10.00|6.00|60.00|", GridText(w))
        Assert.DoesNotContain("NASHIK", GridText(w))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R24_g_CalledWithItsEntrysValues()
        Dim w As New ReportWindow
        w.Show()
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SK_SaleVsSampleReport_g(w, Db(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "1,2", #4/1/2019#, "ADMIN")
        ' PUNE sold 10 in April and 4 in May and took 6 samples, giving 14 and 6. The grand total
        ' adds GAMMA's April 1 and NASHIK's May 4 samples: 11 and 4, then 15 and 10.
        Assert.Contains("|HQTR TOTAL :|10.00|6.00|4.00|0.00|14.00|6.00|0.00|", GridText(w))
        Assert.Contains("|GRAND TOTAL :|11.00|6.00|4.00|4.00|15.00|10.00|0.00|", GridText(w))
    End Sub

    <Fact>
    Public Sub R24_FifteenMonths_TotalRowsShowEveryMonthsSums()
        Dim w As ReportWindow = Run("SK_SaleVsSampleReport_mAIN", Db(), Dates("01/04/2019", "30/06/2020"), Pick())
        ' PUNE sells 10 PARACIP and 4 COUGHEX; samples are 6 in PUNE, 4 in NASHIK and 2 in SURAT, all in April or May.
        Assert.Equal({"14.00", "6.00"}, RowOf(w, "HQtr TOTAL :").Skip(32).Take(2))
        Assert.Equal({"15.00", "12.00"}, RowOf(w, "G TOTAL :").Skip(32).Take(2))
    End Sub

    <Fact>
    Public Sub R25_SaleVsSampleStateWise_ShowsEachMonthsOwnFigures()
        Dim w As ReportWindow = Run("SK_StatewiseSaleVsSampleReport_mAIN", Db(), April(), Pick("1:MAHARASHTRA"))
        Dim grid As String = GridText(w)
        Assert.Equal("SALE VS SAMPLE REPORT STATE WISE", w.Label3.Text)
        ' A month without sale shows 0, not the month before.
        Assert.Contains("PARACIP|PARACIP SMP|10|6|0|0|10|6|60.00|", grid)
        ' COUGHEX: 1 sold in April against 4 samples in May, so 4 / 1 × 100 = 400.00.
        Assert.Contains("COUGHEX|COUGHEX SMP|1|0|0|4|1|4|400.00|", grid)
        ' 66.67 = 10 samples / 15 sold × 100.
        Assert.Contains("GRAND TOTAL||11|6|4|4|15|10|66.67|", grid)
        Assert.NotNull(LastResult)
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R25_ConversionFactorTicked_ScalesTheSale()
        Dim w As ReportWindow = Run("SK_StatewiseSaleVsSampleReport_mAIN", Db(), April(), Pick("1:MAHARASHTRA", "check1"))
        ' 10 sold x factor 2 / 100.
        Assert.Contains("PARACIP|PARACIP SMP|0.2|6|0|0|0.2|6|3000.00|", GridText(w))
    End Sub

    <Fact>
    Public Sub R25_g160318_NothingTicked_TakesEveryState()
        Dim w As ReportWindow = Run("SK_StatewiseSaleVsSampleReport_mAIN_g160318", Db(), April(), Pick())
        Assert.Contains("AREA TOTAL||11|6|4|4|15|10|66.67|", GridText(w))
        ' The grand total adds SURAT's 2 May samples to the area's: 4 + 2 = 6, 10 + 2 = 12, and 12
        ' / 15 × 100 = 80.00.
        Assert.Contains("GRAND TOTAL||11|6|4|6|15|12|80.00|", GridText(w))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R26_BillWiseSample_ListsEachBill()
        ' Parties are ticked by name; DR PATEL is left unticked.
        Dim w As ReportWindow = Run("K_Disp_ReportSAMPLEB_mAIN", Db(), April(), Pick("1:DR RAO", "1:DR SHAH"))
        Dim grid As String = GridText(w)
        Assert.Equal("Bill Wise Sample Report From 01/04/2019 To 31/05/2019", w.Label3.Text)
        Assert.Contains("1|20/04/19|DR RAO|PUNE|6.00|6|", grid)
        Assert.Contains("2|06/05/19|DR SHAH|NASHIK|8.00|4|", grid)
        ' 14.00 = 6.00 + 8.00 from the two listed bills.
        Assert.Contains("||Total: 2||14.00|", grid)
        Assert.DoesNotContain("DR PATEL", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R26_G270218_NothingTicked_TakesEveryParty()
        Dim w As ReportWindow = Run("K_Disp_ReportSAMPLEB_mAIN_G270218", Db(), April(), Pick())
        ' With nothing ticked, DR PATEL's bill joins the list and the total becomes 14 + 2 = 16.
        Assert.Contains("3|16/05/19|DR PATEL|SURAT|2.00|2|", GridText(w))
        Assert.Contains("||Total: 3||16.00|", GridText(w))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R26_BG_270218_CalledWithItsEntrysValues()
        Dim w As New ReportWindow
        w.Show()
        ' The parties go in as a comma-separated list of party codes.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().K_Disp_ReportSAMPLEBG_270218(w, Db(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "21,22", "ADMIN")
        Assert.Contains("2|06/05/19|DR SHAH|NASHIK|8.00|4|", GridText(w))
        Assert.Contains("||Total: 2||14.00|", GridText(w))
    End Sub

    <Fact>
    Public Sub R27_ProductWiseSample_ShowsEachPartysProducts()
        Dim w As ReportWindow = Run("K_Disp_ReportSAMPLEP_mAIN", Db(), April(), Pick("1:DR SHAH"))
        Assert.Equal("Product Wise Sample Report From 01/04/2019 To 31/05/2019", w.Label3.Text)
        ' COUGHEX SMP: 4 given, no free quantity, 4 × 2 = 8.00 gross, less 1.00 discount, 7.00
        ' net.
        Assert.Contains("COUGHEX SMP|4|0+0|8.00|1.00|7.00|", GridText(w))
        Assert.Contains("G Total|4|0+0|8.00|1.00|7.00|", GridText(w))
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R27_g160318_NothingTicked_TakesEveryParty()
        Dim w As ReportWindow = Run("K_Disp_ReportSAMPLEP_mAIN_g160318", Db(), April(), Pick())
        Assert.Contains("PARACIP SMP|6|1+0|6.00|0.00|6.00|", GridText(w))
        ' 6 + 4 + 2 = 12 given, with the 1 free from bill 1. Gross is 16.00, and less bill 2's
        ' 1.00 discount gives 15.00.
        Assert.Contains("G Total|12|1+0|16.00|1.00|15.00|", GridText(w))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R28_StateWiseSample_ShowsEachStatesMonths()
        Dim w As ReportWindow = Run("SK_StatewiseSampReport_mAIN", Db(), April(), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("STATE WISE SAMPLE REPORT FROM 01/04/19 To 31/05/19", w.Label3.Text)
        ' PUNE's samples: 6 in April and 4 in May, 10 in all.
        Assert.Contains("HQR TOTAL|6|4|10|", grid)
        Assert.Contains("GRAND TOTAL|6|6|12|", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R28_BlankDates_TakeTheCompanyYear()
        ' Blank dates fall back to the company year, April 2019 to March 2020, which adds a MAR 20
        ' total row.
        Dim w As ReportWindow = Run("SK_StatewiseSampReport_mAIN", Db(), Dates("", ""), Pick())
        Assert.Equal("STATE WISE SAMPLE REPORT FROM 01/04/19 To 31/03/20", w.Label3.Text)
        Assert.Contains("MAR 20|TOTAL|", GridText(w))
        Assert.Contains("GRAND TOTAL|6|6|", GridText(w))
    End Sub

    <Fact>
    Public Sub R28_g170318_TakesOnlyTheTickedState()
        Dim w As ReportWindow = Run("SK_StatewiseSampReport_mAIN_g170318", Db(), April(), Pick("1:GUJARAT"))
        ' GUJARAT has only SURAT's 2 PARACIP SMP given in May.
        Assert.Contains("PARACIP SMP|0|2|2|", GridText(w))
        Assert.DoesNotContain("MAHARASHTRA", GridText(w))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R28_MonthWithoutSamples_ShowsZero()
        Dim w As ReportWindow = Run("SK_StatewiseSampReport_mAIN", Db(), April(), Pick("1:MAHARASHTRA"))
        ' Each product shows 0 in its month without samples rather than being dropped.
        Assert.Contains("PARACIP SMP|6|0|6|", GridText(w))
        Assert.Contains("COUGHEX SMP|0|4|4|", GridText(w))
    End Sub

    <Fact>
    Public Sub R29_HQRWiseSample_ShowsAColumnPerHQtr()
        Dim w As ReportWindow = Run("SK_SampleReportHqrWise_mAIN", Db(), April(), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("HQR Wise Sample Report From 01/04/19 To 31/05/19", w.Label3.Text)
        ' Each HQtr gets its own column, followed by a total.
        Assert.Contains("PRODUCT NAME|PACKING|NASHIK|PUNE|SURAT|TOTAL QTY|", grid)
        ' "10 X  1" comes from pack1 10 and pack2 1; the total is 6 in PUNE + 2 in SURAT = 8.
        Assert.Contains("PARACIP SMP|10 X  1|0|6|2|8|", grid)
        ' 4 + 6 + 2 = 12.
        Assert.Contains("GRAND TOTAL||4|6|2|12|", grid)
        Assert.NotNull(LastResult)
    End Sub

    <Fact>
    Public Sub R30_HeadQtrProfit_ShowsMarginOnStockCost()
        Dim w As ReportWindow = Run("ProfitHeadQtrWise_mAIN", Db(), April(), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("Head Qtr. Wise Profit Analysis From 01/04/2019 To 31/05/2019", w.Label3.Text)
        ' Sale 50 and transfer 70; cost 1 x 30 + 7 x 8 = 86.
        Assert.Contains("GAMMA STORES|NASHIK|120.00|120.00|86.00|34.00|28.33|0.00|120.00|39.53|34.00|", grid)
        ' PUNE's cost is ALPHA's 10 × 6 + 2 × 8 = 76 plus BETA's 4 × 30 = 120, giving 196. The
        ' margin is 340 − 196 = 144, which is 42.35 % of the sale and 73.47 % of the cost.
        Assert.Contains("TOTAL|2|340.00|340.00|196.00|144.00|42.35|0.00|340.00|73.47|144.00|", grid)
        ' NASHIK's lone party, GAMMA, has no TOTAL row of its own but adds to PUNE's two.
        Assert.Contains("GRAND TOTAL|3|460.00|460.00|282.00|178.00|38.70|0.00|460.00|63.12|178.00|", grid)
        Assert.NotNull(LastResult)
    End Sub
End Class
