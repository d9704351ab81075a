''' <summary>Jobs R1 to R10 of JOBS.md, run as the host runs them.</summary>
Public Class Reports01To10Tests
    ''' <summary>Two HQs' sales: PUNE 10 x 10 in April, NASHIK 5 x 50 in May.</summary>
    Private Function SalesDb() As String
        ' The party codes 11 and 13 come from NewSeededDb. Only total is set on the heads here,
        ' and TradeDb fills gross and amount later.
        Dim cs As String = NewSeededDb()
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (1, 11, #04/10/2019#, 100)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (1, 1, 10, 10, 0)",
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (2, 13, #05/05/2019#, 250)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (2, 2, 5, 50, 0)")
        Return cs
    End Function

    ''' <summary>
    ''' SalesDb with whole invoices, DELTA (SURAT, SOUTH GJ) 4 x 20 in May, a transfer-out to BETA
    ''' (PUNE) 3 x 10 in April, PUNE's April target of 20 x 10 and ALPHA's collection of 60.
    ''' </summary>
    Friend Function TradeDb() As String
        Dim cs As String = SalesDb()
        ' The UPDATEs have no WHERE clause, so they reach all three sales, including SalesDb's.
        ' They must follow the third insert so that invoice 3 gets gross 80 and amount 80.
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (3, 14, #05/07/2019#, 80)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (3, 3, 4, 20, 0)",
             "UPDATE sale SET gross = total, prodwisediscount = 0",
             "UPDATE saledetail SET amount = quantity * rate",
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, prodwisediscount, postinginreport) VALUES (1, 12, #04/20/2019#, 30, 30, 0, true)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount, amount) VALUES (1, 1, 3, 10, 0, 30)",
             "INSERT INTO [target] (targetno, districtno, targetmonth) VALUES (1, 1, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate) VALUES (1, 1, 20, 10)",
             "INSERT INTO [money] (mno, mdate) VALUES (1, #04/25/2019#)",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount) VALUES (1, 11, #04/25/2019#, 60)")
        Return cs
    End Function

    ''' <summary>The selection dialog's answer with the pre-ticked first row of grid 1 cleared first.</summary>
    Friend Shared Function Untick(ByVal ParamArray picks() As String) As Action(Of Form)
        Return Sub(f As Form)
                   ' Only row 1 of grid 1 is cleared. Untick() with no picks therefore leaves grid
                   ' 1 with nothing ticked.
                   CObj(f).MSHFlexGrid1.TextMatrix(1, 1) = "0"
                   Pick(picks)(f)
               End Sub
    End Function

    ''' <summary>The first grid row that shows text, its cells joined by "|".</summary>
    Friend Shared Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        ' Cells are joined with no trailing "|", unlike GridText, which ends each cell with one.
        Return String.Join("|", RowOf(w, text))
    End Function

    <Fact>
    Public Sub R1_MonthlyComparisonForAllArea_ShowsAColumnPerMonthAndTheTotal()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportArea_All_Main", TradeDb(), Dates("01/04/2019", "31/03/2020"), Pick())
        Dim header() As String = RowOf(w, "AREA NAME")
        ' Months fill columns 2 to 13, April 2019 to March 2020, so June is column 4 and TOTAL is
        ' column 14.
        Assert.Equal({"JUN 2019", "MAR 2020", "TOTAL"}, {header(4), header(13), header(14)})
        ' WEST MH has PUNE's April 100 and NASHIK's May 250. The 30 transfer is left out by the
        ' default tick.
        Assert.StartsWith("WEST MH|MAHARASHTRA|100.00|250.00|0.00|", Row(w, "WEST MH"))
        Assert.EndsWith("|350.00", Row(w, "WEST MH"))
        Assert.StartsWith("SOUTH GJ|GUJARAT|0.00|80.00|", Row(w, "SOUTH GJ"))
        ' The May column is 250 + SOUTH GJ's 80 = 330, and the grand total is 430.
        Assert.StartsWith("|TOTAL :|100.00|330.00|", Row(w, "TOTAL :"))
        Assert.EndsWith("|430.00", Row(w, "TOTAL :"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R1_InvoiceType_TransferOutAloneSumsTransfersBothSumBothAndNoneEndsWithAMessage()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportArea_All_Main", TradeDb(), Dates("01/04/2019", "31/05/2019"), Untick("1:TRANSFEROUT"))
        ' With the first row cleared and only TRANSFEROUT ticked, April is BETA's 30 alone.
        Assert.Equal("WEST MH|MAHARASHTRA|30.00|0.00|30.00", Row(w, "WEST MH"))
        w = Run("CompProductWiseSaleReportArea_All_Main", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT"))
        ' Pick keeps the first row that the dialog ticks and adds TRANSFEROUT, so April is 100 +
        ' 30 = 130.
        Assert.Equal("WEST MH|MAHARASHTRA|130.00|250.00|380.00", Row(w, "WEST MH"))
        w = Run("CompProductWiseSaleReportArea_All_Main_g170318", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT"))
        Assert.Equal("WEST MH|MAHARASHTRA|130.00|250.00|380.00", Row(w, "WEST MH"))
        ' With nothing ticked, the entry returns Nothing and shows one message box, which
        ' Answering records and closes.
        Run("CompProductWiseSaleReportArea_All_Main", TradeDb(), Dates("01/04/2019", "31/05/2019"), Untick())
        Assert.Null(LastResult)
        Assert.Single(Messages)
    End Sub

    <Fact>
    Public Sub R1_MonthInFyearDetail_RunsOverItsOwnPeriod()
        Dim cs As String = TradeDb()
        ' This row sets May's period to 8 April through 31 May.
        Exec(cs, "INSERT INTO fyeardetail (month, fdate, todate) VALUES (#05/01/2019#, #04/08/2019#, #05/31/2019#)")
        Dim w As ReportWindow = Run("CompProductWiseSaleReportArea_All_Main", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        ' The 10 April sale now counts in both April and May, so May is 100 + 250 = 350, and the
        ' total is 100 + 350 = 450.
        Assert.Equal("WEST MH|MAHARASHTRA|100.00|350.00|450.00", Row(w, "WEST MH"))
    End Sub

    <Fact>
    Public Sub R1_g170318_ShowsEachAreasMonthsAndTotal()
        Dim w As ReportWindow = Run("CompProductWiseSaleReportArea_All_Main_g170318", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("WEST MH|MAHARASHTRA|100.00|250.00|350.00", Row(w, "WEST MH"))
        ' This entry writes an empty month as "0", where the main entry writes "0.00".
        Assert.Equal("SOUTH GJ|GUJARAT|0|80.00|80.00", Row(w, "SOUTH GJ"))
    End Sub

    <Fact>
    Public Sub R2_PastBudgetAnalysisOfHQtr_ShowsEachHQsSale()
        Dim w As ReportWindow = Run("PastBudgetingHeadQtr_mAIN", SalesDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:PUNE", "2:NASHIK"))
        Dim grid As String = GridText(w)
        ' Label3 shows the range day/month/year with two-digit years.
        Assert.StartsWith("Monthly Past Budget Analysis Of HQtr From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Contains("NASHIK|", grid)
        Assert.Contains("TOTAL SALE OF HQtr :|250.00|", grid)
        Assert.Contains("TOTAL SALE OF HQtr :|100.00|", grid)
        ' The stack that the entry returns maps key "1" to 1.
        Assert.Equal(1, CType(LastResult, Collections.Specialized.ListDictionary)("1"))
    End Sub

    <Fact>
    Public Sub R2_CancelInTheDateDialog_EndsWithNoReport()
        ' Cancel is the only answer, given to the date dialog, so no selection dialog follows and
        ' Label3 stays empty.
        Dim w As ReportWindow = Run("PastBudgetingHeadQtr_mAIN", SalesDb(), Cancel())
        Assert.Null(LastResult)
        Assert.Equal("", w.Label3.Text)
    End Sub

    <Fact>
    Public Sub R3_PastBudgetAnalysisOfArea_NothingTickedShowsEveryArea()
        Dim w As ReportWindow = Run("PastBudgetingArea_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        Dim grid As String = GridText(w)
        Assert.StartsWith("Monthly Past Budget Analysis Of Area From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' The first such row is WEST MH's: 100 of 350 = 28.57 % and 250 of 350 = 71.43 %.
        Assert.Contains("|TOTAL SALE IN MONTH:||100.00|28.57||250.00|71.43|", grid)
        Assert.Contains("1|PARACIP|10.0|100.00|100.00|0.0|0.00|0.00|", grid)
        Assert.Contains("|SOUTH GJ|", grid)
        ' May's grand total is NASHIK's 5 + SURAT's 4 = 9, and 250 + 80 = 330.
        Assert.Contains("|GRAND TOTAL :|10.0|100.00||9.0|330.00||", grid)
    End Sub

    <Fact>
    Public Sub R4_ContributionOverallVsProduct_ShowsEachProductsShareOfTheMonth()
        Dim w As ReportWindow = Run("ContributionOverallVsProduct_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        ' Each month is shown as a share of the 430 total: 100 / 430 = 23.26 % and 330 / 430 =
        ' 76.74 %.
        Assert.Equal("|Total Sale In Month :||100.00|23.26||330.00|76.74", Row(w, "Total Sale In Month :"))
        ' COUGHEX's 250 is 75.76 % of May's 330.
        Assert.Equal("2|COUGHEX|0.0|0.00|0.00|5.0|250.00|75.76", Row(w, "COUGHEX"))
    End Sub

    <Fact>
    Public Sub R4_CancelInTheSelectionDialog_EndsWithNoReport()
        ' The dates are answered and the selection dialog is cancelled, which also leaves no
        ' report.
        Dim w As ReportWindow = Run("ContributionOverallVsProduct_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Cancel())
        Assert.Null(LastResult)
        Assert.Equal("", w.Label3.Text)
    End Sub

    <Fact>
    Public Sub R5_ContributionOverallVsParty_ShowsEachPartysShare()
        Dim w As ReportWindow = Run("ContributionOverallVsParty_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        Assert.Equal("|TOTAL SALE IN MONTH :|100.00|23.26|330.00|76.74", Row(w, "TOTAL SALE IN MONTH :"))
        ' GAMMA STORES's 250 of May's 330 is 75.76 %.
        Assert.Equal("GAMMA STORES|NASHIK|0.00|0.00|250.00|75.76", Row(w, "GAMMA STORES"))
        ' With SALE only, BETA PHARMA's 30 transfer is not counted.
        Assert.Equal("BETA PHARMA|PUNE|0.00|0.00|0.00|0.00", Row(w, "BETA PHARMA"))
    End Sub

    <Fact>
    Public Sub R5_g190318_ShowsEachPartysShare()
        Dim w As ReportWindow = Run("ContributionOverallVsParty_mAIN_g190318", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        ' DELTA AGENCY's 80 of 330 is 24.24 %.
        Assert.Equal("DELTA AGENCY|SURAT|0.00|0.00|80.00|24.24", Row(w, "DELTA AGENCY"))
        Assert.Equal(1, CType(LastResult, Collections.Specialized.ListDictionary)("1"))
    End Sub

    <Fact>
    Public Sub R5_BothTypesWithEqualMonthSums_CountTheSaleAndTheTransfer()
        Dim cs As String = TradeDb()
        ' A second transfer of 70 makes April's transfers 30 + 70 = 100, the same as April's sale.
        Exec(cs,
             "INSERT INTO transferout (invno, pcode, invdate, gross, total, prodwisediscount, postinginreport) VALUES (2, 12, #04/21/2019#, 70, 70, 0, true)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount, amount) VALUES (2, 1, 7, 10, 0, 70)")
        Dim w As ReportWindow = Run("ContributionOverallVsParty_mAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:*"))
        ' April is 100 + 100 = 200, so 200 / 530 = 37.74 % and 330 / 530 = 62.26 %.
        Assert.Equal("|TOTAL SALE IN MONTH :|200.00|37.74|330.00|62.26", Row(w, "TOTAL SALE IN MONTH :"))
        w = Run("ContributionOverallVsParty_mAIN_g190318", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:*"))
        ' BETA PHARMA's 100 of April's 200 is 50 %.
        Assert.Equal("BETA PHARMA|PUNE|100.00|50.00|0.00|0.00", Row(w, "BETA PHARMA"))
    End Sub

    <Fact>
    Public Sub R6_ContributionOverallVsHeadQtr_ShowsEachHQsShare()
        Dim w As ReportWindow = Run("ContributionOverallVsHeadQtr_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        ' The 430 is 100 + 250 + 80.
        Assert.Equal("|TOTAL SALE VALUE:|430.00|||", Row(w, "TOTAL SALE VALUE:"))
        Assert.Equal("PUNE|WEST MH|100.00|100.00|0.00|0.00", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R6_BothTypes_AddATransferEqualToTheSale()
        Dim cs As String = TradeDb()
        ' Only quantity changes, so the transfer's header and amount columns still hold 30. At
        ' rate 10, the 10 units match the 100 sale.
        Exec(cs, "UPDATE transferoutdetail SET quantity = 10")
        Dim w As ReportWindow = Run("ContributionOverallVsHeadQtr_mAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSEROUT"))
        Assert.StartsWith("PUNE|WEST MH|200.00|", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R7_ContributionTargetSaleCollection_ShowsEachHQsRatios()
        Dim w As ReportWindow = Run("ContributionOverallVsTarSaleColl_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        Assert.Equal("|Total Target Value :|200.00|||||", Row(w, "Total Target Value :"))
        ' Target 200, sale 100 and collection 60 give 100 / 200 = 50, 60 / 200 = 30 and 60 / 100 =
        ' 60.
        Assert.Equal("PUNE|WEST MH|200.00|100.00|60.00|50|30|60", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R7_BothTypes_ASaleAndATransferOutOfTheSameTotalAreBothCounted()
        Dim cs As String = TradeDb()
        ' This transfer to ALPHA for 70, with BETA's 30, makes 100 of transfers in April, equal to
        ' the sale.
        Exec(cs, "INSERT INTO transferout (invno, pcode, invdate, gross, total, prodwisediscount, postinginreport) VALUES (2, 11, #04/25/2019#, 70, 70, 0, true)",
                 "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount, amount) VALUES (2, 1, 7, 10, 0, 70)")
        Dim w As ReportWindow = Run("ContributionOverallVsTarSaleColl_mAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:*"))
        ' The sale is 100 + 30 + 70 = 200, giving 200 / 200 = 100, 60 / 200 = 30 and 60 / 200 =
        ' 30.
        Assert.Equal("PUNE|WEST MH|200.00|200.00|60.00|100|30|30", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R7_g190318_ShowsEachHQsRatios()
        Dim w As ReportWindow = Run("ContributionOverallVsTarSaleColl_mAIN_g190318", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        ' This entry shows the same ratios with two decimals.
        Assert.Equal("PUNE|WEST MH|200.00|100.00|60.00|50.00|30.00|60.00", Row(w, "PUNE"))
        Assert.Equal(1, CType(LastResult, Collections.Specialized.ListDictionary)("1"))
        Dim cs As String = TradeDb()
        Exec(cs, "UPDATE transferoutdetail SET quantity = 10")
        w = Run("ContributionOverallVsTarSaleColl_mAIN_g190318", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:*"))
        Assert.Equal("PUNE|WEST MH|200.00|200.00|60.00|100.00|30.00|30.00", Row(w, "PUNE"))
    End Sub

    <Fact>
    Public Sub R8_ProductPromotionalAnalysis_ShowsTheTickedProductsHQs()
        Dim w As ReportWindow = Run("PastBudgetingProduct_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:PARACIP", "1:VITAMAX"))
        Dim grid As String = GridText(w)
        Assert.Contains("PUNE|WEST MH|10.0|100.00|100.00|0.0|0.00|0|", grid)
        Assert.Contains("SURAT|SOUTH GJ|0.0|0.00|0|4.0|80.00|100.00|", grid)
        ' COUGHEX is not ticked, so it does not appear.
        Assert.DoesNotContain("COUGHEX", grid)
        Assert.Contains("|G TOTAL :|10.0|100.00||4.0|80.00||", grid)
    End Sub

    <Fact>
    Public Sub R8_g_CalledWithTheEntrysValues_ShowsTheGivenProductsHQs()
        Dim w As New ReportWindow
        w.Show()
        ' The method is called directly with the entry's arguments, so no dialog is answered and
        ' FillMsrs never fills the window. Dates are given here as month/day/year strings and as
        ' Date values.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().PastBudgetingProduct_g(w, TradeDb(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "1,3", "ADMIN")
        Assert.Equal("PUNE|WEST MH|10.0|100.00|100.00|0.0|0.00|0", Row(w, "PUNE"))
        ' This row is labelled GRAND TOTAL rather than the entry's G TOTAL.
        Assert.Equal("|GRAND TOTAL :|10.0|100.00||4.0|80.00|", Row(w, "GRAND TOTAL :"))
    End Sub

    <Fact>
    Public Sub R9_TerritoryPerformanceOfHQtr_ShowsTargetAndSaleOfTheTickedHQ()
        Dim w As ReportWindow = Run("TerritoryPerHeadQtr_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:PUNE"))
        ' Target 20 × 10 = 200 and sale 10 × 10 = 100 come from TradeDb. With SALE only, the
        ' transfer is not counted.
        Assert.StartsWith("1|PARACIP|0.0|0.00|20.0|200.00|10.0|100.00|0.0|0.00|0.0|0.00|10.0|100.00|", Row(w, "PARACIP"))
        Assert.DoesNotContain("NASHIK", GridText(w))
    End Sub

    <Fact>
    Public Sub R9_G140318_ShowsTargetAndSaleOfTheTickedHQ()
        Dim w As ReportWindow = Run("TerritoryPerHeadQtr_mAIN_G140318", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:PUNE"))
        Assert.StartsWith("1|PARACIP|0.0|0.00|20.0|200.00|10.0|100.00|", Row(w, "PARACIP"))
        Assert.DoesNotContain("NASHIK", GridText(w))
    End Sub

    <Fact>
    Public Sub R9_G140318_StockOfTheFirstDay_OpensOneMonthOnly_AndKeepsItsFraction()
        Dim cs As String = TradeDb()
        ' Both counts are for ALPHA. One is dated the first day of the range and the other is
        ' dated 30 April. Fractional quantities test that 2.5 and 1.5 are shown without rounding.
        Exec(cs, "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #04/01/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 2.5, 10)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (2, 11, #04/30/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (2, 1, 1.5, 10)")
        Dim w As ReportWindow = Run("TerritoryPerHeadQtr_mAIN_G140318", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:PUNE"))
        ' The 8.5 equals 2.5 + 10 − 4.0, and the count of 30 April closes with 1.5 / 15.
        Assert.StartsWith("1|PARACIP|2.5|25.00|20.0|200.00|10.0|100.00|0.0|0.00|4.0|40.00|8.5|85.00|1.5|15.00|", Row(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub R10_TerritoryPerformanceOfArea_ShowsEveryTickedArea()
        Dim w As ReportWindow = Run("TerritoryPerArea_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:*"))
        Dim grid As String = GridText(w)
        Assert.Contains("|SOUTH GJ|", grid)
        Assert.Contains("|WEST MH|", grid)
        Assert.Contains("1|PARACIP|20.0|200.00|10.0|100.00|", grid)
        ' The grand total has April's target 200 and sale 100, and May's sale of 9 = 5 + 4, worth
        ' 330.
        Assert.Contains("|GRAND TOTAL :|20.0|200.00|10.00|100.00|0.00|0.00|0.00|0.00|0.0|0.00|9.00|330.00|", grid)
    End Sub
End Class
