''' <summary>Jobs R104 to R108 of JOBS.md, run as the host runs them.</summary>
Public Class Reports104To108Tests
    ''' <summary>
    ''' PARACIP marketed by ALPHA with its licence, generic name, one description line and two
    ''' compositions; COUGHEX with no detail.
    ''' </summary>
    Private Function ProductDb() As String
        ' Product 1 gets a second pack figure of 2 and company 11, which the report is expected to
        ' show as "10 X  2" under Unit Packing and as ALPHA MEDICALS under Marketed By; COUGHEX is
        ' given no detail row at all.
        Dim cs As String = NewSeededDb()
        ' The two prodcompdetail rows tie both compositions to product 1, so PARACETAMOL 500MG and
        ' CAFFEINE 30MG are expected in the third column beside Product Code and Unit Packing;
        ' only line1 of the description is filled.
        Exec(cs,
             "UPDATE product SET pack2 = 2, company = 11 WHERE pno1 = 1",
             "INSERT INTO productdetail (pno1, mfglicno, genericname, line1) VALUES (1, 'LIC-77', 'PARACETAMOL', 'TAKE AFTER FOOD')",
             "INSERT INTO comp (compno, compname) VALUES (1, 'PARACETAMOL 500MG')",
             "INSERT INTO comp (compno, compname) VALUES (2, 'CAFFEINE 30MG')",
             "INSERT INTO prodcompdetail (pno, compno) VALUES (1, 1)",
             "INSERT INTO prodcompdetail (pno, compno) VALUES (1, 2)")
        Return cs
    End Function

    ''' <summary>
    ''' Reports01To10Tests' trade, all sales made by MSR ONE (salesperson 1), and his receipts:
    ''' ALPHA's 60 in April and GAMMA's 100 in May.
    ''' </summary>
    Private Function SaleMoneyDb() As String
        ' Starts from the trade data of Reports01To10Tests, so the invoices, dates, parties and
        ' amounts the R105 assertions expect come from its TradeDb.
        Dim cs As String = New Reports01To10Tests().TradeDb()
        ' Remarks become "R" plus the invoice number, so grid rows such as R2 and R3 identify
        ' their invoice; transfers go to salesperson 2 with remark T1; the existing receipt
        ' becomes CHQ 501 on salesperson 1, and a second receipt of 100 from party 13 in May
        ' brings his receipts to 60 + 100 = 160.
        Exec(cs,
             "UPDATE sale SET salespersonno = 1, remarks = 'R' || invno",
             "UPDATE transferout SET salespersonno = 2, remarks = 'T1'",
             "UPDATE [money] SET salespersonno = 1, narration = 'CHQ 501'",
             "INSERT INTO [money] (mno, mdate, salespersonno, narration) VALUES (2, #05/20/2019#, 1, 'CASH')",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount) VALUES (2, 13, #05/20/2019#, 100)")
        Return cs
    End Function

    ''' <summary>An Access date literal for the day n days before today.</summary>
    Private Shared Function DaysAgo(ByVal n As Integer) As String
        ' Dates are relative to today so the ages of AgeDb's bills stay the same whenever the
        ' tests run; the slashes are escaped and the culture is invariant so the literal is always
        ' month/day/year with "/" whatever the machine's date settings, the order an Access #
        ' literal is read in. For n = 10 it gives the # literal of the day ten days back.
        Return "#" & Today.AddDays(-n).ToString("MM\/dd\/yyyy", Globalization.CultureInfo.InvariantCulture) & "#"
    End Function

    ''' <summary>
    ''' MSR ONE shares ALPHA this month, MSR TWO GAMMA; ALPHA's unpaid bills 10, 45, 75 and 100
    ''' days old (one part paid), opening balance 45 and transfer 75 days old, and an unused
    ''' receipt of 60 five days old; GAMMA's bill.
    ''' </summary>
    Private Function AgeDb() As String
        ' With the ages 30, 60 and 90 as bucket limits, the bills fall one to a bucket: 10 days
        ' old in the first, 45 in the second, 75 in the third and 100 past the last limit.
        Dim cs As String = NewSeededDb()
        ' The shares dated today put ALPHA (11) with MSR 1 and GAMMA (13) with MSR 2;
        ' toutreportword supplies the TOUT prefix of the transfer's row label, and the receipt's
        ' paid of 0 leaves all 60 open, so it shows as -60.
        Exec(cs,
             "INSERT INTO parameter (outstandingage1, outstandingage2, outstandingage3, toutreportword) VALUES (30, 60, 90, 'TOUT')",
             "INSERT INTO partysharedetail (sno, partycode, msrno, sdate) VALUES (1, 11, 1, " & DaysAgo(0) & ")",
             "INSERT INTO partysharedetail (sno, partycode, msrno, sdate) VALUES (1, 13, 2, " & DaysAgo(0) & ")",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, remarks) VALUES (1, 11, " & DaysAgo(10) & ", 100, 0, 'NEW')",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, remarks) VALUES (2, 11, " & DaysAgo(45) & ", 200, 50, 'MID')",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, remarks) VALUES (3, 11, " & DaysAgo(75) & ", 300, 0, 'OLD')",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, remarks) VALUES (4, 11, " & DaysAgo(100) & ", 400, 0, 'OLDEST')",
             "INSERT INTO sale (invno, pcode, invdate, gross, paid, remarks) VALUES (5, 13, " & DaysAgo(10) & ", 70, 0, 'OTHER')",
             "INSERT INTO [money] (mno, mdate, narration) VALUES (1, " & DaysAgo(5) & ", 'CHQ 9')",
             "INSERT INTO moneydetail (mno, pcode, mdate, cramount, paid) VALUES (1, 11, " & DaysAgo(5) & ", 60, 0)",
             "INSERT INTO openingbalance (no1, pcode, [date], dramount, paid, type, narration) VALUES (7, 11, " & DaysAgo(45) & ", 500, 100, 'Distribution', 'OPN')",
             "INSERT INTO transferout (invno, pcode, invdate, gross, paid, remarks) VALUES (8, 11, " & DaysAgo(75) & ", 80, 0, 'TRF')",
             "UPDATE party SET phone1 = '020-1', phone2 = '98'")
        Return cs
    End Function

    ''' <summary>
    ''' Targets for MSR ONE and PUNE in April, ALPHA's inventory in May and GAMMA's in July,
    ''' BETA's sharing in April.
    ''' </summary>
    Private Function CheckDb() As String
        ' With these rows the check list for April to May expects MSR TWO without a target in
        ' April and both MSRs in May, ALPHA off the inventory list only in May since GAMMA's July
        ' count is outside the range, and BETA off the sharing list only in April.
        Dim cs As String = New Reports01To10Tests().TradeDb()
        ' Setting msrno to 0 on the targets TradeDb already holds leaves MSR ONE's April target as
        ' the only one tied to an MSR.
        Exec(cs,
             "UPDATE [target] SET msrno = 0",
             "INSERT INTO [target] (targetno, msrno, districtno, targetmonth) VALUES (2, 1, 0, #04/01/2019#)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #05/10/2019#)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (2, 13, #07/01/2019#)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (1, 12, #04/01/2019#)")
        Return cs
    End Function

    ''' <summary>
    ''' Outlet targets: ALPHA 200 of TABLETS in April, GAMMA 400 of SYRUPS in May; each sale line's
    ''' net amount is 10 below its amount.
    ''' </summary>
    Private Function OutletDb() As String
        ' The party codes 11 and 13 go in the target's msrno column with partytype 2, and the
        ' report is expected to list those targets under ALPHA and GAMMA.
        Dim cs As String = New Reports01To10Tests().TradeDb()
        ' prefby becomes "P" plus the party code, the P11 and P13 of the first column; lowering
        ' each net amount by 10 is what separates a net-sale achievement from quantity times rate,
        ' so ALPHA's 100 counts as 90.
        Exec(cs,
             "UPDATE party SET prefby = 'P' || pcode",
             "UPDATE saledetail SET netamount = amount - 10",
             "INSERT INTO [target] (targetno, msrno, partytype, targetmonth) VALUES (5, 11, 2, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, groupname, quantity, amount) VALUES (5, 1, 'TABLETS', 20, 200)",
             "INSERT INTO [target] (targetno, msrno, partytype, targetmonth) VALUES (6, 13, 2, #05/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, groupname, quantity, amount) VALUES (6, 2, 'SYRUPS', 10, 400)")
        Return cs
    End Function

    ''' <summary>The selection dialog's answer with the pre-ticked first row of a grid cleared first.</summary>
    Private Shared Function Untick(ByVal grid As Integer, ByVal ParamArray picks() As String) As Action(Of Form)
        ' The grid is looked up by name through CallByName, so grid 3 means the control
        ' MSHFlexGrid3; cell (1, 1) is the tick of its first data row.
        Return Sub(f As Form)
                   ' The tick is cleared before the picks are applied, so a pick that names that
                   ' same first row still ends up ticked.
                   CallByName(f, "MSHFlexGrid" & grid, CallType.Get).TextMatrix(1, 1) = "0"
                   Pick(picks)(f)
               End Sub
    End Function

    ''' <summary>
    ''' The date dialog's answer, with the MSR box of the report window opened last showing MSR ONE.
    ''' </summary>
    Private Shared Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        ' Joins the cells RowOf returns for the row found by text with "|", so a whole row
        ' compares as one string and an empty cell shows as nothing between two bars.
        Return String.Join("|", RowOf(w, text))
    End Function

    <Fact>
    Public Sub R104_ProductDescription_ShowsTheTickedProductsDetailAndCompositions()
        ' Only PARACIP is ticked, so COUGHEX must not appear anywhere in the grid.
        Dim w As ReportWindow = Run("Sk_ProductDetailDescription", ProductDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:PARACIP"))
        Assert.StartsWith("Product Description Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("PRODUCT NAME|PARACIP|", Row(w, "PRODUCT NAME"))
        Assert.Equal("Product Code|1|PARACETAMOL 500MG", Row(w, "Product Code"))
        Assert.Equal("Unit Packing|10 X  2|CAFFEINE 30MG", Row(w, "Unit Packing"))
        Assert.Equal("Marketed By|ALPHA MEDICALS|", Row(w, "Marketed By"))
        Assert.Equal("MFG LIC NO|LIC-77|", Row(w, "MFG LIC NO"))
        Assert.Equal("1|TAKE AFTER FOOD|", Row(w, "TAKE AFTER FOOD"))
        ' With a single description line there must be no empty numbered row 2.
        Assert.DoesNotContain(vbLf & "2|||", GridText(w))
        Assert.DoesNotContain("COUGHEX", GridText(w))
        ' LastResult is read as a ListDictionary of the last run, and two entries are expected.
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R104_NothingTicked_DescribesEveryProduct()
        ' With nothing ticked every product is described, COUGHEX and VITAMAX included, each with
        ' at least its name row.
        Dim w As ReportWindow = Run("Sk_ProductDetailDescription", ProductDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("PRODUCT NAME|COUGHEX|", Row(w, "COUGHEX"))
        Assert.Equal("PRODUCT NAME|VITAMAX|", Row(w, "VITAMAX"))
    End Sub

    <Fact>
    Public Sub R105_SalesExeDetail_ListsTheExecutivesReceipts()
        Dim w As ReportWindow = Run("SalesExeSalesExpenseDetail", SaleMoneyDb(), Dates("01/04/2019", "31/05/2019"), Pick("2:MSR ONE"))
        Dim grid As String = GridText(w)
        Assert.Equal("Sales Exe Wise Sales Vs Expense Report (Detail) From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' Under sales both receipts are listed, 60 + 100 = 160; the AMC section lists only the
        ' April receipt of 60.
        Assert.Contains("||Payment Received On Sales||||" & vbLf & "1|25/04/2019|ALPHA MEDICALS|Pune|60|CHQ 501|" & vbLf & "2|20/05/2019|GAMMA STORES|Pune|100|CASH|" & vbLf & "||Total :||160.00||", grid)
        Assert.Contains("||Payment Received On AMC||||" & vbLf & "1|25/04/2019|ALPHA MEDICALS|Pune|60|CHQ 501|" & vbLf & "||Total :||60.00||", grid)
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R105_NoMsrTicked_EndsWithAMessageAndNoReport()
        ' With no MSR ticked the run ends after exactly one message and leaves no result.
        Run("SalesExeSalesExpenseDetail", SaleMoneyDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Null(LastResult)
        Assert.Single(Messages)
    End Sub

    <Fact>
    Public Sub R105_SalesExeDetail_ListsTheMsrsSalesAndTransfersUnderHisSalesperson()
        Dim cs As String = SaleMoneyDb()
        ' Moving invoice 2 to salesperson 3 and the transfer to party 13 lets the grid show what
        ' falls to MSR TWO: invoice 2, invoice 3 and the transfer, now under GAMMA STORES.
        Exec(cs, "UPDATE sale SET salespersonno = 3 WHERE invno = 2", "UPDATE transferout SET pcode = 13")
        Dim w As ReportWindow = Run("SalesExeSalesExpenseDetail", cs, Dates("01/04/2019", "31/05/2019"), Pick("1:Transferout", "2:MSR TWO"))
        Dim grid As String = GridText(w)
        Assert.Contains("||SALES (New Prg.) Information||||" & vbLf & "2|05/05/2019|GAMMA STORES|Pune|250|R2|", grid)
        Assert.Contains("3|07/05/2019|DELTA AGENCY|Pune|80|R3|", grid)
        Assert.Contains("1|20/04/2019|GAMMA STORES|Pune|30|T1|", grid)
    End Sub

    <Fact>
    Public Sub R105_g21062019_ListsSalesTransfersAndTheirGrandTotal()
        ' Both Transferout and MSR ONE are ticked, so sales and transfers each get a section and
        ' one grand total covers both.
        Dim w As ReportWindow = Run("SalesExeSalesExpenseDetail_g21062019", SaleMoneyDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:Transferout", "2:MSR ONE"))
        Dim grid As String = GridText(w)
        Assert.Contains("||SALES (New Prg.) Information||||" & vbLf & "1|10/04/2019|ALPHA MEDICALS|Pune|100|R1|" & vbLf & "||Total:||100.00||", grid)
        ' The second sales block totals 250 + 80 = 330; with April's 100 and the transfer's 30 the
        ' grand total is 100 + 330 + 30 = 460, and the receipts' 160 stays out of it.
        Assert.Contains("3|07/05/2019|DELTA AGENCY|Pune|80|R3|" & vbLf & "||Total:||330.00||", grid)
        Assert.Contains("1|20/04/2019|BETA PHARMA|Pune|30|T1|", grid)
        Assert.Equal("||Grand Total :||460.00|", Row(w, "Grand Total :"))
        Assert.Contains("||Total:||160.00||", grid)
    End Sub

    <Fact>
    Public Sub R105_g21062019_TransferOutAloneLeavesOutTheSales()
        ' Clearing the pre-ticked first row of grid 1 leaves Transferout alone, so the sales
        ' section goes and the grand total is the transfer's 30.
        Dim w As ReportWindow = Run("SalesExeSalesExpenseDetail_g21062019", SaleMoneyDb(), Dates("01/04/2019", "31/05/2019"), Untick(1, "1:Transferout", "2:MSR ONE"))
        Assert.DoesNotContain("SALES (New Prg.)", GridText(w))
        Assert.Equal("||Grand Total :||30.00|", Row(w, "Grand Total :"))
    End Sub

    <Fact>
    Public Sub R105_g21062019_TakesTheSalespersonOfTheTickedMsr()
        Dim cs As String = SaleMoneyDb()
        ' Invoice 2 moves to salesperson 3; ticking MSR TWO alone must still list it along with
        ' invoice 3.
        Exec(cs, "UPDATE sale SET salespersonno = 3 WHERE invno = 2")
        Dim grid As String = GridText(Run("SalesExeSalesExpenseDetail_g21062019", cs, Dates("01/04/2019", "31/05/2019"), Pick("2:MSR TWO")))
        Assert.Contains("||SALES (New Prg.) Information||||" & vbLf & "2|05/05/2019|GAMMA STORES|Pune|250|R2|", grid)
        Assert.Contains("3|07/05/2019|DELTA AGENCY|Pune|80|R3|", grid)
    End Sub

    <Fact>
    Public Sub R106_AgeWiseOutstanding_PutsEachUnpaidBillInItsAgeBucket()
        ' The range reaches back 120 days so the 100-day-old bill is inside it; with nothing
        ' ticked, only ALPHA's rows are expected and none of GAMMA's.
        Dim w As ReportWindow = Run("AgeOutMsr", AgeDb(), Dates(Today.AddDays(-120).ToString("dd/MM/yyyy"), Today.ToString("dd/MM/yyyy")), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("MSR Wise Age Wise OutStanding", w.Label3.Text.Trim())
        ' Opening balance 7 is 500 less 100 paid, 400, and being 45 days old it sits in the second
        ' column; invoice 2 likewise puts 200 - 50 = 150 there.
        Assert.StartsWith("Name : ALPHA MEDICALS, PUNE|Opn. - 7|500.00|", Row(w, "Opn. - 7"))
        Assert.EndsWith("||400.00|||400.00|OPN", Row(w, "Opn. - 7"))
        Assert.EndsWith("||||400.00|400.00|OLDEST", Row(w, "Dist. - 4"))
        Assert.EndsWith("|||300.00||300.00|OLD", Row(w, "Dist. - 3"))
        Assert.EndsWith("|||80.00||80.00|TRF", Row(w, "TOUT-8"))
        Assert.EndsWith("||150.00|||150.00|MID", Row(w, "Dist. - 2"))
        Assert.EndsWith("|100.00||||100.00|NEW", Row(w, "Dist. - 1"))
        ' The open receipt of 60, five days old, counts as -60 in the youngest column.
        Assert.EndsWith("|-60.00||||-60.00|CHQ 9", Row(w, "Money - 1"))
        Assert.Contains("HQtr : PUNE|", grid)
        Assert.Contains("CL BALANCE : 940.00|", grid)
        ' Column totals: 100 - 60 = 40; 400 + 150 = 550; 300 + 80 = 380; 400; and 40 + 550 + 380 +
        ' 400 = 1370.
        Assert.Equal("|||G TOTAL :|||40.00|550.00|380.00|400.00|1370.00|", Row(w, "G TOTAL :"))
        Assert.DoesNotContain("GAMMA", grid)
    End Sub

    <Fact>
    Public Sub R107_CheckList_ListsWhatHasNoEntryInTheRangeForEachType()
        Dim expected As New Dictionary(Of String, String) From {
            {"Target For MSR", "TARGET NOT GIVEN TO MSR :||Apr 2019:|MSR TWO||May 2019:|MSR ONE|MSR TWO||"},
            {"Target For HQtr", "TARGET NOT GIVEN TO HQtr :||Apr 2019:|NASHIK|SURAT||May 2019:|PUNE|NASHIK|SURAT||"},
            {"Inventory For Party", "INVENTORY FOR PARTY:||Apr 2019:|ALPHA MEDICALS|BETA PHARMA|GAMMA STORES|DELTA AGENCY||May 2019:|BETA PHARMA|GAMMA STORES|DELTA AGENCY||"},
            {"Sharing Party For MSR", "SHARING FOR PARTY:||Apr 2019:|ALPHA MEDICALS|GAMMA STORES|DELTA AGENCY||May 2019:|ALPHA MEDICALS|BETA PHARMA|GAMMA STORES|DELTA AGENCY||"}}
        For Each t As String In expected.Keys
            ' Each check type gets a fresh database and a run of its own, with only that type
            ' ticked in grid 1.
            Dim w As ReportWindow = Run("CheckListMgt", CheckDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:" & t))
            Assert.Equal("Check List Report From : 01/04/19 To 31/05/19", w.Label3.Text)
            ' Line feeds are removed so the whole grid compares as one string of cells.
            Assert.Equal("CHECK LIST MANAGEMENT||" & expected(t), GridText(w).Replace(vbLf, ""))
        Next
        ' After the loop LastResult belongs to the last run, the sharing check.
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R107_g25042019_ListsTheSameForEachType()
        ' This variant names the HQtr check "Target For Head Qtr." and heads it HEAD QTR., so only
        ' the tail of each grid is compared.
        For Each t As String In {"Target For MSR", "Target For Head Qtr.", "Inventory For Party", "Sharing Party For MSR"}
            Dim w As ReportWindow = Run("CheckListMgt_g25042019", CheckDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:" & t))
            Dim grid As String = GridText(w).Replace(vbLf, "")
            Select Case t
                Case "Target For MSR" : Assert.EndsWith("|Apr 2019:|MSR TWO||May 2019:|MSR ONE|MSR TWO||", grid)
                Case "Target For Head Qtr." : Assert.EndsWith("HEAD QTR.:||Apr 2019:|NASHIK|SURAT||May 2019:|PUNE|NASHIK|SURAT||", grid)
                Case "Inventory For Party" : Assert.EndsWith("|Apr 2019:|ALPHA MEDICALS|BETA PHARMA|GAMMA STORES|DELTA AGENCY||May 2019:|BETA PHARMA|GAMMA STORES|DELTA AGENCY||", grid)
                Case Else : Assert.EndsWith("|Apr 2019:|ALPHA MEDICALS|GAMMA STORES|DELTA AGENCY||May 2019:|ALPHA MEDICALS|BETA PHARMA|GAMMA STORES|DELTA AGENCY||", grid)
            End Select
        Next
    End Sub

    <Fact>
    Public Sub R108_OutletTargetVsAchievement_ShowsEachPartysTargetAndNetSale()
        ' Both groups are ticked in grid 2, so both outlets' targets are reported.
        Dim w As ReportWindow = Run("MR_TargetPartyReport_mAIN", OutletDb(), Dates("01/04/2019", "31/05/2019"), Pick("2:TABLETS", "2:SYRUPS"))
        Assert.Equal("Outlet Target Vs Achievement Report From : Apr 2019 To May 2019", w.Label3.Text)
        ' ALPHA's TABLETS target of 200 against a net sale of 90 (100 less the 10 OutletDb takes
        ' off) leaves 110.
        Assert.Equal("P11|ALPHA MEDICALS|TABLETS|200.00|90.00|110.00", Row(w, "ALPHA MEDICALS"))
        Assert.EndsWith("|400.00|240.00|160.00", Row(w, "GAMMA STORES"))
        Assert.StartsWith("P13|GAMMA STORES|SYRUPS|", Row(w, "GAMMA STORES"))
        ' GAMMA's 400 - 240 = 160 joins ALPHA's figures: 200 + 400 = 600, 90 + 240 = 330, 110 +
        ' 160 = 270.
        Assert.Equal("|TOTAL||600.00|330.00|270.00", Row(w, "TOTAL"))
        Assert.Equal(2, CType(LastResult, Collections.Specialized.ListDictionary).Count)
    End Sub

    <Fact>
    Public Sub R108_RateLessDiscount_CountsQuantityTimesRateAndNoGroupEndsWithAMessage()
        ' With the first row of grid 3 cleared the expected achievement is quantity times rate,
        ' 100 rather than 90, leaving 100; ticking only ALPHA keeps GAMMA out.
        Dim w As ReportWindow = Run("MR_TargetPartyReport_mAIN", OutletDb(), Dates("01/04/2019", "31/05/2019"), Untick(3, "1:ALPHA MEDICALS", "2:TABLETS"))
        Assert.Equal("P11|ALPHA MEDICALS|TABLETS|200.00|100.00|100.00", Row(w, "ALPHA MEDICALS"))
        Assert.DoesNotContain("GAMMA", GridText(w))
        ' A run with no group ticked ends with one message and no result.
        Run("MR_TargetPartyReport_mAIN", OutletDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Null(LastResult)
        Assert.Single(Messages)
    End Sub
End Class
