Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a district-wise inventory list. For each district in P_TPROD1 it lists the
    ''' inventories of that district's parties dated in the period, with stock value, transit value
    ''' and their sum. It then adds a subtotal per district and a grand total row. P_TPROD1 is a
    ''' comma-separated list of district numbers, and p_Dt1 and p_Dt2 are spliced into Jet date
    ''' literals, so all three must already be valid SQL text.
    ''' </summary>
    Public Sub InventoryHeadQtrReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As DateTime, ByVal cdt2 As DateTime, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim prv_purcval As Double
        Dim strSQL As String
        Dim IssueNo As Double
        Dim i As Integer
        Dim tot1, grtot1 As Double
        Dim totpp, totop, gtot3, stot3, g2 As Double
        Dim udt As Integer
        Dim errlog As New clsPmsErrorLog
        Dim m_con3 As New ADODB.Connection
        m_con3.Open(constring)
        ' Clearing rows and columns first discards any grid content left from an earlier report
        ' before the new layout is set.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        Dim rs1 As New ADODB.Recordset
        Dim IssueNoDt(8) As String
        ' letterformat 0 shows the form while it fills. Any other value keeps it hidden, and this
        ' method does not show it again.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "Inventory No/HQtr Wise Report"
        myform.Label3.Text = "Inventory No/HQtr Wise Report " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")

        Dim purcval, cons, transitamt As Double
        tot1 = 0
        purcval = 0
        cons = 0

        IssueNoDt(1) = "Invt. No."
        IssueNoDt(2) = "Month/Year"
        IssueNoDt(3) = "Party Name"
        IssueNoDt(4) = "City"
        IssueNoDt(5) = "Invt. Amt"
        IssueNoDt(6) = "Transit.Amt"
        IssueNoDt(7) = "Total Amt"

        ' The grid starts as the header row plus two spare rows. i is the next row to write,
        ' starting at 1, and each written row adds one more row to the grid.
        myform.MSHFlexGrid1.Rows = 3

        myform.MSHFlexGrid1.set_Cols(7)

        myform.MSHFlexGrid1.FixedCols = 0
        ' Row 0 is the fixed header. No column is fixed, so all seven scroll.
        myform.MSHFlexGrid1.FixedRows = 1

        For i = 1 To 7
            myform.MSHFlexGrid1.set_TextMatrix(0, i - 1, IssueNoDt(i))
        Next i

        myform.MSHFlexGrid1.set_ColWidth(0, 1500)
        myform.MSHFlexGrid1.set_ColWidth(1, 1500)
        myform.MSHFlexGrid1.set_ColWidth(2, 3000)
        myform.MSHFlexGrid1.set_ColWidth(3, 2500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 1)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)

        Dim rsrecpt, rsres, rsd3 As ADODB.Recordset
        i = 1
        tot1 = 0
        totpp = 0
        totop = 0
        grtot1 = 0
        stot3 = 0
        gtot3 = 0
        rsrecpt = New ADODB.Recordset
        rsres = New ADODB.Recordset
        rsd3 = New ADODB.Recordset

        ' District numbers from P_TPROD1 go into the IN list, so "3,7" selects districts 3 and 7,
        ' taken in name order.
        strSQL = "select * from district where district.districtno in(" & P_TPROD1 & ") order by districtname"

        If rsd3.State = 1 Then rsd3.Close()
        rsd3.Open(strSQL, m_con3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        Dim Fstr, tstr As String

        Dim b As Long
        Dim cnt1 As Integer, HQTGLID As String
        If rsd3.RecordCount > 0 Then
            Dim co As Long
            co = rsd3.RecordCount
            rsd3.MoveFirst()
            Do While rsd3.EOF = False

                ' AbsolutePosition is 1 for the first district, which opens the progress display
                ' through pmsSetProcess. For each later district, pmsProcessStatus is polled, and
                ' a True result closes the recordset and connection and leaves before any totals
                ' are written.
                cnt1 = rsd3.AbsolutePosition

                b = cnt1

                ' tstr titles the progress display, but only the call made for the first district
                ' uses it.
                tstr = "Debit Note Register " & cdt1 & " To " & cdt2
                If Val(b) = 1 Then
                    udt = pmsSetProcess("Please Wait !!! Preparing Report.....", tstr)
                Else
                    If pmsProcessStatus(udt, "") = True Then
                        rsd3.Close()
                        m_con3.Close()
                        Exit Sub
                    End If
                End If

                Fstr = "Gathering Information....."

                HQTGLID = ""
                HQTGLID = rsd3.Fields("districtno").Value

                ' Inventories are joined to their party for name and city. An inventory is kept
                ' when the party's district is the current one and dateofinventory falls in the
                ' period, and the rows come oldest first.
                strSQL = "SELECT inventory.*, party.pname, party.city FROM inventory LEFT JOIN party ON party.pcode=inventory.pcode where party.partydistrict in(" & HQTGLID & ")AND dateofinventory between # " & p_Dt1 & "# and # " & p_Dt2 & "# order by dateofinventory"
                If rs1.State = 1 Then rs1.Close()
                rs1.Open(strSQL, m_con3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                ' A district with no inventories in the period gets no heading, rows or subtotal.
                If rs1.RecordCount > 0 Then
                    rs1.MoveFirst()
                    ' CellBackColor colours the current cell, so Row and Col are set first. The
                    ' district heading goes in yellow in column 2.
                    myform.MSHFlexGrid1.Row = i
                    myform.MSHFlexGrid1.Col = 2
                    myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(i, 2, "Head Qtr:" & rsd3.Fields("DISTRICTNAME").Value)
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                    tot1 = 0

                    g2 = 0

                    Do While rs1.EOF = False
                        g2 = g2 + 1

                        myform.MSHFlexGrid1.set_TextMatrix(i, 0, rs1.Fields("inventoryno").Value)


                        myform.MSHFlexGrid1.set_TextMatrix(i, 1, Format(rs1.Fields("dateofinventory").Value, "MM/yyyy"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, rs1.Fields("pname").Value)
                        myform.MSHFlexGrid1.set_TextMatrix(i, 3, rs1.Fields("city").Value)

                        IssueNo = 0
                        IssueNo = rs1.Fields("inventoryno").Value
                        ' For each inventory, qa2 sums quantity*rate for the stock value and qa1
                        ' sums transitquantity*rate for the transit value. For example, details of
                        ' 10 at 5 and 4 at 2.5 give qa2 = 60. Str adds a leading space to the
                        ' number, which is trimmed away here.
                        strSQL = "select sum(transitquantity*rate) as qa1,sum(quantity*rate) as qa2 from inventorydetail where inventoryno=" & LTrim(RTrim(Str(IssueNo)))
                        If rsres.State = 1 Then rsres.Close()
                        rsres.Open(strSQL, m_con3, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
                        prv_purcval = 0

                        prv_purcval = rsres.Fields("qa2").Value
                        ' A sum over no detail rows is null, so the cell shows 0.00 and nothing is
                        ' added to the district totals.
                        If IsDBNull(rsres.Fields("qa2").Value) = False Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(rsres.Fields("qa2").Value, "########0.00"))
                            totop = totop + rsres.Fields("qa2").Value
                            tot1 = tot1 + rsres.Fields("qa2").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 4, "0.00")
                        End If

                        transitamt = 0
                        transitamt = rsres.Fields("qa1").Value

                        If IsDBNull(rsres.Fields("qa1").Value) = False Then
                            myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(rsres.Fields("qa1").Value, "########0.00"))
                            totpp = totpp + rsres.Fields("qa1").Value
                            tot1 = tot1 + rsres.Fields("qa1").Value
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(i, 5, "0.00")
                        End If
                        ' Total Amt is the stock value plus the transit value for this inventory.
                        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(prv_purcval + transitamt, "########0.00"))

                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1

                        i = i + 1
                        rsres.Close()
                        rs1.MoveNext()
                    Loop
                    ' A subtotal row appears only when a district has two or more inventories.
                    ' With one inventory, its figures still go into the grand totals below.
                    If g2 > 1 Then
                        myform.MSHFlexGrid1.set_TextMatrix(i, 2, "Total")
                        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(totop, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(totpp, "########0.00"))
                        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(tot1, "########0.00"))
                        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                        i = i + 1
                    End If
                    ' The district sums move into the grand totals and are reset, so the next
                    ' district starts from zero.
                    gtot3 = gtot3 + totop
                    stot3 = stot3 + totpp
                    grtot1 = grtot1 + tot1
                    totop = 0
                    totpp = 0
                    tot1 = 0
                    ' A blank row separates each district block from the next.
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    i = i + 1
                End If

                rs1.Close()
                rsd3.MoveNext()
            Loop
        End If
        ' The grand total row sits on the next free row. The label and the three sums are
        ' highlighted yellow by moving the current cell to each column first.
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 2, "Grand Total")
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 4, Format(gtot3, "########0.00"))
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 5, Format(stot3, "########0.00"))
        myform.MSHFlexGrid1.Row = i
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 6, Format(grtot1, "########0.00"))
        rsd3.Close()
        m_con3.Close()
        ' The log records the window title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

    End Sub


End Class
