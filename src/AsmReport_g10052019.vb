' Builds a bill-wise sales report on a grid-bearing form, grouped by ASM and then by MSR, from an
' ADO connection opened on the given connection string. The comma-separated ASM numbers are turned
' into a parameter list; each matching ASM row then drives a query for its MSRs, and each MSR
' drives a query for invoices in the date range whose parties are linked to that MSR. Every
' invoice also looks up the MSR's share percentage for its party to compute a share amount.
' Subtotals are written after each MSR and a grand total after all ASMs. All SQL goes through
' ReportCommand, which binds values to the "?" markers in order, with Markers and NumberListValues
' building the IN list.
Partial Public Class PmsMGTReportNet4
    Public Sub AsmReport_g10052019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and the next one runs, so the report continues past
        ' errors instead of stopping.
        On Error Resume Next
        Dim cn As New ADODB.Connection
        ' The connection string is also copied into ADOStrcnn; cn is closed both on the abort path
        ' and at the end.
        ADOStrcnn = constring
        cn.Open(constring)
        Dim rn, i As Integer
        Dim ts, gtso, gtsa, gtsr, gtsp, gtnet, gtshare As Double
        Dim rs As New ADODB.Recordset
        Dim rsf As New ADODB.Recordset
        Dim rsmsr As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rsasm As New ADODB.Recordset
        Dim arr(10) As String
        Dim sStr As String
        ' The string dates are parsed with the invariant culture and bound as query parameters,
        ' while cdt1 and cdt2 serve only for the titles.
        Dim dtFrom As Date = Date.Parse(p_Dt1, System.Globalization.CultureInfo.InvariantCulture)
        Dim dtTo As Date = Date.Parse(p_Dt2, System.Globalization.CultureInfo.InvariantCulture)

        ' Row 0 holds the headings and FixedCols=2 keeps the invoice number and date columns
        ' fixed; Rows starts at 3 with rn=1, and every later step grows Rows and rn by the same
        ' amount, so Rows stays rn+2.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.FixedCols = 2

        ' Only the style changes to bold; the label's existing font name and size are kept.
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, CType(myform.Label3.Font.size, Single), FontStyle.Bold)

        myform.Text = "Bill Wise ASM Wise Sale Report"
        myform.Label3.Text = "Bill Wise ASM Wise Sale Report  From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        arr(1) = "INV.NO."
        arr(2) = "INV.DATE"
        arr(3) = "PARTY NAME"
        arr(4) = "CITY"
        arr(5) = "SALE AMT."
        arr(6) = "TAX. AMT."
        arr(7) = "DIS. AMT."
        arr(8) = "CASH DIS."
        arr(9) = "NET AMT."
        arr(10) = "SHARE AMT."

        ' arr is filled from index 1, so column i takes arr(i+1) and arr(0) stays unused.
        For i = 0 To 9
            myform.MSHFlexGrid1.set_TextMatrix(0, i, arr(i + 1))
        Next

        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 1200)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2000)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColWidth(7, 1500)
        myform.MSHFlexGrid1.set_ColWidth(8, 1500)
        myform.MSHFlexGrid1.set_ColWidth(9, 1500)

        ' Columns 0 to 3 hold text and share one alignment code; the amount columns 4 to 9 share
        ' another, applied to both data and fixed cells so headings line up with the figures.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)
        myform.MSHFlexGrid1.set_ColAlignment(7, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(7, 7)
        myform.MSHFlexGrid1.set_ColAlignment(8, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(8, 7)
        myform.MSHFlexGrid1.set_ColAlignment(9, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(9, 7)
        ' i counts invoices for the current MSR and ts counts them across the whole report; the
        ' gt* variables are grand totals matching the per-MSR t* sums.
        rn = 1
        i = 0
        ts = 0
        gtso = 0
        gtsa = 0
        gtsr = 0
        gtsp = 0
        gtnet = 0
        gtshare = 0
        Dim spstr As String
        Dim strasm As String
        Dim strmsr As String
        Dim totalrecord As Long
        Dim currentrow As Long
        Dim ProgressBarHandle As Integer
        Dim strprocess As String
        Dim strlabel As String


        ' msrn arrives as a comma list of ASM numbers, e.g. "3,7" gives two values and the SQL
        ' becomes "asmno in ( ?, ? )"; msrn is later reused to hold each MSR number.
        Dim asmValues As List(Of Object) = NumberListValues(msrn)
        sStr = "select asmname,asmno from asm where asmno in ( " & Markers(asmValues.Count) & " )"
        ' A static cursor is used so RecordCount and AbsolutePosition are available for the
        ' progress handling.
        rsasm.Open(ReportCommand(cn, sStr, asmValues), , ADODB.CursorTypeEnum.adOpenStatic, , -1)
        ' This leaves row 1 blank, so the first ASM heading lands on row 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        rn = rn + 1

        totalrecord = rsasm.RecordCount()

        Do While (Not rsasm.EOF)
            'Handle the progress bar 
            If letterformat = 0 Then
                currentrow = rsasm.AbsolutePosition()

                strlabel = "Bill Wise ASM Wise Sale Report" & cdt1 & " To " & cdt2

                If Val(currentrow) = 1 Then
                    ProgressBarHandle = pmsSetProcess("Please Wait !!! Preparing Report.....", strlabel)
                Else
                    'Abort the process if User has clicked on Abort button 
                    If (pmsProcessStatus(ProgressBarHandle, "") = True) Then
                        rsasm.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If

                strprocess = "Gathering Information....."
            End If

            strasm = rsasm.Fields("asmno").Value
            ' The ASM number is bound as a Double through ReportCommand, so asmno from the first
            ' query must be numeric text.
            sStr = "select msr.msrno, msr.msrname, asm.asmno,asm.asmname from (msr left join asm on asm.asmno = msr.asmno) where msr.asmno in ( ? )"
            rsmsr.Open(ReportCommand(cn, sStr, New Object() {CDbl(strasm)}), , ADODB.CursorTypeEnum.adOpenStatic, , -1)

            ' With no MSRs, EOF is already true and the MSR loop below is skipped, so the ASM
            ' shows only its heading.
            If rsmsr.RecordCount > 0 Then rsmsr.MoveFirst()

            myform.MSHFlexGrid1.set_TextMatrix(rn, 1, "ASM")
            myform.MSHFlexGrid1.Row = rn
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
            ' The ASM heading takes its name and number from the current asm row.
            myform.MSHFlexGrid1.set_TextMatrix(rn, 2, rsasm.Fields("asmname").Value + ", " + LTrim(RTrim(Str(rsasm.Fields("asmno").Value))))
            myform.MSHFlexGrid1.Row = rn
            myform.MSHFlexGrid1.Col = 2
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
            ' Advancing by 2 leaves a blank row between the ASM heading and its first MSR.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            rn = rn + 2

            Do While (Not rsmsr.EOF)
                ' Overwrites the caller's msrn argument with the current MSR number, which the
                ' sale and share queries bind.
                msrn = rsmsr.Fields("msrno").Value
                myform.MSHFlexGrid1.set_TextMatrix(rn, 1, "MSR")
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(rn, 2, rsmsr.Fields("msrname").Value + ", " + LTrim(RTrim(Str(rsmsr.Fields("msrno").Value))))
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rn = rn + 1

                ' The form is shown or hidden once per MSR, depending on letterformat.
                If letterformat = 0 Then
                    myform.Show()
                Else
                    myform.Hide()
                End If

                ' Picks invoices dated in the range whose party appears in partysharedetail for
                ' this MSR under a partyshare entry whose sdate is also in the range, sorted by
                ' invoice number and date.
                sStr = "select sale.*,party.pname,district.districtname  from ((sale left join party on party.pcode = sale.pcode) left join district on district.districtno = party.partydistrict) where (invdate between ? and ?) and sale.pcode in (select partysharedetail.partycode from partysharedetail where msrno in ( ? ) and sno in (select partyshare.sno from partyshare where sdate between ? and ? ) order by [partycode]) order by invno,invdate"
                ' The five values follow the order of the "?" markers: invoice date range, MSR
                ' number, then the share date range.
                rssale.Open(ReportCommand(cn, sStr, New Object() {dtFrom, dtTo, CDbl(msrn), dtFrom, dtTo}), , ADODB.CursorTypeEnum.adOpenStatic, , -1)

                Dim tso As Double = 0.0
                Dim tsa As Double = 0.0
                Dim tsr As Double = 0.0
                Dim tsp As Double = 0.0
                Dim tsnet As Double = 0.0
                ' dblnettotal is recomputed for every invoice before use, so it needs no reset
                ' here.
                Dim dblnettotal As Double
                Dim tsshare As Double = 0.0
                i = 0
                If rssale.RecordCount > 0 Then rssale.MoveFirst()

                While Not rssale.EOF
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 0, LTrim(rssale.Fields("invno").Value))
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 1, Format(rssale.Fields("invdate").Value, "dd/MM/yy"))
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 2, rssale.Fields("pname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 3, rssale.Fields("districtname").Value)
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 4, Format(rssale.Fields("total").Value, "#######0.00"))
                    ' Each amount is added to both the MSR subtotal and the grand total right
                    ' after it is written, so the two levels always cover the same invoices.
                    tso = tso + rssale.Fields("total").Value
                    gtso = gtso + rssale.Fields("total").Value
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 5, Format(rssale.Fields("prodwisetax").Value, "#######0.00"))
                    tsa = tsa + rssale.Fields("prodwisetax").Value
                    gtsa = gtsa + rssale.Fields("prodwisetax").Value
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 6, Format(rssale.Fields("prodwisediscount").Value, "#######0.00"))
                    tsr = tsr + rssale.Fields("prodwisediscount").Value
                    gtsr = gtsr + rssale.Fields("prodwisediscount").Value
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 7, Format(rssale.Fields("cashdiscount").Value, "#######0.00"))
                    tsp = tsp + rssale.Fields("cashdiscount").Value
                    gtsp = gtsp + rssale.Fields("cashdiscount").Value
                    ' Net subtracts both discounts from the sale total but leaves tax out, e.g.
                    ' total 1000, product discount 50, cash discount 20 gives 930.
                    dblnettotal = rssale.Fields("total").Value - rssale.Fields("prodwisediscount").Value - rssale.Fields("cashdiscount").Value

                    spstr = rssale.Fields("pcode").Value

                    ' Finds this MSR's share row for the invoice's party within the date range;
                    ' only the first returned row's msrper is read.
                    sStr = "select partysharedetail.* from partysharedetail where msrno in ( ? ) and partycode in ( ? ) and sno in (select partyshare.sno from partyshare where sdate between ? and ? )"
                    rs.Open(ReportCommand(cn, sStr, New Object() {CDbl(msrn), CDbl(spstr), dtFrom, dtTo}), , ADODB.CursorTypeEnum.adOpenStatic, , -1)

                    myform.MSHFlexGrid1.set_TextMatrix(rn, 8, Format(dblnettotal, "########0.00"))
                    tsnet = tsnet + dblnettotal
                    gtnet = gtnet + dblnettotal
                    ' Share is msrper percent of net, e.g. msrper 10 on a net of 930 gives 93.00.
                    myform.MSHFlexGrid1.set_TextMatrix(rn, 9, Format(rs.Fields("msrper").Value / 100 * dblnettotal, "########0.00"))
                    tsshare = tsshare + rs.Fields("msrper").Value / 100 * dblnettotal
                    gtshare = gtshare + rs.Fields("msrper").Value / 100 * dblnettotal
                    ' rs is closed after each invoice so the same Recordset can be reopened for
                    ' the next one.
                    rs.Close()
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    rn = rn + 1
                    i = i + 1
                    ts = ts + 1
                    rssale.MoveNext()
                End While
                rssale.Close()

                ' A blank row separates the last invoice from the MSR total row.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                rn = rn + 1
                myform.MSHFlexGrid1.set_TextMatrix(rn, 0, "TOTAL")
                ' Str puts a leading space before a non-negative count, e.g. " 4".
                myform.MSHFlexGrid1.set_TextMatrix(rn, 1, Str(i))
                myform.MSHFlexGrid1.set_TextMatrix(rn, 4, Format(tso, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rn, 5, Format(tsa, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rn, 6, Format(tsr, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rn, 7, Format(tsp, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rn, 8, Format(tsnet, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(rn, 9, Format(tsshare, "########0.00"))

                ' CellFontBold applies to the cell selected by Row and Col, so each column of the
                ' total row is selected and bolded in turn.
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 3
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 4
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 5
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 6
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 8
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = rn
                myform.MSHFlexGrid1.Col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                ' Advancing by 2 leaves a blank row before the next MSR heading, or before the
                ' next ASM heading after the last MSR.
                rsmsr.MoveNext()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                rn = rn + 2
            Loop
            rsmsr.Close()

            rsasm.MoveNext()

        Loop

        rsasm.Close()


        ' The grand total row follows a blank row after the last block and uses ts, the invoice
        ' count across every MSR.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        rn = rn + 1
        myform.MSHFlexGrid1.set_TextMatrix(rn, 0, "G TOTAL")
        myform.MSHFlexGrid1.set_TextMatrix(rn, 1, Str(ts))
        myform.MSHFlexGrid1.set_TextMatrix(rn, 4, Format(gtso, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rn, 5, Format(gtsa, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rn, 6, Format(gtsr, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rn, 7, Format(gtsp, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rn, 8, Format(gtnet, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(rn, 9, Format(gtshare, "########0.00"))

        ' Every cell of the grand total row is selected in turn to get the same yellow, bold style
        ' as the ASM headings.
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 7
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 8
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = rn
        myform.MSHFlexGrid1.Col = 9
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        ' Closes the progress window opened on the first ASM record, then the connection.
        pmsCloseProcess(ProgressBarHandle)
        cn.Close()
    End Sub

    ''' <summary>
    ''' Builds a text command on cn and appends one unnamed input parameter per value in order: Date
    ''' values become adDate and all others adDouble, so every value bound here must be a date or
    ''' convert to a number.
    ''' </summary>
    Private Function ReportCommand(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal values As IEnumerable(Of Object)) As ADODB.Command
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For Each value As Object In values
            ' Size 0 is passed because date and double parameters have a fixed size.
            Dim kind As ADODB.DataTypeEnum = If(TypeOf value Is Date, ADODB.DataTypeEnum.adDate, ADODB.DataTypeEnum.adDouble)
            cmd.Parameters.Append(cmd.CreateParameter("", kind, ADODB.ParameterDirectionEnum.adParamInput, 0, value))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Splits the text on commas, skips blank or whitespace-only items, and converts the rest with
    ''' CDbl, e.g. "3, 7,,12" gives 3, 7 and 12; an item that is not numeric makes CDbl throw.
    ''' </summary>
    Private Function NumberListValues(ByVal list As Object) As List(Of Object)
        Dim values As New List(Of Object)
        For Each item As String In CStr(list).Split(","c)
            If item.Trim() <> "" Then values.Add(CDbl(item.Trim()))
        Next
        Return values
    End Function

    ''' <summary>
    ''' Returns count markers joined by ", ", e.g. 3 gives "?, ?, ?"; a count of 0 makes a
    ''' zero-length array and an empty string.
    ''' </summary>
    Private Function Markers(ByVal count As Integer) As String
        Dim marks(count - 1) As String
        For n As Integer = 0 To count - 1
            marks(n) = "?"
        Next
        Return String.Join(", ", marks)
    End Function
End Class
