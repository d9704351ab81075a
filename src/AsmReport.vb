' Builds a bill-wise sales report in the form's flex grid, grouped first by ASM and then by MSR.
' The ASM numbers in msrn are loaded first; for each ASM its MSR rows are loaded, and for each MSR
' the sale invoices in the date range are written out. Those invoices come from parties linked to
' that MSR through partysharedetail, within a partyshare period. Each invoice row carries its
' amounts and the MSR's share of the net amount, followed by an MSR subtotal row and a final
' grand-total row. AsmInListPlaceholders appends values to a parameter list in the same order its
' "?" marks appear in the SQL, and AsmOpenStaticRecordset binds that list positionally. Every
' query's parameter list must therefore be built in the order of its placeholders.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Collections.Generic
Imports System.Globalization
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4
    Public Sub AsmReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any run-time error skips the failing statement and execution carries on, so a failed
        ' query or grid call leaves that cell or sum untouched rather than stopping the report.
        On Error Resume Next
        Dim obj As clsPmsErrorLog
        obj = New clsPmsErrorLog
        Dim cnn As New ADODB.Connection
        ' The connection stays open for every query below and is closed either at the end or on
        ' the early exit from the progress check.
        cnn.Open(constring)
        Dim dt1 As Date = AsmParseQueryDate(p_Dt1)
        Dim dt2 As Date = AsmParseQueryDate(p_Dt2)
        Dim prm As List(Of Object)
        Dim inList As String
        Dim z, qty1, x1, jj As Integer
        Dim q, xsql As String
        Dim i, Od, k As Integer
        Dim qty, sa, sa1, sa2, sa3, sa18, sa19 As Double
        Dim Rs3 As New Recordset
        Dim Rs As New Recordset
        Dim Rs2 As New Recordset
        Dim rs1 As New Recordset
        Dim s(10) As String
        Dim hrow As Integer
        ' Row 0 is the fixed header row. Rows is kept at exactly z + 2 from here on (3 with z =
        ' 1), so row z and the row after it always exist before they are written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(10)
        myform.MSHFlexGrid1.fixedrows = 1
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.text = "Bill Wise ASM Wise Sale Report"
        myform.Label3.text = "Bill Wise ASM Wise Sale Report  From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        s(1) = "INV NO"
        s(2) = "INV DATE"
        s(3) = "PARTY NAME"

        s(4) = "CITY"
        s(5) = "SALE AMT"
        s(6) = "TAX AMT"
        s(7) = "DISC AMT"
        s(8) = "CASH DISC"
        s(9) = "NET AMT"
        s(10) = "SHARE AMT"
        ' Header texts sit in s(1) to s(10) and go to columns 0 to 9; s(0) is never used.
        For i = 0 To 9
            myform.MSHFlexGrid1.set_TextMatrix(0, i, s(i + 1))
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

        ' Alignment 1 is left-centre and 7 is right-centre in the flex grid's alignment settings,
        ' so text columns are left-aligned and the amount columns 4 to 9 right-aligned. Column 0
        ' gets no fixed-row alignment.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 1)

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
        ' z is the grid row being written; the sa sums and qty run across the whole report.
        z = 1
        qty1 = 0
        qty = 0
        sa = 0
        sa1 = 0
        sa2 = 0
        sa3 = 0
        sa19 = 0
        sa18 = 0
        prm = New List(Of Object)
        ' On entry msrn is read as a comma list of ASM numbers. Each entry becomes one "?" here
        ' and one value in prm.
        q = "select asmname,asmno from asm where asmno in ( " & AsmInListPlaceholders(msrn, prm) & " )"
        rs1 = Nothing
        rs1 = AsmOpenStaticRecordset(cnn, q, prm)
        ' The first ASM header lands on row 2, with Rows at 4 and z at 2, keeping Rows = z + 2.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        z = z + 1
        Dim vcnt1 As Long
        vcnt1 = rs1.RecordCount
        Dim i1 As Integer
        While Not rs1.EOF
            Dim vn_currec As Integer
            Dim vn_recno As Long
            Dim vn_senddstr As String
            Dim vn_recstr As String
            Dim cid As Integer
            ' The progress display is used only when letterformat is 0. Otherwise i1 stays 0 and
            ' that is what pmsCloseProcess gets at the end.
            If letterformat = 0 Then
                ' AbsolutePosition is 1 on the first ASM row, which creates the progress display.
                ' On later rows, a True result from pmsProcessStatus closes the open recordsets
                ' and the connection and returns, leaving the rows written so far.
                vn_currec = rs1.AbsolutePosition
                vn_recno = vn_currec
                vn_senddstr = "Bill Wise ASM Wise Sale Report From: " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(vn_recno) = 1 Then
                    i1 = pmsSetProcess("Please Wait !!! Preparing Report.....", vn_senddstr)
                Else
                    If pmsProcessStatus(i1, "") Then
                        If Not IsNothing(Rs) AndAlso Rs.State = 1 Then Rs.Close()
                        If rs1.State = 1 Then rs1.Close()
                        cnn.Close()
                        Exit Sub
                    End If
                End If
                vn_recstr = "Gathering Information....."
            End If
            Dim Cityid As String
            ' The current ASM number is passed through the same list helper, so it becomes a
            ' single placeholder.
            Cityid = rs1!asmno
            prm = New List(Of Object)
            q = "select msr.msrno, msr.msrname, asm.asmno,asm.asmname from (msr left join asm on asm.asmno = msr.asmno) where msr.asmno in ( " & AsmInListPlaceholders(Cityid, prm) & " )"
            Rs = Nothing
            Rs = AsmOpenStaticRecordset(cnn, q, prm)
            ' MoveFirst is called only when rows exist; the static cursor from
            ' AsmOpenStaticRecordset is what makes RecordCount usable here.
            If Rs.RecordCount > 0 Then Rs.MoveFirst()
            ' Marks the ASM header row with a yellow, bold "ASM" cell next to the name cell.
            myform.MSHFlexGrid1.set_TextMatrix(z, 1, "ASM")
            myform.MSHFlexGrid1.Row = z
            myform.MSHFlexGrid1.col = 1
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True

            ' The ASM name and number are taken from the current ASM row.
            myform.MSHFlexGrid1.set_TextMatrix(z, 2, rs1("asmname").Value + ", " + LTrim(RTrim(Str(rs1("asmno").Value))))
            myform.MSHFlexGrid1.Row = z
            myform.MSHFlexGrid1.col = 2
            myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            myform.MSHFlexGrid1.CellFontBold = True
            ' Adding two rows leaves one blank row between the ASM header and its first MSR row;
            ' e.g. ASM on row 2, MSR on row 4.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
            z = z + 2

            While Not Rs.EOF
                ' msrn is overwritten with the current MSR number, so the two queries below use
                ' just this MSR. The original ASM list was only needed for the first query, which
                ' has already run.
                msrn = Rs("msrno").Value
                myform.MSHFlexGrid1.set_TextMatrix(z, 1, "MSR")
                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.set_TextMatrix(z, 2, Rs("msrname").Value + ", " + LTrim(RTrim(Str(Rs("msrno").Value))))

                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                z = z + 1
                ' Runs on every MSR, so the form's visibility follows letterformat for the whole
                ' report.
                If letterformat = 0 Then
                    myform.Show()
                Else
                    myform.Hide()
                End If

                ' Parameter order must match the SQL: dt1 and dt2 for invdate, then the MSR values
                ' for msrno, then dt1 and dt2 again for sdate.
                prm = New List(Of Object)
                prm.Add(dt1)
                prm.Add(dt2)
                inList = AsmInListPlaceholders(msrn, prm)
                prm.Add(dt1)
                prm.Add(dt2)
                ' An invoice is included only if its party appears in partysharedetail for this
                ' MSR under a partyshare whose sdate falls in the same date range.
                q = "select sale.*,party.pname,district.districtname  from ((sale left join party on party.pcode = sale.pcode) left join district on district.districtno = party.partydistrict) where (invdate between ? and ?) and sale.pcode in (select partysharedetail.partycode from partysharedetail where msrno in ( " & inList & " ) and sno in (select partyshare.sno from partyshare where sdate between ? and ? ) order by [partycode]) order by invno,invdate"
                Rs2 = Nothing
                Rs2 = AsmOpenStaticRecordset(cnn, q, prm)

                ' The sm sums are this MSR's subtotals and start again at zero for each MSR; the
                ' matching sa sums keep adding for the grand total.
                Dim sm As Double = 0
                Dim sm1 As Double = 0
                Dim sm2 As Double = 0
                Dim sm3 As Double = 0
                Dim sm19 As Double = 0
                Dim sm18 As Double = 0
                i = 0
                If Rs2.RecordCount > 0 Then Rs2.MoveFirst()
                While Not Rs2.EOF

                    myform.MSHFlexGrid1.set_TextMatrix(z, 0, LTrim(Rs2("invno").Value))
                    myform.MSHFlexGrid1.set_TextMatrix(z, 1, Format(Rs2("invdate").Value, "dd/MM/yy"))
                    myform.MSHFlexGrid1.set_TextMatrix(z, 2, Rs2!pname)
                    myform.MSHFlexGrid1.set_TextMatrix(z, 3, Rs2!districtname)
                    myform.MSHFlexGrid1.set_TextMatrix(z, 4, Format(Rs2("total").Value, "#######0.00"))
                    sm = sm + Rs2("total").Value
                    sa = sa + Rs2("total").Value
                    myform.MSHFlexGrid1.set_TextMatrix(z, 5, Format(Rs2("prodwisetax").Value, "#######0.00"))
                    sm1 = sm1 + Rs2("prodwisetax").Value
                    sa1 = sa1 + Rs2("prodwisetax").Value

                    myform.MSHFlexGrid1.set_TextMatrix(z, 6, Format(Rs2("prodwisediscount").Value, "#######0.00"))
                    sm2 = sm2 + Rs2("prodwisediscount").Value
                    sa2 = sa2 + Rs2("prodwisediscount").Value
                    myform.MSHFlexGrid1.set_TextMatrix(z, 7, Format(Rs2("cashdiscount").Value, "#######0.00"))
                    sm3 = sm3 + Rs2("cashdiscount").Value
                    sa3 = sa3 + Rs2("cashdiscount").Value

                    ' Net amount is total minus both discounts, with tax left out; e.g. total
                    ' 1000, discount 50 and cash discount 20 give 930.00.
                    Dim neta As Double
                    neta = Rs2("total").Value - Rs2("prodwisediscount").Value - Rs2("cashdiscount").Value

                    Dim ss As String
                    ss = Rs2("pcode").Value
                    ' Parameter order here is the MSR value, then the invoice's party code, then
                    ' dt1 and dt2, matching the three placeholder groups in the SQL below.
                    prm = New List(Of Object)
                    inList = AsmInListPlaceholders(msrn, prm)
                    Dim partyList As String = AsmInListPlaceholders(ss, prm)
                    prm.Add(dt1)
                    prm.Add(dt2)
                    q = "select partysharedetail.* from partysharedetail where msrno in ( " & inList & " ) and partycode in (" & partyList & ") and sno in (select partyshare.sno from partyshare where sdate between ? and ? )"
                    Rs3 = Nothing
                    Rs3 = AsmOpenStaticRecordset(cnn, q, prm)

                    myform.MSHFlexGrid1.set_TextMatrix(z, 8, Format(neta, "########0.00"))
                    sm19 = sm19 + neta
                    sa19 = sa19 + neta
                    ' Only the first matching partysharedetail row is read. With msrper 10 and net
                    ' 930, the share is 10 / 100 * 930 = 93.00. If no row matches, reading msrper
                    ' raises an error, so this cell and both share sums below are skipped for that
                    ' invoice.
                    myform.MSHFlexGrid1.set_TextMatrix(z, 9, Format(Rs3.Fields("msrper").Value / 100 * neta, "########0.00"))

                    sm18 = sm18 + (Rs3.Fields("msrper").Value / 100 * neta)
                    sa18 = sa18 + (Rs3.Fields("msrper").Value / 100 * neta)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    z = z + 1
                    i = i + 1
                    ' i counts invoices for the current MSR only, while qty counts them across the
                    ' whole report.
                    qty = qty + 1

                    Rs2.MoveNext()
                    ' Rs3 is opened once per invoice and closed here, so only one share recordset
                    ' is open at a time.
                    If Not IsNothing(Rs3) Then
                        If Rs3.State = 1 Then Rs3.Close()
                        Rs3 = Nothing
                    End If
                End While
                If Not IsNothing(Rs2) Then
                    If Rs2.State = 1 Then Rs2.Close()
                    Rs2 = Nothing
                End If
                ' Because z already points at the spare row after the last invoice, this step
                ' leaves one blank row before the TOTAL row.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                z = z + 1
                myform.MSHFlexGrid1.set_TextMatrix(z, 0, "TOTAL")
                ' Str puts a leading space before a non-negative number, so 5 invoices show as "
                ' 5".
                myform.MSHFlexGrid1.set_TextMatrix(z, 1, Str(i))
                myform.MSHFlexGrid1.set_TextMatrix(z, 4, Format(sm, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(z, 5, Format(sm1, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(z, 6, Format(sm2, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(z, 7, Format(sm3, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(z, 8, Format(sm19, "########0.00"))
                myform.MSHFlexGrid1.set_TextMatrix(z, 9, Format(sm18, "########0.00"))

                ' Each cell in the TOTAL row has to be selected by Row and col before CellFontBold
                ' can set it, one column at a time.
                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 0
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 2
                myform.MSHFlexGrid1.CellFontBold = True


                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 3
                myform.MSHFlexGrid1.CellFontBold = True


                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 4
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 5
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 6
                myform.MSHFlexGrid1.CellFontBold = True

                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 7
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 8
                myform.MSHFlexGrid1.CellFontBold = True
                myform.MSHFlexGrid1.Row = z
                myform.MSHFlexGrid1.col = 9
                myform.MSHFlexGrid1.CellFontBold = True
                ' The MSR recordset moves on before two more rows are added, which leaves a blank
                ' row between this TOTAL row and the next MSR or ASM header.
                Rs.MoveNext()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 2
                z = z + 2

            End While
            If Not IsNothing(Rs) Then
                If Rs.State = 1 Then Rs.Close()
                Rs = Nothing
            End If

            rs1.MoveNext()
        End While
        ' The ASM recordset is released only after every ASM has been processed.
        If Not IsNothing(rs1) Then
            If rs1.State = 1 Then rs1.Close()
            rs1 = Nothing
        End If
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        z = z + 1
        ' The grand-total row sits one blank row below the last TOTAL row; column 1 shows the
        ' invoice count from every MSR.
        myform.MSHFlexGrid1.set_TextMatrix(z, 0, "G TOTAL")
        myform.MSHFlexGrid1.set_TextMatrix(z, 1, Str(qty))
        myform.MSHFlexGrid1.set_TextMatrix(z, 4, Format(sa, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(z, 5, Format(sa1, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(z, 6, Format(sa2, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(z, 7, Format(sa3, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(z, 8, Format(sa19, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(z, 9, Format(sa18, "########0.00"))

        ' The whole grand-total row is shaded yellow, but only its column 4 is also made bold.
        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 3
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True
        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow

        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 7
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 8
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.Row = z
        myform.MSHFlexGrid1.col = 9
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


        ' Closes the progress display that was opened on the first ASM row.
        pmsCloseProcess(i1)
        ' The user log gets the form title and at most the first 200 characters of the report
        ' heading.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cnn.Close()
        Rs3 = Nothing
        Rs = Nothing
        Rs2 = Nothing
        rs1 = Nothing
        ' Forces a collection after every reference has been dropped, so the released ADODB
        ' objects can be reclaimed straight away.
        GC.Collect()
    End Sub

    ''' <summary>
    ''' Text that the invariant culture can read is taken as it is. Anything else falls back to
    ''' CDate, which reads it using the current culture's date order.
    ''' </summary>
    Private Function AsmParseQueryDate(ByVal text As String) As Date
        Dim d As Date
        If Date.TryParse(Trim(text), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return CDate(text)
    End Function

    ''' <summary>
    ''' Splits the comma list, trims each entry and skips empty ones. Numeric entries are added as
    ''' Double and all others as strings, with one "?" per value kept. For example, "3, 7,,x" adds
    ''' 3.0, 7.0 and "x" and returns "?, ?, ?". The values are appended to the caller's list, so
    ''' calls must be made in placeholder order.
    ''' </summary>
    Private Function AsmInListPlaceholders(ByVal list As Object, ByVal values As List(Of Object)) As String
        Dim marks As New List(Of String)
        For Each item As String In CStr(list).Split(","c)
            Dim v As String = item.Trim()
            If v.Length = 0 Then Continue For
            If IsNumeric(v) Then
                values.Add(CDbl(v))
            Else
                values.Add(v)
            End If
            marks.Add("?")
        Next
        Return String.Join(", ", marks.ToArray())
    End Function

    ''' <summary>
    ''' Parameters are unnamed and bound strictly in list order. Dates go in as adDate, Doubles as
    ''' adDouble, and everything else as a Unicode string, with its declared size kept at 1 or more
    ''' so an empty string still has a nonzero length.
    ''' </summary>
    Private Function AsmOpenStaticRecordset(ByVal cnn As ADODB.Connection, ByVal sql As String, ByVal values As List(Of Object)) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cnn
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        For Each v As Object In values
            If TypeOf v Is Date Then
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, 0, v))
            ElseIf TypeOf v Is Double Then
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adDouble, ParameterDirectionEnum.adParamInput, 0, v))
            Else
                Dim t As String = CStr(v)
                cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(t.Length, 1), t))
            End If
        Next
        Dim rs As New ADODB.Recordset
        ' A static cursor gives the RecordCount and AbsolutePosition values that the report relies
        ' on for its empty checks and its progress step.
        rs.Open(cmd, , CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        Return rs
    End Function

End Class
