Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills Form11's MSHFlexGrid1 with a month-by-month table, per MSR, of net sales against
    ''' credits split into return, breakage and expiry, then shows the form. It builds Access SQL
    ''' text for sale or transfer-out rows, credit rows and, when P_MSRTOMSRCONV is 1, MSR-to-MSR
    ''' transfer rows. These are joined with UNION into one query sorted by MSR, by category when a
    ''' category list is given, then by date and type, and opened as a static recordset. A single
    ''' pass over that recordset writes month rows and their running sums. It also inserts category
    ''' headings and group, MSR and grand totals wherever the sorted keys change. Amounts from
    ''' party-share rows are scaled by their share percentage, and P_Rt chooses whole-number or
    ''' two-decimal display.
    ''' </summary>
    Sub Sk_MSRWiseSaleCredit_100210_g190318(ByVal Form11 As Object, ByVal constring As String, ByVal P_TMonth As Object, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal P_TLblno As Object, ByVal P_TMsrno As Object, ByVal P_Rtype As Object, ByVal P_Rt As Object, ByVal P_ARt As Object, ByVal P_HRt As Object, ByVal P_MSRTOMSRCONV As Object, ByVal LoginOperator As String)
        ' Errors in any step, such as a failing query, an empty lookup or a missing field, are
        ' passed over, and execution carries on with the next statement.
        On Error Resume Next

        ' Rtype becomes 1 only when a category list is given and stays unset otherwise. It
        ' controls category grouping both in the query's sort order and in the rows written to the
        ' grid.
        Dim Rtype As Object
        ' Static cursors are used so that RecordCount below returns the real row count. ADO
        ' reports -1 for a forward-only cursor, which would fail the N > 0 check.
        Dim OpenType As Object = ADODB.CursorTypeEnum.adOpenStatic
        Dim OpenType2 As Object = ADODB.CursorTypeEnum.adOpenStatic

        ' This method opens its own connection from constring and closes it near the end, apart
        ' from any connection the caller holds.
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim RsTemp As New ADODB.Recordset
        Dim rsmsr As New ADODB.Recordset
        ' Form11 is typed as Object, so MSHFlexGrid1, Label3, Text and Show are resolved late, at
        ' run time, on whatever form the caller passes.
        With Form11

            ' The grid is cleared and reset to a header row plus one placeholder data row. The
            ' first MSR heading later replaces that placeholder, as traced at the spacer step in
            ' the loop.
            .MSHFlexGrid1.Clear()

            .MSHFlexGrid1.Rows = 2
            .MSHFlexGrid1.set_Cols(6)

            ' Column 0 holds month, category, MSR and total labels. Columns 1 to 5 hold sale,
            ' return, breakage, expiry and the credit total. Alignment 7 right-centres the numeric
            ' cells, while 1 left-centres the label column and every header cell.
            .MSHFlexGrid1.set_TextMatrix(0, 0, "MONTH")
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 1, "PRY SALE")
            .MSHFlexGrid1.set_ColWidth(1, 1500)
            .MSHFlexGrid1.set_ColAlignment(1, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 2, "SALE RETURN")
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 3, "BREAKAGE")
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(3, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 4, "EXPIRY")
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(4, 1)
            .MSHFlexGrid1.set_TextMatrix(0, 5, "TOTAL(S.R.)")
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignmentFixed(5, 1)

            ' The SQL is built as text. The six subquery strings are correlated with the outer
            ' query's Msr, Sale, Transferout or Credit tables, so each only works inside a query
            ' that has those tables in scope.
            Dim StrMsrNo As Object
            Dim SStr8 As Object
            Dim SStr8S As Object
            Dim StrDetShDN As Object
            Dim SStr8D As Object
            Dim StrSaleReturn As Object
            Dim StrSaleReturn2 As Object

            ' P_TMsrno is a comma-joined list of MSR numbers inserted as given into an In clause,
            ' so codes 12 and 15 give msr.msrno In (12,15). Every branch query below applies this
            ' same filter.
            StrMsrNo = "msr.msrno In (" & P_TMsrno & ")"
            ' Correlated subquery for the sale queries. Because And binds tighter than Or, it
            ' takes the latest share date of this MSR that either falls in the invoice's month or
            ' is on or before the invoice date, returned as MMM yy text. The outer query keeps
            ' only share rows whose own month equals that text, so a sale is matched to the share
            ' rows of that latest month.
            SStr8 = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Sale.Invdate"
            ' Counts the share rows for the invoice's party under the same month-or-earlier test.
            ' The party-direct queries keep a sale only when this count is zero. When it is zero
            ' the share subquery yields no month, so no share row matches, and each sale goes
            ' through one path or the other.
            SStr8S = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.Partycode = Sale.Pcode And Format(partysharedetail.Sdate,'MMM yy') = Format(Sale.Invdate,'MMM yy') Or partysharedetail.Partycode = Sale.Pcode And partysharedetail.Sdate <= Sale.Invdate"
            ' Same pair of subqueries, keyed on Transferout.Invdate and Transferout.Pcode, for the
            ' transfer-out queries.
            StrDetShDN = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Transferout.Invdate"
            SStr8D = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.Partycode = Transferout.Pcode And Format(partysharedetail.Sdate,'MMM yy') = Format(Transferout.Invdate,'MMM yy') Or partysharedetail.Partycode = Transferout.Pcode And partysharedetail.Sdate <= Transferout.Invdate"
            ' Same pair again, keyed on Credit.Creditdate and Credit.Pcode, for the credit-note
            ' queries.
            StrSaleReturn = "Select Format(Max(partysharedetail_1.Sdate),'MMM yy') From partysharedetail As partysharedetail_1 Where partysharedetail_1.msrno = Msr.Msrno And Format(partysharedetail_1.Sdate,'MMM yy') = Format(Credit.Creditdate,'MMM yy') Or partysharedetail_1.msrno = Msr.Msrno And partysharedetail_1.Sdate <= Credit.Creditdate"
            StrSaleReturn2 = "Select Count(partysharedetail.Partycode) From partysharedetail Where partysharedetail.Partycode = Credit.Pcode And Format(partysharedetail.Sdate,'MMM yy') = Format(Credit.Creditdate,'MMM yy') Or partysharedetail.Partycode = Credit.Pcode And partysharedetail.Sdate <= Credit.Creditdate"

            Dim StrMsrSummary5 As Object
            Dim StrMsrSummary7 As Object
            Dim StrMsrSummary13 As Object
            Dim StrMsrSummary15 As Object
            Dim Strsale As Object
            Dim StrMsrSummary17 As Object
            Dim StrMsrSummary19 As Object
            Dim Strscheme As Object

            ' A blank or unset category list selects the queries without product-category joins. A
            ' non-blank list of ProdLevel4 numbers sets Rtype to 1 and restricts every query to
            ' products whose LevelProducts.Levelno is in that list.
            If LTrim(RTrim(P_TLblno)) <> "" Then
                Rtype = 1

                ' Type1 2 covers sales through share rows. Rows are picked by month text:
                ' Format(invdate,'MMM yy') must be one of the quoted texts in P_TMonth, so whole
                ' calendar months are covered, however the range ends fall within a month. Each
                ' category, MSR, invoice date and share percentage gives one row. Its Amt is
                ' quantity times rate minus discount summed over the lines, and Per carries msrper
                ' for later scaling. The inner joins to asm, rsm and dsm mean an MSR without that
                ' full chain yields nothing.
                StrMsrSummary5 = ("SELECT '2' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth" & _
                                 ",Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,ProdLevel4.Sname As PCategory" & _
                                 " FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                                 " INNER JOIN partysharedetail ON sale.pcode = partysharedetail.partycode)" & _
                                 " INNER JOIN msr ON partysharedetail.msrno = msr.msrno)" & _
                                 " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                 " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                 " INNER JOIN dsm On rsm.dsmno = dsm.dsmno)" & _
                                 " INNER JOIN LevelProducts On Saledetail.Pno1 = LevelProducts.Pno1)" & _
                                 " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                                 " Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                 " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                 " And " & StrMsrNo & _
                                 " And Format(partysharedetail.Sdate,'MMM yy') = (" & SStr8 & ")" & _
                                 " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate,partysharedetail.msrper")

                ' Type1 3 covers sales of parties with no applicable share row, credited in full
                ' to the MSR on party.msrno. Per is '0', so the tally applies no scaling.
                StrMsrSummary7 = ("SELECT '3' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth" & _
                                 ",Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,'0' As Per,'0' As Status,ProdLevel4.Sname As PCategory" & _
                                 " FROM (((((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                                 " INNER JOIN party ON sale.pcode = Party.pcode)" & _
                                 " INNER JOIN msr ON Party.msrno = msr.msrno)" & _
                                 " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                 " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                 " INNER JOIN dsm On rsm.dsmno = dsm.dsmno)" & _
                                 " INNER JOIN LevelProducts On Saledetail.Pno1 = LevelProducts.Pno1)" & _
                                 " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                                 " Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                 " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                 " And " & StrMsrNo & _
                                 " And iif((" & SStr8S & ") Is Null,0,(" & SStr8S & ")) = (0)" & _
                                 " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate")

                ' Type1 4 covers transfer-out invoices through share rows and is built the same
                ' way as Type1 2.
                StrMsrSummary13 = ("SELECT '4' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth" & _
                                  ",Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,ProdLevel4.Sname As PCategory" & _
                                  " FROM (((((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno)" & _
                                  " INNER JOIN partysharedetail ON Transferout.pcode = partysharedetail.partycode)" & _
                                  " INNER JOIN msr ON partysharedetail.msrno = msr.msrno)" & _
                                  " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                  " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                  " INNER JOIN dsm On rsm.dsmno = dsm.dsmno)" & _
                                  " INNER JOIN LevelProducts On Transferoutdetail.Pno1 = LevelProducts.Pno1)" & _
                                  " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                                  " Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                  " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                  " And " & StrMsrNo & _
                                  " And Format(partysharedetail.Sdate,'MMM yy') = (" & StrDetShDN & ")" & _
                                  " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate,partysharedetail.msrper")

                ' Type1 5 covers transfer-out invoices of parties without applicable share rows,
                ' unscaled.
                StrMsrSummary15 = ("SELECT '5' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth" & _
                                  ",Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,'0' As Per,'0' As Status,ProdLevel4.Sname As PCategory" & _
                                  " FROM (((((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno)" & _
                                  " INNER JOIN party ON Transferout.pcode = Party.pcode)" & _
                                  " INNER JOIN msr ON Party.msrno = msr.msrno)" & _
                                  " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                  " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                  " INNER JOIN dsm On rsm.dsmno = dsm.dsmno)" & _
                                  " INNER JOIN LevelProducts On Transferoutdetail.Pno1 = LevelProducts.Pno1)" & _
                                  " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                                  " Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                  " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                  " And " & StrMsrNo & _
                                  " And iif((" & SStr8D & ") Is Null,0,(" & SStr8D & ")) = (0)" & _
                                  " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate")

                ' P_Rtype picks the sales source: 1 for sale invoices only, 2 for transfer-out
                ' only, 3 for both. The differing Type1 literals keep rows from separate queries
                ' apart, since UNION drops rows that are identical in every column.
                If P_Rtype = 1 Then
                    Strsale = ("" & StrMsrSummary5 & " UNION " & StrMsrSummary7 & "")
                ElseIf P_Rtype = 2 Then
                    Strsale = ("" & StrMsrSummary13 & " UNION " & StrMsrSummary15 & "")
                ElseIf P_Rtype = 3 Then
                    Strsale = ("" & StrMsrSummary5 & " UNION " & StrMsrSummary7 & " UNION " & StrMsrSummary13 & " UNION " & StrMsrSummary15 & "")
                End If

                ' Type1 6 covers credit notes through share rows. Amt sums amount minus discount,
                ' and Type 2 marks a credit. Status from Creditdetail is also grouped on, so each
                ' status gets its own row and later decides the return, breakage or expiry column.
                StrMsrSummary17 = ("SELECT '6' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth" & _
                                   ",Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,partysharedetail.msrper As Per,Creditdetail.status As Status,ProdLevel4.Sname As PCategory" & _
                                   " FROM (((((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno)" & _
                                   " INNER JOIN partysharedetail ON Credit.pcode = partysharedetail.partycode)" & _
                                   " INNER JOIN msr ON partysharedetail.msrno = msr.msrno)" & _
                                   " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm On rsm.dsmno = dsm.dsmno)" & _
                                   " INNER JOIN LevelProducts On Creditdetail.Pno1 = LevelProducts.Pno1)" & _
                                   " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno" & _
                                   " Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                   " And " & StrMsrNo & _
                                   " And Format(partysharedetail.Sdate,'MMM yy') = (" & StrSaleReturn & ") " & _
                                   " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,partysharedetail.msrper,Creditdetail.status")

                ' Type1 7 covers credit notes of parties without applicable share rows, with Per
                ' '0' so they are unscaled.
                StrMsrSummary19 = ("SELECT '7' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth" & _
                                   ",Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,'0' As Per,Creditdetail.status As Status,ProdLevel4.Sname As PCategory" & _
                                   " FROM (((((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno)" & _
                                   " INNER JOIN party ON Credit.pcode = Party.pcode)" & _
                                   " INNER JOIN msr ON Party.msrno = msr.msrno)" & _
                                   " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm On rsm.dsmno = dsm.dsmno)" & _
                                   " INNER JOIN LevelProducts On Creditdetail.Pno1 = LevelProducts.Pno1)" & _
                                   " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno " & _
                                   " Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                   " And " & StrMsrNo & _
                                   " And iif((" & StrSaleReturn2 & ") Is Null,0,(" & StrSaleReturn2 & ")) = (0)" & _
                                   " GROUP BY ProdLevel4.Sname,msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,Creditdetail.status")

                ' Credits are included whatever P_Rtype is, in both the category and the
                ' non-category branch.
                Strscheme = ("" & StrMsrSummary17 & " UNION " & StrMsrSummary19 & "")

            Else

                ' These are the same six queries without the LevelProducts and ProdLevel4 joins.
                ' PCategory is an empty literal and is left out of the grouping, so each invoice
                ' date's lines are summed across all products.
                StrMsrSummary5 = ("SELECT '2' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth" & _
                                 ",Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,'' As PCategory" & _
                                 " FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                                 " INNER JOIN partysharedetail ON sale.pcode = partysharedetail.partycode)" & _
                                 " INNER JOIN msr ON partysharedetail.msrno = msr.msrno)" & _
                                 " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                 " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                 " INNER JOIN dsm On rsm.dsmno = dsm.dsmno" & _
                                 " Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                 " And " & StrMsrNo & _
                                 " And Format(partysharedetail.Sdate,'MMM yy') = (" & SStr8 & ")" & _
                                 " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate,partysharedetail.msrper")

                StrMsrSummary7 = ("SELECT '3' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Sale.Invdate As Invdate,Format(Sale.Invdate,'MMM yy') As Smonth" & _
                                 ",Sum(Saledetail.quantity*Saledetail.Rate-Saledetail.discount) AS Amt,'0' As Per,'0' As Status,'' As PCategory" & _
                                 " FROM (((((sale INNER JOIN saledetail ON sale.invno = saledetail.invno)" & _
                                 " INNER JOIN party ON sale.pcode = Party.pcode)" & _
                                 " INNER JOIN msr ON Party.msrno = msr.msrno)" & _
                                 " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                 " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                 " INNER JOIN dsm On rsm.dsmno = dsm.dsmno" & _
                                 " Where Format(Sale.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                 " And " & StrMsrNo & _
                                 " And iif((" & SStr8S & ") Is Null,0,(" & SStr8S & ")) = (0)" & _
                                 " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Sale.Invdate")

                StrMsrSummary13 = ("SELECT '4' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth" & _
                                  ",Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,partysharedetail.msrper As Per,'0' As Status,'' As PCategory" & _
                                  " FROM (((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno)" & _
                                  " INNER JOIN partysharedetail ON Transferout.pcode = partysharedetail.partycode)" & _
                                  " INNER JOIN msr ON partysharedetail.msrno = msr.msrno)" & _
                                  " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                  " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                  " INNER JOIN dsm On rsm.dsmno = dsm.dsmno " & _
                                  " Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                  " And " & StrMsrNo & _
                                  " And Format(partysharedetail.Sdate,'MMM yy') = (" & StrDetShDN & ")" & _
                                  " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate,partysharedetail.msrper")

                StrMsrSummary15 = ("SELECT '5' As Type1,'1' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Transferout.Invdate As Invdate,Format(Transferout.Invdate,'MMM yy') As Smonth" & _
                                  ",Sum(Transferoutdetail.quantity*Transferoutdetail.Rate-Transferoutdetail.discount) AS Amt,'0' As Per,'0' As Status,'' As PCategory" & _
                                  " FROM (((((Transferout INNER JOIN Transferoutdetail ON Transferout.invno = Transferoutdetail.invno)" & _
                                  " INNER JOIN party ON Transferout.pcode = Party.pcode)" & _
                                  " INNER JOIN msr ON Party.msrno = msr.msrno)" & _
                                  " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                  " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                  " INNER JOIN dsm On rsm.dsmno = dsm.dsmno" & _
                                  " Where Format(Transferout.invdate,'MMM yy') In (" & P_TMonth & ")" & _
                                  " And " & StrMsrNo & _
                                  " And iif((" & SStr8D & ") Is Null,0,(" & SStr8D & ")) = (0)" & _
                                  " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Transferout.Invdate")

                If P_Rtype = 1 Then
                    Strsale = ("" & StrMsrSummary5 & " UNION " & StrMsrSummary7 & "")
                ElseIf P_Rtype = 2 Then
                    Strsale = ("" & StrMsrSummary13 & " UNION " & StrMsrSummary15 & "")
                ElseIf P_Rtype = 3 Then
                    Strsale = ("" & StrMsrSummary5 & " UNION " & StrMsrSummary7 & " UNION " & StrMsrSummary13 & " UNION " & StrMsrSummary15 & "")
                End If

                StrMsrSummary17 = ("SELECT '6' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth" & _
                                  ",Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,partysharedetail.msrper As Per,Creditdetail.status As Status,'' As PCategory" & _
                                  " FROM (((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno)" & _
                                  " INNER JOIN partysharedetail ON Credit.pcode = partysharedetail.partycode)" & _
                                  " INNER JOIN msr ON partysharedetail.msrno = msr.msrno)" & _
                                  " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                  " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                  " INNER JOIN dsm On rsm.dsmno = dsm.dsmno" & _
                                  " Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                                  " And " & StrMsrNo & _
                                  " And Format(partysharedetail.Sdate,'MMM yy') = (" & StrSaleReturn & ")" & _
                                  " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,partysharedetail.msrper,Creditdetail.status")

                StrMsrSummary19 = ("SELECT '7' As Type1,'2' As Type,msr.msrname As MSR,asm.asmname As ASM,rsm.rsmname As RSM,dsm.dsmname As DSM,Credit.Creditdate As Invdate,Format(Credit.Creditdate,'MMM yy') As Smonth" & _
                                  ",Sum(Creditdetail.amount-Creditdetail.discount) AS Amt,'0' As Per,Creditdetail.status As Status,'' As PCategory" & _
                                  " FROM (((((Credit INNER JOIN Creditdetail ON Credit.Creditno = Creditdetail.Creditno)" & _
                                  " INNER JOIN party ON Credit.pcode = Party.pcode)" & _
                                  " INNER JOIN msr ON Party.msrno = msr.msrno)" & _
                                  " INNER JOIN asm on msr.asmno = asm.asmno)" & _
                                  " INNER JOIN rsm on asm.rsmno = rsm.rsmno)" & _
                                  " INNER JOIN dsm On rsm.dsmno = dsm.dsmno" & _
                                  " Where Format(Credit.Creditdate,'MMM yy') In (" & P_TMonth & ")" & _
                                  " And " & StrMsrNo & _
                                  " And iif((" & StrSaleReturn2 & ") Is Null,0,(" & StrSaleReturn2 & ")) = (0)" & _
                                  " GROUP BY msr.msrname,asm.asmname,rsm.rsmname,dsm.dsmname,Credit.Creditdate,Creditdetail.status")

                Strscheme = ("" & StrMsrSummary17 & " UNION " & StrMsrSummary19 & "")

            End If

            Dim StrMsrSummary21 As Object
            Dim StrMsrSummary211 As Object
            Dim StrMsrSummary10 As Object
            Dim StrMsrSummary12 As Object
            Dim TStr1 As Object

            If LTrim(RTrim(P_TLblno)) <> "" Then

                ' Type 9 covers MSR-to-MSR detail lines credited to the receiving MSR on Tomsrno,
                ' using each line's SaleAmt. These rows are not grouped, so each detail line
                ' arrives as a separate record.
                StrMsrSummary21 = ("SELECT '19' As Type1,'9' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As  Status,ProdLevel4.Sname As PCategory" & _
                                   " FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                   " INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno)" & _
                                   " INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1)" & _
                                   " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                   " And " & StrMsrNo & "")

                ' Type 10 covers the same sale lines seen from the giving MSR on Frommsrno, and
                ' the tally subtracts them from sale. A 500 line adds 500 to the receiver's sale
                ' and takes 500 off the giver's, when both are in the MSR list.
                StrMsrSummary211 = ("SELECT '21' As Type1,'10' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As Status,ProdLevel4.Sname As PCategory" & _
                                     " FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                     " INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno)" & _
                                     " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                     " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                     " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno)" & _
                                     " INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1)" & _
                                     " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno" & _
                                     " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                     " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                     " And " & StrMsrNo & "")

                ' Type 11 is each detail line's CreditAmt for the receiving MSR. Its literal
                ' Status 'F' sends it to the return column as well as to the credit total.
                StrMsrSummary10 = ("SELECT '20' As Type1,'11' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,ProdLevel4.Sname As PCategory" & _
                                   " FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                   " INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno)" & _
                                   " INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1)" & _
                                   " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                   " And " & StrMsrNo & "")

                ' Type 12 is the same credit amounts for the giving MSR, subtracted from both
                ' return and the credit total.
                StrMsrSummary12 = ("SELECT '22' As Type1,'12' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,ProdLevel4.Sname As PCategory" & _
                                   " FROM ((((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                   " INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno)" & _
                                   " INNER JOIN LevelProducts On MSRTOMSRDETAIL.pno1 = LevelProducts.Pno1)" & _
                                   " INNER JOIN ProdLevel4 On LevelProducts.Levelno = ProdLevel4.Sno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And LevelProducts.Levelno In (" & P_TLblno & ")" & _
                                   " And " & StrMsrNo & "")

                ' With a category list only the four detail-based MSR-to-MSR queries are used,
                ' since only detail lines carry a product that can match a category.
                TStr1 = ("" & StrMsrSummary21 & " UNION " & StrMsrSummary211 & " UNION " & StrMsrSummary10 & " UNION " & StrMsrSummary12 & "")

            Else

                ' Without a category list the same four detail queries run without the category
                ' joins, and four header-level queries are added after them.
                StrMsrSummary21 = ("SELECT '19' As Type1,'9' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                   " FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                   " INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And " & StrMsrNo & "")

                StrMsrSummary211 = ("SELECT '21' As Type1,'10' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                     " FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                     " INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno)" & _
                                     " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                     " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                     " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                     " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                     " And " & StrMsrNo & "")

                StrMsrSummary10 = ("SELECT '20' As Type1,'11' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                   " FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                   " INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And " & StrMsrNo & "")

                StrMsrSummary12 = ("SELECT '22' As Type1,'12' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSRDETAIL.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                   " FROM ((((MSRTOMSR INNER JOIN MSRTOMSRDETAIL ON MSRTOMSR.Sno = MSRTOMSRDETAIL.Sno)" & _
                                   " INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And " & StrMsrNo & "")

                Dim SStr8Rx As Object

                ' Counts the detail lines of a transfer header. The header-level queries below
                ' keep only headers where this count is zero, so a transfer is counted either from
                ' its lines or from its header amounts.
                SStr8Rx = "Select Count(MSRTOMSRDETAIL.Sno) From MSRTOMSRDETAIL Where MSRTOMSRDETAIL.Sno = MSRTOMSR.Sno"

                Dim StrMsrSummary20 As Object
                Dim StrMsrSummary22 As Object
                Dim StrMsrSummary1120 As Object
                Dim StrMsrSummary1220 As Object

                ' Types 9 to 12 again, read from the SaleAmt and CreditAmt of headers that have no
                ' detail lines. They reuse the Type1, Type and Status codes of the detail queries,
                ' so the tally treats both forms alike.
                StrMsrSummary20 = ("SELECT '19' As Type1,'9' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                   " FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And " & StrMsrNo & " And iif((" & SStr8Rx & ") Is Null,0,(" & SStr8Rx & ")) = (0)")

                StrMsrSummary22 = ("SELECT '21' As Type1,'10' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.SaleAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                   " FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno)" & _
                                   " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                   " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                   " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                   " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                   " And " & StrMsrNo & " And iif((" & SStr8Rx & ") Is Null,0,(" & SStr8Rx & ")) = (0)")

                StrMsrSummary1120 = ("SELECT '20' As Type1,'11' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                     " FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Tomsrno = msr.msrno)" & _
                                     " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                     " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                     " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                     " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                     " And " & StrMsrNo & " And iif((" & SStr8Rx & ") Is Null,0,(" & SStr8Rx & ")) = (0)")

                StrMsrSummary1220 = ("SELECT '22' As Type1,'12' As Type,msr.msrname As MSR, asm.asmname As ASM, rsm.rsmname As RSM, dsm.dsmname As DSM, MSRTOMSR.Sdate As Invdate,Format(MSRTOMSR.Sdate,'MMM yy') As Smonth, (MSRTOMSR.CreditAmt) AS Amt,'0' As Per,'F' As Status,'' As PCategory" & _
                                     " FROM (((MSRTOMSR INNER JOIN msr ON MSRTOMSR.Frommsrno = msr.msrno)" & _
                                     " INNER JOIN asm ON msr.asmno = asm.asmno)" & _
                                     " INNER JOIN rsm ON asm.rsmno = rsm.rsmno)" & _
                                     " INNER JOIN dsm ON rsm.dsmno = dsm.dsmno" & _
                                     " Where Format(MSRTOMSR.Sdate,'MMM yy') In (" & P_TMonth & ")" & _
                                     " And " & StrMsrNo & " And iif((" & SStr8Rx & ") Is Null,0,(" & SStr8Rx & ")) = (0)")

                TStr1 = ("" & StrMsrSummary21 & " UNION " & StrMsrSummary211 & " UNION " & StrMsrSummary10 & " UNION " & StrMsrSummary12 & " UNION " & StrMsrSummary20 & " UNION " & StrMsrSummary22 & " UNION " & StrMsrSummary1120 & " UNION " & StrMsrSummary1220 & "")

            End If

            ' The MSR-to-MSR part is appended only when P_MSRTOMSRCONV is 1. Sorting by MSR, then
            ' PCategory when categories are used, then Invdate keeps each MSR's, category's and
            ' month's records contiguous, and the change checks in the loop depend on that. Type
            ' orders the records within one date. The Order By names are the aliases of the first
            ' query in the union.
            If P_MSRTOMSRCONV = 1 Then
                If Rtype = 1 Then
                    RsTemp.Open("" & Strsale & " UNION " & Strscheme & " UNION " & TStr1 & " Order By MSR,PCategory,Invdate,Type", cn, OpenType)
                Else
                    RsTemp.Open("" & Strsale & " UNION " & Strscheme & " UNION " & TStr1 & " Order By MSR,Invdate,Type", cn, OpenType)
                End If
            Else
                If Rtype = 1 Then
                    RsTemp.Open("" & Strsale & " UNION " & Strscheme & " Order By MSR,PCategory,Invdate,Type", cn, OpenType)
                Else
                    RsTemp.Open("" & Strsale & " UNION " & Strscheme & " Order By MSR,Invdate,Type", cn, OpenType)
                End If
            End If


            Dim N As Object
            ' N is above zero only when the combined query returned rows. Otherwise no data rows
            ' are written, and the grid ends as the header plus the blank rows added at the end.
            N = RsTemp.RecordCount
            If N > 0 Then
                ' This is loop state, all of it starting unset. PMsr, CPCategory and CMonth hold
                ' the previous record's MSR, category and month, used to spot changes. X to X5 are
                ' the current month row's sale, return, breakage, expiry and credit-total sums,
                ' and the Grp, Msr and Tot families hold the same five sums per category, per MSR
                ' and overall. MonthFlag counts months in the current category, MonthFlag1 counts
                ' categories per MSR under Rtype 1 or months per MSR otherwise, and MsrFlag counts
                ' MSRs.
                Dim MsrSrNo As Object
                Dim PMsr As Object
                Dim MonthFlag As Object
                Dim MonthFlag1 As Object
                Dim MsrFlag As Object
                Dim CurrentClick As Object
                Dim GrpSale As Object
                Dim GrpReturn As Object
                Dim GrpBreakage As Object
                Dim GrpExpiry As Object
                Dim GrpTotal As Object
                Dim MsrSale As Object
                Dim MsrReturn As Object
                Dim MsrBreakage As Object
                Dim MsrExpiry As Object
                Dim MsrTotal As Object
                Dim TotSale As Object
                Dim TotReturn As Object
                Dim TotBreakage As Object
                Dim TotExpiry As Object
                Dim TotTotal As Object
                Dim X As Object
                Dim X2 As Object
                Dim X3 As Object
                Dim X4 As Object
                Dim X5 As Object
                Dim MSR_ASM As Object
                Dim MSR_HQR As Object
                Dim PMonth As Object
                Dim CMonth As Object
                Dim CPCategory As Object
                Dim CPCategory2 As Object
                Dim tView As Object
                Dim PerValue As Object
                ' Single pass. Each record is added into every running sum, and the current month
                ' row is rewritten with its sums so far, so when the month ends the row already
                ' holds the month's totals.
                While RsTemp.EOF = False
                    MsrSrNo = RsTemp.Fields("MSR").Value
                    ' A new MSR name first closes the previous MSR. On the first record PMsr is
                    ' unset and compares equal to an empty string, so this block runs and opens
                    ' the first MSR heading.
                    If MsrSrNo <> PMsr Then
                        ' This is the group total pending for the previous MSR's last category. It
                        ' is written only under Rtype 1 and only if that category spanned more
                        ' than one month.
                        If MonthFlag > 1 And Rtype = 1 Then
                            CurrentClick = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CurrentClick + 1
                            .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "GROUP TOTAL")
                            ' With P_Rt 1, Math.Round gives whole numbers, rounding halves to the
                            ' even neighbour, so 1234.5 shows 1234 and 1235.5 shows 1236.
                            ' Otherwise the value is fixed to two decimals with no digit grouping,
                            ' so 1234.5 shows 1234.50.
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(GrpSale)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(GrpSale), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(GrpReturn)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(GrpReturn), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(GrpBreakage)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(GrpBreakage), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(GrpExpiry)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(GrpExpiry), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(GrpTotal)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(GrpTotal), "########0.00"))
                            End If
                        End If
                        ' This is the previous MSR's total. It is written only when that MSR had
                        ' more than one category under Rtype 1, or more than one month otherwise.
                        If MonthFlag1 > 1 Then
                            CurrentClick = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CurrentClick + 1
                            .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "MSR TOTAL")
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(MsrSale)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(MsrSale), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(MsrReturn)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(MsrReturn), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(MsrBreakage)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(MsrBreakage), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(MsrExpiry)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(MsrExpiry), "########0.00"))
                            End If
                            If P_Rt = 1 Then
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(MsrTotal)))
                            Else
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(MsrTotal), "########0.00"))
                            End If
                        End If
                        ' A blank spacer row goes before the heading. For the first MSR,
                        ' MonthFlag1 is unset and CurrentClick is still unset, so Rows becomes 1.
                        ' That drops the placeholder data row, and the heading then takes row 1.
                        If MonthFlag1 > 0 Then
                            CurrentClick = .MSHFlexGrid1.Rows
                        End If
                        .MSHFlexGrid1.Rows = CurrentClick + 1
                        CurrentClick = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CurrentClick + 1
                        ' The heading is the MSR name. Selecting its cell through Row and Col lets
                        ' CellBackColor mark it yellow.
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, MsrSrNo)
                        .MSHFlexGrid1.Row = CurrentClick
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        ' When P_ARt is above zero, an AS line with the MSR's asmname follows the
                        ' heading. The lookup is by MSR name, with single quotes doubled so the
                        ' name stays a valid SQL literal.
                        If Val(P_ARt) > 0 Then
                            rsmsr.Open("Select asm.asmname As ASM From msr INNER JOIN asm on msr.asmno = asm.asmno Where msr.msrname = '" & Replace(MsrSrNo & "", "'", "''") & "'", cn, OpenType2)
                            If rsmsr.Fields("ASM").Value <> "" Then
                                MSR_ASM = rsmsr.Fields("ASM").Value
                            Else
                                MSR_ASM = ""
                            End If
                            rsmsr.Close()
                            CurrentClick = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CurrentClick + 1
                            .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "AS : " & MSR_ASM)
                            .MSHFlexGrid1.Row = CurrentClick
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        End If
                        ' When P_HRt is 1, an HQ line follows. The first lookup goes through share
                        ' rows grouped and ordered by share date, so the row read gives the Access
                        ' Last district name within the earliest share date. If that gives no row
                        ' or a blank, a second lookup takes the Last district among parties whose
                        ' msrno is this MSR.
                        If P_HRt = 1 Then
                            MSR_HQR = ""
                            rsmsr.Open("SELECT Last(district.districtname) As HQR FROM (msr INNER JOIN partysharedetail ON msr.msrno = partysharedetail.msrno) INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON partysharedetail.partycode = party.pcode Where msr.msrname = '" & Replace(MsrSrNo & "", "'", "''") & "' Group By partysharedetail.sdate Order By partysharedetail.sdate", cn, OpenType2)
                            If Not rsmsr.EOF Then
                                If Not IsDBNull(rsmsr.Fields("HQR").Value) Then
                                    MSR_HQR = rsmsr.Fields("HQR").Value
                                Else
                                    MSR_HQR = ""
                                End If
                            End If
                            rsmsr.Close()
                            If LTrim(RTrim(MSR_HQR)) = "" Then
                                rsmsr.Open("SELECT Last(district.districtname) As HQR FROM msr INNER JOIN (party INNER JOIN district ON party.partydistrict = district.districtno) ON msr.msrno = party.msrno Where msr.msrname = '" & Replace(MsrSrNo & "", "'", "''") & "'", cn, OpenType2)
                                If Not rsmsr.EOF Then
                                    If Not IsDBNull(rsmsr.Fields("HQR").Value) Then
                                        MSR_HQR = rsmsr.Fields("HQR").Value
                                    Else
                                        MSR_HQR = ""
                                    End If
                                End If
                                rsmsr.Close()
                            End If
                            CurrentClick = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CurrentClick + 1
                            .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "HQ :" & MSR_HQR)
                            .MSHFlexGrid1.Row = CurrentClick
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                        End If
                        ' Per-MSR state is reset. Clearing CMonth forces a fresh month row for the
                        ' new MSR even when its first month matches the previous MSR's last one.
                        ' MsrFlag counts the MSRs opened.
                        MonthFlag = 0
                        PMonth = ""
                        CMonth = ""
                        MsrSale = 0
                        MsrReturn = 0
                        MsrBreakage = 0
                        MsrExpiry = 0
                        MsrTotal = 0
                        MonthFlag1 = 0
                        MsrFlag = MsrFlag + 1
                        GrpSale = 0
                        GrpReturn = 0
                        GrpBreakage = 0
                        GrpExpiry = 0
                        GrpTotal = 0
                    End If
                    PMsr = RsTemp.Fields("MSR").Value
                    ' Category handling runs only under Rtype 1. A change of PCategory closes the
                    ' previous category's group total, if it spanned more than one month, and then
                    ' opens a heading.
                    If Rtype = 1 Then
                        CPCategory2 = RsTemp.Fields("PCategory").Value
                        If CPCategory2 <> CPCategory Then
                            If MonthFlag > 1 Then
                                CurrentClick = .MSHFlexGrid1.Rows
                                .MSHFlexGrid1.Rows = CurrentClick + 1
                                .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "GROUP TOTAL")
                                If P_Rt = 1 Then
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(GrpSale)))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(GrpSale), "########0.00"))
                                End If
                                If P_Rt = 1 Then
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(GrpReturn)))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(GrpReturn), "########0.00"))
                                End If
                                If P_Rt = 1 Then
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(GrpBreakage)))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(GrpBreakage), "########0.00"))
                                End If
                                If P_Rt = 1 Then
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(GrpExpiry)))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(GrpExpiry), "########0.00"))
                                End If
                                If P_Rt = 1 Then
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(GrpTotal)))
                                Else
                                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(GrpTotal), "########0.00"))
                                End If
                            End If
                            ' The bold heading carries the ProdLevel4 name. Each heading adds to
                            ' MonthFlag1, so the MSR total appears once an MSR spans two
                            ' categories. Month state and group sums restart for the new category.
                            CurrentClick = .MSHFlexGrid1.Rows
                            .MSHFlexGrid1.Rows = CurrentClick + 1
                            .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, RsTemp.Fields("PCategory").Value)
                            .MSHFlexGrid1.Row = CurrentClick
                            .MSHFlexGrid1.Col = 0
                            .MSHFlexGrid1.CellFontBold = True
                            MonthFlag = 0
                            MonthFlag1 = MonthFlag1 + 1
                            PMonth = ""
                            CMonth = ""
                            GrpSale = 0
                            GrpReturn = 0
                            GrpBreakage = 0
                            GrpExpiry = 0
                            GrpTotal = 0
                        End If
                        CPCategory = RsTemp.Fields("PCategory").Value
                    End If
                    ' A new month text starts a new grid row labelled with it and zeroes the five
                    ' row sums. The month adds to MonthFlag under categories, or to MonthFlag1
                    ' otherwise.
                    PMonth = RsTemp.Fields("Smonth").Value
                    If PMonth <> CMonth Then
                        CurrentClick = .MSHFlexGrid1.Rows
                        .MSHFlexGrid1.Rows = CurrentClick + 1
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, PMonth)
                        X = 0
                        X2 = 0
                        X3 = 0
                        X4 = 0
                        X5 = 0
                        If Rtype = 1 Then
                            MonthFlag = MonthFlag + 1
                        Else
                            MonthFlag1 = MonthFlag1 + 1
                        End If
                    End If
                    CMonth = RsTemp.Fields("Smonth").Value
                    ' Amt is cut to two decimals before use, and a null Amt or Per counts as zero.
                    If Not IsDBNull(RsTemp.Fields("Amt").Value) Then
                        tView = Format(RsTemp.Fields("Amt").Value, "########0.00")
                    Else
                        tView = 0
                    End If
                    If Not IsDBNull(RsTemp.Fields("Per").Value) Then
                        PerValue = RsTemp.Fields("Per").Value
                    Else
                        PerValue = 0
                    End If
                    ' Share-based rows carry a percentage in Per and are scaled by it, so Amt 2000
                    ' with Per 40 gives 800. Rows with Per 0, such as party-direct and MSR-to-MSR
                    ' rows, keep the full amount, and an Amt of zero or below is left unscaled.
                    If Val(tView) > 0 And Val(PerValue) > 0 Then
                        tView = Val(tView) * Val(PerValue) / 100
                    End If
                    ' The value is fixed to two decimals again, so each record is rounded before
                    ' it is summed; 123.456 becomes 123.46.
                    tView = Format(Val(tView), "########0.00")
                    ' Type 1 (sales and transfer-outs) and Type 9 (MSR-to-MSR received) add to
                    ' sale at the row, MSR, overall and group levels. Type 10 (MSR-to-MSR given)
                    ' subtracts at the same levels.
                    If RsTemp.Fields("Type").Value = 1 Or RsTemp.Fields("Type").Value = 9 Then
                        X = Val(X) + Val(tView)
                        MsrSale = Val(MsrSale) + Val(tView)
                        TotSale = Val(TotSale) + Val(tView)
                        GrpSale = Val(GrpSale) + Val(tView)
                    End If
                    If RsTemp.Fields("Type").Value = 10 Then
                        X = Val(X) - Val(tView)
                        MsrSale = Val(MsrSale) - Val(tView)
                        TotSale = Val(TotSale) - Val(tView)
                        GrpSale = Val(GrpSale) - Val(tView)
                    End If
                    ' Type 2 (credit notes) and Type 11 (MSR-to-MSR credit received) are split by
                    ' Status: F goes to return, B to breakage and E to expiry. Every such record
                    ' also adds to the credit total in column 5, so a record with any other status
                    ' counts only there.
                    If RsTemp.Fields("Type").Value = 2 Or RsTemp.Fields("Type").Value = 11 Then
                        If RsTemp.Fields("Status").Value = "F" Then
                            X2 = Val(X2) + Val(tView)
                            MsrReturn = Val(MsrReturn) + Val(tView)
                            TotReturn = Val(TotReturn) + Val(tView)
                            GrpReturn = Val(GrpReturn) + Val(tView)
                        ElseIf RsTemp.Fields("Status").Value = "B" Then
                            X3 = Val(X3) + Val(tView)
                            MsrBreakage = Val(MsrBreakage) + Val(tView)
                            TotBreakage = Val(TotBreakage) + Val(tView)
                            GrpBreakage = Val(GrpBreakage) + Val(tView)
                        ElseIf RsTemp.Fields("Status").Value = "E" Then
                            X4 = Val(X4) + Val(tView)
                            MsrExpiry = Val(MsrExpiry) + Val(tView)
                            TotExpiry = Val(TotExpiry) + Val(tView)
                            GrpExpiry = Val(GrpExpiry) + Val(tView)
                        End If
                        X5 = Val(X5) + Val(tView)
                        MsrTotal = Val(MsrTotal) + Val(tView)
                        TotTotal = Val(TotTotal) + Val(tView)
                        GrpTotal = Val(GrpTotal) + Val(tView)
                    End If
                    ' Type 12 (MSR-to-MSR credit given) subtracts from both return and the credit
                    ' total. A 300 credit received as type 11 and the same 300 given as type 12
                    ' leave return at 0 for an MSR holding both.
                    If RsTemp.Fields("Type").Value = 12 Then
                        X2 = Val(X2) - Val(tView)
                        MsrReturn = Val(MsrReturn) - Val(tView)
                        TotReturn = Val(TotReturn) - Val(tView)
                        GrpReturn = Val(GrpReturn) - Val(tView)
                        X5 = Val(X5) - Val(tView)
                        MsrTotal = Val(MsrTotal) - Val(tView)
                        TotTotal = Val(TotTotal) - Val(tView)
                        GrpTotal = Val(GrpTotal) - Val(tView)
                    End If
                    ' The month row is overwritten with the running row sums after each record.
                    ' CurrentClick still points at that row, because nothing else is added between
                    ' a month row and its records.
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(X)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(X), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(X2)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(X2), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(X3)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(X3), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(X4)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(X4), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(X5)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(X5), "########0.00"))
                    End If
                    RsTemp.MoveNext()
                End While
                ' After the last record, the last category's group total and the last MSR's total
                ' are written here, because the change checks inside the loop fire only when a
                ' following record differs.
                If MonthFlag > 1 And Rtype = 1 Then
                    CurrentClick = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CurrentClick + 1
                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "GROUP TOTAL")
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(GrpSale)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(GrpSale), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(GrpReturn)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(GrpReturn), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(GrpBreakage)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(GrpBreakage), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(GrpExpiry)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(GrpExpiry), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(GrpTotal)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(GrpTotal), "########0.00"))
                    End If
                End If

                ' When only one MSR was seen, CurrentClick is moved to the row count, so a blank
                ' spacer row comes before the MSR total.
                If MonthFlag1 > 1 Then
                    If MsrFlag <= 1 Then
                        CurrentClick = .MSHFlexGrid1.Rows
                    End If
                    .MSHFlexGrid1.Rows = CurrentClick + 1
                    CurrentClick = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CurrentClick + 1
                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "MSR TOTAL")
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(MsrSale)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(MsrSale), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(MsrReturn)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(MsrReturn), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(MsrBreakage)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(MsrBreakage), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(MsrExpiry)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(MsrExpiry), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(MsrTotal)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(MsrTotal), "########0.00"))
                    End If
                End If
                ' The grand total, after a blank row, appears only when more than one MSR was
                ' listed. With a single MSR its overall sums equal that MSR's sums.
                If MsrFlag > 1 Then
                    CurrentClick = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CurrentClick + 1
                    CurrentClick = .MSHFlexGrid1.Rows
                    .MSHFlexGrid1.Rows = CurrentClick + 1
                    .MSHFlexGrid1.set_TextMatrix(CurrentClick, 0, "GRAND TOTAL")
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Math.Round(Val(TotSale)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 1, Format(Val(TotSale), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Math.Round(Val(TotReturn)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 2, Format(Val(TotReturn), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Math.Round(Val(TotBreakage)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 3, Format(Val(TotBreakage), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Math.Round(Val(TotExpiry)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 4, Format(Val(TotExpiry), "########0.00"))
                    End If
                    If P_Rt = 1 Then
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Math.Round(Val(TotTotal)))
                    Else
                        .MSHFlexGrid1.set_TextMatrix(CurrentClick, 5, Format(Val(TotTotal), "########0.00"))
                    End If
                End If
            End If
            ' The connection is closed before the grid is finished.
            cn.Close()
            ' A trailing blank row is added, row 0 is fixed as the header, and the current cell is
            ' placed on the first data cell.
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            .MSHFlexGrid1.FixedRows = 1
            .MSHFlexGrid1.Row = 1
            .MSHFlexGrid1.Col = 0
            ' The caption shows the months of cdt1 and cdt2, the same span the caller in this
            ' class uses to build the P_TMonth list.
            .Label3.Text = "MSR Wise Sale Vs Credit Analysis From " & Format(cdt1, "MMM yy") & " To " & Format(cdt2, "MMM yy")
            .Text = "MSR Wise Sale Vs Credit Analysis"
            ' Form11 is shown only after the grid and its captions are complete.
            .Show()
        End With
    End Sub

End Class
