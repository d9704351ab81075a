''' <summary>
''' Inventory, stock holding and sale reports by level (jobs R15, R22, R35, R42, R43, R46, R47,
''' R53), run through their entries as the host calls them, on two states, three areas, four head
''' quarters, five parties, two products and a DSM / RSM / ASM / MSR tree with party shares.
''' </summary>
Public Class LevelSalesStockTests
    ''' <summary>
    ''' Each call makes a new database through Harness.NewDb, so every test starts from the same
    ''' rows. The single Exec call runs its inserts in order on one connection: the company year,
    ''' the state → area → district → party tree, two saleable products, the DSM → RSM → ASM → MSR
    ''' tree, and one credit note on ALPHA whose two lines differ only in status.
    ''' </summary>
    Private Shared Function Db() As String
        Dim con As String = Harness.NewDb()
        ' Access date literals between # marks are month/day/year, so the company year runs from 1
        ' April 2019 to 31 March 2020. The dialogs, by contrast, are typed day/month/year.
        Harness.Exec(con,
            "insert into company (yearfrom, yearto, prefix) values (#04/01/2019#, #03/31/2020#, 'A')",
            "insert into [state] (stateno, statename) values (1, 'WEST')",
            "insert into [state] (stateno, statename) values (2, 'EAST')",
            "insert into area (areano, areaname, stateno) values (1, 'PUNE AREA', 1)",
            "insert into area (areano, areaname, stateno) values (2, 'NASIK AREA', 1)",
            "insert into area (areano, areaname, stateno) values (3, 'KOLKATA AREA', 2)",
            "insert into district (districtno, districtname, areano) values (1, 'PUNE HQ', 1)",
            "insert into district (districtno, districtname, areano) values (2, 'SATARA HQ', 1)",
            "insert into district (districtno, districtname, areano) values (3, 'NASIK HQ', 2)",
            "insert into district (districtno, districtname, areano) values (4, 'KOLKATA HQ', 3)",
            "insert into party (pcode, pname, partydistrict, city) values (1, 'ALPHA MED', 1, 'PUNE')",
            "insert into party (pcode, pname, partydistrict, city) values (2, 'BETA MED', 1, 'PUNE')",
            "insert into party (pcode, pname, partydistrict, city) values (3, 'GAMMA MED', 2, 'SATARA')",
            "insert into party (pcode, pname, partydistrict, city) values (4, 'DELTA MED', 3, 'NASIK')",
            "insert into party (pcode, pname, partydistrict, city) values (5, 'EPSILON MED', 4, 'KOLKATA')",
            "insert into product (pno1, pname, saleable) values (1, 'PARACIP', true)",
            "insert into product (pno1, pname, saleable) values (2, 'AMOXY', true)",
            "insert into dsm (dsmno, dsmname) values (1, 'NORTH DSM')",
            "insert into dsm (dsmno, dsmname) values (2, 'SOUTH DSM')",
            "insert into rsm (rsmno, rsmname, dsmno) values (1, 'R ONE', 1)",
            "insert into rsm (rsmno, rsmname, dsmno) values (2, 'R TWO', 1)",
            "insert into rsm (rsmno, rsmname, dsmno) values (3, 'R THREE', 2)",
            "insert into asm (asmno, asmname, rsmno) values (1, 'A ONE', 1)",
            "insert into asm (asmno, asmname, rsmno) values (2, 'A TWO', 2)",
            "insert into asm (asmno, asmname, rsmno) values (3, 'A THREE', 3)",
            "insert into msr (msrno, msrname, asmno) values (1, 'M ONE', 1)",
            "insert into msr (msrno, msrname, asmno) values (2, 'M TWO', 1)",
            "insert into msr (msrno, msrname, asmno) values (3, 'M THREE', 2)",
            "insert into msr (msrno, msrname, asmno) values (4, 'M FOUR', 3)",
            "insert into credit (creditno, creditdate, pcode) values (1, #04/20/2019#, 1)",
            "insert into creditdetail (creditno, pno1, quantity, rate1, discount, status) values (1, 1, 1, 10, 0, 'F')",
            "insert into creditdetail (creditno, pno1, quantity, rate1, discount, status) values (1, 2, 9, 20, 0, 'A')")
        ' April shares: ALPHA 60 % to M ONE and 30 % to M TWO, GAMMA to M THREE, EPSILON to M FOUR;
        ' in May ALPHA is 50 % M ONE's.
        Share(con, 1, "04/01/2019", 1, "1, 60", "2, 30")
        ' GAMMA (party 3) is wholly M THREE's, so it counts only under R TWO, A TWO and NORTH DSM.
        Share(con, 2, "04/01/2019", 3, "3, 100")
        ' A second share for ALPHA dated 1 May names only M ONE at 50. In the May column of the
        ' MSR and ASM reports, ALPHA's 2 PARACIP therefore give 1.00, and M TWO gets nothing.
        Share(con, 3, "05/01/2019", 1, "1, 50")
        ' EPSILON (party 5) is in KOLKATA HQ, under EAST, so state WEST leaves its bill 104 out.
        Share(con, 4, "04/01/2019", 5, "4, 100")
        ' The head's gross of 190 is PARACIP 10 × 10 = 100 plus AMOXY 5 × 20 = 100, less the 10 on
        ' the AMOXY line. The 3 cases and LR1 are the values the bill-wise report shows.
        Bill(con, "sale", 101, "04/10/2019", 1, "'S', 'LR1', #04/11/2019#, 3, 190", "1, 10, 10, 0", "2, 5, 20, 10")
        Bill(con, "sale", 102, "04/12/2019", 3, "'S', 'LR2', #04/13/2019#, 2, 70", "1, 7, 10, 0")
        Bill(con, "sale", 103, "04/14/2019", 4, "'S', 'LR3', #04/15/2019#, 1, 30", "1, 3, 10, 0")
        Bill(con, "sale", 104, "04/16/2019", 5, "'S', 'LR4', #04/17/2019#, 1, 60", "1, 6, 10, 0")
        ' This is the only May bill: 2 PARACIP for ALPHA. It gives the May figures in the HQ
        ' inventory and the monthly sale reports, and it falls outside every April-only range.
        Bill(con, "sale", 105, "05/05/2019", 1, "'S', 'LR5', #05/06/2019#, 1, 20", "1, 2, 10, 0")
        ' This transfer-out to BETA (PUNE HQ) carries 4 PARACIP. The HQ inventory picks SALE only
        ' and leaves it out. The party inventory and the bill-wise report tick every type and
        ' count it, as T-201.
        Bill(con, "transferout", 201, "04/15/2019", 2, "'T', 'LR9', #04/16/2019#, 2, 40", "1, 4, 10, 0")
        ' Stock counted at the end of March and April.
        Stock(con, 1, "03/31/2019", 1, "1, 4, 10")
        ' ALPHA's count of 6 at the end of April closes April and opens May. It is also PUNE
        ' AREA's holding of 6 in the stock-holding test.
        Stock(con, 2, "04/30/2019", 1, "1, 6, 10")
        ' DELTA's count of 2 is NASIK AREA's holding: 30 / 3 × 2 = 20 days.
        Stock(con, 3, "04/30/2019", 4, "1, 2, 10")
        Return con
    End Function

    ''' <summary>An invoice; head is "type, lrno, lrdate, nofcases, gross", each line "pno1, quantity, rate, discount".</summary>
    Private Shared Sub Bill(ByVal con As String, ByVal table As String, ByVal invno As Integer, ByVal day As String, ByVal pcode As Integer, ByVal head As String, ByVal ParamArray lines() As String)
        ' The head string follows invno, date and pcode in the values list. It must supply type,
        ' lrno, lrdate, nofcases and gross in that order, as SQL literals. Day goes between #
        ' marks, so it must be month/day/year. The detail table's name is the head table's name
        ' followed by "detail".
        Harness.Exec(con, "insert into " & table & " (invno, invdate, pcode, type, lrno, lrdate, nofcases, gross) values (" & invno & ", #" & day & "#, " & pcode & ", " & head & ")")
        For Each l As String In lines
            Harness.Exec(con, "insert into " & table & "detail (invno, pno1, quantity, rate, discount) values (" & invno & ", " & l & ")")
        Next
    End Sub

    ''' <summary>A party share; each line is "msrno, msrper".</summary>
    Private Shared Sub Share(ByVal con As String, ByVal sno As Integer, ByVal day As String, ByVal pcode As Integer, ByVal ParamArray lines() As String)
        ' Each detail row repeats the share's sno, date and party code, so a share is matched both
        ' by number and by date.
        Harness.Exec(con, "insert into partyshare (sno, sdate, pcode) values (" & sno & ", #" & day & "#, " & pcode & ")")
        For Each l As String In lines
            Harness.Exec(con, "insert into partysharedetail (sno, sdate, partycode, msrno, msrper) values (" & sno & ", #" & day & "#, " & pcode & ", " & l & ")")
        Next
    End Sub

    ''' <summary>A stock count; each line is "pno, quantity, rate".</summary>
    Private Shared Sub Stock(ByVal con As String, ByVal no As Integer, ByVal day As String, ByVal pcode As Integer, ByVal ParamArray lines() As String)
        ' Detail rows are tied to the count only by inventoryno, so each call in Db uses a
        ' distinct number.
        Harness.Exec(con, "insert into inventory (inventoryno, dateofinventory, pcode) values (" & no & ", #" & day & "#, " & pcode & ")")
        For Each l As String In lines
            Harness.Exec(con, "insert into inventorydetail (inventoryno, pno, quantity, rate) values (" & no & ", " & l & ")")
        Next
    End Sub

    ''' <summary>Clears grid g's ticks (the dialog ticks the first row of an option list), then answers.</summary>
    Private Shared Function Untick(ByVal g As Integer, ByVal answer As Action(Of Form)) As Action(Of Form)
        ' Pick only writes "1" into column 1 and never clears it. Any row the dialog ticks on its
        ' own would stay chosen unless it is reset here first.
        Return Sub(f As Form)
                   Dim grid As Object = CallByName(f, "MSHFlexGrid" & g, CallType.Get)
                   ' Row 0 is the grid's heading row, so the reset starts at row 1, just as Pick
                   ' does.
                   For r As Integer = 1 To grid.Rows - 1
                       grid.TextMatrix(r, 1) = "0"
                   Next
                   answer(f)
               End Sub
    End Function

    <Fact>
    Public Sub HeadQuarterInventoryShowsEachMonthPerHeadQuarter()
        ' Sales only: BETA's transfer is left out; March stock opens April, April stock opens May.
        Dim w = Harness.Run("SK_InvHQRReport_mAIN", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:SALE", "2:PUNE HQ", "2:SATARA HQ", "3:HQtr WISE"))
        Assert.Equal("HQtr Wise Inventory Report", w.Text)
        Assert.Equal({"PARACIP", "4.0", "40.00", "10.0", "100.00", "6.0", "60.00", "8.0", "80.00", "1.0", "10.00", "7.0", "70.00",
                      "6.0", "60.00", "2.0", "20.00", "0.0", "0.00", "8.0", "80.00", "0.0", "0.00", "8.0", "80.00"}, Harness.RowOf(w, "PARACIP"))
        ' PUNE HQ in April: primary 15 / 190, secondary 13 / 170, less the status F credit only.
        Dim hq() As String = Harness.RowOf(w, "HQtr TOTAL :")
        ' PUNE HQ's April figures: sales 15 / 190 is PARACIP 10 / 100 plus AMOXY 5 / 90. The 13 /
        ' 170 is 4 + 15 − 6 quantity and 40 + 190 − 60 value. The 1 / 10 is the status F line,
        ' while the status A line for 9 AMOXY is not counted.
        Assert.Equal({"15.0", "190.00", "13.0", "170.00", "1.0", "10.00"}, {hq(3), hq(4), hq(7), hq(8), hq(9), hq(10)})
        Dim grand() As String = Harness.RowOf(w, "GRAND TOTAL :")
        ' The grand total is PUNE HQ's 15 / 190 plus SATARA HQ's 7 / 70 from GAMMA.
        Assert.Equal({"22.0", "260.00"}, {grand(3), grand(4)})
        Assert.Contains("SATARA HQ", Harness.GridText(w))
    End Sub

    <Fact>
    Public Sub PartyInventoryCombinesTheChosenPartiesSalesAndTransfers()
        ' "1:*" ticks every row of the first grid, including the transfer type that the HQ test
        ' leaves unticked. Grid 2 of the second dialog is cleared before COMBINED is chosen, so
        ' only that option is ticked.
        Dim w = Harness.Run("SK_InvPartyReport_mAIN", Db(), Harness.Dates("01/04/2019", "30/04/2019"),
                            Harness.Pick("1:*", "2:PUNE HQ"), Untick(2, Harness.Pick("1:ALPHA MED", "1:BETA MED", "2:COMBINED")))
        Assert.Equal("Party Wise Inventory Report", w.Text)
        ' Sales 14 / 140 is ALPHA's 10 plus BETA's transfer of 4. The rest follows: 4 + 14 − 6 =
        ' 12, less the 1 credited = 11.
        Assert.Equal({"PARACIP", "4.0", "40.00", "14.0", "140.00", "6.0", "60.00", "12.0", "120.00", "1.0", "10.00", "11.0", "110.00"}, Harness.RowOf(w, "PARACIP"))
        Dim grand() As String = Harness.RowOf(w, "GRAND TOTAL :")
        ' The grand total is ALPHA's 15 / 190 plus BETA's 4 / 40.
        Assert.Equal({"19.0", "230.00"}, {grand(3), grand(4)})
        ' With COMBINED chosen, the two parties' figures appear in one block, and no party name
        ' appears in the grid.
        Assert.DoesNotContain("ALPHA MED", Harness.GridText(w))
    End Sub

    <Fact>
    Public Sub AreaStockHoldingGivesDaysOfStockPerArea()
        ' PUNE AREA sells 22 in April, its one month, and holds 6: 30 / 22 * 6 = 8.2 days.
        Dim w = Harness.Run("SK_AreaWiseStockHolding_mAIN", Db(), Harness.Dates("01/04/2019", "30/04/2019"),
                            Harness.Pick("1:PUNE AREA", "1:NASIK AREA", "2:Apr 19", "3:SALE"))
        Assert.Equal("Area Wise Stock Holding", w.Text)
        ' PUNE AREA sells 22, which is ALPHA's 10 PARACIP and 5 AMOXY plus GAMMA's 7. It holds
        ' ALPHA's April count of 6.
        Assert.Equal({"PUNE AREA", "22", "6", "8.2"}, Harness.RowOf(w, "PUNE AREA"))
        Assert.Equal({"NASIK AREA", "3", "2", "20"}, Harness.RowOf(w, "NASIK AREA"))
        ' The grand total works the same way on the sums: 30 / 25 × 8 = 9.6.
        Assert.Equal({"GRAND TOTAL", "25", "8", "9.6"}, Harness.RowOf(w, "GRAND TOTAL"))
    End Sub

    <Fact>
    Public Sub RsmProductSaleCountsTheSharesOfItsMsrs()
        ' M ONE and M TWO hold 90 % of ALPHA: 10 PARACIP at 10, 5 AMOXY at 20.
        Dim w = Harness.Run("RsmSaleReportProd_Main", Db(), Harness.Dates("01/04/2019", "30/04/2019"), Harness.Pick("1:R ONE"))
        ' Under R ONE, A ONE's MSRs hold 60 % + 30 % of ALPHA, so 10 PARACIP give 9 and 90.00.
        Assert.Equal({"1", "PARACIP", "9", "90.00"}, Harness.RowOf(w, "PARACIP"))
        ' The total is 9 + 4.5 AMOXY (90 % of 5) = 13.5. The amount is 90 + 90: AMOXY's 5 × 20 =
        ' 100 at 90 % gives 90. The 2 is the count of product rows.
        Assert.Equal({"G TOTAL", "2", "13.5", "180.00"}, Harness.RowOf(w, "G TOTAL"))
    End Sub

    <Fact>
    Public Sub DsmProductSaleTakesEveryRsmUnderIt()
        Dim w = Harness.Run("DsmSaleReportProd_Main", Db(), Harness.Dates("01/04/2019", "30/04/2019"), Harness.Pick("1:NORTH DSM"))
        ' NORTH DSM covers R ONE and R TWO, and so M THREE. PARACIP is ALPHA's 9 plus GAMMA's 7,
        ' and the total is 16 + 4.5 = 20.5 and 160 + 90 = 250.
        Assert.Equal({"1", "PARACIP", "16", "160.00"}, Harness.RowOf(w, "PARACIP"))
        Assert.Equal({"G TOTAL", "2", "20.5", "250.00"}, Harness.RowOf(w, "G TOTAL"))
    End Sub

    <Fact>
    Public Sub MsrMonthlySaleUsesEachMonthsShare()
        Dim w = Harness.Run("MsrSaleReportMonthly_Main", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:SALE", "2:M ONE", "2:M TWO"))
        Assert.Equal({"No.", "Name", "APR 19", "AMT", "MAY 19", "AMT", "T QTY", "T AMT"}, Harness.RowOf(w, "No."))
        ' The first PARACIP row is M ONE's: 60 % of 10 in April = 6, and 50 % of 2 in May = 1.
        Assert.Equal({"1", "PARACIP", "6.00", "60.00", "1.00", "10.00", "7.00", "70.00"}, Harness.RowOf(w, "PARACIP"))
        ' The G TOTAL4 row adds both MSRs. April is 9 + 4.5 = 13.5 and 90 + 90 = 180. May is only
        ' M ONE's 1.
        Assert.Equal({"", "G TOTAL4", "13.50", "180.00", "1.00", "10.00", "14.50", "190.00"}, Harness.RowOf(w, "G TOTAL4"))
    End Sub

    <Fact>
    Public Sub AsmMonthlySaleAddsUpItsMsrs()
        Dim w = Harness.Run("AsmSaleReportMonthly_Main", Db(), Harness.Dates("01/04/2019", "31/05/2019"), Harness.Pick("1:A ONE"))
        Assert.Equal("Monthly ASM Wise Product Wise Sale Report", w.Text)
        ' A ONE adds M ONE and M TWO: 60 % + 30 % of 10 in April = 9, and 50 % of 2 in May = 1.
        Assert.Equal({"1", "PARACIP", "9.00", "90.00", "1.00", "10.00", "10.00", "100.00"}, Harness.RowOf(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub StateBillWiseSaleListsEachBillWithItsLr()
        Dim w = Harness.Run("SK_StateBillWiseSale_main", Db(), Harness.Dates("01/04/2019", "30/04/2019"), Harness.Pick("1:*", "2:WEST"))
        ' The T in the bill number comes from the head's type value. Dates show as day/month/year
        ' with two-digit years, and the amount is the head's gross of 40.
        Assert.Equal({"T-201", "15/04/19", "BETA MED", "PUNE", "LR9", "16/04/19", "2", "", "", "", "40.00"}, Harness.RowOf(w, "T-201"))
        ' Cases are in column 6 and amounts in column 10. PUNE HQ has 3 + 2 cases and 190 + 40.
        ' PUNE AREA adds GAMMA's 2 / 70. WEST adds DELTA's 1 / 30.
        For Each total As String() In New String()() {New String() {"HQtr TOTAL :", "5", "230.00"}, New String() {"AREA TOTAL :", "7", "300.00"}, New String() {"STATE TOTAL :", "8", "330.00"}}
            Dim row() As String = Harness.RowOf(w, total(0))
            Assert.Equal({total(1), total(2)}, {row(6), row(10)})
        Next
        ' Bill 104 belongs to EPSILON, which is in EAST, so choosing WEST leaves it out.
        Assert.DoesNotContain("S-104", Harness.GridText(w))
    End Sub
End Class
