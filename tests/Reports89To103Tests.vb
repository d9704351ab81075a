''' <summary>Jobs R89 to R103 of JOBS.md, run as the host runs them, on Reports01To10Tests' data.</summary>
Public Class Reports89To103Tests
    ''' <summary>
    ''' Reports01To10Tests' trade with invoice types, ALPHA's credit note of 20 in May and its stock
    ''' of 2 x 10 at the end of April, MSR shares of ALPHA (MSR ONE 60%, MSR TWO 40%), BETA and
    ''' GAMMA, ALPHA's collection set against invoice 1, two companies, a PARACIP sample of 5 to
    ''' PUNE and sample allocations of PARACIP 30 to PUNE (April) and COUGHEX 10 to NASHIK (May).
    ''' </summary>
    Private Function Db() As String
        Dim cs As String = New Reports01To10Tests().TradeDb()
        ' The second product UPDATE must follow the first. The first puts every product under ACME
        ' LABS (pcode 21) with saleableno equal to pno1 and a conversion factor of 50. The second
        ' then moves only VITAMAX (pno1 3) to ZEN PHARMA. Share sno 1 (15 April) splits ALPHA
        ' 60/40 between MSR ONE and MSR TWO and gives BETA wholly to MSR ONE. Share sno 2 (14 May)
        ' gives GAMMA wholly to MSR TWO.
        Exec(cs,
             "UPDATE sale SET type = 'SALE', cashdiscount = 0, prodwisetax = 0",
             "UPDATE saledetail SET freequantity = 0, repqty = 0, batchno = 'B1'",
             "UPDATE transferout SET type = 'TOUT', cashdiscount = 0, prodwisetax = 0",
             "UPDATE [target] SET msrno = 1",
             "INSERT INTO parameter (salereportword, toutreportword) VALUES ('INV', 'TRF')",
             "INSERT INTO credit (creditno, pcode, creditdate) VALUES (1, 11, #05/15/2019#)",
             "INSERT INTO creditdetail (creditno, pno1, quantity, amount, discount, status) VALUES (1, 1, 2, 20, 0, 'F')",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #04/30/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 2, 10)",
             "INSERT INTO partyshare (sno, sdate) VALUES (1, #04/15/2019#)",
             "INSERT INTO partyshare (sno, sdate) VALUES (2, #05/14/2019#)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (1, #04/15/2019#, 11, 1, 60)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (1, #04/15/2019#, 11, 2, 40)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (1, #04/15/2019#, 12, 1, 100)",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (2, #05/14/2019#, 13, 2, 100)",
             "INSERT INTO adjustvalue (fromno, tono, amount) VALUES (1, 1, 60)",
             "INSERT INTO party (pcode, pname, accounttype) VALUES (21, 'ACME LABS', 2)",
             "INSERT INTO party (pcode, pname, accounttype) VALUES (22, 'ZEN PHARMA', 2)",
             "UPDATE product SET company = 21, saleableno = pno1, sampleconvfactor = 50",
             "UPDATE product SET company = 22 WHERE pno1 = 3",
             "INSERT INTO sample (invno, headqtr, invdate) VALUES (1, 1, #04/16/2019#)",
             "INSERT INTO sampledetail (invno, pno1, quantity) VALUES (1, 1, 5)",
             "INSERT INTO sampleallocation (sno, district, formonth) VALUES (1, 1, #04/01/2019#)",
             "INSERT INTO sampleallocationdetail (sno, pno1, quantity) VALUES (1, 1, 30)",
             "INSERT INTO sampleallocation (sno, district, formonth) VALUES (2, 2, #05/01/2019#)",
             "INSERT INTO sampleallocationdetail (sno, pno1, quantity) VALUES (2, 2, 10)")
        Return cs
    End Function

    ''' <summary>
    ''' Delegates to Reports01To10Tests, so both classes flatten a grid row into pipe-joined cells
    ''' the same way.
    ''' </summary>
    Private Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        Return Reports01To10Tests.Row(w, text)
    End Function

    ''' <summary>
    ''' Returns a dialog step for Run, used in the same slots as Pick and Dates.
    ''' </summary>
    Private Function Untick(ByVal ParamArray picks() As String) As Action(Of Form)
        Return Reports01To10Tests.Untick(picks)
    End Function

    ''' <summary>
    ''' The _g entry points below are called directly with a window rather than through Run, so this
    ''' hands them one that is already showing.
    ''' </summary>
    Private Function Shown() As ReportWindow
        Dim w As New ReportWindow
        w.Show()
        Return w
    End Function

    <Fact>
    Public Sub R89_HQtrTargetSaleInventoryCollection_ShowsEachMonthsFigures()
        ' Pick() names nothing, so the dialog stays as it opens. The 430 in GRAND TOTAL's second
        ' column is the three invoices: 100 + 250 + 80.
        Dim w As ReportWindow = Run("SK_TgtSaleInvCollHQRWise_MAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("HQtr Wise Target / Sale / Inventory / Coll Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("APR 19|200.00|100.00|100.00|20.00|80.00|0.00|60.00|-100.00|100.00|-100.00", Row(w, "APR 19"))
        Assert.Equal("TOTAL :|200.00|100.00|80.00|20.00|80.00|20.00|60.00|-120.00|180.00|-220.00", Row(w, "TOTAL :"))
        Assert.Equal("GRAND TOTAL :|200.00|430.00|410.00|20.00|410.00|20.00|60.00|210.00|510.00|110.00", Row(w, "GRAND TOTAL :"))
        ' The run leaves a ListDictionary in LastResult, and two entries are expected.
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R89_NoTypeTickedAndOneHQ_SumsSalesAndTransfersOfThatHQ()
        ' With no type ticked, April's 130 is ALPHA's invoice of 100 plus BETA's transfer of 30.
        ' NASHIK must not appear at all.
        Dim w As ReportWindow = Run("SK_TgtSaleInvCollHQRWise_MAIN", Db(), Dates("01/04/2019", "31/05/2019"), Untick("2:PUNE"))
        Assert.Equal("APR 19|200.00|130.00|130.00|20.00|110.00|0.00|60.00|-70.00|130.00|-70.00", Row(w, "APR 19"))
        Assert.DoesNotContain("NASHIK", GridText(w))
    End Sub

    <Fact>
    Public Sub R90_BillWiseMsrSale_ShowsTheMsrsInvoicesAndTransfersWithHisShare()
        ' MSR ONE holds 60% of ALPHA and all of BETA. So the last column takes 60 of INV 1's 100
        ' and all 30 of TRF 1, and G TOTAL reads 2 documents, 130 in amount and 90 in share.
        Dim w As ReportWindow = Run("MsrReport_Main", Db(), Dates("01/04/2019", "31/05/2019"), Untick("2:MSR ONE"))
        Assert.Equal("INV - 1|10/04/19|ALPHA MEDICALS|PUNE|100.00|0.00|0.00|0.00|100.00|60.00", Row(w, "INV - 1"))
        Assert.Equal("TRF - 1|20/04/19|BETA PHARMA|PUNE|30.00|0.00|0.00|0.00|30.00|30.00", Row(w, "TRF - 1"))
        Assert.Equal("G TOTAL :|2|||130.00|0.00|0.00|0.00|130.00|90.00", Row(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub R90_SaleTypeAlone_LeavesTransfersOut()
        ' MSR TWO takes 40 of ALPHA's 100 and all of GAMMA's 250. So G TOTAL is 100 + 250 = 350 in
        ' amount and 40 + 250 = 290 in share.
        Dim w As ReportWindow = Run("MsrReport_Main", Db(), Dates("01/04/2019", "31/05/2019"), Pick("2:MSR TWO"))
        Assert.Equal("INV - 2|05/05/19|GAMMA STORES|NASHIK|250.00|0.00|0.00|0.00|250.00|250.00", Row(w, "INV - 2"))
        Assert.Equal("G TOTAL :|2|||350.00|0.00|0.00|0.00|350.00|290.00", Row(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub R90_g_CalledWithTheEntrysValues_ShowsTheMsrsInvoices()
        Dim w As ReportWindow = Shown()
        ' The dates go in twice, as MM/dd/yyyy strings and as Date values. The rows match the MSR
        ' ONE run above, but the total row is labelled G TOTAL without a colon.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().MsrReport_g(w, Db(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, 3, "1", "ADMIN")
        Assert.Equal("TRF - 1|20/04/19|BETA PHARMA|PUNE|30.00|0.00|0.00|0.00|30.00|30.00", Row(w, "TRF - 1"))
        Assert.Equal("G TOTAL|2|||130.00|0.00|0.00|0.00|130.00|90.00", Row(w, "G TOTAL"))
    End Sub

    <Fact>
    Public Sub R90_TwoMsrsOfOneParty_ListItsInvoiceOnceWithTheirSharesOfItsMonth()
        Dim cs As String = Db()
        ' Invoice 1 gets a cash discount of 0.25, and MSR ONE gets a further 50% of ALPHA from 14
        ' May, after the April invoice. With both MSRs picked, the total is 350 - 0.25 = 349.75
        ' and the share equals it. So ALPHA's invoice is counted once, at April's 60 + 40, not
        ' once per MSR.
        Exec(cs, "UPDATE sale SET cashdiscount = 0.25 WHERE invno = 1",
             "INSERT INTO partysharedetail (sno, sdate, partycode, msrno, msrper) VALUES (2, #05/14/2019#, 11, 1, 50)")
        Dim w As ReportWindow = Run("MsrReport_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("2:MSR ONE", "2:MSR TWO"))
        Assert.Equal("G TOTAL :|2|||350.00|0.00|0.00|0.25|349.75|349.75", Row(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub R91_BillWiseAsmSale_ShowsEachAsmsMsrsInvoices()
        ' ALPHA's invoice falls under both ASMs. ASM ONE's TOTAL is one invoice of 100 with MSR
        ' ONE's 60. G TOTAL counts 3 invoices: 100 + 100 + 250 = 450, with shares 60 + 40 + 250 =
        ' 350.
        Dim w As ReportWindow = Run("AsmReport_Main", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("2|05/05/19|GAMMA STORES|NASHIK|250.00|0.00|0.00|0.00|250.00|250.00", Row(w, "GAMMA STORES"))
        Assert.Equal("TOTAL|1|||100.00|0.00|0.00|0.00|100.00|60.00", Row(w, "TOTAL"))
        Assert.Equal("G TOTAL|3|||450.00|0.00|0.00|0.00|450.00|350.00", Row(w, "G TOTAL"))
    End Sub

    <Fact>
    Public Sub R91_g10052019_CalledWithTheEntrysValues_ShowsEachAsmsMsrsInvoices()
        Dim w As ReportWindow = Shown()
        ' With "2", the rows are MSR TWO's: 40 of ALPHA's 100 and all of GAMMA's 250, giving 350
        ' in amount and 290 in share.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().AsmReport_g10052019(w, Db(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "2", "ADMIN")
        Assert.Equal("1|10/04/19|ALPHA MEDICALS|PUNE|100.00|0.00|0.00|0.00|100.00|40.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("G TOTAL|2|||350.00|0.00|0.00|0.00|350.00|290.00", Row(w, "G TOTAL"))
    End Sub

    <Fact>
    Public Sub R92_HQtrStockHolding_ShowsAverageSaleStockAndDays()
        ' The expected days agree with stock ÷ average sale × 30. For PUNE that is 2 ÷ 5 × 30 =
        ' 12, and for the grand total 2 ÷ 9.5 × 30 ≈ 6.3. The stock of 2 is ALPHA's count of 30
        ' April.
        Dim w As ReportWindow = Run("SK_HeadQtrStockHolding_mAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick("2:Apr 19"))
        Assert.Equal("HQtr Wise Stock Holding from : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("PUNE|5|2|12", Row(w, "PUNE"))
        Assert.Equal("GRAND TOTAL|9.5|2|6.3", Row(w, "GRAND TOTAL"))
    End Sub

    <Fact>
    Public Sub R92_BothTypes_AddTransfersToTheAverage()
        ' Adding transfers raises PUNE's average from 5 to 6.5, so the days fall to 2 ÷ 6.5 × 30 ≈
        ' 9.2.
        Dim w As ReportWindow = Run("SK_HeadQtrStockHolding_mAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick("2:Apr 19", "3:TRANSFEROUT"))
        Assert.Equal("PUNE|6.5|2|9.2", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R93_SaleVsSampleAreaWise_ShowsEachMonthsSaleAndSample()
        ' Only WEST MH is picked, so SURAT of SOUTH GJ stays out. The last column is sample ÷ sale
        ' × 100: PARACIP gives 5 ÷ 10 = 50.00, and the area total gives 5 ÷ 15 = 33.33.
        Dim w As ReportWindow = Run("SK_AreawiseSaleVsSampleReport_mAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:WEST MH"))
        Assert.Equal("PARACIP|PARACIP|10|5|0|0|10|5|50.00", Row(w, "PARACIP"))
        Assert.Equal("COUGHEX|COUGHEX|0|0|5|0|5|0|0.00", Row(w, "COUGHEX"))
        Assert.Equal("AREA TOTAL||10|5|5|0|15|5|33.33", Row(w, "AREA TOTAL"))
        Assert.DoesNotContain("SURAT", GridText(w))
    End Sub

    <Fact>
    Public Sub R93_ConversionFactor_ScalesTheSale()
        ' Ticking check1 brings PARACIP's sale from 10 down to 5, so the same sample of 5 gives a
        ' ratio of 100.00.
        Dim w As ReportWindow = Run("SK_AreawiseSaleVsSampleReport_mAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:WEST MH", "check1"))
        Assert.Equal("PARACIP|PARACIP|5|5|0|0|5|5|100.00", Row(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub R93_AreaNameWithAQuote_IsStillReported()
        Dim cs As String = Db()
        ' The doubled quote is SQL escaping, so the stored name is WEST MH'S. The same PARACIP row
        ' as for the plain name is expected.
        Exec(cs, "UPDATE area SET areaname = 'WEST MH''S' WHERE areaname = 'WEST MH'")
        Dim w As ReportWindow = Run("SK_AreawiseSaleVsSampleReport_mAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:WEST MH'S"))
        Assert.Equal("PARACIP|PARACIP|10|5|0|0|10|5|50.00", Row(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub R93_g160318_ShowsAreaAndGrandTotals()
        ' GRAND TOTAL adds SOUTH GJ's sale of 4 to WEST MH's. Sale goes from 15 to 19 against a
        ' sample of 5, so the ratio is 5 ÷ 19 ≈ 26.32.
        Dim w As ReportWindow = Run("SK_AreawiseSaleVsSampleReport_mAIN_g160318", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("AREA TOTAL||10|5|5|0|15|5|33.33", Row(w, "AREA TOTAL"))
        Assert.Equal("GRAND TOTAL||10|5|9|0|19|5|26.32", Row(w, "GRAND TOTAL"))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R93_g160318_AreaNameWithAQuote_IsStillReported()
        Dim cs As String = Db()
        Exec(cs, "UPDATE area SET areaname = 'WEST MH''S' WHERE areaname = 'WEST MH'")
        Dim w As ReportWindow = Run("SK_AreawiseSaleVsSampleReport_mAIN_g160318", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("AREA TOTAL||10|5|5|0|15|5|33.33", Row(w, "AREA TOTAL"))
    End Sub

    <Fact>
    Public Sub R94_MonthlyComparisonPartyWise_ShowsEachPartysMonths()
        ' April's 100 is ALPHA's invoice. May's 330 is GAMMA's 250 plus DELTA's 80.
        Dim w As ReportWindow = Run("Sk_MonthlyComparisonPartyWise_240310_Main", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Party Wise Monthly Comparision From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("GAMMA STORES|0.00|250.00|250.00", Row(w, "GAMMA STORES"))
        Assert.Equal("GRAND TOTAL :|100.00|330.00|430.00", Row(w, "GRAND TOTAL :"))
    End Sub

    <Fact>
    Public Sub R94_TransfersAndCreditNotesOfOneHQ_AddAndSubtract()
        ' ALPHA's May figure of -20 is the credit note, so its total is 100 - 20 = 80. The PUNE
        ' total adds BETA's April transfer of 30 to make 130.
        Dim w As ReportWindow = Run("Sk_MonthlyComparisonPartyWise_240310_Main", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "1:CREDITNOTE-SR", "2:PUNE"))
        Assert.Equal("ALPHA MEDICALS|100.00|-20.00|80.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("TOTAL :|130.00|-20.00|110.00", Row(w, "TOTAL :"))
        Assert.DoesNotContain("NASHIK", GridText(w))
    End Sub

    <Fact>
    Public Sub R94_g170318_ShowsEachPartysMonths()
        Dim w As ReportWindow = Run("Sk_MonthlyComparisonPartyWise_240310_Main_g170318", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "1:CREDITNOTE-SR", "2:PUNE"))
        Assert.Equal("BETA PHARMA|30.00|0.00|30.00", Row(w, "BETA PHARMA"))
        Assert.Equal("TOTAL|130.00|-20.00|110.00", Row(w, "TOTAL"))
    End Sub

    <Fact>
    Public Sub R95_ProductLedgerByInvoice_ShowsEachInvoicesQuantitiesAndTotals()
        ' Product numbers become column headings. DELTA's SALE-3 holds 4 of product 3. The Total
        ' row counts 3 invoices worth 430, with quantities of 10, 5 and 4.
        Dim w As ReportWindow = Run("ProductLedgerByInvoiceArea_MAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("INV NO|INV DATE|PARTY NAME|AMT|1|2|3", Row(w, "INV NO"))
        Assert.Equal("SALE-3|07/05/19|DELTA AGENCY|80.00|||4", Row(w, "SALE-3"))
        Assert.Equal("|Total :|3|430.00|10|5|4", Row(w, "Total :"))
    End Sub

    <Fact>
    Public Sub R95_BatchWiseDetail_ListsEachProductsBatches()
        ' Picking WEST MH drops SURAT's DELTA. Each batch row shows B1, which Db writes on every
        ' sale detail. Without BATCH WISE DETAIL, no Batch No heading may appear.
        Dim w As ReportWindow = Run("ProductLedgerByInvoiceArea_MAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:WEST MH", "2:BATCH WISE DETAIL"))
        Assert.Equal("1|PARACIP|B1|10||", Row(w, "PARACIP"))
        Assert.DoesNotContain("DELTA", GridText(w))
        w = Run("ProductLedgerByInvoiceArea_MAIN", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:WEST MH"))
        Assert.DoesNotContain("Batch No", GridText(w))
    End Sub

    <Fact>
    Public Sub R95_g170318_ShowsTotalsAndBatches()
        ' With DELTA left out, the area's Total is 2 invoices worth 100 + 250 = 350.
        Dim w As ReportWindow = Run("ProductLedgerByInvoiceArea_MAIN_g170318", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:WEST MH", "2:BATCH WISE DETAIL"))
        Assert.Equal("|Total|2|350.00|10|5", Row(w, "Total"))
        Assert.Equal("2|COUGHEX|B1|5||", Row(w, "COUGHEX"))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    <Fact>
    Public Sub R97_AsmSaleByMsr_ShowsEachMsrsShareOfEachProduct()
        ' PARACIP's 10 units and 100 on ALPHA's invoice split 60/40 into 6 and 60 for MSR ONE and
        ' 4 and 40 for MSR TWO.
        Dim w As ReportWindow = Run("AsmSaleReportNew_Main", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("P. No.|P. Name|MSR ONE|Amount|MSR TWO|Amount|T Quantity|T Amount", Row(w, "P. No."))
        Assert.Equal("1|PARACIP|6|60.00|4|40.00|10|100.00", Row(w, "PARACIP"))
        Assert.Equal("2|COUGHEX|0|0.00|5|250.00|5|250.00", Row(w, "COUGHEX"))
    End Sub

    <Fact>
    Public Sub R97_NoTypeTicked_SumsSalesAndTransfers()
        Dim w As ReportWindow = Run("AsmSaleReportNew_Main", Db(), Dates("01/04/2019", "31/05/2019"), Untick("2:ASM ONE"))
        Assert.Equal("1|PARACIP|9|90.00|9|90.00", Row(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub R97_ProductNumberGap_KeepsTheTotalsOnTheirProductsRows()
        Dim cs As String = Db()
        ' Deleting product 1 makes the numbers start at 2. COUGHEX must still carry its own
        ' figures, not those of the row above it.
        Exec(cs, "DELETE FROM product WHERE pno1 = 1")
        Dim w As ReportWindow = Run("AsmSaleReportNew_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("2|COUGHEX|0|0.00|5|250.00|5|250.00", Row(w, "COUGHEX"))
    End Sub

    <Fact>
    Public Sub R100_CompanyWiseSecondarySale_ShowsEachCompanysProducts()
        ' PARACIP's last quantity, 6, is 10 - 2 - 2, and its value, 60, is 100 - 20 - 20. In the
        ' same way, G TOTAL's 390 is 430 less the two columns of 20.
        Dim w As ReportWindow = Run("nk_CompSecondarySaleReport_main", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Contains("|ACME LABS|", GridText(w))
        Assert.Equal("1|PARACIP|0.0|0.00|10.0|100.00|2.0|20.00|2.0|20.00|0.0|0.00|6.0|60.00||", Row(w, "PARACIP"))
        Assert.Equal("|G TOTAL: 3||0.00||430.00||20.00||20.00||0.00||390.00||", Row(w, "G TOTAL: 3"))
    End Sub

    <Fact>
    Public Sub R101_SampleAllocationHQtr_ShowsEachTickedHQsMonths()
        ' Pick("1:*") ticks every HQ. The grand total adds PARACIP's 30 allocated for April to
        ' COUGHEX's 10 for May.
        Dim w As ReportWindow = Run("SK_SampAllocationHQR", Db(), Dates("01/04/2019", "31/05/2019"), Pick("1:*"))
        Assert.Equal("HQtr Wise Sample Allocation From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("Product Name|APR 19|MAY 19|TOTAL", Row(w, "Product Name"))
        Assert.Equal("PARACIP|30|0|30", Row(w, "PARACIP"))
        Assert.Equal("GRAND TOTAL|30|10|40", Row(w, "GRAND TOTAL"))
    End Sub

    <Fact>
    Public Sub R102_MsrPartyWiseCollection_ShowsEachMsrsShareOfTheCollection()
        ' ALPHA's collection of 60 is set against invoice 1. The APR row of 24.00 matches MSR
        ' TWO's 40% of it, and GRAND TOTAL shows the full 60.
        Dim w As ReportWindow = Run("Sk_MSRPartyWiseColl_100210", Db(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("MONTH|ALPHA MEDICALS|TOTAL COLL|VAT AMT|NET COLL", Row(w, "MONTH"))
        Assert.Contains("|APR 19|24.00|24.00|0.00|24.00|", GridText(w).Replace(vbLf, "|"))
        Assert.Equal("GRAND TOTAL|60.00|60.00|0.00|60.00", Row(w, "GRAND TOTAL"))
    End Sub

    <Fact>
    Public Sub R102_PartyInRow_PutsTheMonthsInColumns()
        ' With parties in rows, the whole 60 lands in the APR 19 column and none in May.
        Dim w As ReportWindow = Run("Sk_MSRPartyWiseColl_100210", Db(), Dates("01/04/2019", "31/05/2019"), Pick("3:PARTY IN ROW"))
        Assert.Equal("PARTY NAME|APR 19|MAY 19|TOTAL COLL|VAT AMT|NET COLL", Row(w, "PARTY NAME"))
        Assert.Equal("GRAND TOTAL|60.00|0.00|60.00|0.00|60.00", Row(w, "GRAND TOTAL"))
    End Sub

    <Fact>
    Public Sub R103_QuarterlySale18042019_ShowsEachHQsMonthsAndQuarter()
        ' The dialog steps run in order: Untick for the first dialog, then the dates, then Pick
        ' with text=2. The quarter row adds both months in each column: 0 + 250, 100 + 0 and 0 +
        ' 80, which makes 430.
        Dim w As ReportWindow = Run("SK_QuarterlySaleReport_18042019", Db(), Untick("1:SALE"), Dates("01/04/2019", "31/05/2019"), Pick("text=2"))
        Assert.Equal("Quarterly Sale Report From 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("Apr 19|0.00|100.00|0.00|100.00", Row(w, "Apr 19"))
        Assert.Equal("1st Qtr|250.00|100.00|80.00|430.00", Row(w, "1st Qtr"))
    End Sub

    <Fact>
    Public Sub R103_QuarterlySale_ShowsEachHQsMonthsAndQuarter()
        Dim w As ReportWindow = Run("SK_QuarterlySaleReport", Db(), Untick("1:SALE"), Dates("01/04/2019", "31/05/2019"), Pick("text=2"))
        Assert.Equal("May 19|250.00|0.00|80.00|330.00", Row(w, "May 19"))
        Assert.Equal("GRAND TOTAL :|250.00|100.00|80.00|430.00", Row(w, "GRAND TOTAL :"))
    End Sub

    <Fact>
    Public Sub R103_TargetWithMonthsInRows_KeepsTheFirstHQtrsColumn()
        ' Pick() keeps the first dialog as it opens, and the month rows then show only PUNE's
        ' column and a total.
        Dim w As ReportWindow = Run("SK_QuarterlySaleReport", Db(), Pick(), Dates("01/04/2019", "31/05/2019"), Pick("text=2"))
        Assert.Equal("MONTH|PUNE|TOTAL", Row(w, "MONTH"))
        Assert.Equal("Apr 19|400.00|400.00", Row(w, "Apr 19"))
    End Sub

    <Fact>
    Public Sub R103_HQtrInRow_PutsTheMonthsInColumns()
        ' With check1 ticked, the HQs form the rows, and the months and the quarter become
        ' columns.
        Dim w As ReportWindow = Run("SK_QuarterlySaleReport", Db(), Untick("1:SALE"), Dates("01/04/2019", "31/05/2019"), Pick("text=2", "check1"))
        Assert.Equal("HQtr|Apr 19|May 19|1st Qtr|TOTAL", Row(w, "HQtr"))
        Assert.Equal("PUNE|100.00|0.00|100.00|100.00", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R103_Collection_AsksForTheHQtrs()
        ' A type with no dialog of its own still asks for the HQtrs; ALPHA of PUNE paid 60 in April.
        Dim cs As String = Db()
        Exec(cs, "UPDATE moneydetail SET dramount = 0")
        ' The first dialog is answered by unticking COLLECTION. Pick("1:PUNE") then answers the
        ' HQtr dialog.
        Dim w As ReportWindow = Run("SK_QuarterlySaleReport", cs, Untick("1:COLLECTION"), Dates("01/04/2019", "31/05/2019"), Pick("1:PUNE"))
        Assert.Equal("MONTH|PUNE|TOTAL", Row(w, "MONTH"))
        Assert.Equal("Apr 19|60.00|60.00", Row(w, "Apr 19"))
    End Sub
End Class
