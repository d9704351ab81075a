Imports PmsMGTReportNet4

''' <summary>The shared calls U1 to U13 of JOBS.md, as the host and the reports use them.</summary>
Public Class SharedCallsTests
    ''' <summary>
    ''' Passes a fresh KeyPressEventArgs through the filter and returns KeyChar afterwards. The
    ''' assertions read a rejected key as vbNullChar. The filter's own return value is ignored.
    ''' </summary>
    Private Shared Function Typed(ByVal filter As Func(Of KeyPressEventArgs, Integer), ByVal key As Char) As Char
        Dim e As New KeyPressEventArgs(key)
        filter(e)
        Return e.KeyChar
    End Function

    <Fact>
    Public Sub U1_KeyFiltersLetThroughOnlyTheirCharacters()
        ' Digits pass KeyValidate but a minus does not. The Adj variant also lets the minus
        ' through but no letters. Creteria takes capitals only, and SpecialChar blocks the single
        ' quote but lets letters pass.
        Assert.Equal("5"c, Typed(AddressOf KeyValidate, "5"c))
        Assert.Equal(vbNullChar, Typed(AddressOf KeyValidate, "-"c))
        Assert.Equal("-"c, Typed(AddressOf KeyValidateOtherAdj, "-"c))
        Assert.Equal(vbNullChar, Typed(AddressOf KeyValidateOtherAdj, "a"c))
        Assert.Equal("A"c, Typed(AddressOf KeyValidateCreteria, "A"c))
        Assert.Equal(vbNullChar, Typed(AddressOf KeyValidateCreteria, "a"c))
        Assert.Equal(vbNullChar, Typed(AddressOf KeyValidateSpecialChar, "'"c))
        Assert.Equal("a"c, Typed(AddressOf KeyValidateSpecialChar, "a"c))
    End Sub

    <Fact>
    Public Sub U2_EnterSendsTabAndUpSendsShiftTab()
        Dim f As New Form, box As New TextBox
        Dim keys As New List(Of String)
        AddHandler box.KeyDown, Sub(s, e) keys.Add(e.Modifiers.ToString() & "+" & e.KeyCode.ToString())
        f.Controls.Add(box)
        f.Show()
        f.Activate()
        box.Focus()
        ' Keys go to the active window: wait until the window manager has made it so.
        For i As Integer = 1 To 150
            Application.DoEvents()
            If Form.ActiveForm Is f Then Exit For
            Threading.Thread.Sleep(20)
        Next
        ' Only Enter and Up are expected to reach the box: Enter as Tab, and Up as Shift with Tab.
        ' The typed letter and Down add nothing to the list.
        KeyF(New KeyPressEventArgs("a"c))
        Keyb(New KeyEventArgs(Windows.Forms.Keys.Down))
        KeyF(New KeyPressEventArgs(ChrW(13)))
        ' The key events are delivered only while messages are pumped, so the queue is drained
        ' before the next key is sent.
        For i As Integer = 1 To 30 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
        Keyb(New KeyEventArgs(Windows.Forms.Keys.Up))
        For i As Integer = 1 To 30 : Application.DoEvents() : Threading.Thread.Sleep(10) : Next
        f.Dispose()
        ' The releases of Shift log as None+ShiftKey, and their count can vary, so they are
        ' filtered out before comparing.
        Assert.Equal({"None+Tab", "Shift+ShiftKey", "Shift+Tab"}, keys.Where(Function(k) k <> "None+ShiftKey").ToArray())
    End Sub

    <Fact>
    Public Sub U3_APartlyTypedDateIsCompletedFromToday()
        ' Only the day is typed, so the month and year are filled from today's date in the same
        ' dd/MM/yyyy layout.
        Dim box As New MaskedTextBox With {.Mask = "##/##/####", .Text = "15"}
        Sk_Fulldate(box)
        Assert.Equal("15/" & Format(Date.Today, "MM/yyyy"), box.Text)
        Dim blank As New MaskedTextBox With {.Mask = "##/##/####"}
        Sk_Fulldate(blank)
        Assert.True(Sk_IsNullMskDate(blank))
    End Sub

    <Fact>
    Public Sub U4_APickComesBackIntoTheControlFromADialogCentredOverTheForm()
        Dim main As New Form With {.Width = 800, .Height = 600}
        Dim pick As New Form With {.Width = 200, .Height = 100, .StartPosition = FormStartPosition.Manual}
        Dim shownWith As String = Nothing
        AddHandler pick.Shown, Sub()
                                   shownWith = P_MasterStr
                                   P_MasterStr = "PUNE"
                                   pick.Close()
                               End Sub
        Dim box As New TextBox With {.Text = "PU"}
        ' The dialog sees the box's text in P_MasterStr when it opens. What it leaves there is
        ' written back into the box, and P_MasterStr is then cleared to "".
        SK_MasterForm(box, pick, main)
        Assert.Equal("PU", shownWith)
        Assert.Equal("PUNE", box.Text)
        Assert.Equal("", P_MasterStr)
        ' The dialog is centred over the form: ((800 - 200) / 2, (600 - 100) / 2) = (300, 250).
        Assert.Equal(New Drawing.Point(300, 250), pick.Location)
    End Sub

    <Fact>
    Public Sub U5_TextAfterAndBeforeTheLastSpace()
        ' Both split at the last space. With no space, each side comes back as "".
        Assert.Equal("12", RCutting("AB CD 12"))
        Assert.Equal("AB CD", LCutting("AB CD 12"))
        Assert.Equal("", RCutting("ABCD"))
        Assert.Equal("", LCutting("ABCD"))
    End Sub

    <Fact>
    Public Sub U6_MaskedDateAndTimeChecks()
        Dim cs As String = NewSeededDb()
        ' G_con is opened on the seeded database before the validators run, and the year check
        ' uses the company year set by the seed.
        G_con = New ADODB.Connection
        G_con.Open(cs)
        Dim box As New MaskedTextBox With {.Mask = "##/##/####"}
        Assert.True(Sk_IsNullMskDate(box))
        ' A blank box passes even with the year check on.
        Assert.True(Sk_MskDateValidate(box, 1))
        box.Text = "10/10/2019"
        Assert.False(Sk_IsNullMskDate(box))
        Assert.True(Sk_MskDateValidate(box, 1))
        box.Text = "10/10/2020"
        Dim outside As Boolean = True
        ' 10/10/2020 falls after the year end of 31/03/2020. With flag 1 the check fails and shows
        ' exactly one message, while flag 0 accepts the same date.
        Answering(Sub() outside = Sk_MskDateValidate(box, 1))
        Assert.False(outside)
        Assert.Single(Messages)
        Assert.True(Sk_MskDateValidate(box, 0))
        ' 31 February does not exist, so the check fails even with flag 0.
        box.Text = "31/02/2019"
        Dim bad As Boolean = True
        Answering(Sub() bad = Sk_MskDateValidate(box, 0))
        Assert.False(bad)
        Assert.Single(Messages)
        Dim time As New MaskedTextBox With {.Mask = "##:## >??", .Text = "1030AM"}
        Assert.True(Sk_MskTimeValidate(time))
        ' An hour of 99 is rejected.
        time.Text = "9930AM"
        Dim badTime As Boolean = True
        Answering(Sub() badTime = Sk_MskTimeValidate(time))
        Assert.False(badTime)
        G_con.Close()
    End Sub

    <Fact>
    Public Sub U7_DateDialogSetsTheDatesTakesTheCompanyYearForBlanksAndFiveOnCancel()
        Dim cs As String = NewSeededDb()
        Dim result As Object = Nothing
        ' The dialog takes dd/MM/yyyy and returns Nothing on OK. Blank dates take the company
        ' year, and Cancel returns 5.
        Answering(Sub() result = Sk_CallDateDialog(cs), Dates("05/06/2019", "20/07/2019"))
        Assert.Null(result)
        Assert.Equal(#6/5/2019#, cdt1)
        Assert.Equal(#7/20/2019#, cdt2)
        Answering(Sub() result = Sk_CallDateDialog(cs), Dates("", ""))
        Assert.Equal(#4/1/2019#, cdt1)
        Assert.Equal(#3/31/2020#, cdt2)
        Answering(Sub() result = Sk_CallDateDialog(cs), Cancel())
        Assert.Equal(5, result)
        G_con = New ADODB.Connection
        G_con.Open(cs)
        ' This variant reads the company year through G_con, which must be open. Only the blank To
        ' date is filled, with 31/03/2020.
        Answering(Sub() Sk_CallDateDialog_g28042018(), Dates("02/05/2019", ""))
        Assert.Equal(#5/2/2019#, cdt1)
        Assert.Equal(#3/31/2020#, cdt2)
        G_con.Close()
    End Sub

    <Fact>
    Public Sub U8_ProgressWindowRunsUntilClosedAndAClosedWindowMeansCancel()
        ' The returned id is a process id. The sleep gives the window time to start, and its
        ' status is False while it runs.
        Dim id As Integer = pmsSetProcess("Please Wait", "Sales")
        Threading.Thread.Sleep(1500)
        Assert.False(pmsProcessStatus(id))
        Dim window As Process = Process.GetProcessById(id)
        window.Kill()
        window.WaitForExit()
        ' The report polls under On Error Resume Next: True, or the error of a process already
        ' gone, both take its cancel branch.
        Dim cancelled As Boolean
        Try
            cancelled = pmsProcessStatus(id)
        Catch ex As ArgumentException
            cancelled = True
        End Try
        Assert.True(cancelled)
        ' pmsCloseProcess must end the window within 5 seconds.
        id = pmsSetProcess("Please Wait", "Stock")
        Threading.Thread.Sleep(1500)
        window = Process.GetProcessById(id)
        pmsCloseProcess(id)
        Assert.True(window.WaitForExit(5000))
    End Sub

    <Fact>
    Public Sub U9_UserLogRowsLandInTheUserLogDatabaseAndThroughGCon()
        Dim cs As String = NewSeededDb()
        ' Returns 1 when the row is written. The row lands in the database named pmsurdemo in
        ' place of pmsdemo.
        Assert.Equal(1, WriteUserlog("Sales Report", "From 01/04/19", cs, "ANITA"))
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT username, rtype, recno, udate FROM userlog", cs.Replace("pmsdemo", "pmsurdemo"), ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal(1, rs.RecordCount)
        Assert.Equal("ANITA|Sales Report|From 01/04/19", rs.Fields("username").Value & "|" & rs.Fields("rtype").Value & "|" & rs.Fields("recno").Value)
        ' A connection string that points nowhere yields 0.
        Assert.Equal(0, WriteUserlog("Sales Report", "x", cs.Replace("pmsdemo", "nosuch"), "ANITA"))
        G_con = New ADODB.Connection
        G_con.Open(cs)
        LoginOperator = "RAVI"
        ' This variant writes through the open G_con and takes the user name from LoginOperator.
        WriteUserlog_g18092019("Stock Report", "From 01/05/19")
        rs = New ADODB.Recordset
        rs.Open("SELECT username, rtype FROM userlog", G_con, ADODB.CursorTypeEnum.adOpenStatic)
        Assert.Equal("RAVI|Stock Report", rs.Fields("username").Value & "|" & rs.Fields("rtype").Value)
        G_con.Close()
    End Sub

    <Fact>
    Public Sub U10_NumbersShowTwoToSevenDecimals()
        ' The value is padded to two decimals, and longer values are rounded at the seventh:
        ' 1.23456789 becomes 1.2345679.
        Assert.Equal("3.00", DecimalUpto24Num(3))
        Assert.Equal("1.2345679", DecimalUpto24Num(1.23456789))
    End Sub

    <Fact>
    Public Sub U11_FirstAndLastDayOfTheMonth()
        Dim first, last As Date
        ' 2024 is a leap year, so February ends on the 29th.
        SK_ModGlobal.ReturnDate(#2/10/2024#, first, last)
        Assert.Equal(#2/1/2024#, first)
        Assert.Equal(#2/29/2024#, last)
        Dim reports As New PmsMGTReportNet4.PmsMGTReportNet4
        ' 1900 is a century year not divisible by 400, so it is not a leap year and February ends
        ' on the 28th.
        reports.ReturnDate(#2/10/1900#, first, last)
        Assert.Equal(#2/28/1900#, last)
        reports.ReturnDate(#11/3/2019#, first, last)
        Assert.Equal(#11/1/2019#, first)
        Assert.Equal(#11/30/2019#, last)
    End Sub

    ''' <summary>ALPHA MEDICALS: opening 1000 Dr, a bill of 500, a credit note of 100, a receipt of 300.</summary>
    Private Function LedgerDb() As String
        Dim cs As String = NewSeededDb()
        ' The May bill of 700 lies after 1 May, so the balance brought forward to that date leaves
        ' it out.
        Exec(cs,
             "UPDATE party SET dropening = 1000, cropening = 0 WHERE pcode = 11",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (1, 11, #04/10/2019#, 500, 500)",
             "INSERT INTO sale (invno, pcode, invdate, gross, total) VALUES (2, 11, #05/10/2019#, 700, 700)",
             "INSERT INTO credit (creditno, pcode, creditdate, gross, amount, postinginaccount) VALUES (1, 11, #04/15/2019#, 100, 100, true)",
             "INSERT INTO [money] (mno, mdate) VALUES (1, #04/20/2019#)",
             "INSERT INTO moneydetail (mno, pcode, cramount, dramount) VALUES (1, 11, 300, 0)")
        Return cs
    End Function

    <Fact>
    Public Sub U12_BalanceBroughtForwardToADate()
        Dim cs As String = LedgerDb()
        Dim con As New ADODB.Connection
        con.Open(cs)
        ' To 1 May the balance is 1000 + 500 - 100 - 300 = 1100. To 1 April only the opening 1000
        ' counts. An unknown party code gives 0.
        Assert.Equal(1100.0, CDbl(SK_ModGlobal.ReturnBalance(11, #5/1/2019#, con)))
        Assert.Equal(1000.0, CDbl(SK_ModGlobal.ReturnBalance(11, #4/1/2019#, con)))
        Assert.Equal(0.0, CDbl(SK_ModGlobal.ReturnBalance(99, #5/1/2019#, con)))
        Assert.Equal(1100.0, CDbl(New PmsMGTReportNet4.PmsMGTReportNet4().ReturnBalance(11, #5/1/2019#, con)))
        con.Close()
    End Sub

    <Fact>
    Public Sub U12_AdjustmentAccountTakesDebitNotesAndPurchaseAdjustmentsBoth()
        Dim cs As String = NewSeededDb()
        Exec(cs,
             "INSERT INTO party (pcode, pname, accounttype, dropening, cropening) VALUES (6, 'ADJUSTMENTS', 6, 0, 0)",
             "INSERT INTO debit (pcode, creditdate, amount, lessdiscount, postinginaccount) VALUES (11, #04/10/2019#, 100, 0, true)",
             "INSERT INTO purchase (pcode, sdate, otheradj) VALUES (12, #04/12/2019#, -50)")
        Dim con As New ADODB.Connection
        con.Open(cs)
        ' The adjustment account (type 6) takes in both entries: the debit note of 100 and the
        ' purchase adjustment of -50 together give -150. Both entry points must agree.
        Assert.Equal(-150.0, CDbl(SK_ModGlobal.ReturnBalance(6, #5/1/2019#, con)))
        Assert.Equal(-150.0, CDbl(New PmsMGTReportNet4.PmsMGTReportNet4().ReturnBalance(6, #5/1/2019#, con)))
        con.Close()
    End Sub

    <Fact>
    Public Sub U13_RatioRowAndTotalRow()
        Dim g As New AxMSHierarchicalFlexGridLib.AxMSHFlexGrid With {.Rows = 3, .Cols = 16}
        Dim reports As New PmsMGTReportNet4.PmsMGTReportNet4
        ' The fourth to eleventh arguments are 2000, 1800, 1500, 150, 75, 30 and 1200. The
        ' percentages are taken on the 1500: 150 gives 10.00, 75 gives 5.00, 30 gives 2.00 and
        ' 1200 gives 80.00.
        reports.Sk_FillGridForRatioanalysis(g, 1, 0, 2000, 1800, 1500, 150, 75, 30, 1200)
        Assert.Equal("2000.00|1800.00|1500.00|75.00|150.00|10.00|75.00|5.00|30.00|2.00|1200.00|80.00",
                     String.Join("|", Enumerable.Range(1, 12).Select(Function(c) g.TextMatrix(1, c))))
        ' With flag 1, 2000.6 shows as 2001 with no decimals, and zeros show as "0". With a base
        ' of 0, the percentage columns read 0.00 instead of failing.
        reports.Sk_FillGridForRatioanalysis(g, 2, 1, 2000.6, 0, 0, 0, 0, 0, 0)
        Assert.Equal("2001|0|0|0.00", String.Join("|", Enumerable.Range(1, 4).Select(Function(c) g.TextMatrix(2, c))))
        Assert.Equal("0.00", g.TextMatrix(2, 13))
        g.TextMatrix(2, 4) = "keep"
        ' The total row rewrites its amounts to two decimals but leaves column 4 untouched, as the
        ' "keep" marker shows.
        reports.Sk_TotalForRatioanalysis(g, 2, 0, 4000, 3600, 3000, 300, 150, 60, 2400)
        Assert.Equal("4000.00|3600.00|3000.00|keep|300.00", String.Join("|", Enumerable.Range(1, 5).Select(Function(c) g.TextMatrix(2, c))))
    End Sub
End Class
