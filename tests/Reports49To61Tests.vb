''' <summary>Jobs R49 to R61 of JOBS.md, run as the host runs them.</summary>
Public Class Reports49To61Tests
    ''' <summary>
    ''' Reports01To10Tests' trade with the MSRs' party shares for April and May: MSR ONE holds all
    ''' of ALPHA and BETA and half of GAMMA, MSR TWO half of GAMMA and all of DELTA; their targets
    ''' (MSR ONE's 30 PARACIP), ALPHA's stock of 4 PARACIP and credit note of 2; ALPHA and BETA
    ''' buy as CASH, GAMMA and DELTA as CREDIT; ASM TWO under RSM TWO under DSM TWO; sales unpaid,
    ''' GAMMA's with an LR date.
    ''' </summary>
    Private Function ShareDb() As String
        ' Every insert below adds to the trade that Reports01To10Tests' TradeDb builds, so the
        ' asserted figures combine both seeds. Target 2's 400 and its 30 PARACIP at 300 are MSR
        ' ONE's target in R49 and R52. Target 3 is dated May, and its 200 still counts in a 1
        ' April to 31 May run. Setting paid to 0 leaves every sale unpaid. Invoice 2 gets an LR
        ' date equal to its invoice date.
        Dim cs As String = New Reports01To10Tests().TradeDb()
        Exec(cs,
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (1, 11, #04/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper) VALUES (1, 11, 1, 100)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper) VALUES (1, 12, 1, 100)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (2, 13, #04/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper) VALUES (2, 13, 1, 50)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper) VALUES (2, 13, 2, 50)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (3, 14, #04/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper) VALUES (3, 14, 2, 100)",
             "INSERT INTO [target] (targetno, msrno, targetmonth, amount) VALUES (2, 1, #04/01/2019#, 400)",
             "INSERT INTO [target] (targetno, msrno, targetmonth, amount) VALUES (3, 2, #05/01/2019#, 200)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (1, 11, #04/30/2019#, 40)",
             "INSERT INTO targetdetail (targetno, pno, quantity, amount) VALUES (2, 1, 30, 300)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 4, 10)",
             "INSERT INTO credit (creditno, pcode, creditdate, amount) VALUES (1, 11, #05/02/2019#, 20)",
             "INSERT INTO creditdetail (creditno, pno1, quantity, amount) VALUES (1, 1, 2, 20)",
             "INSERT INTO saletype (sno, saletype) VALUES (1, 'CASH')",
             "INSERT INTO saletype (sno, saletype) VALUES (2, 'CREDIT')",
             "INSERT INTO partydetail (pcode, saletype) VALUES (11, 1)",
             "INSERT INTO partydetail (pcode, saletype) VALUES (12, 1)",
             "INSERT INTO partydetail (pcode, saletype) VALUES (13, 2)",
             "INSERT INTO partydetail (pcode, saletype) VALUES (14, 2)",
             "INSERT INTO parameter (reportlessdis) VALUES (0)",
             "INSERT INTO dsm (dsmno, dsmname) VALUES (2, 'DSM TWO')",
             "INSERT INTO rsm (rsmno, rsmname, dsmno) VALUES (2, 'RSM TWO', 2)",
             "UPDATE asm SET rsmno = 2 WHERE asmno = 2",
             "UPDATE sale SET paid = 0",
             "UPDATE sale SET lrdate = invdate WHERE invno = 2")
        Return cs
    End Function

    ''' <summary>
    ''' ShareDb with the collections as vouchers: ALPHA's 60 in April and GAMMA's 100 in May, each
    ''' credited to the party and debited to the BANK account (account type 16).
    ''' </summary>
    Private Function CollectionDb() As String
        ' The moneydetail update runs before the inserts, so only rows already in the database
        ' become 'Cr'; the new BANK rows keep their 'Dr'. Building on ShareDb means the sale types
        ' that split R57 and R58 into CASH and CREDIT columns are already in place.
        Dim cs As String = ShareDb()
        Exec(cs,
             "INSERT INTO party (pcode, pname, city, accounttype) VALUES (90, 'BANK', 'PUNE', 16)",
             "UPDATE moneydetail SET acctype = 'Cr'",
             "INSERT INTO moneydetail (mno, pcode, mdate, dramount, acctype) VALUES (1, 90, #04/25/2019#, 60, 'Dr')",
             "INSERT INTO [money] (mno, mdate) VALUES (2, #05/20/2019#)",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount, acctype) VALUES (2, 13, #05/20/2019#, 100, 'Cr')",
             "INSERT INTO moneydetail (mno, pcode, mdate, dramount, acctype) VALUES (2, 90, #05/20/2019#, 100, 'Dr')")
        Return cs
    End Function

    ''' <summary>
    ''' MSR ONE's 225 is ALPHA's 100 plus half of GAMMA's 250, and 225/400 gives 56.25. MSR TWO's
    ''' 205 is the other 125 plus DELTA's 80, so 205/200 gives 102.50. The grand total divides its
    ''' sums rather than averaging the percentages: 430/600 = 71.67, and 185/600 = 30.83 for the
    ''' outstanding.
    ''' </summary>
    <Fact>
    Public Sub R49_OverallAnalysisByRsm_ShowsEachMsrsShareOfSaleCollectionAndStock()
        Dim w As ReportWindow = Run("SalesAnalysisAsm_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("MSR && ASM Wise Overall Analysis By RSM From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("1|MSR ONE|400.00|225.00|56.25|185.00|46.25|60.00|40.00|125.00|100.00", Row(w, "MSR ONE"))
        Assert.Equal("2|MSR TWO|200.00|205.00|102.50|0.00|0.00|0.00|0.00|125.00|80.00", Row(w, "MSR TWO"))
        Assert.Equal("|G TOTAL : 2|600.00|430.00|71.67|185.00|30.83|60.00|40.00|250.00|180.00", Row(w, "G TOTAL : 2"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' With transfers included, MSR ONE's sale is 255, which is 225 plus BETA's 30 transfer. The 10
    ''' typed into the dialog then takes 10% off: 255 x 0.9 = 229.50. Against the target, 229.50/400
    ''' = 57.375, shown as 57.38.
    ''' </summary>
    <Fact>
    Public Sub R49_BothInvoiceTypesAndLessPercentage_AddTransfersThenTakeThePercentOff()
        Dim w As ReportWindow = Run("SalesAnalysisAsm_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "text=10"))
        Assert.StartsWith("1|MSR ONE|400.00|229.50|57.38|", Row(w, "MSR ONE"))
    End Sub

    ''' <summary>
    ''' The _g method receives the dates twice, as month-first strings and as Date values. Its title
    ''' has no colon after From and uses four-digit years. MSR ONE's figures match the _Main run.
    ''' </summary>
    <Fact>
    Public Sub R49_g_CalledWithTheEntrysValues_ShowsTheSameFigures()
        Dim w As New ReportWindow
        w.Show()
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SalesAnalysisAsm_g(w, ShareDb(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, 1, "1", 1, 0, "ADMIN")
        Assert.Equal("MSR && ASM Wise Overall Analysis By RSM From 01/04/2019 To 31/05/2019", w.Label3.Text)
        Assert.Equal("1|MSR ONE|400.00|225.00|56.25|185.00|46.25|60.00|40.00|125.00|100.00", Row(w, "MSR ONE"))
    End Sub

    ''' <summary>
    ''' A zero target for MSR TWO makes the percentage cell 0.00 instead of dividing 205 by zero.
    ''' </summary>
    <Fact>
    Public Sub R49_ZeroTarget_ShowsNoPercentage()
        Dim cs As String = ShareDb()
        Exec(cs, "UPDATE [target] SET amount = 0 WHERE msrno = 2")
        Dim w As ReportWindow = Run("SalesAnalysisAsm_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.StartsWith("2|MSR TWO|0.00|205.00|0.00|", Row(w, "MSR TWO"))
    End Sub

    ''' <summary>
    ''' The three sale columns repeat the same sale, so MSR ONE's 225/400 still gives 56.25. The RSM
    ''' grand total keeps 430/600 = 71.67 and 185/600 = 30.83.
    ''' </summary>
    <Fact>
    Public Sub R50_OverallAnalysisByDsm_ShowsEachMsrUnderItsDsmAndRsm()
        Dim w As ReportWindow = Run("SalesAnalysisRsm_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("MSR, ASM && RSM Wise Overall Analysis By DSM From 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("1|MSR ONE|400.00|225.00|225.00|225.00|56.25|185.00|46.25|60.00|40.00|125.00|100.00", Row(w, "MSR ONE"))
        Assert.Equal("|G TOTAL RSM : 2|600.00|430.00|430.00|430.00|71.67|185.00|30.83|60.00|40.00|250.00|180.00", Row(w, "G TOTAL RSM : 2"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' Ticking DSM TWO in grid 2 leaves only MSR TWO's 200 target and 205 sale. The total therefore
    ''' counts 1, and its percentage is 205/200 = 102.50.
    ''' </summary>
    <Fact>
    Public Sub R50_TickedDsm_ShowsOnlyItsLine()
        Dim w As ReportWindow = Run("SalesAnalysisRsm_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("2:DSM TWO"))
        Assert.DoesNotContain("DSM ONE", GridText(w))
        Assert.Equal("|G TOTAL RSM : 1|200.00|205.00|205.00|205.00|102.50|0.00|0.00|0.00|0.00|125.00|80.00", Row(w, "G TOTAL RSM : 1"))
    End Sub

    ''' <summary>
    ''' ALPHA's 40 is its stock of 4 PARACIP at 10 from the inventory row. GAMMA has no stock row,
    ''' so it shows 0.00 stock and its last two cells stay blank. The total label carries the party
    ''' count 4 joined on as G TOTAL4.
    ''' </summary>
    <Fact>
    Public Sub R51_OverallAnalysisOfParty_ShowsEachPartysSaleInventoryAndOrder()
        Dim w As ReportWindow = Run("SalesAnalysis_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"))
        Assert.Equal("Overall Analysis Of Party From: 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("11|ALPHA MEDICALS|PUNE|100.00|40.00|60.00|80.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("13|GAMMA STORES|NASHIK|250.00|0.00||", Row(w, "GAMMA STORES"))
        Assert.Equal("|G TOTAL4||430.00|40.00|60.00|80.00", Row(w, "G TOTAL4"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' The _g form puts the count 4 in its own cell after G TOTAL and writes "Of Party," in its
    ''' title. ALPHA's figures match R51.
    ''' </summary>
    <Fact>
    Public Sub R51_g_CalledWithTheEntrysValues_ShowsTheSameFigures()
        Dim w As New ReportWindow
        w.Show()
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SalesAnalysis_g(w, ShareDb(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "ADMIN")
        Assert.Equal("Overall Analysis Of Party, From 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("11|ALPHA MEDICALS|PUNE|100.00|40.00|60.00|80.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("G TOTAL|4||430.00|40.00|60.00|80.00", Row(w, "G TOTAL"))
    End Sub

    ''' <summary>
    ''' Ticking MSR ONE shows its share per product. PARACIP's 30 and 300 come from targetdetail,
    ''' the sale of 10 is ALPHA's whole line, the 2 and 20 come from the credit note, and the 4 and
    ''' 40 come from the stock row. COUGHEX's 2.5 and 125.00 are half of GAMMA's 5 at 250, so shared
    ''' quantities keep their fraction.
    ''' </summary>
    <Fact>
    Public Sub R52_ProductWisePerformance_ShowsTheMsrsShareOfEachProduct()
        Dim w As ReportWindow = Run("SalesAnalysisMsrProduct_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("2:MSR ONE"))
        Assert.Equal("Product Wise Overall Performance Of MSR From: 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("1|PARACIP|30|300.00|10|100.00|2|20.00|4|40.00", Row(w, "PARACIP"))
        Assert.Equal("2|COUGHEX|0|0.00|2.5|125.00|0|0.00|0|0.00", Row(w, "COUGHEX"))
        Assert.Equal("|G TOTAL3|30|300.00|12.5|225.00|2|20.00|4|40.00", Row(w, "G TOTAL3"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' Adding transfers lifts PARACIP from 10 and 100 to 13 and 130, through BETA's 3-unit
    ''' transfer, which MSR ONE holds in full.
    ''' </summary>
    <Fact>
    Public Sub R52_BothInvoiceTypes_AddTheTransfer()
        Dim w As ReportWindow = Run("SalesAnalysisMsrProduct_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "2:MSR ONE"))
        Assert.StartsWith("1|PARACIP|30|300.00|13|130.00|", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' The new BETA sale of 3 PARACIP at 10 matches the transfer line field for field. The expected
    ''' 16 = 10 + 3 + 3 shows that both identical lines are counted, not merged into one.
    ''' </summary>
    <Fact>
    Public Sub R52_BothInvoiceTypesWithEqualLines_CountEachLine()
        Dim cs As String = ShareDb()
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, total, gross, prodwisediscount, paid) VALUES (4, 12, #04/22/2019#, 30, 30, 0, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount) VALUES (4, 1, 3, 10, 0, 30)")
        Dim w As ReportWindow = Run("SalesAnalysisMsrProduct_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "2:MSR ONE"))
        Assert.StartsWith("1|PARACIP|30|300.00|16|160.00|", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' COUGHEX's 5 at 250 sits under HQ NASHIK in area WEST MH. The area total of 15 and 350 adds
    ''' ALPHA's 10 PARACIP at 100. The grand total adds DELTA's 4 at 80, giving 19 and 430.
    ''' </summary>
    <Fact>
    Public Sub R54_StateProductWiseSale_ShowsProductsUnderStateAreaAndHQ()
        Dim w As ReportWindow = Run("SK_StateProductWiseSale_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("State/Product Wise Sale Report From 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Contains(String.Join(Environment.NewLine, "STATE:MAHARASHTRA|||||", "AREA :WEST MH|||||", "HQR :NASHIK|||||", "COUGHEX|5.0|0.0|0.0|250.00|"), grid)
        Assert.Equal("AREA TOTAL|15.0|0.0|0.0|350.00", Row(w, "AREA TOTAL"))
        Assert.Equal("GRAND TOTAL|19.0|0.0|0.0|430.00", Row(w, "GRAND TOTAL"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' With the dialog answered through Untick on TRANSFEROUT and MAHARASHTRA, PARACIP shows only
    ''' BETA's transfer of 3 at 30, and GUJARAT is left out.
    ''' </summary>
    <Fact>
    Public Sub R54_TransferOutAloneForATickedState_ShowsItsTransfers()
        Dim w As ReportWindow = Run("SK_StateProductWiseSale_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Reports01To10Tests.Untick("1:TRANSFEROUT", "2:MAHARASHTRA"))
        Assert.DoesNotContain("GUJARAT", GridText(w))
        Assert.Equal("PARACIP|3.0|0.0|0.0|30.00", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' A transfer-out matching GAMMA's 5 COUGHEX at 250 doubles COUGHEX to 10 and 500. The area
    ''' total becomes 15 + 3 + 5 = 23 and 350 + 30 + 250 = 630, and the grand total becomes 27 and
    ''' 710, so each of the two equal lines is added once.
    ''' </summary>
    <Fact>
    Public Sub R54_BothTypesWithEqualHqLines_AddBothOnceIntoTheTotals()
        Dim cs As String = ShareDb()
        Exec(cs,
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, prodwisediscount, postinginreport) VALUES (2, 13, #05/06/2019#, 250, 250, 0, true)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount, amount) VALUES (2, 2, 5, 50, 0, 250)")
        Dim w As ReportWindow = Run("SK_StateProductWiseSale_main", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:*"))
        Assert.Equal("COUGHEX|10.0|0.0|0.0|500.00", Row(w, "COUGHEX"))
        Assert.Equal("AREA TOTAL|23.0|0.0|0.0|630.00", Row(w, "AREA TOTAL"))
        Assert.Equal("GRAND TOTAL|27.0|0.0|0.0|710.00", Row(w, "GRAND TOTAL"))
    End Sub

    ''' <summary>
    ''' Invoice 1 gets a real LR number, so ALPHA drops out. Invoice 2's single space counts as
    ''' blank, so GAMMA stays. The grand total of 330 is GAMMA's 250 plus DELTA's 80. The two Pick
    ''' answers serve the date dialog's follow-up and then the state dialog, in that order.
    ''' </summary>
    <Fact>
    Public Sub R55_BillsWithoutLrNo_ShowsOnlyBillsWhoseLrNoIsNullOrBlank()
        Dim cs As String = ShareDb()
        Exec(cs, "UPDATE sale SET lrno = 'LR1' WHERE invno = 1", "UPDATE sale SET lrno = ' ' WHERE invno = 2")
        Dim w As ReportWindow = Run("SK_StateSaleWithoutLrno_MAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick(), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal(" State Wise / Bill Wise Report for Not Having LR No Lr Date from : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("-2|05/05/19|GAMMA STORES|NASHIK|||||||250.00", Row(w, "GAMMA STORES"))
        Assert.Contains("State : GUJARAT|", grid)
        Assert.DoesNotContain("ALPHA", grid)
        Assert.Equal("GRAND TOTAL :||||||0||||330.00", Row(w, "GRAND TOTAL :"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    ''' <summary>
    ''' Cancelling the second, state dialog leaves LastResult as Nothing and Label3 empty, so the
    ''' report ends before any title is written.
    ''' </summary>
    <Fact>
    Public Sub R55_CancelInTheStateDialog_EndsWithNoReport()
        Dim w As ReportWindow = Run("SK_StateSaleWithoutLrno_MAIN", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick(), Cancel())
        Assert.Null(LastResult)
        Assert.Equal("", w.Label3.Text)
    End Sub

    ''' <summary>
    ''' Each saletype row becomes a column. MAHARASHTRA's CASH 100 is ALPHA and its CREDIT 250 is
    ''' GAMMA. GUJARAT's DELTA adds 80 to CREDIT, giving 330 and 430 in the grand total.
    ''' </summary>
    <Fact>
    Public Sub R56_StateWiseSaleTransferOut_ShowsAColumnPerSaleTypeAndTheTotal()
        Dim w As ReportWindow = Run("SK_SaletypesaletransferState_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("State Wise Sale / Transferout From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("STATE / AREA / HQtr / PARTY|CASH|CREDIT|TOTAL :", Row(w, "CASH"))
        Assert.Equal("MAHARASHTRA|100.00|250.00|350.00", Row(w, "MAHARASHTRA"))
        Assert.Equal("GRAND TOTAL :|100.00|330.00|430.00", Row(w, "GRAND TOTAL :"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' In detail with transfers, BETA's 30 lands under CASH. PUNE's HQtr total is ALPHA's 100 plus
    ''' that 30. The area adds GAMMA's 250 for 380, and the grand total adds DELTA's 80 for 460.
    ''' </summary>
    <Fact>
    Public Sub R56_DetailOfBothTypes_ShowsEachPartyAndTheHQAndAreaTotals()
        Dim w As ReportWindow = Run("SK_SaletypesaletransferState_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Detail("1:TRANSEROUT"))
        Assert.Equal("BETA PHARMA|30.00|0.00|30.00", Row(w, "BETA PHARMA"))
        Assert.Equal("HQtr TOTAL :|130.00|0.00|130.00", Row(w, "HQtr TOTAL :"))
        Assert.Equal("AREA TOTAL :|130.00|250.00|380.00", Row(w, "AREA TOTAL :"))
        Assert.Equal("GRAND TOTAL :|130.00|330.00|460.00", Row(w, "GRAND TOTAL :"))
    End Sub

    ''' <summary>
    ''' ALPHA buys as CASH, so its CREDIT cell is 0.00 and its total equals its CASH 100.
    ''' </summary>
    <Fact>
    Public Sub R56_DetailOfSales_APartyWithoutASaleTypesSaleShowsNothingForIt()
        Dim w As ReportWindow = Run("SK_SaletypesaletransferState_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Detail())
        Assert.Equal("ALPHA MEDICALS|100.00|0.00|100.00", Row(w, "ALPHA MEDICALS"))
    End Sub

    ''' <summary>
    ''' Collections are split by the payer's sale type: ALPHA's 60 in April goes under CASH and
    ''' GAMMA's 100 in May under CREDIT. GUJARAT is absent because DELTA has no collection.
    ''' </summary>
    <Fact>
    Public Sub R57_SaleTypeCollection_ShowsEachStatesCollectionBySaleType()
        Dim w As ReportWindow = Run("SK_SaletypeCollection_MAIN", CollectionDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Sale Type Collection From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("MAHARASHTRA|60.00|100.00|160.00", Row(w, "MAHARASHTRA"))
        Assert.DoesNotContain("GUJARAT", GridText(w))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' GAMMA's whole collection is CREDIT. The area total of 160 equals MAHARASHTRA's line because
    ''' ALPHA and GAMMA share one area.
    ''' </summary>
    <Fact>
    Public Sub R57_Detail_ShowsEachPartysCollectionAndTheAreaTotal()
        Dim w As ReportWindow = Run("SK_SaletypeCollection_MAIN", CollectionDb(), Dates("01/04/2019", "31/05/2019"), Detail())
        Assert.Equal("GAMMA STORES|0.00|100.00|100.00", Row(w, "GAMMA STORES"))
        Assert.Equal("AREA TOTAL :|60.00|100.00|160.00", Row(w, "AREA TOTAL :"))
    End Sub

    ''' <summary>
    ''' The g210318 variant drops the colons from its title and its AREA TOTAL label, shows the same
    ''' per-party split, and leaves DispStack at 1.
    ''' </summary>
    <Fact>
    Public Sub R57_g210318_Detail_ShowsEachPartysCollectionBySaleType()
        Dim w As ReportWindow = Run("SK_SaletypeCollection_MAIN_g210318", CollectionDb(), Dates("01/04/2019", "31/05/2019"), Detail())
        Assert.Equal("Sale Type Collection From 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("ALPHA MEDICALS|60.00|0.00|60.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("AREA TOTAL|60.00|100.00|160.00", Row(w, "AREA TOTAL"))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    ''' <summary>
    ''' Outstanding is sale less collection for each sale type. CASH 40 is ALPHA's 100 - 60 and
    ''' CREDIT 150 is GAMMA's 250 - 100. The grand total's CREDIT adds DELTA's unpaid 80, giving 230
    ''' and 270 overall.
    ''' </summary>
    <Fact>
    Public Sub R58_SaleTypeOutstandings_ShowsEachStatesSaleLessCollectionBySaleType()
        Dim w As ReportWindow = Run("SK_Saletypeutstandings_main", CollectionDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Sale Type Outstandings From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("MAHARASHTRA|40.00|150.00|190.00", Row(w, "MAHARASHTRA"))
        Assert.Equal("GRAND TOTAL :|40.00|230.00|270.00", Row(w, "GRAND TOTAL :"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    ''' <summary>
    ''' ALPHA has nothing under CREDIT and GAMMA nothing under CASH. The area total of 190 is 40 +
    ''' 150.
    ''' </summary>
    <Fact>
    Public Sub R58_Detail_APartyWithoutASaleTypesSaleShowsNothingForIt()
        Dim w As ReportWindow = Run("SK_Saletypeutstandings_main", CollectionDb(), Dates("01/04/2019", "31/05/2019"), Detail())
        Assert.Equal("ALPHA MEDICALS|40.00|0.00|40.00", Row(w, "ALPHA MEDICALS"))
        Assert.Equal("GAMMA STORES|0.00|150.00|150.00", Row(w, "GAMMA STORES"))
        Assert.Equal("AREA TOTAL :|40.00|150.00|190.00", Row(w, "AREA TOTAL :"))
    End Sub

    ''' <summary>
    ''' April's PARACIP shows primary 10, net 10 and secondary 6, which fits the 10 sold less
    ''' ALPHA's stock of 4 counted on 30/04. May has no PARACIP primary, and its secondary 4 matches
    ''' that stock. The row ends with totals 10, 10, 10 and 100.00. COUGHEX shows GAMMA's 5 only in
    ''' May.
    ''' </summary>
    <Fact>
    Public Sub R59_PrimarySecondarySaleHQtrWise_ShowsEachHQsProductsByMonth()
        Dim w As ReportWindow = Run("SK_PrimarySecSaleHQRWise_MAIN", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("HQtr WISE PRY/SEC SALE FROM : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.StartsWith("HQtr / PRODUCT NAME|PRIMARY(APR 19)|NET SALE|SEC SALE|PRIMARY(MAY 19)|", Row(w, "HQtr / PRODUCT NAME"))
        Assert.StartsWith("PARACIP|10|10|6|0|0|4|", Row(w, "PARACIP"))
        Assert.EndsWith("|10|10|10|100.00", Row(w, "PARACIP"))
        Assert.StartsWith("COUGHEX|0|0|0|5|5|5|", Row(w, "COUGHEX"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' PUNE starts with April's 200 and 100 and ends with the same two totals, since it has nothing
    ''' in May. The area line adds NASHIK's May sale of 250.
    ''' </summary>
    <Fact>
    Public Sub R60_TargetNetSaleMonthlyStateWise_ShowsEachHQsTargetAndSaleByMonth()
        Dim w As ReportWindow = Run("SK_TargetNetSaleMonthlyStateWise_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("State Wise Monthly Target / Net Sale Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.StartsWith("PUNE|200.00|100.00|0.00|0.00|", Row(w, "PUNE"))
        Assert.EndsWith("|200.00|100.00", Row(w, "PUNE"))
        Assert.StartsWith("AREA TOTAL :|200.00|100.00|0.00|250.00|", Row(w, "AREA TOTAL :"))
        Assert.EndsWith("|200.00|430.00", Row(w, "STATE TOTAL :"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' Setting every credit line to status F with no discount lets the credit note count. PARACIP
    ''' sells 10 in April and has 2 returned in May, so May's net is -2. The row ends with sale 10,
    ''' credit 2 and net 8. VITAMAX has DELTA's 4 and no return.
    ''' </summary>
    <Fact>
    Public Sub R61_SaleCreditHQtrWise_TakesSaleReturnsOffEachMonthsSale()
        Dim cs As String = ShareDb()
        Exec(cs, "UPDATE creditdetail SET status = 'F', discount = 0")
        Dim w As ReportWindow = Run("SK_SaleCreditDetailMonthlyHQRWise_main", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("HQtr Wise Sale / Credit Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.StartsWith("PARACIP|10|0|0|0|0|10|0|2|0|0|2|-2|", Row(w, "PARACIP"))
        Assert.EndsWith("|10|2|0|0|2|8", Row(w, "PARACIP"))
        Assert.EndsWith("|4|0|0|0|0|4", Row(w, "VITAMAX"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' The end day 10 falls before the start day 15, yet May's return still fills the second
    ''' month's columns, so the April-to-May span does not depend on the day numbers.
    ''' </summary>
    <Fact>
    Public Sub R61_EndDayBeforeTheStartDay_StillShowsTheLastMonth()
        Dim cs As String = ShareDb()
        Exec(cs, "UPDATE creditdetail SET status = 'F', discount = 0")
        Dim w As ReportWindow = Run("SK_SaleCreditDetailMonthlyHQRWise_main", cs, Dates("15/04/2019", "10/05/2019"), Pick())
        Assert.StartsWith("PARACIP|10|0|0|0|0|10|0|2|0|0|2|-2|", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' Renaming district 3 to PUNE gives two HQs with one name. VITAMAX still ends with its own 4,
    ''' so the two HQs are not merged by name.
    ''' </summary>
    <Fact>
    Public Sub R61_TwoHQsOfOneName_EachShowsItsOwnProducts()
        Dim cs As String = ShareDb()
        Exec(cs, "UPDATE district SET districtname = 'PUNE' WHERE districtno = 3")
        Dim w As ReportWindow = Run("SK_SaleCreditDetailMonthlyHQRWise_main", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.EndsWith("|4|0|0|0|0|4", Row(w, "VITAMAX"))
    End Sub

    ''' <summary>The selection dialog's answer with DETAIL ticked in the last grid instead of the pre-ticked SUMMARY.</summary>
    Private Shared Function Detail(ByVal ParamArray picks() As String) As Action(Of Form)
        Return Sub(f As Form)
                   ' The detail choice sits in the last grid: grid 3 when it has rows beyond the
                   ' header, otherwise grid 2. CObj makes the lookup late-bound because Form
                   ' declares no MSHFlexGrid3, so every dialog this answers must expose that grid
                   ' or the call throws.
                   Dim g As Integer = If(CObj(f).MSHFlexGrid3.Rows > 1, 3, 2)
                   ' Row 1, column 1 holds the pre-ticked SUMMARY mark, and writing 0 clears it
                   ' before DETAIL is ticked.
                   CallByName(f, "MSHFlexGrid" & g, CallType.Get).TextMatrix(1, 1) = "0"
                   ' The caller's picks and the DETAIL tick go through Pick together, and the
                   ' resulting action runs at once on the same form.
                   Pick(picks.Concat({g & ":DETAIL"}).ToArray())(f)
               End Sub
    End Function

    Private Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        ' Rows are read through Reports01To10Tests.Row, so these reports' cells are joined and
        ' matched the same way there as here.
        Return Reports01To10Tests.Row(w, text)
    End Function
End Class
