Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.Office.Interop

Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Builds a monthly contribution grid in MSHFlexGrid1. The header row has PARTY NAME, HQTR NAME
    ''' and an amount/% SHARE column pair per month from cdt1 to cdt2. Below it come a row with the
    ''' overall total, a row with each month's total and its share of that total, then one row per
    ''' party with its monthly amount and share of the month total. qtype selects sale, TRANSFEROUT,
    ''' or both joined by UNION ALL, and ALL_PARTY = 0 limits queries to the codes in P_TPROD1.
    ''' Month totals go into tmpqty by share column, so the month pass must precede the party pass.
    ''' </summary>
    Public Sub ContributionOverallVsParty_g190318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal ALL_PARTY As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so errors never leave the
        ' routine; a query that fails leaves earlier values in the variables and grid.
        On Error Resume Next
        Dim sqlstr, sqlstr1, sqlstr2 As Object
        Dim P_CODE As Object
        Dim L, MR As Integer
        Dim VCDT1 As Date
        Dim TOTALVALUE, MONTHVALUE As Double

        Dim SALEVALUE1, SALEVALUE2 As Object
        Dim DBConn As ADODB.Connection
        DBConn = New ADODB.Connection
        ' The connection string is also kept in ADOStrcnn, besides opening the local connection.
        ADOStrcnn = constring

        DBConn.Open(constring)
        ' L is implicitly 0 here, so the two name headers go to columns 0 and 1.
        myform.MSHFlexGrid1.Cols = 2
        myform.Text = "Contribution Analysis Overall Vs. Party"

        myform.Label3.Text = "Contribution Analysis Overall Vs. Party" & " From " & Format(cdt1, "MMM. yyyy") & " To " & Format(cdt2, "MMM. yyyy")
        myform.MSHFlexGrid1.TextMatrix(0, L) = "PARTY NAME"
        myform.MSHFlexGrid1.ColWidth(L) = 3000
        myform.MSHFlexGrid1.ColAlignment(L) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(L) = 1

        L = L + 1
        myform.MSHFlexGrid1.TextMatrix(0, L) = "HQTR NAME"
        myform.MSHFlexGrid1.ColWidth(L) = 2500
        myform.MSHFlexGrid1.ColAlignment(L) = 1
        myform.MSHFlexGrid1.ColAlignmentFixed(L) = 1

        L = L + 1
        ' Months start at day 1 of cdt1's month and step by one while not past cdt2. For example,
        ' cdt1 = 20 Nov and cdt2 = 5 Jan yield Nov, Dec and Jan, giving Cols = 2 + 3 × 2 = 8, with
        ' amount columns 2, 4, 6 and share columns 3, 5, 7.
        VCDT1 = DateSerial(Year(cdt1), Month(cdt1), 1)
        While VCDT1 <= cdt2
            myform.MSHFlexGrid1.Cols = myform.MSHFlexGrid1.Cols + 2
            myform.MSHFlexGrid1.TextMatrix(0, L) = Format(VCDT1, "MMM yy") & "(AMT)"
            myform.MSHFlexGrid1.ColWidth(L) = 1800
            myform.MSHFlexGrid1.ColAlignment(L) = 7

            L = L + 1
            myform.MSHFlexGrid1.TextMatrix(0, L) = "% SHARE"
            myform.MSHFlexGrid1.ColWidth(L) = 1200
            myform.MSHFlexGrid1.ColAlignment(L) = 7
            L = L + 1
            VCDT1 = DateAdd("M", 1, VCDT1)
            MR = MR + 1
        End While
        ' tmpqty holds each month's total at its share column index, and tmpval sums party amounts
        ' at each amount column index; 500 entries bound the column indexes.
        Dim tmpqty(500) As Double
        Dim tmpval(500) As Double
        Dim VOLM(500) As Double


        ' L becomes the current row; Rows = 2 leaves row 1 blank, so the totals start at row 2.
        L = 1
        MR = 0

        myform.MSHFlexGrid1.Rows = 2
        Dim RS1 As New ADODB.Recordset
        Dim RS2 As New ADODB.Recordset
        Dim RS3 As New ADODB.Recordset


        ' Overall total over p_Dt1..p_Dt2 for the chosen source; the dates sit between #
        ' delimiters, and P_TPROD1 is concatenated into IN (...) unchanged, so it must be a
        ' comma-separated code list.
        If qtype = 1 Then
            If ALL_PARTY = 0 Then
                sqlstr = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALE.PCODE IN (" & P_TPROD1 & ")"

            Else
                sqlstr = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

            End If

        ElseIf qtype = 2 Then
            If ALL_PARTY = 0 Then
                sqlstr = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUT.PCODE IN (" & P_TPROD1 & ")"

            Else
                sqlstr = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

            End If
        Else
            If ALL_PARTY = 0 Then
                sqlstr1 = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND SALE.PCODE IN (" & P_TPROD1 & ")"

                sqlstr2 = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND TRANSFEROUT.PCODE IN (" & P_TPROD1 & ")"

            Else
                sqlstr1 = "SELECT SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM ((saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) LEFT JOIN party ON party.pcode=sale.pcode) WHERE SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                sqlstr2 = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
            End If
            ' The union's column takes the name AMT1 from its first SELECT, which is why the outer
            ' query sums AMT1.
            sqlstr = "SELECT SUM(AMT1) AS AMT FROM (" & sqlstr1 & " UNION ALL " & sqlstr2 & ")"
        End If

        RS1.Open(sqlstr, DBConn, CursorTypeEnum.adOpenStatic)

        ' An empty range sums to Null: no total row is added and TOTALVALUE stays 0, which later
        ' forces every month share to 0.
        If Not IsDBNull(RS1.Fields("AMT").Value) Then
            TOTALVALUE = RS1.Fields("AMT").Value
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            L = L + 1
            myform.MSHFlexGrid1.TextMatrix(L, 1) = "TOTAL SALE OF VALUE: "
            myform.MSHFlexGrid1.TextMatrix(L, 2) = Format(TOTALVALUE, "######0.00")
        End If
        ' RS1 is reused for every query, so it has to be closed before each next Open; ADO will
        ' not open a recordset that is already open.
        RS1.Close()
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        L = L + 1
        myform.MSHFlexGrid1.TextMatrix(L, 1) = "TOTAL SALE IN MONTH: "
        ' Month totals go in the row after the overall total, starting at amount column 2.
        MR = 2
        VCDT1 = DateSerial(Year(cdt1), Month(cdt1), 1)

        While VCDT1 <= cdt2
            If ALL_PARTY = 0 Then
                If qtype = 1 Then
                    ' Matching yyMM picks one calendar month, and the BETWEEN clause trims the
                    ' first and last months to the days within p_Dt1..p_Dt2.
                    sqlstr = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno) WHERE sale.pcode in(" & P_TPROD1 & ")" & " AND Format(SALE.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    sqlstr = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE transferout.pcode in(" & P_TPROD1 & ")" & " AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                Else
                    sqlstr1 = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE sale.pcode in(" & P_TPROD1 & ")" & " AND Format(SALE.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "

                    sqlstr2 = "SELECT   SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE transferout.pcode in(" & P_TPROD1 & ")" & " AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sqlstr = "SELECT  SUM(AMT1) AS AMT FROM(" & sqlstr1 & " UNION ALL " & sqlstr2 & ")"
                End If
            Else
                If qtype = 1 Then
                    sqlstr = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE  Format(SALE.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                ElseIf qtype = 2 Then
                    sqlstr = "SELECT  SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno)  WHERE Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                Else
                    sqlstr1 = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE  Format(SALE.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM') AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sqlstr2 = "SELECT   SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM ((TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) LEFT JOIN party ON party.pcode=TRANSFEROUT.pcode) WHERE Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM') AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "# "
                    sqlstr = "SELECT  SUM(AMT1) AS AMT FROM(" & sqlstr1 & " UNION ALL " & sqlstr2 & ")"
                End If
            End If
            RS1.Open(sqlstr, DBConn, CursorTypeEnum.adOpenStatic)
            MONTHVALUE = 0
            If Not IsDBNull(RS1.Fields("AMT").Value) Then
                MONTHVALUE = RS1.Fields("AMT").Value
            Else
                MONTHVALUE = 0
            End If

            myform.MSHFlexGrid1.TextMatrix(L, MR) = Format(MONTHVALUE, "########0.00")
            MR = MR + 1
            ' The month share is month total / overall total, e.g. 3000 / 12000 * 100 = 25.00.
            ' tmpqty is written after MR has moved to the share column, which is where the party
            ' pass reads it.
            If TOTALVALUE <> 0 Then
                myform.MSHFlexGrid1.TextMatrix(L, MR) = Format((MONTHVALUE / TOTALVALUE) * 100, "########0.00")
                tmpqty(MR) = MONTHVALUE
                MR = MR + 1
            Else
                ' With no overall total the share shows 0 and tmpqty keeps 0 for that column, so
                ' party shares for the month show 0.0.
                myform.MSHFlexGrid1.TextMatrix(L, MR) = 0.0
                MR = MR + 1
            End If
            RS1.Close()
            VCDT1 = DateAdd("M", 1, VCDT1)
        End While
        If ALL_PARTY = 0 Then
            ' Accounttype 1 parties ordered by name then district; the left join keeps parties
            ' without a matching district.
            sqlstr = "select party.pname, party.pcode,district.districtname from (party left join district on district.districtno=party.partydistrict)where party.accounttype=1 and party.pcode in(" & P_TPROD1 & ") order by party.pname,district.districtname"
        Else
            sqlstr = "select party.pname, party.pcode,district.districtname from (party left join district on district.districtno=party.partydistrict)where party.accounttype=1  order by party.pname,district.districtname"

        End If
        RS3.Open(sqlstr, DBConn, CursorTypeEnum.adOpenStatic)
        If RS3.RecordCount > 0 Then
            RS3.MoveFirst()
        End If
        Dim ROWC As Long
        ROWC = RS3.RecordCount
        ' Each party runs one query per month, so parties × months queries run in all.
        While Not RS3.EOF
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            L = L + 1
            myform.MSHFlexGrid1.TextMatrix(L, 0) = RS3.Fields("pname").Value
            myform.MSHFlexGrid1.TextMatrix(L, 1) = RS3.Fields("districtname").Value
            P_CODE = RS3.Fields("pcode").Value
            ' MR restarts at column 2 for each party, so its cells follow the header months.
            MR = 2
            VCDT1 = DateSerial(Year(cdt1), Month(cdt1), 1)
            While VCDT1 <= cdt2
                If qtype = 1 Then
                    sqlstr = "SELECT   SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE sale.pcode in(" & P_CODE & ")" & " AND Format(SALE.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')  AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                ElseIf qtype = 2 Then
                    sqlstr = "SELECT SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE transferout.pcode in(" & P_CODE & ")" & " AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')  AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                Else

                    sqlstr1 = "SELECT  SUM(saledetail.quantity*saledetail.rate-saledetail.discount) AS AMT1 FROM (saledetail LEFT JOIN sale ON sale.invno=saledetail.invno)  WHERE sale.pcode in(" & P_CODE & ")" & " AND Format(SALE.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')  AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"

                    sqlstr2 = "SELECT   SUM(TRANSFEROUTdetail.quantity*TRANSFEROUTdetail.rate-TRANSFEROUTdetail.discount) AS AMT1 FROM (TRANSFEROUTdetail LEFT JOIN TRANSFEROUT ON TRANSFEROUT.invno=TRANSFEROUTdetail.invno) WHERE transferout.pcode in(" & P_CODE & ")" & " AND Format(TRANSFEROUT.INVDATE, 'yyMM')=Format('" & VCDT1 & "', 'yyMM')  AND TRANSFEROUT.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
                    sqlstr = "SELECT  SUM(AMT1) AS AMT FROM(" & sqlstr1 & " UNION ALL " & sqlstr2 & ")"

                End If
                RS1.Open(sqlstr, DBConn, CursorTypeEnum.adOpenStatic)
                ' A party with no rows in a month sums to Null, which is treated as 0.
                SALEVALUE1 = 0
                SALEVALUE2 = 0
                If Not IsDBNull(RS1.Fields("AMT").Value) Then
                    SALEVALUE2 = RS1.Fields("AMT").Value
                Else
                    SALEVALUE1 = 0
                    SALEVALUE2 = 0
                End If

                ' tmpval adds this party's amount into the running total for this amount column.
                tmpval(MR) = Val(tmpval(MR)) + Val(SALEVALUE2)
                myform.MSHFlexGrid1.TextMatrix(L, MR) = Format(Val(SALEVALUE2), "#######0.00")
                MR = MR + 1
                ' MR is now the share column, where tmpqty holds the month total; e.g. 600 / 3000
                ' * 100 = 20.00, and a month with no stored total shows 0.0.
                If Val(tmpqty(MR)) <> 0 Then
                    myform.MSHFlexGrid1.TextMatrix(L, MR) = Format((Val(SALEVALUE2) / Val(tmpqty(MR))) * 100, "#######0.00")
                    MR = MR + 1
                Else
                    myform.MSHFlexGrid1.TextMatrix(L, MR) = "0.0"
                    MR = MR + 1
                End If

                ' MR now points at the next month's amount column; if that cell is still empty it
                ' gets 0.0, which the next month's amount then overwrites.
                If myform.MSHFlexGrid1.TextMatrix(L, MR) = "" Then
                    myform.MSHFlexGrid1.TextMatrix(L, MR) = "0.0"

                End If
                RS1.Close()
                VCDT1 = DateAdd("M", 1, VCDT1)
            End While
            RS3.MoveNext()
        End While
        RS3.Close()
        DBConn.Close()
        ' The two name columns are frozen, so they stay visible while scrolling across months.
        myform.MSHFlexGrid1.FixedCols = 2

        ' The form appears only once the grid is complete; letterformat 0 shows it, and any other
        ' value keeps it hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()

        End If

    End Sub

End Class
