' Computes a party's ledger balance as at a given date, and separately starts the Sales Analysis
' For All Head Quarter report by settling a date range and a selection before passing control on.
' ReturnBalance starts from the party's opening debit minus credit. It adds debit-side totals and
' subtracts credit-side totals from sales, transfers, notes, purchases and five voucher-style
' detail tables, all dated from the company's year start to the day before the requested date. The
' report procedure does not call ReturnBalance. It records its parameters on the caller's
' DispRecord stack before calling SalesAnalysisAllHeadQtr_G140318. Both routines run under On
' Error Resume Next, so a failing statement is skipped instead of raising.
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' The return type is undeclared, so the result is an Object. It holds Nothing when no party
    ''' matches acc, and otherwise a Double where positive means a net debit balance. Every query
    ''' runs on Con1; the constring argument is not used here.
    ''' </summary>
    Function ReturnBalance(ByVal acc As Integer, ByVal cdtt As Date, Optional ByVal Con1 As ADODB.Connection = Nothing, Optional ByVal constring As String = "")
        On Error Resume Next
        Dim err As New clsPmsErrorLog
        Dim cdt1 As Date, cdt2 As Date, Trialbal As Double, Trialbaldr As Double, Trialbalcr As Double
        Dim cmd As String, cmd1 As String, cmd2 As String, cmd3 As String, cmd4 As String, purrets1 As String
        Dim accountype As Integer
        Dim puraccrs As New ADODB.Recordset
        Dim frdate As String, ptdate As String
        Dim Trialbal5 As Double, tot1 As Double, asret1111 As Double, asret11 As Double, puractot111 As Double, asret1112 As Double, asret1 As Double, asret111 As Double
        Dim stock As Double, MfReceDramt1 As Double, billtot11 As Double, asret As Double, MfReceDramt As Double
        Dim Totalrs As New ADODB.Recordset

        Trialbal5 = 0.0
        Trialbal = 0.0
        Trialbaldr = 0.0
        Trialbalcr = 0.0
        tot1 = 0.0
        billtot11 = 0.0
        stock = 0.0

        Dim transferinrs As ADODB.Recordset, debitrs As ADODB.Recordset, creditrs As ADODB.Recordset, salesrs As ADODB.Recordset, transferoutrs As ADODB.Recordset
        Dim purteers As New ADODB.Recordset

        cmd = "select * from party where pcode =" & acc & ""
        purteers.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
        ' An unknown party code ends the function before any other query, leaving the result as
        ' Nothing.
        If purteers.RecordCount = 0 Then purteers.Close() : Exit Function

        accountype = purteers.Fields("accounttype").Value

        ' The range ends one day before cdtt, so the result is the opening balance on cdtt. For
        ' example, a year start of 1 April and cdtt of 10 April sums documents dated 1 to 9 April.
        cdt2 = DateAdd("d", -1, cdtt)
        Dim rs As New ADODB.Recordset
        cmd = "SELECT yearfrom, yearto,prefix From company"
        rs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
        cdt1 = rs.Fields("yearfrom").Value
        rs.Close()
        ' The opening balance is taken as debit minus credit. For example, dropening 1000 and
        ' cropening 200 give 800, which is the starting point for every later addition.
        stock = purteers.Fields("dropening").Value - purteers.Fields("cropening").Value

        ' The dates are formatted month-first because they are placed between # delimiters in the
        ' SQL date literals below.
        frdate = Format(cdt1, "MM/dd/yyyy")
        ptdate = Format(cdt2, "MM/dd/yyyy")

        ' Party code 4 also takes the value of opening product stock, computed as (quantity + free
        ' quantity) × purchase rate. It is rounded to two decimals before being added.
        If acc = 4 Then
            Dim _rs As New ADODB.Recordset
            cmd = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            _rs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
            If IsNumeric(_rs.Fields("ss2").Value) Then
                stock = stock + (Format((_rs.Fields("ss2").Value), "#########0.00"))
            End If
            _rs.Close()
        End If

        ' When cdtt is on or before the year start, there is no transaction period to sum, so only
        ' the opening figure (plus stock for code 4) is returned.
        If cdt1 >= cdtt Then
            tot1 = stock
            ReturnBalance = tot1
            purteers.Close()
            Exit Function
        End If

        ' Only account types 1 and 2 get document totals by party. Sales, posted transfers out and
        ' posted debit notes go to billtot11, and purchases, posted transfers in and posted credit
        ' notes go to puractot111.
        If purteers.Fields("accounttype").Value = 1 Or purteers.Fields("accounttype").Value = 2 Then

            cmd = "select sum(sale.gross) as billtot from sale where invdate between # " & frdate & "# and # " & ptdate & "#  and pcode = " & LTrim(Str(acc)) & ""
            cmd1 = "select sum(transferout.gross) as billtot from transferout where invdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)) & ""
            cmd2 = "select sum(debit.gross) as billtot from debit where creditdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)) & ""

            ' UNION ALL keeps one SUM row per source table, even when two sums are equal, so the
            ' loop below can add each table's total. A table with no matching rows yields a NULL
            ' row, which is skipped.
            cmd = cmd & " UNION all " & cmd1 & " UNION all " & cmd2

            Totalrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)

            If Totalrs.RecordCount > 0 Then
                Totalrs.MoveFirst()

                Do While Not Totalrs.EOF

                    If IsDBNull(Totalrs.Fields("billtot").Value) Then
                        billtot11 = billtot11 + 0.0
                    Else
                        ' Format rounds each sum to two decimals and returns text, which is then
                        ' converted implicitly when added to the Double accumulator.
                        billtot11 = billtot11 + Format(
                            Totalrs.Fields("billtot").Value, "#########0.00")
                    End If
                    Totalrs.MoveNext()
                Loop
            End If
            Totalrs.Close()

            'purchase debit
            cmd = "select sum(purchase.invamt) as purtot from purchase where sdate between # " & frdate & "# and # " & ptdate & "# and pcode = " & LTrim(Str(acc)) & ""
            ' Transfers in and credit notes only count when postinginaccount is true, while plain
            ' purchases are taken unfiltered.
            cmd1 = "select sum(transferin.invamt) as purtot from transferin where sdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true and pcode = " & LTrim(Str(acc)) & ""
            cmd2 = "select sum(credit.gross) as purtot from credit where creditdate between # " & frdate & "# and # " & ptdate & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"

            cmd = cmd & " UNION all " & cmd1 & " UNION all " & cmd2
            Totalrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)

            If Totalrs.RecordCount > 0 Then
                Totalrs.MoveFirst()
                Do While Not Totalrs.EOF

                    If IsDBNull(Totalrs.Fields("purtot").Value) Then
                        puractot111 = puractot111 + 0.0
                    Else
                        puractot111 = puractot111 + Format(
                            Totalrs.Fields("purtot").Value, "#########0.00")
                    End If
                    Totalrs.MoveNext()
                Loop
            End If
            Totalrs.Close()

        End If

        ' The codes tested below (2, 3, 6 and 7) are party codes, not account types. Each one sums
        ' a whole table with no party filter, so these parties collect company-wide totals.
        purteers.Close()
        asret = 0.0
        asret1 = 0.0

        ' Code 2 adds item totals plus excise and kot amounts, less product discount, from
        ' purchases (asret) and posted transfers in (asret1111). Both land on the debit side.
        If acc = 2 Then

            puraccrs = New ADODB.Recordset

            cmd = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between # " & frdate & "# and # " & ptdate & "#"
            puraccrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(puraccrs.Fields("puractot").Value) Then
                asret = Format(puraccrs.Fields("puractot").Value, "#########0.00")
            End If
            puraccrs.Close()

            transferinrs = New ADODB.Recordset
            cmd = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true "
            transferinrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
            If Not IsDBNull(transferinrs.Fields("puractot").Value) Then
                asret1111 = Format(transferinrs.Fields("puractot").Value, "#########0.00")

            End If
            transferinrs.Close()


        Else

            ' Code 6 takes posted debit-note amounts after discount and adds the absolute value of
            ' the summed purchase otheradj. For example, a sum of -50 adds 50, and the result goes
            ' on the credit side as asret111.
            If acc = 6 Then

                debitrs = New ADODB.Recordset
                cmd = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true "
                debitrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(debitrs.Fields("puractot").Value) Then
                    asret111 = Format(debitrs.Fields("puractot").Value, "#########0.00")
                End If
                debitrs.Close()
                debitrs = Nothing
                debitrs = New ADODB.Recordset
                cmd = "select sum(purchase.otheradj) as puractot from purchase where sdate between # " & frdate & "# and # " & ptdate & "# "
                debitrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
                If Not IsDBNull(debitrs.Fields("puractot").Value) Then
                    If debitrs.Fields("puractot").Value > 0 Then
                        asret111 = asret111 + Format(debitrs.Fields("puractot").Value, "#########0.00")
                    Else
                        asret111 = asret111 + Format(debitrs.Fields("puractot").Value * -1, "#########0.00")
                    End If

                End If
                debitrs.Close()

            Else

                ' Code 7 sums posted credit-note amounts less discount into asret11, which is
                ' added on the debit side.
                If acc = 7 Then


                    creditrs = New ADODB.Recordset
                    cmd = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true"
                    creditrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(creditrs.Fields("saleactot").Value) Then
                        asret11 = Format(creditrs.Fields("saleactot").Value, "#########0.00")
                    End If
                    creditrs.Close()

                Else

                    ' Code 3 sums sale totals and posted transfer-out totals, each less product
                    ' discount. Both are subtracted on the credit side as asret1 and asret1112.
                    If acc = 3 Then
                        salesrs = New ADODB.Recordset
                        cmd = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between # " & frdate & "# and # " & ptdate & "#"
                        salesrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(salesrs.Fields("saleactot").Value) Then
                            asret1 = Format(salesrs.Fields("saleactot").Value, "#########0.00")
                        End If
                        salesrs.Close()

                        transferoutrs = New ADODB.Recordset
                        cmd = "select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between # " & frdate & "# and # " & ptdate & "# and postinginaccount = true "
                        transferoutrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)
                        If Not IsDBNull(transferoutrs.Fields("saleactot").Value) Then
                            asret1112 = Format(transferoutrs.Fields("saleactot").Value, "#########0.00")
                        End If
                        transferoutrs.Close()

                    End If
                End If
            End If

        End If

        'party receipt
        cmd = "select sum(moneydetail.cramount) as mf1 from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between # " & frdate & "# and # " & ptdate & "#) and moneydetail.pcode = " & LTrim(Str(acc)) & ""
        cmd1 = "select sum(voucherdetail.cramount) as mf1 from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between # " & frdate & "# and # " & ptdate & "#) and voucherdetail.pcode = " & LTrim(Str(acc)) & ""
        cmd2 = "select sum(journaldetail.cramount) as mf1 from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between # " & frdate & "# and # " & ptdate & "#) and journaldetail.pcode = " & LTrim(Str(acc)) & ""
        cmd3 = "select sum(footerdetail.cramount) as mf1 from footerdetail where (mdate between # " & frdate & "# and # " & ptdate & "#) and footerdetail.pcode = " & LTrim(Str(acc)) & ""
        cmd4 = "select sum(mjournaldetail.cramount) as mf1 from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between # " & frdate & "# and # " & ptdate & "#) and mjournaldetail.pcode = " & LTrim(Str(acc)) & ""

        ' Receipts use the cramount column from money, voucher, journal, footer and mjournal
        ' details, so five rows come back. Footerdetail is filtered on its own mdate because it
        ' has no header join.
        cmd = cmd & " UNION all " & cmd1 & " UNION all " & cmd2 & " UNION all " & cmd3 & " UNION all " & cmd4

        Totalrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)

        If Totalrs.RecordCount > 0 Then
            Totalrs.MoveFirst()

            Do While Not Totalrs.EOF

                If IsDBNull(Totalrs.Fields("mf1").Value) Then
                    MfReceDramt = MfReceDramt + 0.0
                Else
                    MfReceDramt = MfReceDramt + Format(
                        Totalrs.Fields("mf1").Value, "#########0.00")
                End If
                Totalrs.MoveNext()
            Loop
        End If
        Totalrs.Close()


        'party payment
        cmd = "select sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between # " & frdate & "# and # " & ptdate & "#) and moneydetail.pcode = " & LTrim(Str(acc)) & ""
        cmd1 = "select sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between # " & frdate & "# and # " & ptdate & "#) and voucherdetail.pcode = " & LTrim(Str(acc)) & ""
        cmd2 = "select sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between # " & frdate & "# and # " & ptdate & "#) and journaldetail.pcode = " & LTrim(Str(acc)) & ""

        cmd3 = "select sum(footerdetail.dramount) as mt from footerdetail where (mdate between # " & frdate & "# and # " & ptdate & "#) and footerdetail.pcode = " & LTrim(Str(acc)) & ""

        cmd4 = "select sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between # " & frdate & "# and # " & ptdate & "#) and mjournaldetail.pcode = " & LTrim(Str(acc)) & ""

        ' Payments use the dramount column from the same five sources, and their total
        ' MfReceDramt1 is added to the balance.
        cmd = cmd & " UNION all " & cmd1 & " UNION all " & cmd2 & " UNION all " & cmd3 & " UNION all " & cmd4

        Totalrs.Open(cmd, Con1, ADODB.CursorTypeEnum.adOpenStatic)

        If Totalrs.RecordCount > 0 Then
            Totalrs.MoveFirst()
            Do While Not Totalrs.EOF

                If IsDBNull(Totalrs.Fields("mt").Value) Then
                    MfReceDramt1 = MfReceDramt1 + 0.0
                Else
                    MfReceDramt1 = MfReceDramt1 + Format(
                        Totalrs.Fields("mt").Value, "##########0.00")
                End If
                Totalrs.MoveNext()
            Loop
        End If
        Totalrs.Close()

        ' The balance is debits minus credits. For example, opening 800 plus sales 500 plus
        ' payments 100, minus receipts 300, gives 1100. Totals left at zero by a skipped branch do
        ' not affect it.
        tot1 = Val(MfReceDramt1) + Val(billtot11) + Val(asret) + Val(asret1111) + Val(asret11) + Val(stock) - (Val(MfReceDramt) + Val(puractot111) + Val(asret1112) + Val(asret1) + Val(purrets1) + Val(asret111))

        ReturnBalance = tot1

    End Function

    ''' <summary>
    ''' DispStack is ByRef but DispRecord is ByVal. Because arrays are reference types, the writes
    ''' into DispRecord still land in the caller's array.
    ''' </summary>
    Sub SalesAnalysisAllHeadQtr_mAIN_G140318(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByRef DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim cmd As Object, K

        ' The procedure uses its own connection and stores the connection string in ADOStrcnn for
        ' other code to use.
        Dim Con As New ADODB.Connection()
        ADOStrcnn = constring
        Call Con.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2

        ' Without universal report dates, empty dates default to the company year from yearfrom to
        ' yearto, and the date dialog is then always shown. With universal dates, the dialog
        ' appears only when a date is missing.
        If UseReportDateUniv = False Then
            Dim sdate As Date
            Dim rs As New ADODB.Recordset()
            cmd = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(cmd, Con, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to CDate("12:00:00 AM") is the default Date value, so this condition
            ' catches dates the caller never set.
            If (Not IsDate(cdt1)) Or cdt1 = CDate("12:00:00 AM") Or ((Not IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM")) Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                sdate = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1 : cdt2 = cddt2
            End If
            rs.Close()
            ' A dialog result of 5 closes the connection and abandons the report without touching
            ' DispStack.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Con.Close()
                Exit Sub
            End If
        Else

            If (Not IsDate(cdt1)) Or cdt1 = CDate("12:00:00 AM") Or ((Not IsDate(cdt2)) Or cdt2 = CDate("12:00:00 AM")) Then

                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Con.Close()
                    Exit Sub
                End If

            End If


        End If

        Dim Frdate As String, ptdate As String
        ' These month-first strings are stored in DispRecord and passed on to the report routine
        ' together with the Date values.
        Frdate = Format(cdt1, "MM/dd/yyyy")
        ptdate = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1 ' safecode to trap invalid date when coming from date dialog
        cddt2 = cdt2

        Dim ReportFilterStr As String
        ' The filter string is handed to Sk_LoadCusparty, along with the list caption, column
        ' width and total label set just above.
        ReportFilterStr = "|SL|SALE, TRANSEROUT" 'additional load tag of indicate sales
        Dim sorttotallbl As String
        sorttotallbl = "1"
        Dim sorttype1 As String
        sorttype1 = "SELECT TYPE"
        Dim sortwidth1 As String
        sortwidth1 = "3000"

        ' This call shows the selection form, and the code below reads the user's choice from
        ' SK_FrmCusparty afterwards.
        Call Sk_LoadCusparty(ReportFilterStr, 1, sorttype1, sortwidth1, sorttotallbl, 1, Con, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' If the form's reject box is checked, nothing is recorded and only the connection is
        ' closed.
        If SK_FrmCusparty.cbCheckReject.Checked = False Then

            ' The choice code K comes from cells (1,1) and (2,1) of the grid. Both rows 1 or both
            ' rows 0 give 3, row 1 alone gives 1, and row 2 alone gives 2.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                K = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                K = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                K = 2
            End If

            ' The connection is closed before the report call, and the report receives constring
            ' rather than Con.
            Con.Close()

            ' DispStack is passed by reference, so the caller sees this increment, and the
            ' DispRecord entries are written into the caller's array.
            DispStack = DispStack + 1
            ' Each stack entry fills slots 0 to 7 with the title, form, connection string, both
            ' formatted dates, both Date values as text and K. These are the same values passed in
            ' the call below.
            DispRecord(DispStack, 0) = "Sales Analysis For All Head Quarter"
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Frdate
            DispRecord(DispStack, 4) = ptdate
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(K)
            ' Control passes to the report routine with the settled dates and K, and the procedure
            ' then exits.
            SalesAnalysisAllHeadQtr_G140318(myform, constring, Frdate, ptdate, cdt1, cdt2, K, LoginOperator, RptMenuPath, RptLegend, letterformat)
            Exit Sub

            MsgBox(Err.Description & " " & Err.Number)
            Resume Next
        Else
            ' This branch handles a rejected selection and leaves DispStack unchanged.
            Con.Close()
        End If
    End Sub

End Class
