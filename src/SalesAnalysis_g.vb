' Builds an on-screen party analysis in the form's MSHFlexGrid. Each party with account type 1 is
' listed in district order with its summed sale gross, its summed inventory amount and two figures
' derived from them for a date range. SalesAnalysis_g holds one ADO connection for the whole run.
' For each party row it calls OpenPartyRangeQuery twice to fill two recordsets, which it closes
' before the next party reuses them. Running totals are kept in local doubles and written to a
' highlighted grand total row after the loop.
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' The form is late bound and must expose MSHFlexGrid1, Label3, Text, Show and Hide. p_Dt1 and
    ''' p_Dt2 bound the queries, while cdt1 and cdt2 only feed the captions. A nonzero letterformat
    ''' skips the progress display and leaves the form hidden.
    ''' </summary>
    Public Sub SalesAnalysis_g(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Any statement that raises is skipped and execution continues with the next one, so
        ' errors never reach the caller; a failed step can instead leave cells blank or totals
        ' unchanged.
        On Error Resume Next


        Dim mnuitem

        Dim mc_New_Con As ADODB.Connection
        Dim mc_R_Srcf As ADODB.Recordset, mc_R_Srcf_Det As ADODB.Recordset, mc_R_Srcf_Inv As ADODB.Recordset
        Dim fselect As String, fupto As Date
        Dim psizer As Integer, psizec As Integer
        Dim pdate1 As String, pdate2 As String


        Dim xrate As Double, xqty As Double
        Dim tot20 As Double, tot21 As Double, tot22 As Double, tot23 As Double, tot24 As Double

        Dim itotm As Integer

        Dim colwidth(10) As String

        Dim xgr_totm As Double


        mc_New_Con = New ADODB.Connection
        ' The connection string is kept in ADOStrcnn, a member outside this method, as well as
        ' being used to open the connection here.
        ADOStrcnn = constring

        mc_New_Con.Open(constring)

        mc_R_Srcf = New ADODB.Recordset
        mc_R_Srcf_Det = New ADODB.Recordset
        mc_R_Srcf_Inv = New ADODB.Recordset

        ' Row 0 is the header and row 1 is the first data row. Each party adds one row after it is
        ' written, so a spare empty row always follows the last one filled.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.FixedCols = 0

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, _
                        myform.Label3.Font.size, System.Drawing.FontStyle.Bold)

        myform.Text = "Overall Analysis Of Party"

        myform.Label3.Text = "Overall Analysis Of Party, " & _
        "From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' colwidth holds column captions, not widths; entries 1 to 7 go to grid columns 0 to 6 in
        ' the loop below.
        colwidth(1) = "P. CODE"
        colwidth(2) = "P. NAME"
        colwidth(3) = "CITY"
        colwidth(4) = "PRY. SALE"
        colwidth(5) = "INVENTORY"
        colwidth(6) = "SEC. SALE"
        colwidth(7) = "ORDER EXP."




        For fcnt = 0 To 6
            myform.MSHFlexGrid1.set_TextMatrix(0, fcnt, colwidth(fcnt + 1))
        Next fcnt
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 2000)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)

        ' In the grid's alignment values 1 is left-center and 7 is right-center, so the three text
        ' columns align left and the four amount columns, header cells included, align right.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)

        ' A static cursor gives real values for RecordCount and AbsolutePosition, which feed
        ' totalRec and the progress counter.
        fselect = "select party.* from party where accounttype = 1 order by [partydistrict]"
        mc_R_Srcf.Open(fselect, mc_New_Con, ADODB.CursorTypeEnum.adOpenStatic)

        If mc_R_Srcf.RecordCount > 0 Then mc_R_Srcf.MoveFirst()
        itotm = 1
        tot20 = 0
        tot21 = 0
        tot22 = 0
        tot23 = 0
        tot24 = 0
        Dim tstr, pstr As String
        Dim pcmp As String
        Dim pbar As Integer
        Dim xcount, totalRec As Long
        totalRec = mc_R_Srcf.RecordCount()
        Dim xgr_tot As Double = 0, xgr_amt As Double = 0, xgr_tot_exp As Double = 0, instr As String
        ' The invariant culture means p_Dt1 and p_Dt2 must be in a culture-neutral form such as
        ' month/day/year.
        Dim qdt1 As Date = Date.Parse(p_Dt1, System.Globalization.CultureInfo.InvariantCulture)
        Dim qdt2 As Date = Date.Parse(p_Dt2, System.Globalization.CultureInfo.InvariantCulture)
        While (Not mc_R_Srcf.EOF)

            If letterformat = 0 Then
                ' AbsolutePosition is 1 on the first party, which opens the progress display. Each
                ' later party polls it, and a True result closes the connection and returns at
                ' once, with no total row written.
                tstr = CStr(mc_R_Srcf.AbsolutePosition)
                xcount = CLng(tstr)
                pstr = "Overall Analysis Of Party" & CStr(cdt1) & " To " & CStr(cdt2)
                If Val(xcount) = 1 Then
                    pbar = pmsSetProcess("Please Wait !!! Preparing Report.....", pstr)
                Else
                    If pmsProcessStatus(pbar, "") Then mc_New_Con.Close() : Exit Sub
                End If
                pcmp = "Gathering Information....."
            End If


            instr = mc_R_Srcf.Fields("pcode").Value
            ' The ? markers are bound by position to the three parameters that OpenPartyRangeQuery
            ' appends, so both dates must stay before the party code in the text.
            fselect = "select sum(gross) as [gr] from sale where invdate between ? and ?" _
            & "  and pcode in (?)"
            OpenPartyRangeQuery(mc_R_Srcf_Det, mc_New_Con, fselect, qdt1, qdt2, mc_R_Srcf.Fields("pcode"))
            If mc_R_Srcf_Det.RecordCount > 0 Then mc_R_Srcf_Det.MoveFirst()
            fselect = "select sum(amount) as [inv] from inventory where dateofinventory between ? and ?" _
            & " and pcode in (?)"
            OpenPartyRangeQuery(mc_R_Srcf_Inv, mc_New_Con, fselect, qdt1, qdt2, mc_R_Srcf.Fields("pcode"))
            If mc_R_Srcf_Inv.RecordCount > 0 Then mc_R_Srcf_Inv.MoveFirst()


            ' These two totals add each party's raw sums, while the sec. sale and order totals
            ' below add only positive results.
            xgr_tot = xgr_tot + mc_R_Srcf_Det.Fields("gr").Value
            xgr_amt = xgr_amt + mc_R_Srcf_Inv.Fields("inv").Value

            myform.MSHFlexGrid1.set_TextMatrix(itotm, 0, mc_R_Srcf.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(itotm, 1, mc_R_Srcf.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(itotm, 2, mc_R_Srcf.Fields("city").Value)
            ' tot23 is never changed from 0, so a zero or negative sum shows as 0.00.
            If mc_R_Srcf_Det.Fields("gr").Value > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 3, Format(mc_R_Srcf_Det.Fields("gr").Value, "########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 3, Format(tot23, "########0.00"))
            End If
            If mc_R_Srcf_Inv.Fields("inv").Value > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 4, Format(mc_R_Srcf_Inv.Fields("inv").Value, "########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 4, Format(tot23, "########0.00"))
            End If

            ' Sec. sale is gross minus inventory; for example, gross 1000 and inventory 300 give
            ' 700.
            If (mc_R_Srcf_Det.Fields("gr").Value - mc_R_Srcf_Inv.Fields("inv").Value) > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 5, Format(mc_R_Srcf_Det.Fields("gr").Value - mc_R_Srcf_Inv.Fields("inv").Value, "########0.00"))
                xgr_totm = xgr_totm + mc_R_Srcf_Det.Fields("gr").Value - mc_R_Srcf_Inv.Fields("inv").Value
            Else
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 5, Format(tot23, "########0.00"))
            End If
            ' Order exp. is twice sec. sale minus inventory. Gross 1000 and inventory 300 give 700
            ' * 2 - 300 = 1100. Gross 500 and inventory 400 give 100 * 2 - 400 = -200, which shows
            ' as 0.00 and is left out of the total.
            If ((mc_R_Srcf_Det.Fields("gr").Value - mc_R_Srcf_Inv.Fields("inv").Value) * 2 - mc_R_Srcf_Inv.Fields("inv").Value) > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 6, Format((mc_R_Srcf_Det.Fields("gr").Value - mc_R_Srcf_Inv.Fields("inv").Value) * 2 - mc_R_Srcf_Inv.Fields("inv").Value, "########0.00"))
                xgr_tot_exp = xgr_tot_exp + ((mc_R_Srcf_Det.Fields("gr").Value - mc_R_Srcf_Inv.Fields("inv").Value) * 2 - mc_R_Srcf_Inv.Fields("inv").Value)
            Else
                myform.MSHFlexGrid1.set_TextMatrix(itotm, 6, Format(tot23, "########0.00"))
            End If
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            itotm = itotm + 1
            mc_R_Srcf.MoveNext()
            ' Both detail recordsets are closed on each pass so the next party can open them
            ' again.
            mc_R_Srcf_Det.Close()
            mc_R_Srcf_Inv.Close()

        End While
        mc_R_Srcf.Close()

        ' After N parties itotm is N + 1 and the grid has N + 3 rows. Growing the grid once more
        ' and moving to N + 2 leaves one blank row between the data and the total. With 2 parties,
        ' data sits in rows 1 and 2, row 3 is blank and the total is in row 4.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        itotm = itotm + 1
        myform.MSHFlexGrid1.set_TextMatrix(itotm, 0, "G TOTAL")
        ' itotm - 2 equals the number of parties written, 2 in the example above.
        myform.MSHFlexGrid1.set_TextMatrix(itotm, 1, itotm - 2)
        myform.MSHFlexGrid1.set_TextMatrix(itotm, 3, Format(xgr_tot, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(itotm, 4, Format(xgr_amt, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(itotm, 5, Format(xgr_totm, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(itotm, 6, Format(xgr_tot_exp, "########0.00"))

        ' Cell formatting applies to the current cell, so Row and Col are set before each colour
        ' and bold change, covering columns 0 to 6 of the total row.
        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True


        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True

        myform.MSHFlexGrid1.Row = itotm
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.CellFontBold = True


        ' Only the default letter format shows the form; any other value leaves it hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        ' pbar is still 0 when no progress display was opened, as happens with a nonzero
        ' letterformat.
        pmsCloseProcess(pbar)
        mc_New_Con.Close()


    End Sub

    ''' <summary>
    ''' Runs one of the per-party sum queries through an ADO Command, so the dates and party code
    ''' are sent as parameters rather than spliced into the SQL text. The third parameter copies the
    ''' field's type, defined size and current value, so it matches the party code column. rs must
    ''' be closed on entry; because it is a reference, the caller's recordset is the one opened,
    ''' with a static cursor so RecordCount works.
    ''' </summary>
    Private Sub OpenPartyRangeQuery(ByVal rs As ADODB.Recordset, ByVal con As ADODB.Connection, ByVal sql As String, ByVal d1 As Date, ByVal d2 As Date, ByVal code As ADODB.Field)
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = con
        cmd.CommandText = sql
        cmd.CommandType = ADODB.CommandTypeEnum.adCmdText
        cmd.Parameters.Append(cmd.CreateParameter("d1", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , d1))
        cmd.Parameters.Append(cmd.CreateParameter("d2", ADODB.DataTypeEnum.adDate, ADODB.ParameterDirectionEnum.adParamInput, , d2))
        cmd.Parameters.Append(cmd.CreateParameter("pc", code.Type, ADODB.ParameterDirectionEnum.adParamInput, code.DefinedSize, code.Value))
        rs.Open(cmd, , ADODB.CursorTypeEnum.adOpenStatic)
    End Sub

End Class
