''' <summary>Jobs R14, R16 and R17 of JOBS.md, run as the host runs them, on Reports01To10Tests' data.</summary>
Public Class Reports11To17Tests
    ''' <summary>
    ''' TradeDb, Row and Untick hand straight on to Reports01To10Tests, so these jobs read their
    ''' grids and answer their selection dialogs the same way the earlier jobs do.
    ''' </summary>
    Private Function TradeDb() As String
        Return New Reports01To10Tests().TradeDb()
    End Function

    ''' <summary>
    ''' The asserts expect the row that holds the given text, with its cells joined by "|".
    ''' </summary>
    Private Function Row(ByVal w As ReportWindow, ByVal text As String) As String
        Return Reports01To10Tests.Row(w, text)
    End Function

    ''' <summary>
    ''' The ParamArray lets a test list its picks inline; they pass on unchanged as one array.
    ''' </summary>
    Private Function Untick(ByVal ParamArray picks() As String) As Action(Of Form)
        Return Reports01To10Tests.Untick(picks)
    End Function

    <Fact>
    Public Sub R14_StateComparison_ShowsEachStatesQuantityAndAmount()
        ' Pick() with no names adds no ticks, so the dialog closes with its preset choices.
        Dim w As ReportWindow = Run("StateProdCompReport_mAING_270218", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Assert.Equal("Comparison Of States From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Equal("P NO|PRODUCT NAME|MAHARASHTRA|AMT|GUJARAT|AMT", Row(w, "P NO"))
        Assert.Equal("1|PARACIP|13|130.00|0|0", Row(w, "PARACIP"))
        ' 18.0 and 380.00 are the MAHARASHTRA quantity and amount summed over the 3 products;
        ' GUJARAT adds up to 4.0 and 80.00.
        Assert.Equal("|Total :3|18.0|380.00|4.0|80.00", Row(w, "Total :3"))
    End Sub

    <Fact>
    Public Sub R14_270218_CalledWithTheEntrysValues_ShowsTheGivenState()
        Dim w As New ReportWindow
        w.Show()
        ' Called straight, the dates come as month-first strings beside Date values, and state "2"
        ' gives a single GUJARAT column with the heading's dates in full dd/MM/yyyy.
        Call New PmsMGTReportNet4.PmsMGTReportNet4().StateProdCompReport_270218(w, "2", TradeDb(), "04/01/2019", "05/31/2019", #4/1/2019#, #5/31/2019#, "ADMIN")
        Assert.Equal("Comparison Of States, From 01/04/2019 To 31/05/2019", w.Label3.Text)
        Assert.Equal("Product No.|Product Name|GUJARAT|Amount", Row(w, "Product No."))
        Assert.Equal("3|VITAMAX|4|80.00", Row(w, "VITAMAX"))
        Assert.Equal("Total|3|4.0|80.00", Row(w, "Total"))
    End Sub

    <Fact>
    Public Sub R16_SalesAnalysisForAllArea_ShowsEachAreasSaleAndCollection()
        Dim w As ReportWindow = Run("SalesAnalysisAllArea_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE"))
        Assert.Equal("Sales Analysis For All Area From : 01/04/19 To 31/05/19", w.Label3.Text)
        ' The last column is the sale less the collection: 350 − 60 = 290.
        Assert.Equal("WEST MH|350.00|350.00|0.00|60.00|290.00", Row(w, "WEST MH"))
        ' Only the leading cells are fixed, so StartsWith leaves the trailing column free.
        Assert.StartsWith("Total-2|430.00|430.00|0.00|60.00|", Row(w, "Total-2"))
    End Sub

    <Fact>
    Public Sub R16_InvoiceType_TransferOutAloneOrBothSwitchTheSums()
        ' With transfer-out alone the sum drops to 30, while the collection of 60 and the 290
        ' beside it stay as they were.
        Dim w As ReportWindow = Run("SalesAnalysisAllArea_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Untick("1:TRANSEROUT"))
        Assert.Equal("WEST MH|30.00|30.00|0.00|60.00|290.00", Row(w, "WEST MH"))
        ' With both types the sum is 350 sale + 30 transfer = 380.
        w = Run("SalesAnalysisAllArea_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:TRANSEROUT"))
        Assert.Equal("WEST MH|380.00|380.00|0.00|60.00|290.00", Row(w, "WEST MH"))
    End Sub

    <Fact>
    Public Sub R17_SalesAnalysisForAllParty_ShowsPartiesWithSalesByAreaAndHQ()
        ' With check1 left unticked, only parties with a sale are listed, so BETA PHARMA appears
        ' nowhere in the grid.
        Dim w As ReportWindow = Run("SalesAnalysisAllParty_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick())
        Dim grid As String = GridText(w)
        Assert.Equal("Sales Analysis For All Party From 01/04/2019 To 31/05/2019", w.Label3.Text)
        Assert.Equal("ALPHA MEDICALS, PUNE|0.00|0.00|100.00|100.00|100.00|0.00|100.00|0.00|60.00|40.00", Row(w, "ALPHA MEDICALS, PUNE"))
        Assert.StartsWith("Total (A)|0.00|0.00|350.00|350.00|", Row(w, "Total (A)"))
        Assert.DoesNotContain("BETA PHARMA", grid)
    End Sub

    <Fact>
    Public Sub R17_AllTheParty_ListsPartiesWithoutASaleToo()
        ' Ticking check1 brings in parties without a sale, so BETA PHARMA gets a row.
        Dim w As ReportWindow = Run("SalesAnalysisAllParty_mAIN", TradeDb(), Dates("01/04/2019", "31/05/2019"), Pick("check1"))
        Assert.StartsWith("BETA PHARMA, PUNE|0.00|0.00|30.00|30.00|", Row(w, "BETA PHARMA, PUNE"))
        ' The stack record keeps the less figure and the all-party flag in the report's argument order.
        Dim rec As Object(,) = CType(LastResult, Collections.Specialized.ListDictionary)("2")
        ' Row 1, columns 7 and 8 must read 0 and 1: no less figure, with the all-party flag set.
        Assert.Equal("0|1", rec(1, 7) & "|" & rec(1, 8))
    End Sub

    <Fact>
    Public Sub R17_OpeningStock_IsTheMonthBeforesCountAndFeedsTheSecondarySale()
        Dim cs As String = TradeDb()
        ' Two counts are made for party 11, one at the end of March (before the range) and one at
        ' the end of April.
        Exec(cs, "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (1, 11, #03/31/2019#, 25)",
             "INSERT INTO inventory (inventoryno, pcode, dateofinventory, amount) VALUES (2, 11, #04/30/2019#, 20)")
        ' Pick() again, so the April count of 20 is the only change from the plain R17 row.
        Dim w As ReportWindow = Run("SalesAnalysisAllParty_mAIN", cs, Dates("01/04/2019", "31/05/2019"), Pick())
        ' 25 counted in March, 100 sold, 20 counted in April: 105 sold on.
        Assert.Equal("ALPHA MEDICALS, PUNE|0.00|25.00|100.00|100.00|100.00|20.00|105.00|0.00|60.00|40.00", Row(w, "ALPHA MEDICALS, PUNE"))
    End Sub
End Class
