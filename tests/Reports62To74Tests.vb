Imports Tests.Reports01To10Tests

''' <summary>Jobs R62 to R74 of JOBS.md, run as the host runs them.</summary>
Public Class Reports62To74Tests
    ''' <summary>
    ''' Sales: ALPHA (PUNE) 10 (and 2 free) x PARACIP (batch B7) at 10 on 20/04/2019, GAMMA
    ''' (NASHIK) 5 x COUGHEX at 50 on 15/05/2019, DELTA (SURAT) 4 x VITAMAX at 20 on 14/06/2019.
    ''' Targets: PUNE (MSR ONE) April 20 x PARACIP at 10; NASHIK (MSR TWO) May 8 x COUGHEX at 50;
    ''' SURAT (MSR TWO) June 6 x VITAMAX at 20 and 5 x PARACIP at 10. Shares: ALPHA's April all MSR ONE's, GAMMA's May 40% MSR
    ''' ONE's and 60% MSR TWO's, DELTA's June all MSR TWO's.
    ''' </summary>
    Private Function Db() As String
        ' Starting from NewSeededDb rather than TradeDb leaves only these three sales. ALPHA's 2
        ' free units show in the invoice ledgers as 12 but not in the MSR or target sales, which
        ' count 10. Targets carry districtno, tying each one to an HQ. Each share detail row
        ' carries its own sdate, matching its share's month.
        Dim cs As String = NewSeededDb()
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, total, gross, prodwisediscount) VALUES (1, 11, #04/20/2019#, 100, 100, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty, batchno) VALUES (1, 1, 10, 10, 0, 100, 2, 0, 'B7')",
             "INSERT INTO sale (invno, pcode, invdate, total, gross, prodwisediscount) VALUES (2, 13, #05/15/2019#, 250, 250, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (2, 2, 5, 50, 0, 250, 0, 0)",
             "INSERT INTO sale (invno, pcode, invdate, total, gross, prodwisediscount) VALUES (3, 14, #06/14/2019#, 80, 80, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (3, 3, 4, 20, 0, 80, 0, 0)",
             "INSERT INTO [target] (targetno, districtno, msrno, targetmonth) VALUES (1, 1, 1, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 1, 20, 10, 200)",
             "INSERT INTO [target] (targetno, districtno, msrno, targetmonth) VALUES (2, 2, 2, #05/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (2, 2, 8, 50, 400)",
             "INSERT INTO [target] (targetno, districtno, msrno, targetmonth) VALUES (3, 3, 2, #06/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (3, 3, 6, 20, 120)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (3, 1, 5, 10, 50)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (1, 11, #04/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (1, 11, 1, 100, #04/01/2019#)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (2, 13, #05/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (2, 13, 1, 40, #05/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (2, 13, 2, 60, #05/01/2019#)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (3, 14, #06/01/2019#)",
             "INSERT INTO partysharedetail (sno, partycode, msrno, msrper, sdate) VALUES (3, 14, 2, 100, #06/01/2019#)")
        Return cs
    End Function

    ''' <summary>Runs a quarterly entry, answering its InputBox (the months in a quarter) after the dates.</summary>
    Private Function RunQuarterly(ByVal entry As String, ByVal months As String) As ReportWindow
        ' The range spans April to June. The third answer types the month count into the first
        ' TextBox and clicks the button captioned OK; First throws if the InputBox has no such
        ' button.
        Return Run(entry, Db(), Dates("01/04/2019", "30/06/2019"),
                   Sub(f As Form)
                       f.Controls.OfType(Of TextBox).First().Text = months
                       f.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
                   End Sub)
    End Function

    ''' <summary>
    ''' With 2 months to a quarter, APR and MAY form the 1ST QTR and JUN alone the 2ND QTR.
    ''' PARACIP's 25 is PUNE's 20 in April plus SURAT's 5 in June. The rupee totals are 200, 400,
    ''' then 600 for the first quarter, then 170 = 120 + 50 for June, with 770 overall.
    ''' </summary>
    <Fact>
    Public Sub R62_QuarterlyTarget_ShowsEachMonthAndAQuarterEveryTwoMonths()
        Dim w As ReportWindow = RunQuarterly("SK_QuarterlyTargetReport_MAIN", "2")
        Assert.Equal("PRODUCT NAME|PACKING|TGT (QTY)|APR 19|MAY 19|1ST QTR|JUN 19|2ND QTR", Row(w, "PRODUCT NAME"))
        Assert.Equal("PARACIP|10 X 0|25|20|0|20|5|5", Row(w, "PARACIP"))
        Assert.Equal("GRAND TOTAL IN RS :||770|200.00|400.00|600.00|170.00|170", Row(w, "GRAND TOTAL IN RS :"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    ''' <summary>
    ''' Without an answer for the month count, all three months fall into one quarter, so PARACIP's
    ''' quarter holds 20 + 0 + 5 = 25.
    ''' </summary>
    <Fact>
    Public Sub R62_NoMonthCount_OneQuarterHoldsEveryMonth()
        Dim w As ReportWindow = Run("SK_QuarterlyTargetReport_MAIN", Db(), Dates("01/04/2019", "30/06/2019"))
        Assert.Equal("PARACIP|10 X 0|25|20|0|5|25", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' COUGHEX's May target of 8 falls into the first quarter and leaves the second quarter at 0.
    ''' </summary>
    <Fact>
    Public Sub R62_g_ShowsEachMonthAndAQuarterEveryTwoMonths()
        Dim w As ReportWindow = RunQuarterly("SK_QuarterlyTargetReport_MAIN_g", "2")
        Assert.Equal("COUGHEX|1 X 0|8|0|8|8|0|0", Row(w, "COUGHEX"))
        Assert.Equal("GRAND TOTAL IN RS :||770|200.00|400.00|600.00|170.00|170", Row(w, "GRAND TOTAL IN RS :"))
    End Sub

    ''' <summary>
    ''' Ticking PUNE and SURAT gives each one a quantity and amount pair. NASHIK is left out, so
    ''' COUGHEX, sold only there, disappears. VITAMAX's REMARKS cell names SURAT.
    ''' </summary>
    <Fact>
    Public Sub R63_HQtrWiseProductSale_ShowsTheTickedHQsSales()
        Dim w As ReportWindow = Run("SK_HQRWiseGroupwiseProdSaleReport_MAIN", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:SALE", "2:PUNE", "2:SURAT"))
        Assert.StartsWith("HQtr Wise Product Sale Report From : 01/04/19 To 30/06/19", w.Label3.Text)
        Assert.Equal("PRODUCT / HQtr|PUNE|AMT|SURAT|AMT|REMARKS", Row(w, "PRODUCT / HQtr"))
        Assert.Equal("VITAMAX|0|0.00|4|80.00|SURAT", Row(w, "VITAMAX"))
        Assert.Equal("GRAND TOTAL :||100.00||80.00|", Row(w, "GRAND TOTAL :"))
        Assert.DoesNotContain("COUGHEX", GridText(w))
    End Sub

    ''' <summary>
    ''' With nothing ticked every HQ gets a pair, NASHIK first on the COUGHEX row. The grand total
    ''' holds each HQ's sale: 250, 100 and 80.
    ''' </summary>
    <Fact>
    Public Sub R63_NothingTicked_ShowsEveryHQ()
        Dim w As ReportWindow = Run("SK_HQRWiseGroupwiseProdSaleReport_MAIN", Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("COUGHEX|5|250.00|0|0.00|0|0.00|NASHIK", Row(w, "COUGHEX"))
        Assert.Equal("GRAND TOTAL :||250.00||100.00||80.00|", Row(w, "GRAND TOTAL :"))
    End Sub

    ''' <summary>
    ''' The new SURAT sale of 3 PARACIP is below PUNE's 10. SURAT|BEST 1 shows that SURAT counts as
    ''' best for one product, VITAMAX, and not for PARACIP as well.
    ''' </summary>
    <Fact>
    Public Sub R63_AnHQSellingAProductItIsNotTopFor_IsNotCountedBestForIt()
        Dim cs As String = Db()
        Exec(cs, "INSERT INTO sale (invno, pcode, invdate, total, gross, prodwisediscount) VALUES (4, 14, #05/20/2019#, 30, 30, 0)",
                 "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (4, 1, 3, 10, 0, 30, 0, 0)")
        Dim w As ReportWindow = Run("SK_HQRWiseGroupwiseProdSaleReport_MAIN", cs, Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Contains("SURAT|BEST 1|", GridText(w))
    End Sub

    ''' <summary>
    ''' Targets are grouped by state. PARACIP's 5 in GUJARAT and 20 in MAHARASHTRA give 25 and 250.
    ''' The G TOTAL amounts are 170 = 120 + 50, 600 = 200 + 400, and 770.
    ''' </summary>
    <Fact>
    Public Sub R64_PartyPerformance_ShowsEachStatesTargetAndTheTotal()
        Dim w As ReportWindow = Run("SK_TargetStateReport_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("PRODUCT NAME|GUJARAT (Q)|AMT|MAHARASHTRA (Q)|AMT|TOTAL(Q)|AMT", Row(w, "PRODUCT NAME"))
        Assert.Equal("PARACIP|5.00|50.00|20.00|200.00|25.00|250.00", Row(w, "PARACIP"))
        Assert.Equal("G TOTAL :||170.00||600.00||770.00", Row(w, "G TOTAL :"))
    End Sub

    ''' <summary>
    ''' With GUJARAT alone the total pair repeats its 5 and 50. COUGHEX, targeted only in NASHIK, is
    ''' absent.
    ''' </summary>
    <Fact>
    Public Sub R64_TickedState_ShowsThatStateAlone()
        Dim w As ReportWindow = Run("SK_TargetStateReport_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:GUJARAT"))
        Assert.Equal("PARACIP|5.00|50.00|5.00|50.00", Row(w, "PARACIP"))
        Assert.DoesNotContain("COUGHEX", GridText(w))
    End Sub

    ''' <summary>
    ''' Both dated variants give R64's figures under a GRAND TOTAL label and leave DispStack at 1.
    ''' </summary>
    <Theory>
    <InlineData("SK_TargetStateReport_main_g210318")>
    <InlineData("SK_TargetStateReport_main_g190318")>
    Public Sub R64_Variants_ShowEachStatesTargetAndTheTotals(ByVal entry As String)
        Dim w As ReportWindow = Run(entry, Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("PARACIP|5.00|50.00|20.00|200.00|25.00|250.00", Row(w, "PARACIP"))
        Assert.Equal("GRAND TOTAL||170.00||600.00||770.00", Row(w, "GRAND TOTAL"))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    ''' <summary>
    ''' Areas replace states here, but each state holds one area, so the figures match R64.
    ''' </summary>
    <Fact>
    Public Sub R65_TargetDetailAreaWise_ShowsEachAreasTargetAndTheTotal()
        Dim w As ReportWindow = Run("SK_TargetAreaReport_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("PRODUCT NAME|SOUTH GJ(Q)|AMT|WEST MH(Q)|AMT|TOTAL(Q)|AMT", Row(w, "PRODUCT NAME"))
        Assert.Equal("PARACIP|5.00|50.00|20.00|200.00|25.00|250.00", Row(w, "PARACIP"))
        Assert.Equal("G TOTAL :||170.00||600.00||770.00", Row(w, "G TOTAL :"))
    End Sub

    ''' <summary>
    ''' Only PUNE is ticked, so the total pair equals PUNE's 20 and 200.
    ''' </summary>
    <Fact>
    Public Sub R66_TargetDetailHQtrWise_ShowsTheTickedHQ()
        Dim w As ReportWindow = Run("SK_TargetHQRReport_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:PUNE"))
        Assert.Equal("PRODUCT NAME|PUNE(Q)|AMT|TOTAL(Q)|AMT", Row(w, "PRODUCT NAME"))
        Assert.Equal("PARACIP|20|200.00|20|200.00", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' The list 1,3 yields the PUNE and SURAT columns, matching districts 1 and 3 in Db's targets.
    ''' PARACIP adds 20 and 5 for 25. The grand total of 370 is PUNE's 200 plus SURAT's 170.
    ''' </summary>
    <Fact>
    Public Sub R66_g23042019_CalledWithTheEntrysValues_ShowsEachHQAndTheTotal()
        Dim w As New ReportWindow
        w.Show()
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SK_TargetHQRReport_g23042019(w, Db(), "04/01/2019", "06/30/2019", #4/1/2019#, #6/30/2019#, "", "1,3", 2, "ADMIN")
        Assert.Equal("PARACIP|20|200.00|5|50.00|25|250.00", Row(w, "PARACIP"))
        Assert.Equal("GRAND TOTAL||200.00||170.00||370.00", Row(w, "GRAND TOTAL"))
    End Sub

    ''' <summary>
    ''' Each party's sale is split by its share for the month. MSR ONE gets all of ALPHA's 10
    ''' PARACIP at 100 and 40% of GAMMA's 5 COUGHEX, which is 2 at 100, for a total of 12 and 200.
    ''' MSR TWO's 60% is 3 at 150. The grand total of 19 is 10 + 5 + 4, leaving out ALPHA's free
    ''' units.
    ''' </summary>
    <Fact>
    Public Sub R67_ProductWiseMsrWiseSale_SharesEachPartysSaleAmongItsMsrs()
        Dim w As ReportWindow = Run("MsrSaleReportNew_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:SALE"))
        Dim grid As String = GridText(w)
        Assert.Contains("|MSR ONE|||" & vbLf & "2|COUGHEX|2|100.00|" & vbLf & "1|PARACIP|10|100.00|" & vbLf & "|TOTAL2|12.00|200.00|", grid)
        Assert.Contains("|MSR TWO|||" & vbLf & "2|COUGHEX|3|150.00|", grid)
        Assert.Equal("|G TOTAL4|19.00|430.00", Row(w, "G TOTAL4"))
    End Sub

    ''' <summary>
    ''' With MSR ONE ticked, the kam entry gives the same 2 COUGHEX at 100. Its total puts the
    ''' product count 2 in its own cell before 12 and 200.
    ''' </summary>
    <Fact>
    Public Sub R67_kam_AddsEachMonthsShareOfTheTickedMsr()
        Dim w As ReportWindow = Run("MsrSaleReportNew_Main_kam", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:SALE", "2:MSR ONE"))
        Assert.Equal("2|COUGHEX|2|100.00", Row(w, "COUGHEX"))
        Assert.Equal("G TOTAL|2|12|200.00", Row(w, "G TOTAL"))
    End Sub

    ''' <summary>
    ''' Each month in the range gets a column pair. SURAT's PARACIP target of 5 falls only in June.
    ''' The grand total amounts 200, 400 and 170 add to 770.
    ''' </summary>
    <Fact>
    Public Sub R68_TargetDetailProductWise_ShowsEachHQsMonthsAndTheTotals()
        Dim w As ReportWindow = Run("SK_TargetHQRReportMonthwise_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("HQtr / PRODUCT NAME|Apr 19 (Q)|AMT|May 19 (Q)|AMT|Jun 19 (Q)|AMT|TOTAL(Q)|AMT", Row(w, "HQtr / PRODUCT NAME"))
        Assert.Contains("SURAT|||||||||" & vbLf & "PARACIP|0|0.00|0|0.00|5|50.00|5|50.00|", GridText(w))
        Assert.Equal("G TOTAL :||200.00||400.00||170.00||770.00", Row(w, "G TOTAL :"))
    End Sub

    ''' <summary>
    ''' Ticking Jun 19 keeps only June's pair. Of the ticked SURAT and NASHIK, only SURAT has June
    ''' targets, so COUGHEX, NASHIK's May target, vanishes.
    ''' </summary>
    <Fact>
    Public Sub R68_TickedMonthAndHQs_ShowThoseAlone()
        Dim w As ReportWindow = Run("SK_TargetHQRReportMonthwise_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:Jun 19", "2:SURAT", "2:NASHIK"))
        Assert.Equal("HQtr / PRODUCT NAME|Jun 19 (Q)|AMT", Row(w, "HQtr / PRODUCT NAME"))
        Assert.Equal("VITAMAX|6|120.00", Row(w, "VITAMAX"))
        Assert.DoesNotContain("COUGHEX", GridText(w))
    End Sub

    ''' <summary>
    ''' The first run, untouched, shows all three months and a Grand Total row. The second run, with
    ''' Jun 19 ticked, keeps only the June pair, as the main entry does.
    ''' </summary>
    <Fact>
    Public Sub R68_g25042019_ShowsAColumnPairPerTickedMonth()
        Dim w As ReportWindow = Run("SK_TargetHQRReportMonthwise_main_g25042019", Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("PRODUCT NAME|Apr 19 (Q)|AMT|May 19 (Q)|AMT|Jun 19 (Q)|AMT|TOTAL(Q)|AMT", Row(w, "PRODUCT NAME"))
        Assert.Equal("Grand Total||200.00||400.00||170.00||770.00", Row(w, "Grand Total"))
        w = Run("SK_TargetHQRReportMonthwise_main_g25042019", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:Jun 19"))
        Assert.Equal("PRODUCT NAME|Jun 19 (Q)|AMT", Row(w, "PRODUCT NAME"))
    End Sub

    ''' <summary>
    ''' The range 20/04 to 15/06 must still produce the June pair and VITAMAX's June 6 at 120, even
    ''' though the 15th comes earlier in its month than the 20th.
    ''' </summary>
    <Theory>
    <InlineData("SK_TargetHQRReportMonthwise_main")>
    <InlineData("SK_TargetHQRReportMonthwise_main_g25042019")>
    Public Sub R68_MidMonthStart_KeepsTheEndsMonth(ByVal entry As String)
        Dim w As ReportWindow = Run(entry, Db(), Dates("20/04/2019", "15/06/2019"), Pick())
        Assert.Contains("|Jun 19 (Q)|AMT|TOTAL(Q)|AMT", GridText(w))
        Assert.Contains("VITAMAX|0|0.00|0|0.00|6|120.00|6|120.00|", GridText(w))
    End Sub

    ''' <summary>
    ''' Achievement is sale over target: VITAMAX's June 4 of 6 is 66.67%. G TOTAL gives April 10/20
    ''' = 50.00, May 5/8 = 62.50, June 4/11 = 36.36 with 11 = 6 + 5, and accumulated 19/39 = 48.72.
    ''' </summary>
    <Fact>
    Public Sub R69_TargetAchievement_ShowsEachMonthsTargetSaleAndShare()
        Dim w As ReportWindow = Run("SK_TargetAchievementReport_main", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:SALE"))
        Assert.Equal("HQtr / PRODUCT NAME|Apr 19 (TGT)|SALE|ACH %|May 19 (TGT)|SALE|ACH %|Jun 19 (TGT)|SALE|ACH %|ACCU TGT(Q)|ACCU SALE(Q)|ACCU ACH %", Row(w, "HQtr / PRODUCT NAME"))
        Assert.Equal("VITAMAX|0|0|0.00|0|0|0.00|6|4|66.67|6|4|66.67", Row(w, "VITAMAX"))
        Assert.Equal("G TOTAL :|20|10|50.00|8|5|62.50|11|4|36.36|39|19|48.72", Row(w, "G TOTAL :"))
    End Sub

    ''' <summary>
    ''' Starting and ending mid-month still gives VITAMAX's full June and accumulated figures.
    ''' </summary>
    <Fact>
    Public Sub R69_MidMonthStart_KeepsTheEndsMonth()
        Dim w As ReportWindow = Run("SK_TargetAchievementReport_main", Db(), Dates("20/04/2019", "15/06/2019"), Pick("1:SALE"))
        Assert.Equal("VITAMAX|0|0|0.00|0|0|0.00|6|4|66.67|6|4|66.67", Row(w, "VITAMAX"))
    End Sub

    ''' <summary>
    ''' On secondary sale, ALPHA's stock of 3 PARACIP on 30/04 comes off its 10 sold. That gives 7
    ''' against the target of 20, which is 35.00%.
    ''' </summary>
    <Fact>
    Public Sub R69_OnSecondarySale_TakesThePartysStockFromTheSale()
        Dim cs As String = Db()
        Exec(cs, "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #04/30/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity) VALUES (1, 1, 3)")
        Dim w As ReportWindow = Run("SK_TargetAchievementReport_main", cs, Dates("01/04/2019", "30/06/2019"), Pick("1:SALE", "2:PUNE", "3:Apr 19", "4:ON SECONDARY SALE"))
        Assert.Equal("PARACIP|20|7|35.00", Row(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub R69_gg_CalledWithTheEntrysValues_ShowsTargetAndSale()
        Dim w As New ReportWindow
        w.Show()
        ' Apr 19 and Jun 19 are passed both as a quoted list and as an array, so May is left out.
        ' The total adds 20 + 11 = 31 targets and 10 + 4 = 14 sales, and 14/31 = 45.16%.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().SK_TargetAchievementReport_gg(w, Db(), "04/01/2019", "06/30/2019", #4/1/2019#, #6/30/2019#, 1, "1,3", "'Apr 19','Jun 19'", New Object() {"Apr 19", "Jun 19"}, 2, 0, "ADMIN")
        Assert.Equal("VITAMAX|0|0|0.00|6|4|66.67|6|4|66.67", Row(w, "VITAMAX"))
        Assert.Equal("GRAND TOTAL|20|10|50.00|11|4|36.36|31|14|45.16", Row(w, "GRAND TOTAL"))
    End Sub

    ''' <summary>Db with the sales typed, TO as the transfer word, and BETA's (PUNE) transfer-out of 3 x
    ''' PARACIP at 10 on 25/05/2019.</summary>
    Private Function TransferDb() As String
        ' Typing every sale SALE and adding BETA's TRANSFEROUT lets the ledgers tell them apart.
        ' The TO report word is the prefix seen later as TO- 1.
        Dim cs As String = Db()
        Exec(cs, "UPDATE sale SET type = 'SALE'",
             "INSERT INTO parameter (billseriessize, toutreportword) VALUES (1, 'TO')",
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, type) VALUES (1, 12, #05/25/2019#, 30, 30, 'TRANSFEROUT')",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (1, 1, 3, 10, 0, 30, 0, 0)")
        Return cs
    End Function

    ''' <summary>
    ''' Each product gets a quantity column. SALE-1's 12 is ALPHA's 10 plus 2 free. The total sums
    ''' 430 and the quantities 12, 5 and 4.
    ''' </summary>
    <Fact>
    Public Sub R71_ProductLedgerByInvoice_ShowsEachInvoicesProductsAndTheTotals()
        Dim w As ReportWindow = Run("ProductLedgerByInvoice_main", TransferDb(), Dates("01/04/2019", "30/06/2019"), Pick("1:SALE"))
        Assert.Equal("INV NO|INV DATE|PARTY NAME|HQtr|AMT|PARACIP|COUGHEX|VITAMAX", Row(w, "INV NO"))
        Assert.Equal("SALE-1|20/04/19|ALPHA MEDICALS|PUNE|100.00|12||", Row(w, "SALE-1"))
        Assert.Equal("|Total :|||430.0|12.0|5.0|4.0", Row(w, "Total :"))
    End Sub

    ''' <summary>
    ''' TO- 1, dated 25/05, falls between SALE-2 on 15/05 and SALE-3 on 14/06, so rows run by date
    ''' rather than by type. The totals gain its 30 and 3 PARACIP, giving 460 and 15.
    ''' </summary>
    <Fact>
    Public Sub R71_BothTypes_PutTransfersAmongTheSalesByDate()
        Dim w As ReportWindow = Run("ProductLedgerByInvoice_main", TransferDb(), Dates("01/04/2019", "30/06/2019"), Pick("1:TRANSFEROUT"))
        Assert.Contains("SALE-2|15/05/19|GAMMA STORES|NASHIK|250.00||5||" & vbLf & "TO- 1|25/05/19|BETA PHARMA|PUNE|30.00|3|||" & vbLf & "SALE-3|", GridText(w))
        Assert.Equal("|Total :|||460.0|15.0|5.0|4.0", Row(w, "Total :"))
    End Sub

    <Fact>
    Public Sub R71_g170318_CalledWithTheEntrysValues_ShowsBothTypes()
        Dim w As New ReportWindow
        w.Show()
        ' Called directly with 3, the g170318 form includes the transfer and puts the invoice
        ' count 4 in the Total row.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().ProductLedgerByInvoice_g170318(w, TransferDb(), "04/01/2019", "06/30/2019", #4/1/2019#, #6/30/2019#, 3, "ADMIN")
        Assert.Equal("TO- 1|25/05/19|BETA PHARMA|PUNE|30.00|3||", Row(w, "TO- 1"))
        Assert.Equal("|Total|4||460.0|15.0|5.0|4.0", Row(w, "Total"))
    End Sub

    ''' <summary>
    ''' Two more COUGHEX lines on invoice 2 must add into one cell: 5 + 1 + 2 = 8. The amount 400 =
    ''' 250 + 50 + 100 sums the lines, not the invoice total of 250. Both the entry and g170318
    ''' called with 1 must show that row.
    ''' </summary>
    <Fact>
    Public Sub R71_ThreeLinesOfOneProduct_AddUpInItsCell()
        Dim cs As String = TransferDb()
        Exec(cs, "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (2, 2, 1, 50, 0, 50, 0, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (2, 2, 2, 50, 0, 100, 0, 0)")
        Dim w As ReportWindow = Run("ProductLedgerByInvoice_main", cs, Dates("01/04/2019", "30/06/2019"), Pick("1:SALE"))
        Assert.Equal("SALE-2|15/05/19|GAMMA STORES|NASHIK|400.00||8|", Row(w, "SALE-2"))
        w = New ReportWindow
        w.Show()
        Call New PmsMGTReportNet4.PmsMGTReportNet4().ProductLedgerByInvoice_g170318(w, cs, "04/01/2019", "06/30/2019", #4/1/2019#, #6/30/2019#, 1, "ADMIN")
        Assert.Equal("SALE-2|15/05/19|GAMMA STORES|NASHIK|400.00||8|", Row(w, "SALE-2"))
    End Sub

    ''' <summary>
    ''' Ticking PUNE and SURAT keeps SALE-1 and SALE-3. Product columns are headed by product
    ''' number, 1 and 3. The total is 180 = 100 + 80 with quantities 12 and 4. Without batch-wise
    ''' detail, no Batch No block appears.
    ''' </summary>
    <Fact>
    Public Sub R72_ProductLedgerByInvoiceForHQtr_ShowsTheTickedHQsInvoices()
        Dim w As ReportWindow = Run("ProductLedgerByInvoiceHead_MAIN", Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:PUNE", "1:SURAT"))
        Assert.Equal("INV NO|INV DATE|PARTY NAME|AMT|1|3", Row(w, "INV NO"))
        Assert.Equal("SALE-3|14/06/19|DELTA AGENCY|80.00||4", Row(w, "SALE-3"))
        Assert.Equal("|Total :||180.00|12|4", Row(w, "Total :"))
        Assert.DoesNotContain("Batch No", GridText(w))
    End Sub

    ''' <summary>
    ''' BATCH WISE DETAIL adds a per-batch block, and B7's 12 includes the 2 free units.
    ''' </summary>
    <Theory>
    <InlineData("ProductLedgerByInvoiceHead_MAIN")>
    <InlineData("ProductLedgerByInvoiceHead_MAIN_g170318")>
    Public Sub R72_BatchWiseDetail_AddsEachBatchsQuantity(ByVal entry As String)
        Dim w As ReportWindow = Run(entry, Db(), Dates("01/04/2019", "30/06/2019"), Pick("1:PUNE", "2:BATCH WISE DETAIL"))
        Assert.Equal("Pno1|Product Name|Batch No|Qty|", Row(w, "Batch No"))
        Assert.Equal("1|PARACIP|B7|12|", Row(w, "B7"))
    End Sub

    ''' <summary>
    ''' BETA's new PARACIP sale on 05/05 goes into PARACIP's existing column, not a second one. The
    ''' main entry prefixes the invoice number with SALE-, while g170318 shows it bare.
    ''' </summary>
    <Theory>
    <InlineData("ProductLedgerByInvoiceHead_MAIN", "SALE-4|05/05/19|BETA PHARMA|30.00|3")>
    <InlineData("ProductLedgerByInvoiceHead_MAIN_g170318", "4|05/05/19|BETA PHARMA|30.00|3")>
    Public Sub R72_AProductOnTwoInvoices_GetsOneColumn(ByVal entry As String, ByVal expected As String)
        Dim cs As String = Db()
        Exec(cs, "INSERT INTO sale (invno, pcode, invdate, total, gross, prodwisediscount) VALUES (4, 12, #05/05/2019#, 30, 30, 0)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount, amount, freequantity, repqty) VALUES (4, 1, 3, 10, 0, 30, 0, 0)")
        Dim w As ReportWindow = Run(entry, cs, Dates("01/04/2019", "30/06/2019"), Pick("1:PUNE"))
        Assert.Equal(expected, Row(w, "BETA PHARMA"))
    End Sub

    ''' <summary>
    ''' With nothing ticked, g170318 lists every HQ's invoices. The total counts 3 invoices with 430
    ''' and 12, 5 and 4, and DispStack ends at 1.
    ''' </summary>
    <Fact>
    Public Sub R72_g170318_ShowsEveryHQsInvoicesWhenNoneIsTicked()
        Dim w As ReportWindow = Run("ProductLedgerByInvoiceHead_MAIN_g170318", Db(), Dates("01/04/2019", "30/06/2019"), Pick())
        Assert.Equal("2|15/05/19|GAMMA STORES|250.00||5|", Row(w, "GAMMA STORES"))
        Assert.Equal("|Total|3|430.00|12|5|4", Row(w, "Total"))
        Assert.Equal(1, PmsMGTReportNet4.SK_ModGlobal.DispStack)
    End Sub

    ''' <summary>
    ''' Each party gets a column per month. BETA is listed with zeros, since its only movement is a
    ''' transfer and just SALE is picked. The month totals are 100, 250 and 80.
    ''' </summary>
    <Fact>
    Public Sub R73_MonthlyComparisonForAllParty_ShowsEachPartysMonths()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportParty_All_main", TransferDb(), Dates("01/04/2019", "30/06/2019"), Pick("1:SALE"))
        Assert.Equal("PARTY NAME[PLACE]|HQtr|Apr 19|May 19|Jun 19|TOTAL", Row(w, "PARTY NAME[PLACE]"))
        Assert.Equal("GAMMA STORES, NASHIK|NASHIK|0.00|250.00|0.00|250.00", Row(w, "GAMMA STORES, NASHIK"))
        Assert.Equal("BETA PHARMA, PUNE|PUNE|0.00|0.00|0.00|0.00", Row(w, "BETA PHARMA, PUNE"))
        Assert.Equal("TOTAL :||100.00|250.00|80.00|430.00", Row(w, "TOTAL :"))
    End Sub

    ''' <summary>
    ''' Adding transfers puts BETA's 30 in May, raising May to 280 and the total to 460.
    ''' </summary>
    <Fact>
    Public Sub R73_BothTypes_AddTransfersToTheSales()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportParty_All_main", TransferDb(), Dates("01/04/2019", "30/06/2019"), Pick("1:TRANSEROUT"))
        Assert.Equal("BETA PHARMA, PUNE|PUNE|0.00|30.00|0.00|30.00", Row(w, "BETA PHARMA, PUNE"))
        Assert.Equal("TOTAL :||100.00|280.00|80.00|460.00", Row(w, "TOTAL :"))
    End Sub

    ''' <summary>
    ''' The range 20/04 to 15/06 still holds all three sales, so the totals equal the full
    ''' quarter's.
    ''' </summary>
    <Fact>
    Public Sub R73_MidMonthStart_KeepsTheEndsMonth()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportParty_All_main", TransferDb(), Dates("20/04/2019", "15/06/2019"), Pick("1:SALE"))
        Assert.Equal("TOTAL :||100.00|250.00|80.00|430.00", Row(w, "TOTAL :"))
    End Sub

    ''' <summary>
    ''' ALPHA's collection of 60 on 25/04 falls in April, so PUNE's April sale of 100 less 60 leaves
    ''' 40 outstanding. That 40 stays through May and June, which have no further PUNE sales or
    ''' collections.
    ''' </summary>
    <Fact>
    Public Sub R74_MonthlyComparisonForAllHQ_ShowsSaleCollectionAndOutstanding()
        Dim cs As String = TransferDb()
        Exec(cs, "INSERT INTO [money] (mno, mdate) VALUES (1, #04/25/2019#)",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount) VALUES (1, 11, #04/25/2019#, 60)")
        Dim w As ReportWindow = Run("CompProductWiseSaleReportHead_All_main", cs, Dates("01/04/2019", "30/06/2019"), Pick("1:SALE"))
        Assert.StartsWith("HQtr|AREA NAME|SALE-Apr 19|CREDIT(S/P)|CREDIT(B/E)|COLLECTION|OUTSTANDING|SALE-May 19|", Row(w, "HQtr"))
        Assert.Equal("PUNE|WEST MH|100.00|0.00|0.00|60.00|40.00|0.00|0.00|0.00|0.00|40.00|0.00|0.00|0.00|0.00|40.00", Row(w, "PUNE"))
        Assert.Equal("TOTAL :||100.00|0.00|0.00|60.00|370.00|250.00|0.00|0.00|0.00|370.00|80.00|0.00|0.00|0.00|370.00", Row(w, "TOTAL :"))
    End Sub
End Class
