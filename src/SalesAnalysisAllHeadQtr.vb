' Builds a district-by-district sales report in the grid on the passed form, with area name,
' primary sale, net sale, credit note, collection and outstanding columns, followed by a yellow
' totals row. SalesAnalysisAllHeadQtr walks every district over one ADO connection and runs
' date-bounded aggregate queries for each one through OpenDateRangeRecordset. That helper binds
' the report dates as positional parameters. Outstanding is instead summed party by party through
' ReturnBalance as of cdt2. Column totals build up across the whole loop and are written once it
' ends; when letterformat is 0 the form is shown and a progress process can cancel the run midway.
Option Strict Off
Option Explicit On

Imports ADODB
Imports System.Globalization
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' p_Dt1 and p_Dt2 supply the dates bound into every query, while cdt1 and cdt2 only appear in
    ''' the captions, apart from cdt2 also being the balance date for outstanding. qtype 1 reads the
    ''' sale table, 2 reads transferout rows flagged postinginreport, and any other value adds the
    ''' two together.
    ''' </summary>
    Public Sub SalesAnalysisAllHeadQtr(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement is skipped and execution carries on, so a failed query or field
        ' read leaves that cell's Rowcnt at the 0 it was reset to.
        On Error Resume Next
        Dim pmsErr = New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim sql As String
        Dim i, curRow As Integer
        Dim Rowcnt As Double ''28feb2018
        Dim TotDistAmt As Double
        Dim TotalAmt, SumDistAmt, SumHQtrAmt, sumpryajust As Double
        Dim GrandTotalAmt As Double
        Dim ProgressMsg As String
        Dim BarText As String
        Dim MaxRecCount As Long
        Dim CurrentOprtr As String
        Dim ProcessNo As String
        Dim tAbsPos As Long
        Dim ctAbsPos As String
        Dim SeledRecCount As Long
        Dim PrdAmt, ChlnAmt, SchAmt, iCurSchOnBll, eod, OutStanAmt, crnoteamt, collamt As Double
        Dim invamt, invamt1 As Double
        Dim invamt2, collectbalance As Double

        Dim vdcode As Double
        Dim HQcode As Integer
        Dim sql1, sql2 As String
        Dim sql3 As String '27feb2018
        ' These parsed Date values, not the raw strings, are what get bound to the "between ? and
        ' ?" placeholders.
        Dim dDt1 As Date = Date.Parse(p_Dt1, CultureInfo.InvariantCulture)
        Dim dDt2 As Date = Date.Parse(p_Dt2, CultureInfo.InvariantCulture)
        Dim dateParamPairs As Integer
        ' Only indexes 1 to 7 are filled; the loop below maps them onto grid columns 0 to 6.
        Dim ColHead(10)
        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        Dim rsMaintainSub As ADODB.Recordset
        '---------------------
        If letterformat = 0 Then
            ' A non-zero letterformat hides the form and also skips the progress and cancel
            ' handling inside the loop.
            myform.Show()
        Else
            myform.Hide()
        End If


        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.Name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Text = "||Sales Analysis For All HQtr||"
        myform.Label3.Text = "Sales Analysis For All HQtr From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")

        With myform.MSHFlexGrid1
            ' Row 0 is the header and row 1 is the first data row, and every district adds one
            ' more row. For example, 5 districts fill rows 1–5, leave row 6 blank and put the
            ' totals in row 7, giving 9 rows in all.
            .Rows = 3 : .set_Cols(7) : .fixedrows = 1

            ColHead(1) = "HQtr" : ColHead(2) = "AREA NAME" : ColHead(3) = "PRY SALE" : ColHead(4) = "NET SALE" : ColHead(5) = "CREDIT NOTE" : ColHead(6) = "COLLECTION" : ColHead(7) = "OUTSTANDING"
            For i = 0 To 6
                .set_TextMatrix(0, i, ColHead(i + 1))
            Next
            .set_ColWidth(0, 2000)
            .set_ColWidth(1, 1500)
            .set_ColWidth(2, 1500)
            .set_ColWidth(3, 1500)
            .set_ColWidth(4, 1500)
            .set_ColWidth(5, 1500)
            .set_ColWidth(6, 1500)

            ' Alignment value 1 left-aligns the two text columns and 7 right-aligns the five
            ' amount columns, in both the header and the data cells.
            .set_ColAlignment(0, 1)
            .set_ColAlignmentFixed(0, 1)
            .set_ColAlignment(1, 1)
            .set_ColAlignmentFixed(1, 1)
            .set_ColAlignment(2, 7)
            .set_ColAlignmentFixed(2, 7)
            .set_ColAlignment(3, 7)
            .set_ColAlignmentFixed(3, 7)
            .set_ColAlignment(4, 7)
            .set_ColAlignmentFixed(4, 7)
            .set_ColAlignment(5, 7)
            .set_ColAlignmentFixed(5, 7)
            .set_ColAlignment(6, 7)
            .set_ColAlignmentFixed(6, 7)

        End With

        ' The LEFT JOIN keeps districts that have no matching area, whose areaname then comes back
        ' null. Sorting by area name groups the districts of each area together.
        sql = "select district.districtname,district.districtno,district.areano,area.areaname from district LEFT JOIN area ON area.areano=district.areano order by areaNAME"

        rs2 = Nothing
        rs2 = New ADODB.Recordset
        rs2.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
        If rs2.RecordCount > 0 Then rs2.MoveFirst()
        curRow = 1 : TotalAmt = 0
        SumDistAmt = 0
        sumpryajust = 0 : GrandTotalAmt = 0
        collamt = 0 : OutStanAmt = 0
        SumHQtrAmt = 0 : crnoteamt = 0
        ' A static cursor is opened above so that RecordCount returns the real number of
        ' districts.
        MaxRecCount = rs2.RecordCount
        While Not rs2.EOF
            If letterformat = 0 Then

                ' On the first record (position 1) a progress process is started. On every later
                ' record, pmsProcessStatus returning True closes both the recordset and the
                ' connection and leaves before any totals are written.
                ProgressMsg = CStr(rs2.AbsolutePosition)
                SeledRecCount = CLng(ProgressMsg)

                BarText = "Sales Analysis For All HQtr From : " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
                If Val(SeledRecCount) = 1 Then
                    ProcessNo = pmsSetProcess("Please Wait !!! Preparing Report.....", BarText)
                Else
                    If pmsProcessStatus(ProcessNo, "") = True Then
                        rs2.Close()
                        cn.Close()
                        Exit Sub
                    End If
                End If

                ProgressMsg = "Gathering Information....."
            End If
            ' The district number is pasted straight into each IN(...) clause, while the dates go
            ' in as bound parameters.
            vdcode = rs2.Fields("districtno").Value
            With myform.MSHFlexGrid1
                .set_TextMatrix(curRow, 0, rs2.Fields("districtname").Value)
            End With

            With myform.MSHFlexGrid1
                .set_TextMatrix(curRow, 1, rs2.Fields("areaname").Value)
            End With

            '16feb2018
            Rowcnt = 0
            ''''sale column
            If qtype = 1 Then
                ' m7 is the gross amount and m7Dis is total minus product-wise discount.
                ' dateParamPairs counts the "between ? and ?" pairs in the text so that
                ' OpenDateRangeRecordset appends exactly that many date pairs.
                sql = "select sum(gross) as m7,sum(total-prodwisediscount) as m7Dis from sale left join party on party.pcode=sale.pcode where party.partydistrict in(" & vdcode & ") and sale.invdate between ? and ? "
                dateParamPairs = 1
            ElseIf qtype = 2 Then       'transfersales  
                sql = "select sum(gross) as m7,sum(total-prodwisediscount) as m7Dis from transferout left join party on party.pcode=transferout.pcode where party.partydistrict in(" & vdcode & ") and transferout.invdate between ? and ?  and postinginreport=true"
                dateParamPairs = 1
            Else        'sale alongwith transfersale
                sql1 = "select sum(gross) as m71,sum(total-prodwisediscount) as m7Dis1 from sale left join party on party.pcode=sale.pcode where party.partydistrict in(" & vdcode & ") and sale.invdate between ? and ? "
                sql2 = "select sum(gross) as m71,sum(total-prodwisediscount) as m7Dis1 from transferout left join party on party.pcode=transferout.pcode where party.partydistrict in(" & vdcode & ") and transferout.invdate between ? and ?  and postinginreport=true"
                ' The outer query adds the two per-table sums. For example, sale gross 1000 plus
                ' transfer gross 250 gives m7 = 1250. SUM skips a null side, and only when both
                ' sides are null does m7 come back null.
                sql = "select sum(m71) as m7, sum(m7Dis1) as m7Dis from (" & sql1 & " union all " & sql2 & ")"
                dateParamPairs = 2
            End If
            rs = Nothing
            rs = OpenDateRangeRecordset(cn, sql, dDt1, dDt2, dateParamPairs)
            ' A SUM over no matching rows returns Null, so Rowcnt stays 0 in that case.
            If Not IsDBNull(rs.Fields("m7").Value) Then
                Rowcnt = Val(rs.Fields("m7").Value)
            End If

            ' Only positive sums are shown and added to TotalAmt. SumHQtrAmt is set to 0 before
            ' the loop and not changed afterwards, so the other branch writes 0.00.
            If Rowcnt > 0 Then
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 2, Format$(Rowcnt, "########0.00"))
                End With

                TotalAmt += Rowcnt
            Else
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 2, Format$(SumHQtrAmt, "########0.00"))
                End With
            End If
            '16feb2018
            Rowcnt = 0
            If Not IsDBNull(rs.Fields("m7DIS").Value) Then
                Rowcnt = Val(rs.Fields("m7dis").Value)
            End If
            ' Net sale follows the same rule as primary sale: a positive sum goes into column 3
            ' and SumDistAmt, and anything else shows as 0.00.
            If Rowcnt > 0 Then
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 3, Format$(Rowcnt, "########0.00"))
                End With

                SumDistAmt += Rowcnt
            Else
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 3, Format$(SumHQtrAmt, "########0.00"))
                End With
            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If

            '16feb2018
            collectbalance = 0
            'credit note
            sql = "select sum(amount-lessdiscount) as m7 from credit left join party on party.pcode=credit.pcode where party.partydistrict IN(" & vdcode & ") AND credit.creditdate between ? and ? "
            rs = Nothing
            rs = OpenDateRangeRecordset(cn, sql, dDt1, dDt2, 1)
            Rowcnt = 0
            If Not IsDBNull(rs.Fields("m7").Value) Then
                Rowcnt = CDbl(rs.Fields("m7").Value)
            End If
            ' The credit-note test is non-zero rather than positive, so a negative credit sum is
            ' displayed and lowers crnoteamt.
            If Rowcnt <> 0 Then
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 4, Format$(Rowcnt, "########0.00"))
                End With

                crnoteamt += Rowcnt
            Else
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 4, Format$(SumHQtrAmt, "########0.00"))
                End With
            End If
            collectbalance = 0
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If
            '16feb2018
            sql = "select sum(cramount) as m7 from moneydetail LEFT JOIN party ON party.pcode=moneydetail.pcode WHERE party.partydistrict IN(" & vdcode & ") AND moneydetail.mdate between ? and ? "
            rs = Nothing
            rs = OpenDateRangeRecordset(cn, sql, dDt1, dDt2, 1)
            Rowcnt = 0
            If Not IsDBNull(rs.Fields("m7").Value) Then
                Rowcnt = CDbl(rs.Fields("m7").Value)
            End If
            If Rowcnt > 0 Then
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 5, Format$(Rowcnt, "########0.00"))
                End With

                collamt += Rowcnt
            Else
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 5, Format$(SumHQtrAmt, "########0.00"))
                End With
            End If
            If Not IsNothing(rs) Then
                If rs.State = 1 Then rs.Close()
                rs = Nothing
            End If


            rs1 = New ADODB.Recordset
            ' Str puts a leading space before a positive number, which the trims remove before the
            ' value is placed in the SQL text.
            sql = "select party.* from party where partydistrict=" & LTrim(RTrim(Str(vdcode)))

            rs1 = Nothing
            rs1 = New ADODB.Recordset
            rs1.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)
            Rowcnt = 0

            If rs1.RecordCount > 0 Then

                rs1.MoveFirst()
                Do Until rs1.EOF
                    ' Outstanding is a point-in-time figure: each party's pcode is passed to
                    ' ReturnBalance with cdt2, and the results are added up regardless of cdt1.
                    HQcode = rs1.Fields("pcode").Value
                    Rowcnt = CDbl((Rowcnt) + ReturnBalance(HQcode, cdt2, cn, ""))

                    rs1.MoveNext()
                Loop

            End If

            If Not IsNothing(rs1) Then
                If rs1.State = 1 Then rs1.Close()
                rs1 = Nothing
            End If

            ' When the total is not positive, the cell gets the literal "0.00" and OutStanAmt is
            ' left unchanged.
            If Rowcnt > 0 Then
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 6, Format$(Rowcnt, "########0.00"))
                End With

                OutStanAmt += Rowcnt
            Else
                With myform.MSHFlexGrid1
                    .set_TextMatrix(curRow, 6, "0.00")
                End With
            End If


            With myform.MSHFlexGrid1
                .Rows = .Rows + 1
            End With
            curRow = curRow + 1
            rs2.MoveNext()
        End While

        If Not IsNothing(rs2) Then
            If rs2.State = 1 Then rs2.Close()
            rs2 = Nothing
        End If

        TotDistAmt = curRow - 1

        With myform.MSHFlexGrid1
            ' This adds the blank separator row and moves curRow to the totals row, which sits two
            ' rows below the last district.
            .Rows = .Rows + 1
        End With
        curRow = curRow + 1
        'TOT
        With myform.MSHFlexGrid1
            ' Setting Row and Col selects the cell so that CellBackColor applies to it, whereas
            ' set_TextMatrix writes text without changing the selection.
            .Row = curRow
            .Col = 0
            .CellBackColor = System.Drawing.Color.Yellow
            ' curRow - 2 equals the number of districts processed, so 5 districts give "Total :
            ' 5".
            .set_TextMatrix(curRow, 0, "Total : " & LTrim(RTrim(Str$(curRow - 2))))
        End With


        With myform.MSHFlexGrid1
            .Row = curRow
            .Col = 2
            .CellBackColor = System.Drawing.Color.Yellow
            .set_TextMatrix(curRow, 2, Format$(TotalAmt, "########0.00"))
        End With
        With myform.MSHFlexGrid1
            .Row = curRow
            .Col = 3
            .CellBackColor = System.Drawing.Color.Yellow
            .set_TextMatrix(curRow, 3, Format$(SumDistAmt, "########0.00"))
        End With
        With myform.MSHFlexGrid1
            .Row = curRow
            .Col = 4
            .CellBackColor = System.Drawing.Color.Yellow
            .set_TextMatrix(curRow, 4, Format$(crnoteamt, "########0.00"))
        End With
        With myform.MSHFlexGrid1
            .Row = curRow
            .Col = 5
            .CellBackColor = System.Drawing.Color.Yellow
            .set_TextMatrix(curRow, 5, Format$(collamt, "########0.00"))
        End With
        With myform.MSHFlexGrid1
            .Row = curRow
            .Col = 6
            .CellBackColor = System.Drawing.Color.Yellow
            .set_TextMatrix(curRow, 6, Format$(OutStanAmt, "########0.00"))
        End With

        ' Once the grid is complete, the progress process is closed and the form title plus the
        ' first 200 characters of the caption are written to the user log.
        pmsCloseProcess(ProcessNo)
        WriteUserlog(myform.Text, Mid(CStr(myform.Label3.Text), 1, 200), constring, LoginOperator)


        cn.Close()

        rs = Nothing
        rs1 = Nothing
        rs2 = Nothing

        ' Forces a garbage collection after the connection is closed and the recordset references
        ' above are dropped.
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Runs a parameterised text query and returns it as a static-cursor recordset, which the
    ''' caller closes. ADO binds "?" placeholders by position, so for each pair dt1 and then dt2 are
    ''' appended. With pairs = 2, for instance, the order is dt1, dt2, dt1, dt2, matching the sale
    ''' half and then the transfer half of the union.
    ''' </summary>
    Private Function OpenDateRangeRecordset(ByVal cn As ADODB.Connection, ByVal sql As String, ByVal dt1 As Date, ByVal dt2 As Date, ByVal pairs As Integer) As ADODB.Recordset
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = cn
        cmd.CommandText = sql
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        For k As Integer = 1 To pairs
            ' The parameters are unnamed and typed adDate; only the order in which they are
            ' appended links them to their placeholders.
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , dt1))
            cmd.Parameters.Append(cmd.CreateParameter("", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , dt2))
        Next
        Dim r As New ADODB.Recordset
        r.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
        Return r
    End Function

End Class
