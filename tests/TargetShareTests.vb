''' <summary>
''' The target, share and performance reports (jobs R40, R70, R83, R96, R99, R114, R115), run through
''' their entries as the host calls them, on two areas, three head quarters, two MSRs, three parties
''' and two products, April and May 2019.
''' </summary>
Public Class TargetShareTests
    Private Shared Function Db() As String
        Dim con As String = Harness.NewDb()
        ' ALPHA MED's share is split 60/40 between AMIT and BALA, and GAMMA MED's share goes
        ' wholly to BALA. The April credit takes back 2 PARACIP worth 20. The msrtomsr row moves
        ' 25 of sale from BALA to AMIT on 10 May.
        Harness.Exec(con,
            "insert into company (yearfrom, yearto, prefix) values (#04/01/2019#, #03/31/2020#, 'A')",
            "insert into area (areano, areaname) values (1, 'PUNE AREA')",
            "insert into area (areano, areaname) values (2, 'NASIK AREA')",
            "insert into district (districtno, districtname, areano) values (1, 'PUNE HQ', 1)",
            "insert into district (districtno, districtname, areano) values (2, 'SATARA HQ', 1)",
            "insert into district (districtno, districtname, areano) values (3, 'NASIK HQ', 2)",
            "insert into asm (asmno, asmname) values (1, 'RAVI ASM')",
            "insert into msr (msrno, msrname, asmno) values (1, 'AMIT', 1)",
            "insert into msr (msrno, msrname, asmno) values (2, 'BALA', 1)",
            "insert into party (pcode, pname, partydistrict, msrno) values (1, 'ALPHA MED', 1, 1)",
            "insert into party (pcode, pname, partydistrict, msrno) values (2, 'BETA MED', 2, 2)",
            "insert into party (pcode, pname, partydistrict, msrno) values (3, 'GAMMA MED', 3, 2)",
            "insert into product (pno1, pname, groupname, salerate, purchaserate) values (1, 'PARACIP', 'TABLETS', 12, 8)",
            "insert into product (pno1, pname, groupname, salerate, purchaserate) values (2, 'AMOXY', 'CAPSULES', 25, 15)",
            "insert into credit (creditno, creditdate, pcode) values (1, #04/20/2019#, 1)",
            "insert into creditdetail (creditno, pno1, quantity, amount, discount, status) values (1, 1, 2, 20, 0, 'F')",
            "insert into partysharedetail (sno, sdate, partycode, msrno, msrper) values (1, #04/01/2019#, 1, 1, 60)",
            "insert into partysharedetail (sno, sdate, partycode, msrno, msrper) values (1, #04/01/2019#, 1, 2, 40)",
            "insert into partysharedetail (sno, sdate, partycode, msrno, msrper) values (2, #04/01/2019#, 3, 2, 100)",
            "insert into msrtomsr (sno, sdate, frommsrno, tomsrno, saleamt, creditamt) values (1, #05/10/2019#, 2, 1, 25, 0)")
        ' Targets: "targetno, districtno, msrno, month" then "pno, quantity, rate" a line.
        Doc(con, "insert into target (targetno, districtno, msrno, targetmonth) values (1, 1, 1, #04/01/2019#)", "targetdetail (targetno, pno, quantity, rate)", "1, 10, 10", "2, 4, 20")
        ' The SATARA HQ target for BALA is 20 at 10, which is 200 in April. Added to PUNE HQ's 180
        ' + 60, the two Pune-area head quarters come to 440.
        Doc(con, "insert into target (targetno, districtno, msrno, targetmonth) values (2, 2, 2, #04/01/2019#)", "targetdetail (targetno, pno, quantity, rate)", "1, 20, 10")
        ' The NASIK HQ target is 5 AMOXY at 20, which is 100, and it falls in May only.
        Doc(con, "insert into target (targetno, districtno, msrno, targetmonth) values (3, 3, 2, #05/01/2019#)", "targetdetail (targetno, pno, quantity, rate)", "2, 5, 20")
        Doc(con, "insert into target (targetno, districtno, msrno, targetmonth) values (4, 1, 1, #05/01/2019#)", "targetdetail (targetno, pno, quantity, rate)", "1, 6, 10")
        ' Invoices: "pno1, quantity, rate, discount" a line.
        Doc(con, "insert into sale (invno, invdate, pcode) values (1, #04/10/2019#, 1)", "saledetail (invno, pno1, quantity, rate, discount)", "1, 12, 10, 0", "2, 2, 20, 5")
        ' Invoice 2 at BETA MED (SATARA, BALA) is 15 at 10, which is 150.
        Doc(con, "insert into sale (invno, invdate, pcode) values (2, #04/12/2019#, 2)", "saledetail (invno, pno1, quantity, rate, discount)", "1, 15, 10, 0")
        ' Invoice 3 at GAMMA MED (NASIK, BALA) is 6 at 20, which is 120, in May.
        Doc(con, "insert into sale (invno, invdate, pcode) values (3, #05/06/2019#, 3)", "saledetail (invno, pno1, quantity, rate, discount)", "2, 6, 20, 0")
        Doc(con, "insert into sale (invno, invdate, pcode) values (4, #05/20/2019#, 1)", "saledetail (invno, pno1, quantity, rate, discount)", "1, 5, 10, 0")
        ' The transfer out of 3 PARACIP at BETA MED counts as 30 at invoice rate, or 36 at sale
        ' rate. Some reports add it to sales and the area report leaves it out.
        Doc(con, "insert into transferout (invno, invdate, pcode) values (1, #04/15/2019#, 2)", "transferoutdetail (invno, pno1, quantity, rate, discount)", "1, 3, 10, 0")
        ' Stock counted at ALPHA MED: "pno, quantity, rate".
        Doc(con, "insert into inventory (inventoryno, dateofinventory, pcode) values (1, #03/31/2019#, 1)", "inventorydetail (inventoryno, pno, quantity, rate)", "1, 2, 10")
        ' ALPHA MED's counts are 2 before the year, 4 at the end of April and 3 at the end of May.
        ' They feed the stock and outflow columns of the achievement tests.
        Doc(con, "insert into inventory (inventoryno, dateofinventory, pcode) values (2, #04/30/2019#, 1)", "inventorydetail (inventoryno, pno, quantity, rate)", "1, 4, 10")
        Doc(con, "insert into inventory (inventoryno, dateofinventory, pcode) values (3, #05/31/2019#, 1)", "inventorydetail (inventoryno, pno, quantity, rate)", "1, 3, 10")
        ' Each test calls Db to get its own data.
        Return con
    End Function

    ''' <summary>A head row, then its detail rows: each line the values after the head's number.</summary>
    Private Shared Sub Doc(ByVal con As String, ByVal head As String, ByVal detail As String, ByVal ParamArray lines() As String)
        Harness.Exec(con, head)
        ' The number is the first value in the head's second bracket. For "... values (1, 1, 1,
        ' #04/01/2019#)", splitting at "(" gives "1, 1, 1, #04/01/2019#)" at index 2, and its
        ' first comma piece is "1". So a head may have no "(" before its column list.
        Dim no As String = head.Split("("c)(2).Split(","c)(0)
        For Each l As String In lines
            ' The head's number goes in front of each detail line, so "1, 10, 10" under target 1
            ' is inserted as values (1, 1, 10, 10).
            Harness.Exec(con, "insert into " & detail & " values (" & no & ", " & l & ")")
        Next
    End Sub

    <Fact>
    Public Sub HeadQuarterSaleVsTargetValuesAtTheChosenRate()
        ' The dates are day/month/year, and only PUNE HQ and SATARA HQ are picked.
        Dim w = Harness.Run("SK_SalevsTargetHQRWise_MAIN", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:*", "2:PUNE HQ", "2:SATARA HQ", "4:SALE RATE"))
        ' PUNE HQ: (12 + 5) * 12 + 2 * 25 = 254 sold, 2 * 12 = 24 credited, against 180 + 60.
        Assert.Equal({"PUNE HQ", "240.00", "254.00", "24.00", "230.00", "-10.00", "95.83"}, Harness.RowOf(w, "PUNE HQ"))
        ' SATARA adds a target of 200 and sales of 180 + 36, the transfer counted at sale rate 12.
        ' That gives 470 sold and 446 net, and 446 / 440 = 101.36%.
        Assert.Equal({"G TOTAL :", "440.00", "470.00", "24.00", "446.00", "6.00", "101.36"}, Harness.RowOf(w, "G TOTAL :"))
        ' The period label is shown as day/month/two-digit year.
        Assert.Contains("01/04/19 To 31/05/19", w.Label3.Text)
    End Sub

    <Fact>
    Public Sub AreaSaleVsTargetTakesSalesOnly()
        ' Sales here are invoice amounts less discount: invoice 1 is 12 * 10 + 2 * 20 - 5 = 155.
        Dim w = Harness.Run("SK_AreaWiseSalevsTarget_MAIN", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:DISTRIBUTION", "2:PUNE AREA", "2:NASIK AREA"))
        ' PUNE AREA: 155 + 150 + 50 sold without the 30 transferred, 20 credited, against 440.
        Assert.Equal({"PUNE AREA", "440.00", "355.00", "20.00", "335.00", "-105.00", "76.14"}, Harness.RowOf(w, "PUNE AREA"))
        ' NASIK AREA adds a target of 100 and a sale of 120, so 455 net against 540 is 84.26%.
        Assert.Equal({"G TOTAL :", "540.00", "475.00", "20.00", "455.00", "-85.00", "84.26"}, Harness.RowOf(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub HeadQuarterPerformanceBreaksEachHeadQuarterIntoMonths()
        Dim w = Harness.Run("SK_HQRPerformanceReport_MAIN", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:SALE", "2:PUNE HQ", "2:NASIK HQ"))
        ' NASIK HQ comes first by name; it has May's target and sale only.
        Assert.Equal({"TOTAL :", "100.00", "120.00", "0.00", "120.00", "20.00", "120.00"}, Harness.RowOf(w, "TOTAL :"))
        ' GridText joins cells with "|" and rows with line feeds. PUNE HQ's April is 135 net
        ' against 180, which is 75%, and May is 50 against 60, which is 83.33%.
        Assert.Contains("PUNE HQ|||||||" & vbLf & "Apr 19|180.00|155.00|20.00|135.00|-45.00|75.00|" & vbLf & "May 19|60.00|50.00|0.00|50.00|-10.00|83.33|" & vbLf &
                        "TOTAL :|240.00|205.00|20.00|185.00|-55.00|77.08|", Harness.GridText(w))
        ' The grand total adds the two head quarters' totals: 305 / 340 = 89.71%.
        Assert.Equal({"GRAND TOTAL :", "340.00", "325.00", "20.00", "305.00", "-35.00", "89.71"}, Harness.RowOf(w, "GRAND TOTAL :"))
    End Sub

    <Fact>
    Public Sub MsrAnalysisGivesMonthsAndConvertsSalesBetweenMsrs()
        ' Only AMIT and BALA are picked, with monthly breakup, ASM name and MSR-to-MSR conversion
        ' switched on.
        Dim w = Harness.Run("Sk_MSRTgtSaleAnalysis_100210_Main", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:*", "2:AMIT", "2:BALA", "4:WITH MONTHLY BREAKUP", "4:PRINT ASM NAME", "4:USE MSR-TO-MSR CONVERSION"))
        ' BALA hands 25 of May's sale to AMIT.
        Dim g As String = Harness.GridText(w)
        ' AMIT's May is his own 50 plus BALA's 25, which is 75 against 60, or 125%. The ASM line
        ' follows the MSR line.
        Assert.Contains("AMIT|||||||" & vbLf & "AS : RAVI ASM|||||||" & vbLf & "Apr 19|180.00|155.00|20.00|135.00|-45.00|75.00|" & vbLf &
                        "May 19|60.00|75.00|0.00|75.00|15.00|125.00|" & vbLf & "MSR TOTAL|240.00|230.00|20.00|210.00|-30.00|87.50|", g)
        ' This is BALA's May: 120 less the 25 handed over, which is 95 against 100.
        Assert.Contains("May 19|100.00|95.00|0.00|95.00|-5.00|95.00|", g)
        ' Sales are 155 + 75 for AMIT and 180 + 95 for BALA. BALA's April counts the 30 transfer
        ' at invoice rate. That gives 505 in all, and 485 / 540 = 89.81%.
        Assert.Equal({"G TOTAL :", "540.00", "505.00", "20.00", "485.00", "-55.00", "89.81"}, Harness.RowOf(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub MsrTargetAchievementFillsPeriodAndCumulativeColumns()
        ' The achievement percentages are on quantities. Cumulative sales are 19 - 2 = 17 against
        ' a target of 20, or 85%, and worth 205 - 20 = 185. Cumulative outflow is 2 + 17 - 3 = 16,
        ' which is 80% and worth 20 + 185 - 30 = 175. Closing stock 3 against May's outflow of 6
        ' gives 50.00.
        Dim w = Harness.Run("SK_MSRWiseSalevsTarget_100210_Main", Db(), Harness.Dates("01/05/2019", "31/05/2019"),
                            Harness.Pick("1:*", "2:AMIT"))
        ' May: target 6, sold 5, stock 4 before and 3 after, so 6 went out; from April 2 credited,
        ' 19 sold and 2 in stock before the year began.
        Assert.Equal({"AMIT", "6", "60.00", "5", "50.00", "6", "60.00", "0", "0.00", "5", "50.00", "83.33", "6", "60.00", "100.00", "3", "50.00",
                      "20", "240.00", "17", "185.00", "85.00", "16", "175.00", "80.00", "0.00", "11.11"}, Harness.RowOf(w, "AMIT"))
    End Sub

    ''' <summary>A window whose grid is the plain control, as the _210318 helper takes it.</summary>
    Public Class PlainGridWindow
        Inherits Form
        ''' <summary>
        ''' These fields carry the names the report writes to, MSHFlexGrid1 and Label3, without the
        ''' window type the other tests use.
        ''' </summary>
        Public MSHFlexGrid1 As New MSHierarchicalFlexGridLib.MSHFlexGrid
        Public Label3 As New Label
    End Class

    <Fact>
    Public Sub MsrTargetAchievementFillsAPlainGridThroughTheLaterHelper()
        ' Closing stock 5 and nothing else: Sk_FillGridForSaleVsTarget would divide by the zero balance, Sk_FillGridForSaleVsTarget_210318 shows 0.
        Dim con As String = Db()
        ' Removing every count leaves no opening stock, so May's outflow is 0 + 5 - 5 = 0.
        Harness.Exec(con, "delete from inventorydetail", "insert into inventorydetail (inventoryno, pno, quantity, rate) values (3, 1, 5, 10)")
        Dim w As New PlainGridWindow
        Dim report As New PmsMGTReportNet4.PmsMGTReportNet4
        ' May is passed both as Date values and as month/day/year strings. The MSR list is a
        ' quoted SQL literal, and the rate is given as a column expression.
        report.SK_MSRWiseSalevsTarget_100210(w, con, #5/1/2019#, #5/31/2019#, "05/01/2019", "05/31/2019", "", "04/01/2019", "04/30/2019", "05/01/2019", 1, 0,
                                             0, 0, 0, 0, 0, 0, 0, 0, 1, "PRODUCT.SALERATE", "'AMIT'", 0, "ADMIN")
        Assert.Equal("AMIT", w.MSHFlexGrid1.get_TextMatrix(1, 0))
        ' Columns 12, 15 and 16 are the outflow, the closing stock and closing stock as a share of
        ' outflow. The share shows 0.00 when the outflow is 0.
        Assert.Equal({"0", "5", "0.00"}, {w.MSHFlexGrid1.get_TextMatrix(1, 12), w.MSHFlexGrid1.get_TextMatrix(1, 15), w.MSHFlexGrid1.get_TextMatrix(1, 16)})
    End Sub

    <Fact>
    Public Sub ProjectionValuesTheTargetsOfEachGroupAtTheChosenRate()
        ' Each target quantity is valued at the product's sale rate rather than at the target
        ' line's rate.
        Dim w = Harness.Run("Sk_PROJECTIONREPORT_100210_Main", Db(), Harness.Dates("01/04/2019", "31/05/2019"), Harness.Pick("1:*", "2:SALE RATE"))
        ' The header row is found by its "RATE" cell.
        Assert.Equal({"GROUP / PRODUCT", "RATE", "APR 19(Q)", "AMT", "MAY 19(Q)", "AMT", "TOTAL(Q)", "AMT"}, Harness.RowOf(w, "RATE"))
        ' April's 30 is target 1's 10 plus target 2's 20, at 12 that is 360, and May's 6 comes to
        ' 72.
        Assert.Equal({"PARACIP", "12.00", "30", "360.00", "6", "72.00", "36", "432.00"}, Harness.RowOf(w, "PARACIP"))
        ' AMOXY adds 4 at 25, which is 100, in April and 5 at 25, which is 125, in May, giving 460
        ' and 197.
        Assert.Equal({"G TOTAL :", "", "34", "460.00", "11", "197.00", "45", "657.00"}, Harness.RowOf(w, "G TOTAL :"))
    End Sub

    <Fact>
    Public Sub ShareReportListsTheSharesUnderEachHeadQuarter()
        Dim w = Harness.Run("SK_MSRShareReport_Main", Db(), Harness.Dates("01/04/2019", "30/04/2019"), Harness.Pick())
        ' April's shares are grouped under the head quarter of the party.
        Assert.Contains("|PUNE HQ||||" & vbLf & "1|ALPHA MED   1|AMIT    1|60|Apr. 2019|" & vbLf & "1|ALPHA MED   1|BALA    2|40|Apr. 2019|", Harness.GridText(w))
        ' The total of 3 matches the three share lines in the data.
        Assert.Equal({"", "TOTAL", "3", "", ""}, Harness.RowOf(w, "TOTAL"))
    End Sub
End Class
