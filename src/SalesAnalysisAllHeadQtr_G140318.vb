' Builds a head-quarter sales analysis in the form's MSHFlexGrid, with one row per district
' ordered by area name, then a yellow totals row. For each district, date-parameterised queries
' sum gross and net sales, credit notes and collections over p_Dt1 to p_Dt2, and outstanding is
' the sum of ReturnBalance over every party in that district as of cdt2. OpenWithDateRange runs
' each of these date queries by binding the two date strings to the query's "?" markers in turn. A
' single connection, cn1, serves every query and is closed on both the normal and the cancelled
' exit.
Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' p_Dt1 and p_Dt2 are the text dates bound into the queries, while cdt1 and cdt2 are used for
    ''' the caption, the progress message and the balance date. letterformat 0 shows the form and a
    ''' progress dialog, and any other value hides the form and skips the progress dialog.
    ''' </summary>
    Sub SalesAnalysisAllHeadQtr_G140318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Int32 = 0)
        On Error Resume Next
        Dim MySQLStr As Object
        Dim I As Object
        Dim J As Object
        Dim Row As Object
        Dim Salesman As Object
        Dim SqlStr As Object
        Dim k As Object
        Dim cn As Object
        Dim rs As Object
        Dim LastPmsProcessPos As Object
        Dim mymsg As Object
        Dim TmpStr As String
        Dim RecCount As Int64
        Dim RecPos As Int64
        Dim qty As Object
        Dim m1 As Object
        Dim m2 As Object
        Dim m3 As Object
        Dim m4 As Object
        Dim m5 As Object
        Dim m6 As Object
        Dim totnetamt As Double = 0.0#
        Dim totamt As Double = 0.0#
        Dim totcvalue As Double = 0.0#
        Dim totoutamt As Double = 0.0#
        Dim totcollection As Double = 0.0#
        Dim m7 As Object
        Dim m10 As Object
        Dim m9 As Object
        Dim m8 As Integer
        Dim m11 As Object
        Dim cn1 As New Connection
        ADOStrcnn = constring
        ' cn1 is opened once and passed to every query and to ReturnBalance, so it has to stay
        ' open until the totals are written.
        cn1.Open(constring)
        Dim rsHQ As ADODB.Recordset
        Dim rsArea As New ADODB.Recordset
        Dim rsPRate As New ADODB.Recordset
        Dim rsDis As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rs3 As New ADODB.Recordset
        Dim rs4 As New ADODB.Recordset
        Dim rs5 As New ADODB.Recordset
        Dim rs31 As New ADODB.Recordset
        With myform

            ' The grid starts with 4 rows and gains one more per district plus one for the total,
            ' so a blank row remains between the last district and the total row.
            .MSHFlexGrid1.Rows = 4
            .MSHFlexGrid1.set_Cols(7)
            .MSHFlexGrid1.FixedCols = 2
            If letterformat = 0 Then
                myform.Show()
            Else
                myform.Hide()
            End If

            .Label3.Font = New System.Drawing.Font(.Label3.Font.name.ToString, .Label3.Font.size, System.Drawing.FontStyle.Bold)
            .Text = "Sales Analysis For All Head Quarter"
            .Label3.Text = "Sales Analysis For All H. Qtr. From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
            ' Header(1) to Header(7) map to grid columns 0 to 6 through the J + 1 offset in the
            ' loop below, so Header(0) is never written.
            Dim Header(10) As Object
            Header(1) = "Head Qtr."
            Header(1 + 1) = "Area Name"
            Header(2 + 1) = "Pry. Sale"
            Header(3 + 1) = "Net Sale"
            Header(4 + 1) = "Credit Note"
            Header(5 + 1) = "Collection"
            Header(6 + 1) = "Outstanding"
            For J = 0 To 6
                .MSHFlexGrid1.set_TextMatrix(0, J, Header(J + 1))
            Next
            .MSHFlexGrid1.set_ColWidth(0, 3000)
            .MSHFlexGrid1.set_ColWidth(1, 3000)
            .MSHFlexGrid1.set_ColWidth(2, 1500)
            .MSHFlexGrid1.set_ColWidth(3, 1500)
            .MSHFlexGrid1.set_ColWidth(4, 1500)
            .MSHFlexGrid1.set_ColWidth(5, 1500)
            .MSHFlexGrid1.set_ColWidth(6, 1500)
            .MSHFlexGrid1.set_ColAlignment(0, 1)
            .MSHFlexGrid1.set_ColAlignment(1, 1)
            .MSHFlexGrid1.set_ColAlignment(2, 7)
            .MSHFlexGrid1.set_ColAlignment(3, 7)
            .MSHFlexGrid1.set_ColAlignment(4, 7)
            .MSHFlexGrid1.set_ColAlignment(5, 7)
            .MSHFlexGrid1.set_ColAlignment(6, 7)

            rsHQ = New ADODB.Recordset
            ' The LEFT JOIN keeps districts that have no matching area, and ordering by area name
            ' groups head quarters of the same area together in the grid.
            MySQLStr = "select district.districtname,district.districtno,district.areano,area.areaname from district LEFT JOIN area ON area.areano=district.areano order by areaNAME"
            rsHQ.Open(MySQLStr, cn1, CursorTypeEnum.adOpenStatic)
            ' A static cursor makes RecordCount available, and when there are no rows the loop is
            ' skipped, leaving only a zero total row.
            If rsHQ.RecordCount > 0 Then rsHQ.MoveFirst()
            Row = 1
            totamt = 0.0#
            SqlStr = 0
            totnetamt = 0.0#
            totcvalue = 0.0#
            totoutamt = 0.0#
            totcollection = 0.0#
            m3 = 0
            m6 = 0
            RecCount = rsHQ.RecordCount
            Do While rsHQ.EOF = False
                If letterformat = 0 Then
                    LastPmsProcessPos = rsHQ.AbsolutePosition
                    RecPos = CLng(LastPmsProcessPos)
                    mymsg = "Sales Analysis For All Head Quarter From " & CStr(cdt1) & " To " & CStr(cdt2)
                    ' On the first record the progress dialog is created and its handle is kept in
                    ' Salesman; later records pass that handle to pmsProcessStatus, and a True
                    ' result closes the connection and leaves without writing totals.
                    If Val(RecPos) = 1 Then
                        Salesman = pmsSetProcess("Please Wait !!! Preparing Report.....", mymsg)
                    Else
                        If pmsProcessStatus(Salesman, "") Then
                            cn1.Close()
                            Exit Sub
                        End If
                    End If
                    TmpStr = "Gathering Information....."
                End If
                ' The district number is spliced straight into the IN(...) lists below, while only
                ' the dates go through parameters.
                k = rsHQ("districtno").Value
                .MSHFlexGrid1.set_TextMatrix(Row, 0, rsHQ("districtname").Value)
                .MSHFlexGrid1.set_TextMatrix(Row, 1, rsHQ("areaname").Value)
                qty = 0
                ' qtype 1 reads sale, qtype 2 reads transferout rows marked postinginreport, and
                ' any other value adds the two through the union so that both column aliases m7
                ' and m7Dis stay the same.
                If qtype = 1 Then
                    '---- Primary........Sales 
                    MySQLStr = "select sum(gross) as m7,sum(total-prodwisediscount) as m7Dis from sale left join party on party.pcode=sale.pcode where party.partydistrict in(" & k & ") and sale.invdate between ? and ? "
                ElseIf qtype = 2 Then
                    '---- Mall ------ TransferOut
                    MySQLStr = "select sum(gross) as m7,sum(total-prodwisediscount) as m7Dis from transferout left join party on party.pcode=transferout.pcode where party.partydistrict in(" & k & ") and transferout.invdate between ? and ?  and postinginreport=true"
                Else
                    '----- NET Sales
                    m10 = "select sum(gross) as m71,sum(total-prodwisediscount) as m7Dis1 from sale left join party on party.pcode=sale.pcode where party.partydistrict in(" & k & ") and sale.invdate between ? and ? "
                    m11 = "select sum(gross) as m71,sum(total-prodwisediscount) as m7Dis1 from transferout left join party on party.pcode=transferout.pcode where party.partydistrict in(" & k & ") and transferout.invdate between ? and ?  and postinginreport=true"
                    ' The union text contains four "?" markers, and OpenWithDateRange fills them
                    ' as from, to, from, to, which gives each sub-query its own date range.
                    MySQLStr = "select sum(m71) as m7, sum(m7Dis1) as m7Dis from (" & m10 & " union all " & m11 & ")"
                End If
                ' Each query returns one summed row, and its value is DBNull when no rows match,
                ' which is why every read below is guarded by IsDBNull.
                OpenWithDateRange(rsDis, MySQLStr, cn1, p_Dt1, p_Dt2)
                If Not (IsDBNull(rsDis("m7").Value)) Then
                    qty = Val(rsDis("m7").Value)
                End If
                ' Zero or negative sums are shown as 0.00 by formatting SqlStr, which stays 0, and
                ' they are left out of the column total.
                If qty > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Row, 2, Format(qty, "########0.00"))
                    totamt = totamt + qty
                Else
                    .MSHFlexGrid1.set_TextMatrix(Row, 2, Format(SqlStr, "########0.00"))
                End If
                qty = 0
                If Not (IsDBNull(rsDis("m7DIS").Value)) Then
                    qty = Val(rsDis("m7dis").Value)
                End If
                If qty > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Row, 3, Format(qty, "########0.00"))
                    m3 = m3 + qty
                Else
                    .MSHFlexGrid1.set_TextMatrix(Row, 3, Format(SqlStr, "########0.00"))
                End If
                ' rsDis is reused for each query, so it has to be closed before the next
                ' OpenWithDateRange call opens it again.
                rsDis.Close()
                '-----Credit
                m9 = 0
                MySQLStr = "select sum(amount-lessdiscount) as m7 from credit left join party on party.pcode=credit.pcode where party.partydistrict IN(" & k & ") AND credit.creditdate between ? and ? "
                OpenWithDateRange(rsDis, MySQLStr, cn1, p_Dt1, p_Dt2)
                qty = 0
                If Not (IsDBNull(rsDis("m7").Value)) Then
                    qty = rsDis("m7").Value
                End If
                ' Unlike the other columns, credit notes use <> 0, so a negative credit total is
                ' both displayed and added to m6.
                If qty <> 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Row, 4, Format(qty, "########0.00"))
                    m6 = m6 + qty
                Else
                    .MSHFlexGrid1.set_TextMatrix(Row, 4, Format(SqlStr, "########0.00"))
                End If
                m9 = 0
                rsDis.Close()
                '------collection
                MySQLStr = "select sum(cramount) as m7 from moneydetail LEFT JOIN party ON party.pcode=moneydetail.pcode WHERE party.partydistrict IN(" & k & ") AND moneydetail.mdate between ? and ? "

                OpenWithDateRange(rsDis, MySQLStr, cn1, p_Dt1, p_Dt2)
                qty = 0
                If Not (IsDBNull(rsDis("m7").Value)) Then qty = rsDis("m7").Value
                If qty > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Row, 5, Format(qty, "########0.00"))
                    totcollection = totcollection + qty
                Else
                    .MSHFlexGrid1.set_TextMatrix(Row, 5, Format(SqlStr, "########0.00"))
                End If
                rsDis.Close()
                '-------------outstanding

                rs31 = New ADODB.Recordset
                ' Str puts a leading space before a positive number, which the LTrim/RTrim strips
                ' before the number is placed in the SQL.
                MySQLStr = "select party.* from party where partydistrict=" & LTrim(RTrim(Str(k)))
                rs31.Open(MySQLStr, cn1, CursorTypeEnum.adOpenStatic)
                qty = 0
                If rs31.RecordCount > 0 Then
                    rs31.MoveFirst()
                    Do While rs31.EOF = False


                        m8 = rs31("pcode").Value
                        ' Outstanding is accumulated party by party, adding whatever ReturnBalance
                        ' gives for each party code as of cdt2 through the shared connection.
                        qty = qty + ReturnBalance(m8, cdt2, cn1, "")
                        rs31.MoveNext()
                    Loop
                End If
                rs31.Close()
                rs31 = Nothing
                If qty > 0 Then
                    .MSHFlexGrid1.set_TextMatrix(Row, 6, Format(qty, "########0.00"))
                    totoutamt = totoutamt + qty
                Else
                    .MSHFlexGrid1.set_TextMatrix(Row, 6, "0.00")
                End If
                ' The row count grows before Row advances, so the next district always has a row
                ' to write into.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                Row = Row + 1
                rsHQ.MoveNext()
            Loop
            ' After N districts Row equals N + 1, so m1 holds N, the number of data rows.
            m1 = Row - 1
            '---------total
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            ' Skipping a row leaves a blank line above the total. With 3 districts, Row goes from
            ' 4 to 5, and the total is written in row 5 of an 8-row grid.
            Row = Row + 1
            ' CellBackColor applies to the current cell, so Row and Col are set before each colour
            ' assignment, which colours columns 0 and 2 to 6 but not column 1.
            .MSHFlexGrid1.Row = Row
            .MSHFlexGrid1.Col = 0
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            ' Row - 2 gives the district count. For 3 districts Row is 5, so the label reads
            ' "Total-3", and with no districts it reads "Total-0".
            .MSHFlexGrid1.set_TextMatrix(Row, 0, "Total-" & LTrim(RTrim(Str(Row - 2))))
            .MSHFlexGrid1.Row = Row
            .MSHFlexGrid1.Col = 2
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Row, 2, Format(totamt, "########0.00"))
            .MSHFlexGrid1.Row = Row
            .MSHFlexGrid1.Col = 3
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Row, 3, Format(m3, "########0.00"))
            .MSHFlexGrid1.Row = Row
            .MSHFlexGrid1.Col = 4
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Row, 4, Format(m6, "########0.00"))
            .MSHFlexGrid1.Row = Row
            .MSHFlexGrid1.Col = 5
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Row, 5, Format(totcollection, "########0.00"))
            .MSHFlexGrid1.Row = Row
            .MSHFlexGrid1.Col = 6
            .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
            .MSHFlexGrid1.set_TextMatrix(Row, 6, Format(totoutamt, "########0.00"))

            ' This step is reached both with and without a progress dialog, passing whatever
            ' Salesman holds.
            pmsCloseProcess(Salesman)
            cn1.Close()
            Exit Sub
MyErrorHandler:
            MsgBox(Err.Description & " " & Err.Number)
            Resume Next



        End With
    End Sub

    ''' <summary>
    ''' Runs sqlText as a parameterised command and opens rs on it with a static cursor, binding a
    ''' date to every "?" in the text. The caller reads rs and must close it before passing it in
    ''' again.
    ''' </summary>
    Private Sub OpenWithDateRange(ByVal rs As ADODB.Recordset, ByVal sqlText As String, ByVal cn As ADODB.Connection, ByVal dtFrom As String, ByVal dtTo As String)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sqlText
        cmd.CommandType = CommandTypeEnum.adCmdText
        ' Both strings must be in a form the invariant culture can parse, so the result does not
        ' depend on the machine's regional date settings.
        Dim d1 As Date = Date.Parse(dtFrom.Trim(), System.Globalization.CultureInfo.InvariantCulture)
        Dim d2 As Date = Date.Parse(dtTo.Trim(), System.Globalization.CultureInfo.InvariantCulture)
        ' The "?" markers are counted by the drop in length once they are removed. "between ? and
        ' ?" loses 2 characters, so 2 parameters are appended.
        Dim markerCount As Integer = sqlText.Length - sqlText.Replace("?", "").Length
        For idx As Integer = 0 To markerCount - 1
            ' Even positions get the from date and odd positions the to date, so markers must
            ' appear in from/to pairs. For 4 markers the order is d1, d2, d1, d2.
            cmd.Parameters.Append(cmd.CreateParameter("", DataTypeEnum.adDate, ParameterDirectionEnum.adParamInput, , If(idx Mod 2 = 0, d1, d2)))
        Next
        rs.Open(cmd, , CursorTypeEnum.adOpenStatic)
    End Sub


End Class
