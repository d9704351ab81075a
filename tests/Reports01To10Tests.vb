''' <summary>Jobs R1 to R10 of JOBS.md, run as the host runs them.</summary>
Public Class Reports01To10Tests
    ''' <summary>Two HQs' sales: PUNE 10 x 10 in April, NASHIK 5 x 50 in May.</summary>
    Private Function SalesDb() As String
        Dim cs As String = NewSeededDb()
        Exec(cs,
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (1, 11, #04/10/2019#, 100)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (1, 1, 10, 10, 0)",
             "INSERT INTO sale (invno, pcode, invdate, total) VALUES (2, 13, #05/05/2019#, 250)",
             "INSERT INTO saledetail (invno, pno1, quantity, rate, discount) VALUES (2, 2, 5, 50, 0)")
        Return cs
    End Function

    <Fact>
    Public Sub R2_PastBudgetAnalysisOfHQtr_ShowsEachHQsSale()
        Dim w As ReportWindow = Run("PastBudgetingHeadQtr_mAIN", SalesDb(), Dates("01/04/2019", "31/05/2019"), Pick("1:SALE", "2:PUNE", "2:NASHIK"))
        Dim grid As String = GridText(w)
        Assert.StartsWith("Monthly Past Budget Analysis Of HQtr From : 01/04/19 To 31/05/19", w.Label3.Text)
        Assert.Contains("NASHIK|", grid)
        Assert.Contains("TOTAL SALE OF HQtr :|250.00|", grid)
        Assert.Contains("TOTAL SALE OF HQtr :|100.00|", grid)
        Assert.Equal(1, CType(LastResult, Collections.Specialized.ListDictionary)("1"))
    End Sub

    <Fact>
    Public Sub R2_CancelInTheDateDialog_EndsWithNoReport()
        Dim w As ReportWindow = Run("PastBudgetingHeadQtr_mAIN", SalesDb(), Cancel())
        Assert.Null(LastResult)
        Assert.Equal("", w.Label3.Text)
    End Sub
End Class
