''' <summary>Jobs R75 to R88 of JOBS.md (R79 and R83 aside), run as the host runs them.</summary>
Public Class Reports75To88Tests
    ''' <summary>
    ''' Monthly targets: MSR ONE (PUNE) PARACIP 20 x 10 in April and 10 x 10 in May, COUGHEX 3 x 50
    ''' stored as 140; MSR TWO (NASHIK) VITAMAX 5 x 20 in April; an ASM target per area and an RSM
    ''' target for MAHARASHTRA.
    ''' </summary>
    Private Function TargetDb() As String
        ' NewSeededDb supplies the base rows these inserts point to by number: districts 1 and 2,
        ' MSRs 1 and 2, and products 1 to 3. Access date literals read #month/day/year#, so
        ' #04/01/2019# is 1 April, and each target sits on the first of its month.
        Dim cs As String = NewSeededDb()
        ' The COUGHEX line stores amount 140 although 3 × 50 is 150. A report that prints 140 is
        ' using the stored amount; one that prints 150 is recomputing quantity × rate, as the R75
        ' by-rate test expects.
        Exec(cs,
             "INSERT INTO [target] (targetno, districtno, msrno, targetmonth) VALUES (1, 1, 1, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 1, 20, 10, 200)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 2, 3, 50, 140)",
             "INSERT INTO [target] (targetno, districtno, msrno, targetmonth) VALUES (2, 1, 1, #05/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (2, 1, 10, 10, 100)",
             "INSERT INTO [target] (targetno, districtno, msrno, targetmonth) VALUES (3, 2, 2, #04/01/2019#)",
             "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (3, 3, 5, 20, 100)",
             "INSERT INTO asmtarget (targetno, asmno, areano, targetmonth) VALUES (1, 1, 1, #04/01/2019#)",
             "INSERT INTO asmtargetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 1, 40, 10, 400)",
             "INSERT INTO asmtarget (targetno, asmno, areano, targetmonth) VALUES (2, 2, 2, #05/01/2019#)",
             "INSERT INTO asmtargetdetail (targetno, pno, quantity, rate, amount) VALUES (2, 2, 6, 50, 300)",
             "INSERT INTO rsmtarget (targetno, rsmno, stateno, targetmonth) VALUES (1, 1, 1, #04/01/2019#)",
             "INSERT INTO rsmtargetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 1, 60, 10, 600)",
             "INSERT INTO rsmtargetdetail (targetno, pno, quantity, rate, amount) VALUES (1, 3, 7, 20, 140)")
        Return cs
    End Function

    ''' <summary>
    ''' TargetDb with ALPHA (PUNE) shared 60/40 by MSR ONE and TWO and GAMMA (NASHIK) all MSR TWO's:
    ''' ALPHA buys 10 PARACIP in April, returns 2 (breakage) and counts 4 in stock; GAMMA buys 5
    ''' COUGHEX in May; DELTA (SURAT) takes 2 COUGHEX by transfer in May; ALPHA pays 500 by cheque
    ''' against invoice 1 and GAMMA 200 in cash.
    ''' </summary>
    Private Function ShareDb() As String
        ' Share-weighted sales are laid over TargetDb so the performance reports can set them
        ' against the same monthly targets.
        Dim cs As String = TargetDb()
        ' Party 11's 60/40 split scales MSR ONE's view of ALPHA by 0.6: 10 bought becomes 6, 2
        ' returned becomes 1.2 and 4 in stock becomes 2.4. Party 13 has a single 100 share, so
        ' GAMMA's 250 reaches MSR TWO whole. The UPDATE sets msrrate 8 on every product, which R78
        ' multiplies by. Receipt 1 adjusts 300 of its 500 to invoice 1.
        Exec(cs,
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (1, 11, #04/05/2019#)",
             "INSERT INTO partysharedetail (sno, msrno, partycode, msrper, sdate) VALUES (1, 1, 11, 60, #04/05/2019#)",
             "INSERT INTO partysharedetail (sno, msrno, partycode, msrper, sdate) VALUES (1, 2, 11, 40, #04/05/2019#)",
             "INSERT INTO partyshare (sno, pcode, sdate) VALUES (2, 13, #04/05/2019#)",
             "INSERT INTO partysharedetail (sno, msrno, partycode, msrper, sdate) VALUES (2, 2, 13, 100, #04/05/2019#)",
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (1, 11, #04/10/2019#, 100)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, amount, discount) VALUES (1, 1, 10, 10, 100, 0)",
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (2, 13, #05/05/2019#, 250)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, amount, discount) VALUES (2, 2, 5, 50, 250, 0)",
             "INSERT INTO credit (creditno, pcode, creditdate, amount) VALUES (1, 11, #04/20/2019#, 20)",
             "INSERT INTO creditdetail (creditno, pno1, quantity, rate1, amount, discount, status) VALUES (1, 1, 2, 10, 20, 0, 'B')",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory) VALUES (1, 11, #04/28/2019#)",
             "INSERT INTO inventorydetail (inventoryno, pno, quantity, rate) VALUES (1, 1, 4, 10)",
             "INSERT INTO transferout (invno, pcode, invdate) VALUES (1, 14, #05/20/2019#)",
             "INSERT INTO transferoutdetail (invno, pno1, quantity, rate, discount) VALUES (1, 2, 2, 50, 0)",
             "UPDATE product SET msrrate = 8, pack2 = 0",
             "INSERT INTO [money] (mno, mdate, mop, mopno, mopdate, narration) VALUES (1, #04/25/2019#, 'H', '123456', #04/24/2019#, 'APRIL CHQ')",
             "INSERT INTO moneydetail (mno, pcode, mdate, acctype, cramount, paid) VALUES (1, 11, #04/25/2019#, 'Cr', 500, 300)",
             "INSERT INTO adjustvalue (tono, fromno, type, totype, amount, orderby) VALUES (1, 1, 11, 'DISTRIBUTION', 300, 1)",
             "INSERT INTO [money] (mno, mdate, mop) VALUES (2, #05/03/2019#, 'C')",
             "INSERT INTO moneydetail (mno, pcode, mdate, acctype, cramount) VALUES (2, 13, #05/03/2019#, 'Cr', 200)")
        Return cs
    End Function

    ''' <summary>TargetDb with PARACIP in category PAIN and COUGHEX in COLD, under one level 1 to 3 chain.</summary>
    Private Function CategoryDb() As String
        ' PARACIP and COUGHEX are given separate level-4 categories so a category filter can keep
        ' one product and drop the other.
        Dim cs As String = TargetDb()
        ' The levelproducts rows tie level 1 to product 1 and level 2 to product 2. Product 3 gets
        ' no row, so it belongs to no category.
        Exec(cs,
             "INSERT INTO prodlevel1 (sno, sname) VALUES (1, 'PHARMA')",
             "INSERT INTO prodlevel2 (sno, sname, level1no) VALUES (1, 'TABLETS', 1)",
             "INSERT INTO prodlevel3 (sno, sname, level2no) VALUES (1, 'GENERAL', 1)",
             "INSERT INTO prodlevel4 (sno, sname, level3no) VALUES (1, 'PAIN', 1)",
             "INSERT INTO prodlevel4 (sno, sname, level3no) VALUES (2, 'COLD', 1)",
             "INSERT INTO levelproducts (levelno, pno1) VALUES (1, 1)",
             "INSERT INTO levelproducts (levelno, pno1) VALUES (2, 2)")
        Return cs
    End Function

    ''' <summary>
    ''' Each assert pairs Row(w, x) with a string that starts with x and separates the row's cells
    ''' with "|". Empty cells therefore show as adjacent bars.
    ''' </summary>
    Private Shared Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        Return Reports01To10Tests.Row(w, text)
    End Function

    ''' <summary>The stack record the entry pushed, column c.</summary>
    Private Shared Function Pushed(ByVal c As Integer) As Object
        ' LastResult is the record the report entry pushed. Key "2" holds a two-dimensional Object
        ' array and key "1" the row index within it, so column c of that row is returned. A test
        ' that cancels leaves LastResult as Nothing, so Pushed must not be called there.
        Dim stack As Collections.Specialized.ListDictionary = LastResult
        Return CType(stack("2"), Object(,))(stack("1"), c)
    End Function

    ''' <summary>
    ''' The three dialogs are answered in order: report type, date range, options. PARACIP adds
    ''' April 20/200 to May 10/100 for 30/300. COUGHEX keeps its stored 140. April's grand total of
    ''' 440 is PUNE's 200 + 140 plus NASHIK's VITAMAX 100, and 440 + 100 gives 540.
    ''' </summary>
    <Fact>
    Public Sub R75_MsrHQtrTargetDetail_ShowsEachProductsMonthsUnderItsMsrAndHQ()
        Dim w As ReportWindow = Run("TargetListing_Main", TargetDb(), Pick(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("MSR HQtr TARGET DETAIL FROM : Apr 19 To May 19", w.Label3.Text)
        Assert.Equal("PARACIP|20|200.00|10|100.00|30|300.00", Row(w, "PARACIP"))
        Assert.Equal("COUGHEX|3|140.00|0|0.00|3|140.00", Row(w, "COUGHEX"))
        Assert.Contains("HEAD QT NASHIK", GridText(w))
        Assert.Equal("GRAND TOTAL||440.00||100.00||540.00", Row(w, "GRAND TOTAL"))
        Assert.Equal("Monthly Comparison For All HQtr|PMS|3", Pushed(0))
    End Sub

    ''' <summary>
    ''' Target 3 (NASHIK, MSR TWO, April) gets a PARACIP line of 5 × 10 = 50. The assert needs the
    ''' NASHIK heading to be followed directly by its own PARACIP row of 5 and 50.00, not folded
    ''' into the PARACIP figures printed under the previous MSR.
    ''' </summary>
    <Fact>
    Public Sub R75_NextMsrsFirstProductNamedAsTheLastOne_GetsItsOwnRow()
        Dim cs As String = CategoryDb()
        Exec(cs, "INSERT INTO targetdetail (targetno, pno, quantity, rate, amount) VALUES (3, 1, 5, 10, 50)")
        Dim w As ReportWindow = Run("TargetListing_Main", cs, Pick(), Dates("01/04/2019", "31/05/2019"), Pick())
        ' GridText joins rows with vbLf. A heading row carries only empty cells after its text,
        ' seen here as "|||||||".
        Assert.Contains("HEAD QT NASHIK|||||||" & vbLf & "PARACIP|5|50.00|0|0.00|5|50.00|", GridText(w))
        ' By category, the next MSR's first category gets its heading too.
        w = Run("TargetListing_Main", cs, Pick(), Dates("01/04/2019", "31/05/2019"), Pick("check1"), Pick("4:PAIN"))
        Assert.Contains("HEAD QT NASHIK|||||||" & vbLf & "PAIN|||||||" & vbLf & "PARACIP|5|50.00|0|0.00|5|50.00|", GridText(w))
    End Sub

    ''' <summary>
    ''' Untick picks the level in the first dialog. For MSR-ASM WISE, MSR ONE shows April 200 + 140
    ''' = 340, May 100, total 440. For ASM, area targets are 400 in April and 6 × 50 = 300 in May,
    ''' giving 700. For RSM, 600 + 140 = 740, with nothing in May.
    ''' </summary>
    <Theory>
    <InlineData("MSR-ASM WISE", "MSR ONE|340|100|440", "GRAND TOTAL|440.00|100.00|540.00")>
    <InlineData("ASM", "PARACIP|40|400.00|0|0.00|40|400.00", "GRAND TOTAL||400.00||300.00||700.00")>
    <InlineData("RSM", "VITAMAX|7|140.00|0|0.00|7|140.00", "RSM TOTAL||740.00||0.00||740.00")>
    Public Sub R75_OtherLevels_ShowTheirOwnTargets(ByVal level As String, ByVal row1 As String, ByVal total As String)
        Dim w As ReportWindow = Run("TargetListing_Main", TargetDb(), Reports01To10Tests.Untick("1:" & level), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal(row1, Row(w, row1.Split("|"c)(0)))
        Assert.Equal(total, Row(w, total.Split("|"c)(0)))
    End Sub

    ''' <summary>
    ''' The range runs 15 April to 10 May, so its end day is earlier in the month than its start
    ''' day. Every level still counts the May target dated 1 May, giving the same rows as the full
    ''' two-month range.
    ''' </summary>
    <Theory>
    <InlineData("MSR", "PARACIP|20|200.00|10|100.00|30|300.00")>
    <InlineData("MSR-ASM WISE", "MSR ONE|340|100|440")>
    <InlineData("ASM", "GRAND TOTAL||400.00||300.00||700.00")>
    <InlineData("RSM", "RSM TOTAL||740.00||0.00||740.00")>
    Public Sub R75_RangeEndingOnAnEarlierDayOfItsMonth_KeepsThatMonth(ByVal level As String, ByVal row1 As String)
        Dim w As ReportWindow = Run("TargetListing_Main", TargetDb(), Reports01To10Tests.Untick("1:" & level), Dates("15/04/2019", "10/05/2019"), Pick())
        Assert.Equal(row1, Row(w, row1.Split("|"c)(0)))
    End Sub

    ''' <summary>
    ''' Ticking PUNE drops NASHIK's rows and the grand total row. The by-rate option replaces
    ''' COUGHEX's stored 140 with 3 × 50 = 150.
    ''' </summary>
    <Fact>
    Public Sub R75_TickedHQAndAmountByRate_ShowOnlyThatHQAtQuantityTimesRate()
        Dim w As ReportWindow = Run("TargetListing_Main", TargetDb(), Pick(), Dates("01/04/2019", "31/05/2019"), Pick("2:PUNE", "3:TARGET AMT BY RATE"))
        Assert.Equal("COUGHEX|3|150.00|0|0.00|3|150.00", Row(w, "COUGHEX"))
        Assert.DoesNotContain("NASHIK", GridText(w))
        Assert.DoesNotContain("GRAND TOTAL", GridText(w))
    End Sub

    ''' <summary>
    ''' With the category option and PAIN picked in the extra dialog, only product 1 remains and its
    ''' figures are unchanged.
    ''' </summary>
    <Fact>
    Public Sub R75_TickedCategory_ShowsOnlyItsProducts()
        Dim w As ReportWindow = Run("TargetListing_Main", CategoryDb(), Pick(), Dates("01/04/2019", "31/05/2019"), Pick("check1"), Pick("4:PAIN"))
        Assert.Equal("PARACIP|20|200.00|10|100.00|30|300.00", Row(w, "PARACIP"))
        Assert.DoesNotContain("COUGHEX", GridText(w))
    End Sub

    ''' <summary>
    ''' Cancelling the first dialog must leave both LastResult and the window title empty.
    ''' </summary>
    <Fact>
    Public Sub R75_CancelInTheTypeDialog_EndsWithNoReport()
        Dim w As ReportWindow = Run("TargetListing_Main", TargetDb(), Cancel())
        Assert.Null(LastResult)
        Assert.Equal("", w.Label3.Text)
    End Sub

    ''' <summary>
    ''' Only ASM ONE is ticked. PARACIP's target is MSR ONE's 20 + 10 = 30. The next three figures
    ''' are 60% of ALPHA's 10 bought, 2 returned and 4 counted: 6, 1.2 and 2.4. TOTAL's 33 adds
    ''' COUGHEX's target of 3, which ALPHA never bought. Column 7 of the pushed record holds "1".
    ''' </summary>
    <Fact>
    Public Sub R76_MsrPerformanceForMonthly_ShowsTheTickedAsmsShareWeightedFigures()
        Dim w As ReportWindow = Run("SalesAnalysisAsmProduct_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:ASM ONE"))
        Assert.Equal("Product Wise Overall Performance From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("1|PARACIP|30|6|1.2|2.4", Row(w, "PARACIP"))
        Assert.Equal("|TOTAL :|33|6|1.2|2.4", Row(w, "TOTAL :"))
        Assert.Equal("1", Pushed(7))
    End Sub

    ''' <summary>
    ''' COUGHEX now also shows GAMMA's 5, counted whole under MSR TWO. The Total adds the targets 30
    ''' + 3 + 5 (VITAMAX) = 38 and the sales 6 + 5 = 11.
    ''' </summary>
    <Fact>
    Public Sub R77_ProductWiseOverallPerformanceOfRsm_ShowsTheRsmsMsrsFigures()
        Dim w As ReportWindow = Run("SalesAnalysisRsmProduct_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("1|PARACIP|30|6|1.2|2.4", Row(w, "PARACIP"))
        Assert.Equal("2|COUGHEX|3|5|0|0", Row(w, "COUGHEX"))
        Assert.Equal("|Total|38|11|1.2|2.4", Row(w, "Total"))
    End Sub

    ''' <summary>
    ''' Each quantity is valued at msrrate 8: 6 × 8 = 48.00, 1.2 × 8 = 9.60, and the net 6 − 1.2 =
    ''' 4.8 gives 38.40. The total's 440.00 is target amount 300 plus COUGHEX's stored 140.
    ''' </summary>
    <Fact>
    Public Sub R78_ProductWiseOverallPerformanceOfMsr_ShowsTargetSaleCreditAndNet()
        Dim w As ReportWindow = Run("MsrPerformanceMonth_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR ONE"))
        Assert.StartsWith("1|PARACIP|10 + 0|8.00|30|300.00|6|48.00|1.2|9.60|4.8|38.40|", Row(w, "PARACIP"))
        Assert.StartsWith("|Total:3|||33|440.00|6|48.00|1.2|9.60|4.8|38.40|", Row(w, "Total:3"))
    End Sub

    ''' <summary>
    ''' ALPHA's cheque of 23 April… no: ALPHA's cheque receipt of 25 April prints with its cheque
    ''' number, cheque date 24/04/19 and invoice 1 of 10/04/19. GAMMA's cash receipt is left out
    ''' because party 13 is all MSR TWO's. Columns 5 and 6 of the pushed record keep the dates as
    ''' month/day/year text, and column 7 keeps the MSR number.
    ''' </summary>
    <Fact>
    Public Sub R80_CollectionReportForMsr_ShowsTheMsrsShareOfEachReceiptAndItsInvoice()
        Dim w As ReportWindow = Run("IncomeReportMsr_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR ONE"))
        Assert.Equal("Collection Report For MSR From 01 April 2019 To : 31 May 2019", w.Label3.Text)
        Assert.Equal("25/04/19|ALPHA MEDICALS|MRT -1|300.00|Chq.|123456|24/04/19|D1|10/04/19|300.00|APRIL CHQ|", Row(w, "ALPHA MEDICALS"))
        Assert.DoesNotContain("GAMMA", GridText(w))
        Assert.Equal("|Total :|1|300.00||||||||", Row(w, "Total :"))
        Assert.Equal({"04/01/2019", "05/31/2019", "1"}, {Pushed(5), Pushed(6), Pushed(7)})
    End Sub

    ''' <summary>ShareDb with MSR ONE's account (party 1): salary 1000 in April by voucher and 500 in May by journal; a May expense of 300 half on PUNE.</summary>
    Private Function SalaryDb() As String
        ' Account types 5 and 10 are inserted into groupaccount, while TA DA's type 11 is not. The
        ' May expense has a headper of 50 against district 1 (PUNE).
        Dim cs As String = ShareDb()
        ' The salary credit and debit pairs are booked in voucherdetail for April and in
        ' journaldetail for May, so the report must read both tables.
        Exec(cs,
             "INSERT INTO party (pcode, pname, accounttype) VALUES (1, 'MSR ONE AC', 5)",
             "INSERT INTO party (pcode, pname, accounttype) VALUES (21, 'SALARY', 10)",
             "INSERT INTO party (pcode, pname, accounttype) VALUES (22, 'TA DA', 11)",
             "INSERT INTO groupaccount (groupaccno) VALUES (5)",
             "INSERT INTO groupaccount (groupaccno) VALUES (10)",
             "INSERT INTO voucherdetail (mno, mdate, pcode, acctype, cramount) VALUES (1, #04/30/2019#, 21, 'CR', 1000)",
             "INSERT INTO voucherdetail (mno, mdate, pcode, acctype, dramount) VALUES (1, #04/30/2019#, 1, 'DR', 1000)",
             "INSERT INTO journaldetail (mno, mdate, pcode, acctype, cramount) VALUES (1, #05/31/2019#, 21, 'CR', 500)",
             "INSERT INTO journaldetail (mno, mdate, pcode, acctype, dramount) VALUES (1, #05/31/2019#, 1, 'DR', 500)",
             "INSERT INTO voucherdetail (mno, mdate, pcode, acctype, dramount) VALUES (2, #05/10/2019#, 22, 'DR', 300)",
             "INSERT INTO voucherheadadj (mno, districtno, headper) VALUES (2, 1, 50)")
        Return cs
    End Function

    ''' <summary>
    ''' April shows the voucher salary of 1000. In May, the journal salary is 500, and the 300
    ''' expense has its 50% PUNE share of 150 raised by text=10 percent to 165, so the row reads 500
    ''' + 165 = 665. The totals are 1500, 165 and 1665. The two print options add the ASM and HQ
    ''' lines.
    ''' </summary>
    <Fact>
    Public Sub R81_MsrWiseSalaryAndExpenses_RaisesTheExpenseByTheGivenPercent()
        Dim w As ReportWindow = Run("Sk_MSRSALEXP_100210_Main", SalaryDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR ONE", "2:SALARY", "3:PRINT ASM NAME", "3:PRINT HQR NAME", "text=10"))
        Assert.Equal("MSR Wise Salary & Expenses Details From Apr 19 To May 19", w.Label3.Text)
        Assert.Equal("APR 19|1000.00|0.00|1000.00", Row(w, "APR 19"))
        Assert.Equal("MAY 19|500.00|165.00|665.00", Row(w, "MAY 19"))
        Assert.Contains(vbLf & "TOTAL|1500.00|165.00|1665.00|", GridText(w))
        Assert.Contains("ASM: ASM ONE|", GridText(w))
        Assert.Contains("HQR: PUNE|", GridText(w))
    End Sub

    ''' <summary>
    ''' With no percent, the expense stays at its PUNE share of 150, and rounding drops the
    ''' decimals. Without PRINT ASM NAME ticked there is no ASM line.
    ''' </summary>
    <Fact>
    Public Sub R81_RoundedWithNoPercent_ShowsTheHQsShareOfTheExpenseInWholeRupees()
        Dim w As ReportWindow = Run("Sk_MSRSALEXP_100210_Main", SalaryDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR ONE", "2:SALARY", "3:ROUNDED AMT FIGURE"))
        Assert.Equal("MAY 19|500|150|650", Row(w, "MAY 19"))
        Assert.DoesNotContain("ASM:", GridText(w))
    End Sub

    ''' <summary>
    ''' MSR THREE's account pcode 5 has no vouchers, journals or shares in these fixtures. It still
    ''' gets APR and MAY rows of zeros. MSR ONE's May keeps 500 and 150 even though the range ends
    ''' on 10 May.
    ''' </summary>
    <Fact>
    Public Sub R81_EndMonthCutShortAndALaterMsrWithoutParties_ShowTheEndMonthAndNoOtherMsrsExpense()
        Dim cs As String = SalaryDb()
        Exec(cs, "INSERT INTO msr (msrno, msrname, asmno, pcode) VALUES (3, 'MSR THREE', 1, 5)")
        Dim w As ReportWindow = Run("Sk_MSRSALEXP_100210_Main", cs, Dates("15/04/2019", "10/05/2019"), Pick("1:MSR ONE", "1:MSR THREE", "2:SALARY"))
        Assert.Equal("MAY 19|500.00|150.00|650.00", Row(w, "MAY 19"))
        Assert.Contains(vbLf & "MSR THREE||||" & vbLf & "APR 19|0.00|0.00|0.00|" & vbLf & "MAY 19|0.00|0.00|0.00|", GridText(w))
    End Sub

    ''' <summary>ShareDb with ALPHA and GAMMA shared only, and DELTA, owned by MSR TWO, buying 4 VITAMAX (80) in May.</summary>
    Private Function SaleCreditDb() As String
        ' Clearing msrno on parties 11 and 13 leaves them counted only through their shares. DELTA
        ' (14) is still owned by MSR TWO and adds an 80 sale in May.
        Dim cs As String = ShareDb()
        Exec(cs,
             "UPDATE party SET msrno = NULL WHERE pcode IN (11, 13)",
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (3, 14, #05/07/2019#, 80)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, amount, discount) VALUES (3, 3, 4, 20, 80, 0)")
        Return cs
    End Function

    ''' <summary>
    ''' April 60.00 is MSR ONE's 60% of ALPHA's 100, and 12.00 is 60% of the 20 breakage credit. MSR
    ''' TWO's total of 370 is April's 40 plus May's 250 + 80 = 330, and its credit of 8 is 40% of
    ''' 20. The G TOTAL is 60 + 370 = 430 with credit 12 + 8 = 20.
    ''' </summary>
    <Fact>
    Public Sub R82_MsrWiseSaleVsCredit_ShowsEachMsrsShareOfSaleAndBreakage()
        Dim w As ReportWindow = Run("Sk_MSRWiseSaleCredit_100210_Main", SaleCreditDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Apr 19|60.00|0.00|12.00|0.00|12.00", Row(w, "Apr 19"))
        Assert.Equal("May 19|330.00|0.00|0.00|0.00|0.00", Row(w, "May 19"))
        Assert.Equal("MSR TOTAL|370.00|0.00|8.00|0.00|8.00", Row(w, "MSR TOTAL"))
        Assert.Equal("G TOTAL :|430.00|0.00|20.00|0.00|20.00", Row(w, "G TOTAL :"))
    End Sub

    ''' <summary>
    ''' Counting transfers instead of sales gives MSR TWO 100.00 in May, DELTA's 2 × 50 transfer.
    ''' April keeps only its 8.00 share of the credit. MSR ONE is excluded by the MSR pick.
    ''' </summary>
    <Fact>
    Public Sub R82_TransferOutOnly_ShowsTransfersAndCredits()
        Dim w As ReportWindow = Run("Sk_MSRWiseSaleCredit_100210_Main", SaleCreditDb(), Dates("01/04/2019", "31/05/2019"), Reports01To10Tests.Untick("1:TRANSFEROUT", "2:MSR TWO"))
        Assert.Equal("Apr 19|0.00|0.00|8.00|0.00|8.00", Row(w, "Apr 19"))
        Assert.Equal("May 19|100.00|0.00|0.00|0.00|0.00", Row(w, "May 19"))
        Assert.DoesNotContain("MSR ONE", GridText(w))
    End Sub

    ''' <summary>
    ''' The variant takes every MSR when none is ticked. It produces the same April figures and a
    ''' GRAND TOTAL of 430 and 20.
    ''' </summary>
    <Fact>
    Public Sub R82_g190318_NothingTickedShowsEveryMsr()
        Dim w As ReportWindow = Run("Sk_MSRWiseSaleCredit_100210_Main_g190318", SaleCreditDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Apr 19|60.00|0.00|12.00|0.00|12.00", Row(w, "Apr 19"))
        Assert.Equal("GRAND TOTAL|430.00|0.00|20.00|0.00|20.00", Row(w, "GRAND TOTAL"))
    End Sub

    ''' <summary>
    ''' The category tree is built inline because SaleCreditDb does not include CategoryDb. Under
    ''' MSR ONE, the PAIN heading must come between the MSR heading and its April row.
    ''' </summary>
    <Fact>
    Public Sub R82_g190318_CategoriesPicked_HeadEachCategory()
        Dim cs As String = SaleCreditDb()
        Exec(cs,
             "INSERT INTO prodlevel1 (sno, sname) VALUES (1, 'PHARMA')",
             "INSERT INTO prodlevel2 (sno, sname, level1no) VALUES (1, 'TABLETS', 1)",
             "INSERT INTO prodlevel3 (sno, sname, level2no) VALUES (1, 'GENERAL', 1)",
             "INSERT INTO prodlevel4 (sno, sname, level3no) VALUES (1, 'PAIN', 1)",
             "INSERT INTO levelproducts (levelno, pno1) VALUES (1, 1)")
        Dim w As ReportWindow = Run("Sk_MSRWiseSaleCredit_100210_Main_g190318", cs, Dates("01/04/2019", "31/05/2019"), Pick("check1"), Pick("4:PAIN"))
        Assert.Contains("MSR ONE||||||" & vbLf & "PAIN||||||" & vbLf & "Apr 19|60.00|0.00|12.00|0.00|12.00|", GridText(w))
    End Sub

    ''' <summary>
    ''' In ShareDb, parties 11 and 13 keep whatever owner the seed gives them. April still shows
    ''' only the 60% share, 60.00, not the share plus an owned amount. The range ending 10 May still
    ''' includes GAMMA's May sale of 250.
    ''' </summary>
    <Theory>
    <InlineData("Sk_MSRWiseSaleCredit_100210_Main")>
    <InlineData("Sk_MSRWiseSaleCredit_100210_Main_g190318")>
    Public Sub R82_PartyBothOwnedAndShared_CountsOnlyTheShareAndTheEndMonthCutShort(ByVal entry As String)
        Dim w As ReportWindow = Run(entry, ShareDb(), Dates("15/04/2019", "10/05/2019"), Pick())
        Assert.Equal("Apr 19|60.00|0.00|12.00|0.00|12.00", Row(w, "Apr 19"))
        Assert.Equal("May 19|250.00|0.00|0.00|0.00|0.00", Row(w, "May 19"))
    End Sub

    <Theory>
    <InlineData("Sk_MSRWiseSaleCredit_100210_Main")>
    <InlineData("Sk_MSRWiseSaleCredit_100210_Main_g190318")>
    Public Sub R82_MsrToMsrWithProductLines_CountsTheLinesNotAlsoTheTotal(ByVal entry As String)
        Dim cs As String = SaleCreditDb()
        ' These inserts record an MSR-to-MSR transfer from MSR 2 to MSR 1 on 10 May.
        Exec(cs, "INSERT INTO msrtomsr (sno, sdate, frommsrno, tomsrno, saleamt, creditamt) VALUES (1, #05/10/2019#, 2, 1, 30, 0)",
             "INSERT INTO msrtomsrdetail (sno, pno1, saleamt, creditamt) VALUES (1, 1, 10, 0)",
             "INSERT INTO msrtomsrdetail (sno, pno1, saleamt, creditamt) VALUES (1, 2, 20, 0)")
        Dim w As ReportWindow = Run(entry, cs, Dates("01/04/2019", "31/05/2019"), Pick("3:USE MSR-TO-MSR CONVERSION"))
        Assert.Equal("May 19|30.00|0.00|0.00|0.00|0.00", Row(w, "May 19"))
        ' The entry keeps the four options in the call's order for redisplay; the variant pushes none.
        If entry = "Sk_MSRWiseSaleCredit_100210_Main" Then Assert.Equal({"0", "0", "0", "1"}, {Pushed(11), Pushed(12), Pushed(13), Pushed(14)})
    End Sub

    ''' <summary>
    ''' PARACIP shows ALPHA's 10 sold for 100.00, a credit of 2 worth 20.00, and a net of 8 worth
    ''' 80.00. The G TOTAL adds GAMMA's 5 COUGHEX (250): quantity 15, value 350, credit 2, net 13
    ''' for 330.
    ''' </summary>
    <Fact>
    Public Sub R84_AsmRsmDsmWiseNetSale_ShowsEachAsmsProductsNetOfCredit()
        Dim w As ReportWindow = Run("MR_SaleReportProductWise_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick(), Pick())
        Assert.Equal("ASM / RSM / DSM Wise Net Sale Report From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("PARACIP|10|0|0|100.00|0.00|100.00|2|20.00|8|80.00", Row(w, "PARACIP"))
        Assert.Contains("ASM TWO|", GridText(w))
        Assert.Equal("G TOTAL :|15.00|0.00|0.00|350.00|0.00|350.00|2.00|20.00|13|330.00", Row(w, "G TOTAL :"))
    End Sub

    ''' <summary>
    ''' GAMMA's extra 5 PARACIP (50) sits under the other ASM of the same RSM. The RSM row sums both
    ''' to 15 and 150.00 but deducts ALPHA's 2 / 20.00 credit only once, leaving 13 and 130.00.
    ''' </summary>
    <Fact>
    Public Sub R84_ProductSoldUnderTwoAsmsOfAnRsm_CountsItsCreditOnce()
        Dim cs As String = ShareDb()
        Exec(cs, "INSERT INTO sale (invno, pcode, invdate, total) VALUES (3, 13, #04/15/2019#, 50)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, amount, discount) VALUES (3, 1, 5, 10, 50, 0)")
        ' The action reaches the form's MSHFlexGrid2 through late binding via CObj. It clears cell
        ' (1,1) to "0" before picking RSM, so the level choice is the only one that counts.
        Dim rsm As Action(Of Form) = Sub(f As Form)
                                         CObj(f).MSHFlexGrid2.TextMatrix(1, 1) = "0"
                                         Pick("2:RSM")(f)
                                     End Sub
        Dim w As ReportWindow = Run("MR_SaleReportProductWise_Main", cs, Dates("01/04/2019", "31/05/2019"), rsm, Pick())
        Assert.Equal("PARACIP|15|0|0|150.00|0.00|150.00|2|20.00|13|130.00", Row(w, "PARACIP"))
    End Sub

    ''' <summary>
    ''' DSM level with transfers included: COUGHEX adds DELTA's transfer of 2 to GAMMA's 5, giving 7
    ''' and 250 + 100 = 350.00. The TOTAL becomes 17 and 450.00, with the net at 15 and 430.00.
    ''' </summary>
    <Fact>
    Public Sub R84_DsmWithTransferOut_AddsTransfersToSales()
        Dim dsmAndTransfer As Action(Of Form) = Sub(f As Form)
                                                    CObj(f).MSHFlexGrid2.TextMatrix(1, 1) = "0"
                                                    Pick("2:DSM", "1:TransferOut")(f)
                                                End Sub
        Dim w As ReportWindow = Run("MR_SaleReportProductWise_Main", ShareDb(), Dates("01/04/2019", "31/05/2019"), dsmAndTransfer, Pick())
        Assert.Contains("DSM ONE|", GridText(w))
        Assert.Equal("COUGHEX|7|0|0|350.00|0.00|350.00|0|0.00|7|350.00", Row(w, "COUGHEX"))
        Assert.Equal("TOTAL :|17.00|0.00|0.00|450.00|0.00|450.00|2.00|20.00|15|430.00", Row(w, "TOTAL :"))
    End Sub

    ''' <summary>
    ''' One extra DSM and RSM are added to the seeded rows, so the DSM and RSM lists have a second
    ''' entry. Each list's TOTAL row reads 2, and the hierarchy view's total row has its own counts.
    ''' </summary>
    <Theory>
    <InlineData("DSM", "List Of The DSM", "2|DSM TWO", "TOTAL :|2")>
    <InlineData("RSM", "List Of The RSM", "2|RSM TWO|DSM TWO", "TOTAL :|2|")>
    <InlineData("ASM", "List Of The ASM", "2|ASM TWO|RSM ONE", "TOTAL :|2|")>
    <InlineData("MSR", "List Of The MSR", "2|MSR TWO|ASM TWO", "TOTAL :|2|")>
    <InlineData("HIERARCHY", "Management Hierarchy Detail", "PARTY-13|||||GAMMA STORES", "TOTAL : 12|2|2|2|2|4")>
    Public Sub R85_ListOfTheManagement_ShowsTheChosenList(ByVal list As String, ByVal title As String, ByVal row2 As String, ByVal total As String)
        Dim cs As String = NewSeededDb()
        Exec(cs, "INSERT INTO dsm (dsmno, dsmname) VALUES (2, 'DSM TWO')", "INSERT INTO rsm (rsmno, rsmname, dsmno) VALUES (2, 'RSM TWO', 2)")
        Dim w As ReportWindow = Run("listing_Main", cs, Reports01To10Tests.Untick("1:" & list))
        Assert.Equal(title, w.Label3.Text)
        Assert.Equal(row2, Row(w, row2.Split("|"c)(0)))
        Assert.Equal(total, Row(w, total.Split("|"c)(0)))
    End Sub

    ''' <summary>
    ''' text=1 makes each month its own cycle. April gives PUNE ALPHA's 100, and May, the 2nd cycle,
    ''' gives NASHIK GAMMA's 250. The grand-total label differs between the two entries.
    ''' </summary>
    <Theory>
    <InlineData("SK_MonthCycleSaleReport", "G TOTAL")>
    <InlineData("SK_MonthCycleSaleReport_g190318", "GRAND TOTAL")>
    Public Sub R86_HQtrWiseBudgetPlanning_ShowsEachMonthsSaleByHQAndCycle(ByVal entry As String, ByVal total As String)
        Dim w As ReportWindow = Run(entry, ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:PUNE", "1:NASHIK", "text=1"))
        Assert.Equal("MONTH|NASHIK|PUNE|TOTAL", Row(w, "MONTH"))
        Assert.Equal("APR 19|0.00|100.00|100.00", Row(w, "APR 19"))
        Assert.Equal("2ND CYCLE|250.00|0.00|250.00", Row(w, "2ND CYCLE"))
        Assert.DoesNotContain("MONTH CYCLE", GridText(w))
        Assert.Equal(total & "|250.00|100.00|350.00", Row(w, total))
    End Sub

    ''' <summary>
    ''' With a two-month cycle, April and May fall into the 1st cycle (250 + 100 = 350), and no 2nd
    ''' cycle is printed.
    ''' </summary>
    <Fact>
    Public Sub R86_CycleOfTwoMonths_TotalsBothMonthsInTheFirstCycle()
        Dim w As ReportWindow = Run("SK_MonthCycleSaleReport", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:PUNE", "1:NASHIK", "2:Apr 19", "2:May 19", "text=2"))
        Assert.Equal("1ST CYCLE|250.00|100.00|350.00", Row(w, "1ST CYCLE"))
        Assert.DoesNotContain("2ND CYCLE", GridText(w))
    End Sub

    ''' <summary>
    ''' With no HQ ticked, the main entry still builds NASHIK and PUNE columns and the same
    ''' 1st-cycle figures.
    ''' </summary>
    <Fact>
    Public Sub R86_NoHQTicked_TakesEveryHQBelowTheHeader()
        Dim w As ReportWindow = Run("SK_MonthCycleSaleReport", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("MONTH|NASHIK|PUNE|TOTAL", Row(w, "MONTH"))
        Assert.Equal("1ST CYCLE|250.00|100.00|350.00", Row(w, "1ST CYCLE"))
    End Sub

    ''' <summary>
    ''' The g190318 variant instead raises exactly one message and prints no HQ data.
    ''' </summary>
    <Fact>
    Public Sub R86_g190318_NoHQTicked_SaysSoAndShowsNothing()
        Dim w As ReportWindow = Run("SK_MonthCycleSaleReport_g190318", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Single(Messages)
        Assert.DoesNotContain("PUNE", GridText(w))
    End Sub

    ''' <summary>
    ''' ShareDb with gifts: MSR ONE 50 in March, 100 in April and 70 in May (booked 20 to April and
    ''' 50 to May); MSR TWO 30 in April.
    ''' </summary>
    Private Function GiftDb() As String
        ' Gift 1 is dated March, before the range, so it forms MSR ONE's opening of 50.
        Dim cs As String = ShareDb()
        ' Gift 3 (70, dated May) is booked 20 to April and 50 to May. Reports using gift dates and
        ' reports using booked months therefore differ only in April and May.
        Exec(cs,
             "INSERT INTO msrgift (giftno, msrno, giftdate, amount) VALUES (1, 1, #03/15/2019#, 50)",
             "INSERT INTO msrgift (giftno, msrno, giftdate, amount) VALUES (2, 1, #04/10/2019#, 100)",
             "INSERT INTO msrgift (giftno, msrno, giftdate, amount) VALUES (3, 1, #05/05/2019#, 70)",
             "INSERT INTO msrgift (giftno, msrno, giftdate, amount) VALUES (4, 2, #04/20/2019#, 30)",
             "INSERT INTO msrgiftdetail (giftno, giftmonth, amount) VALUES (1, #03/01/2019#, 50)",
             "INSERT INTO msrgiftdetail (giftno, giftmonth, amount) VALUES (2, #04/01/2019#, 100)",
             "INSERT INTO msrgiftdetail (giftno, giftmonth, amount) VALUES (3, #04/01/2019#, 20)",
             "INSERT INTO msrgiftdetail (giftno, giftmonth, amount) VALUES (3, #05/01/2019#, 50)",
             "INSERT INTO msrgiftdetail (giftno, giftmonth, amount) VALUES (4, #04/01/2019#, 30)")
        Return cs
    End Function

    ''' <summary>
    ''' MSR ONE's heading shows the opening of 50. By gift date, May is 70 and the running total is
    ''' 50 + 100 + 70 = 220. MSR TWO's total row is 30 with a running total of 30. GRAND TOTAL is
    ''' 100 + 70 + 30 = 200 for the months and 220 + 30 = 250 running.
    ''' </summary>
    <Theory>
    <InlineData("Sk_MSRGiftDetails_100210", "TOTAL :")>
    <InlineData("Sk_MSRGiftDetails_100210_g23072019", "TOTAL")>
    Public Sub R87_MsrGiftDetails_ShowsEachMsrsMonthlyGiftsOverTheOpening(ByVal entry As String, ByVal total As String)
        Dim w As ReportWindow = Run(entry, GiftDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("MSR ONE||50.00", Row(w, "MSR ONE"))
        Assert.Equal("MAY 19|70.00|220.00", Row(w, "MAY 19"))
        Assert.Contains(vbLf & total & "|30.00|30.00|", GridText(w))
        Assert.Equal("GRAND TOTAL|200.00|250.00", Row(w, "GRAND TOTAL"))
    End Sub

    ''' <summary>
    ''' Even with the end day (10) earlier than the start day (15), May is kept. By gift date May
    ''' shows 70; with the monthly break-up it shows the 50 booked to May. Both reach a running
    ''' total of 220.
    ''' </summary>
    <Theory>
    <InlineData("Sk_MSRGiftDetails_100210")>
    <InlineData("Sk_MSRGiftDetails_100210_g23072019")>
    Public Sub R87_EndDayBeforeTheStartDay_StillShowsTheEndMonth(ByVal entry As String)
        Dim w As ReportWindow = Run(entry, GiftDb(), Dates("15/04/2019", "10/05/2019"), Pick("1:MSR ONE"))
        Assert.Equal("MAY 19|70.00|220.00", Row(w, "MAY 19"))
        w = Run(entry, GiftDb(), Dates("15/04/2019", "10/05/2019"), Pick("1:MSR ONE", "2:MONTHLY BREAK-UP GIFT AMT"))
        Assert.Equal("MAY 19|50.00|220.00", Row(w, "MAY 19"))
    End Sub

    ''' <summary>
    ''' With the monthly break-up, April is 100 + 20 = 120 and the running total 50 + 120 = 170. May
    ''' is 50, reaching 220. Rounding prints whole numbers. The ASM and HQ lines appear with each
    ''' entry's own HQ label, and MSR TWO is left out because only MSR ONE is ticked.
    ''' </summary>
    <Theory>
    <InlineData("Sk_MSRGiftDetails_100210", "HQtr : PUNE||50.00")>
    <InlineData("Sk_MSRGiftDetails_100210_g23072019", "HQR : PUNE||50.00")>
    Public Sub R87_MonthlyBreakUpRoundedWithAsmAndHQ_ShowsTheBookedMonths(ByVal entry As String, ByVal hq As String)
        Dim w As ReportWindow = Run(entry, GiftDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR ONE", "2:MONTHLY BREAK-UP GIFT AMT", "2:ROUNDED AMT FIGURE", "2:PRINT ASM NAME", "2:PRINT HQR NAME"))
        Assert.Equal(hq, Row(w, hq.Split("|"c)(0)))
        Assert.Contains("ASM : ASM ONE|", GridText(w))
        Assert.Equal("APR 19|120|170", Row(w, "APR 19"))
        Assert.Equal("MAY 19|50|220", Row(w, "MAY 19"))
        Assert.DoesNotContain("MSR TWO", GridText(w))
    End Sub

    ''' <summary>
    ''' MSR TWO has its ASM cleared and its share rows deleted. It prints an empty ASM line, and its
    ''' HQ falls back to its own party DELTA's SURAT, with a zero opening.
    ''' </summary>
    <Theory>
    <InlineData("Sk_MSRGiftDetails_100210", "HQtr : SURAT")>
    <InlineData("Sk_MSRGiftDetails_100210_g23072019", "HQR : SURAT")>
    Public Sub R87_MsrWithNoAsmAndNoShares_GetsNoAsmAndItsOwnPartiesHQ(ByVal entry As String, ByVal hq As String)
        Dim cs As String = GiftDb()
        Exec(cs, "UPDATE msr SET asmno = NULL WHERE msrno = 2", "DELETE FROM partysharedetail WHERE msrno = 2")
        Dim w As ReportWindow = Run(entry, cs, Dates("01/04/2019", "31/05/2019"), Pick("2:PRINT ASM NAME", "2:PRINT HQR NAME"))
        Assert.Contains("MSR TWO|||" & vbLf & "ASM :|||" & vbLf & hq & "||0.00|", GridText(w))
    End Sub

    ''' <summary>
    ''' Ticking only MSR TWO gives its April 30 and nothing of MSR ONE, even though MSR ONE comes
    ''' first.
    ''' </summary>
    <Fact>
    Public Sub R87_g23072019_OnlyTheTickedMsrAfterTheFirst()
        Dim w As ReportWindow = Run("Sk_MSRGiftDetails_100210_g23072019", GiftDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:MSR TWO"))
        Assert.Equal("APR 19|30.00|30.00", Row(w, "APR 19"))
        Assert.DoesNotContain("MSR ONE", GridText(w))
    End Sub

    ''' <summary>
    ''' PUNE's April target of 350 matches 20 × 10 + 3 × 50. Sale 100 leaves −250, and 100 / 350 is
    ''' printed as 29. Over both months, target 450 against sale 100 gives −350 and 22. The area
    ''' total adds NASHIK's 100 target and May sale of 250 (250%), giving 550 against 350 (64).
    ''' Pushed columns 8 to 10 keep the chosen codes, month list and column count.
    ''' </summary>
    <Fact>
    Public Sub R88_AreaWiseDeficitSurplus_ShowsEachHQsMonthsAndAccumulation()
        Dim w As ReportWindow = Run("SK_AreaWisedeficitSurplus_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Area Wise Deficit / Surplus From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("AREA / HQtr|APR 19:TGT|SALE|DEF/SUR|ACH%|MAY 19:TGT|SALE|DEF/SUR|ACH%|ACCU TGT|ACCU SALE|ACCU DEF / SUR|ACCU ACH%", Row(w, "AREA / HQtr"))
        Assert.Equal("PUNE|350.00|100.00|-250.00|29.00|100.00|0.00|-100.00|0.00|450.00|100.00|-350.00|22.00", Row(w, "PUNE"))
        Assert.Equal("AREA TOTAL :|450.00|100.00|-350.00|22.00|100.00|250.00|150.00|250.00|550.00|350.00|-200.00|64.00", Row(w, "AREA TOTAL :"))
        Assert.Equal({"2,1", "'Apr 19','May 19'", "4"}, {Pushed(8), Pushed(9), CStr(Pushed(10))})
    End Sub

    ''' <summary>
    ''' Transfers only, with the SOUTH GJ area and May picked, leaves just the May and accumulated
    ''' columns. SURAT has no target and DELTA's 2 × 50 transfer of 100, so it shows a surplus of
    ''' 100.
    ''' </summary>
    <Fact>
    Public Sub R88_TickedAreaMonthAndTransfers_ShowOnlyThose()
        Dim w As ReportWindow = Run("SK_AreaWisedeficitSurplus_main", ShareDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSFEROUT", "2:SOUTH GJ", "3:May 19"))
        Assert.Equal("AREA / HQtr|MAY 19:TGT|SALE|DEF/SUR|ACH%|ACCU TGT|ACCU SALE|ACCU DEF / SUR|ACCU ACH%", Row(w, "AREA / HQtr"))
        Assert.Equal("SURAT|0.00|100.00|100.00|0.00|0.00|100.00|100.00|0.00", Row(w, "SURAT"))
        Assert.DoesNotContain("PUNE", GridText(w))
    End Sub
End Class
