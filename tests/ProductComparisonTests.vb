''' <summary>
''' The product comparison reports (jobs R11, R12, R13, R79, R98), run through their entries as the
''' host calls them, on two states, three areas, four head quarters and five parties.
''' </summary>
Public Class ProductComparisonTests
    ''' <summary>
    ''' This database has no salesman tree and no city. The detail lines carry free quantity and a
    ''' stored amount, and the credit line holds an amount instead of a rate.
    ''' </summary>
    Private Shared Function Db() As String
        Dim con As String = Harness.NewDb()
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
            "insert into party (pcode, pname, partydistrict) values (1, 'ALPHA MED', 1)",
            "insert into party (pcode, pname, partydistrict) values (2, 'BETA MED', 1)",
            "insert into party (pcode, pname, partydistrict) values (3, 'GAMMA MED', 2)",
            "insert into party (pcode, pname, partydistrict) values (4, 'DELTA MED', 3)",
            "insert into party (pcode, pname, partydistrict) values (5, 'EPSILON MED', 4)",
            "insert into product (pno1, pname, saleable) values (1, 'PARACIP', true)",
            "insert into product (pno1, pname, saleable) values (2, 'AMOXY', true)")
        ' ALPHA's invoice has 10 PARACIP with 2 free, amount 100, and 5 AMOXY at 20, amount 100
        ' with a discount of 10.
        Doc(con, "sale", 1, "04/10/2019", 1, "1, 10, 2, 10, 100, 0", "2, 5, 0, 20, 100, 10")
        Doc(con, "sale", 2, "04/12/2019", 3, "1, 7, 0, 10, 70, 0")
        Doc(con, "sale", 3, "04/14/2019", 4, "1, 3, 0, 10, 30, 0")
        Doc(con, "sale", 4, "04/16/2019", 5, "1, 6, 0, 10, 60, 0")
        Doc(con, "sale", 5, "05/05/2019", 1, "1, 2, 0, 10, 20, 0")
        ' BETA's transfer has 4 PARACIP with 1 free. Invoice number 1 is reused without clash
        ' because it goes into the transferout tables.
        Doc(con, "transferout", 1, "04/15/2019", 2, "1, 4, 1, 10, 40, 0")
        Harness.Exec(con,
            "insert into credit (creditno, creditdate, pcode) values (1, #04/20/2019#, 1)",
            "insert into creditdetail (creditno, pno1, quantity, amount, discount, status) values (1, 1, 1, 10, 0, 'F')")
        Return con
    End Function

    ''' <summary>An invoice of sale or transferout; each line is "pno1, quantity, free, rate, amount, discount".</summary>
    Private Shared Sub Doc(ByVal con As String, ByVal table As String, ByVal invno As Integer, ByVal day As String, ByVal pcode As Integer, ByVal ParamArray lines() As String)
        ' Only invno, invdate and pcode are written to the head, so the reports here work from the
        ' detail lines.
        Harness.Exec(con, "insert into " & table & " (invno, invdate, pcode) values (" & invno & ", #" & day & "#, " & pcode & ")")
        For Each l As String In lines
            Harness.Exec(con, "insert into " & table & "detail (invno, pno1, quantity, freequantity, rate, amount, discount) values (" & invno & ", " & l & ")")
        Next
    End Sub

    <Fact>
    Public Sub PartyReportComparesThePartiesOfTheChosenHeadQuarter()
        ' Sales and transfers with free quantity, less the credit note and 10 % off the amount.
        Dim w = Harness.Run("PartyProdCompReport_mAIN", Db(), Harness.Dates("01/04/2019", "30/04/2019"),
                            Harness.Pick("1:*", "2:PUNE HQ", "text=10", "check1"))
        Assert.Equal("Sales Report By Party Comparison From Head Qtr.", w.Text)
        ' ALPHA's PARACIP is 10 + 2 free − 1 credited = 11, and 100 × 0.9 = 90 − 10 credit = 80.
        ' BETA's is 4 + 1 free = 5, and 40 × 0.9 = 36.
        Assert.Equal({"1", "PARACIP", "11", "80.00", "5", "36.00"}, Harness.RowOf(w, "PARACIP"))
        ' ALPHA's total adds AMOXY's 5 and (100 − 10) × 0.9 = 81, giving 16 and 80 + 81 = 161.
        Assert.Equal({"", "Total :2", "16.0", "161.00", "5.0", "36.00"}, Harness.RowOf(w, "Total :2"))
        ' Column 4 heads BETA's pair, so ALPHA's quantity and amount sit in columns 2 and 3.
        Assert.Equal("BETA MED", CObj(w.MSHFlexGrid1).TextMatrix(0, 4))
    End Sub

    <Fact>
    Public Sub HeadQuarterReportTakesSalesOnlyAndTheChosenOptions()
        Dim w = Harness.Run("DistrictProdCompReport_mAIN", Db(), Harness.Dates("01/04/2019", "30/04/2019"),
                            Harness.Pick("1:SALE", "2:PUNE AREA", "3:SHOW AMOUNT COL", "3:LESS CREDIT NOTE"))
        ' With SALE only and no free quantity, PUNE HQ's PARACIP is ALPHA's 10 − 1 credited = 9,
        ' and 100 − 10 = 90. SATARA HQ's is GAMMA's 7.
        Assert.Equal({"1", "PARACIP", "9", "90.00", "7", "70.00"}, Harness.RowOf(w, "PARACIP"))
        ' PUNE HQ's total adds AMOXY's 5 and 100 − 10 = 90.
        Assert.Equal({"", "Total :2", "14.0", "180.00", "7.0", "70.00"}, Harness.RowOf(w, "Total :2"))
    End Sub

    <Fact>
    Public Sub HeadQuarterReportWithoutAmountsOrCreditsShowsQuantitiesOnly()
        ' SHOW AMOUNT COL comes ticked; it is unticked here.
        Dim answer As Action(Of Form) = Sub(f As Form)
                                            ' Row 2 of grid 3 is cleared by position before Pick
                                            ' runs, since Pick can only tick.
                                            CObj(f).MSHFlexGrid3.TextMatrix(2, 1) = "0"
                                            Harness.Pick("1:*", "2:PUNE AREA", "3:INCLUDE FREE QTY")(f)
                                        End Sub
        Dim w = Harness.Run("DistrictProdCompReport_mAIN", Db(), Harness.Dates("01/04/2019", "30/04/2019"), answer)
        Assert.Equal({"P NO", "PRODUCT NAME", "PUNE HQ", "SATARA HQ"}, Harness.RowOf(w, "P NO"))
        ' With every type and free quantity but no credit, PUNE HQ is 10 + 2 free + 4 + 1 free =
        ' 17.
        Assert.Equal({"1", "PARACIP", "17", "7"}, Harness.RowOf(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub AreaReportComparesTheAreasOfTheChosenState()
        Dim w = Harness.Run("AreaProdCompReport_mAIN", Db(), Harness.Dates("01/04/2019", "30/04/2019"), Harness.Pick("1:WEST"))
        Assert.Equal({"P NO", "PRODUCT NAME", "NASIK AREA", "AMT", "PUNE AREA", "AMT"}, Harness.RowOf(w, "P NO"))
        ' NASIK AREA's PARACIP is DELTA's 3 at 10.
        Assert.Equal({"1", "PARACIP", "3", "30.00", "20", "200.00"}, Harness.RowOf(w, "PARACIP"))
        Assert.Contains("WEST", w.Label3.Text)
    End Sub

    <Fact>
    Public Sub StateMonthlyComparisonAddsSalesAndTransfersMonthByMonth()
        Dim w = Harness.Run("CompProductWiseSaleReportState_Main", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:*", "2:WEST"))
        ' With every type in WEST, April is 10 + 7 + 3 + BETA's transfer of 4 = 24, and May is
        ' ALPHA's 2. AMOXY's 90.00 is 100 less the line's discount of 10.
        Assert.Equal({"1", "PARACIP", "24", "240.00", "2", "20.00"}, Harness.RowOf(w, "PARACIP"))
        Assert.Equal({"2", "AMOXY", "5", "90.00", "0", "0"}, Harness.RowOf(w, "AMOXY"))
        Assert.Equal("APR 2019", CObj(w.MSHFlexGrid1).TextMatrix(0, 2))
    End Sub

    <Fact>
    Public Sub AreaMonthlyComparisonReadsTheChosenInvoiceType()
        Dim w = Harness.Run("CompProductWiseSaleReportArea_Main", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:DISTRIBUTION", "2:PUNE AREA"))
        ' April is ALPHA's 10 + GAMMA's 7, and BETA's transfer of 4 is not counted.
        Assert.Equal({"1", "PARACIP", "17", "170.00", "2", "20.00"}, Harness.RowOf(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub AreaMonthlyComparisonMonthInFyearDetailRunsOverItsOwnPeriod()
        Dim con As String = Db()
        ' This row sets May's period to 11 April through 31 May.
        Harness.Exec(con, "insert into fyeardetail (month, fdate, todate) values (#05/01/2019#, #04/11/2019#, #05/31/2019#)")
        Dim w = Harness.Run("CompProductWiseSaleReportArea_Main", con, Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:DISTRIBUTION", "2:PUNE AREA"))
        ' April keeps 17. May now takes GAMMA's 7 from 12 April plus ALPHA's 2, giving 9 and
        ' 90.00. ALPHA's bill of 10 April falls before the new start.
        Assert.Equal({"1", "PARACIP", "17", "170.00", "9", "90.00"}, Harness.RowOf(w, "PARACIP"))
    End Sub

    <Fact>
    Public Sub AreaMonthlyComparisonG270218AddsTransfersWhenBothTypesAreTicked()
        Dim w = Harness.Run("CompProductWiseSaleReportArea_Main_G270218", Db(), Harness.Dates("01/04/2019", "31/05/2019"),
                            Harness.Pick("1:TRANSFEROUT", "2:PUNE AREA"))
        ' 21 is ALPHA's 10 + GAMMA's 7 + BETA's transfer of 4.
        Assert.Equal({"1", "PARACIP", "21", "210.00", "2", "20.00"}, Harness.RowOf(w, "PARACIP"))
    End Sub
End Class
