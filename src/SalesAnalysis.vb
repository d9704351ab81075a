' Builds an on-screen "Overall Analysis Of Party" grid. Each party whose accounttype is 1 is read
' in district order and gets one row. For each party, parameterised queries built by
' CreateRangeCommand sum the party's sale gross and inventory amount over the date range. From
' those two sums the row derives a secondary sale and an order-expectation figure, while running
' totals feed a yellow-highlighted grand-total row. A progress window opened at the first record
' can stop the loop early. When the loop completes, the method closes the progress window, writes
' a user-log entry and closes the connection.
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Imports System.Drawing
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' p_Dt1 and p_Dt2 are the date bounds bound into the queries as strings, while cdt1 and cdt2
    ''' only appear in the captions. letterformat 0 means a visible form with progress reporting;
    ''' any other value hides the form and skips progress.
    ''' </summary>
    Public Sub SalesAnalysis(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String _
                                , ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal LoginOperator As String _
                                , Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "" _
                                , Optional ByVal letterformat As Integer = 0)

        ' Every failing statement is skipped and the next one runs, so a bad field or query for
        ' one party does not stop the report.
        On Error Resume Next
        Dim n0 As New clsPmsErrorLog
        Static rno As Object
        Dim sono, mdate, narration, acccode, br As String
        Dim conn As New ADODB.Connection
        conn.Open(constring)
        Dim rs As New ADODB.Recordset
        Dim rsc As New ADODB.Recordset
        Dim vrd As New ADODB.Recordset
        Dim sss As String
        Dim kSelect As String, Q As String, r As String
        Dim gh As Integer, op As Integer, tt As Integer, st As Integer, frow As Integer


        Dim chkWsId As String
        Dim wsid As Integer, wsidnm As String
        Dim wsp As Integer, pcd As String, pkg As String

        Dim sl As Double, bl As Double, fsl As Double, pnd As Double, tpnd As Double
        Dim vrdlob As Integer, vrdtot As Double, ttl As Double, op1 As Integer

        Dim col(10) As String

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "||Overall Analysis Of Party||"
        myform.Label3.Text = "Overall Analysis Of Party From: " & Format$(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")

        ' Row 0 is the fixed header and frow starts at 1. The grid gains one row per party, so
        ' there is always a spare row below the last one written.
        myform.MSHFlexGrid1.Rows = 3
        myform.MSHFlexGrid1.set_Cols(7)
        myform.MSHFlexGrid1.fixedrows = 1

        col(1) = "P CODE"
        col(2) = "PARTY NAME"
        col(3) = "CITY"
        col(4) = "PRY SALE"
        col(5) = "INVENTORY"
        col(6) = "SEC SALE"
        col(7) = "ORDER EXP"

        ' The col array is 1-based but grid columns are 0-based, hence col(i + 1).
        For i = 0 To 6
            myform.MSHFlexGrid1.set_TextMatrix(0, i, col(i + 1))
        Next i

        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1400)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)
        myform.MSHFlexGrid1.set_ColWidth(4, 1500)
        myform.MSHFlexGrid1.set_ColWidth(5, 1500)
        myform.MSHFlexGrid1.set_ColWidth(6, 1500)
        ' Alignment 1 (left-centre) is used for the code, name and city columns, and 7
        ' (right-centre) for the four amount columns, on both data and fixed cells.
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 1)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)
        myform.MSHFlexGrid1.set_ColAlignment(4, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(4, 7)
        myform.MSHFlexGrid1.set_ColAlignment(5, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(5, 7)
        myform.MSHFlexGrid1.set_ColAlignment(6, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(6, 7)


        sono = "select party.* from party where accounttype = 1 order by [partydistrict]"
        rs = Nothing
        rs = New Recordset
        ' A static cursor gives a real RecordCount, which is checked before MoveFirst. With no
        ' parties the loop body never runs and the total row shows 0.00 everywhere.
        rs.Open(sono, conn, CursorTypeEnum.adOpenStatic)

        If rs.RecordCount > 0 Then
            rs.MoveFirst()
        End If

        frow = 1
        sl = 0
        bl = 0
        fsl = 0
        pnd = 0
        tpnd = 0
        Dim rcount As Long

        rcount = rs.RecordCount
        While rs.EOF = False

            If letterformat = 0 Then
                Dim pcent As String
                pcent = CStr(rs.AbsolutePosition)
                Dim strper As Long
                strper = CLng(pcent)
                Dim mess As String
                mess = "Overall Analysis Of Party" & Format(cdt1, "dd/MM/yy") & " To " & Format$(cdt2, "dd/MM/yy")
                ' The first record opens the progress window and keeps its handle in wsp. Every
                ' later record polls that handle. If pmsProcessStatus returns True, the method
                ' closes rs and the connection and returns before any total row is written.
                If Val(strper) = 1 Then
                    wsp = pmsSetProcess("Please Wait !!! Preparing Report.....", mess)
                Else
                    If pmsProcessStatus(wsp, "") Then
                        If rs.State = 1 Then rs.Close()
                        rs = Nothing
                        conn.Close()
                        Exit Sub
                    End If
                End If
                mdate = "Gathering Information....."
            End If

            pcd = rs.Fields("pcode").Value
            sono = "select sum(gross) as [gr] from sale where invdate between ? and ?  and pcode in (?)"
            rsc = Nothing
            rsc = New Recordset
            ' The two date strings fill the BETWEEN bounds, which include both ends, and the
            ' current party code fills the single IN placeholder, in the order the ? marks appear.
            rsc.Open(CreateRangeCommand(conn, sono, p_Dt1, p_Dt2, rs.Fields("pcode")), , CursorTypeEnum.adOpenStatic)
            If rsc.RecordCount > 0 Then
                rsc.MoveFirst()
            End If

            sono = "select sum(amount) as [inv] from inventory where dateofinventory between ? and ? and pcode in (?)"

            vrd = Nothing
            vrd = New Recordset
            vrd.Open(CreateRangeCommand(conn, sono, p_Dt1, p_Dt2, rs.Fields("pcode")), , CursorTypeEnum.adOpenStatic)
            If vrd.RecordCount > 0 Then
                vrd.MoveFirst()
            End If

            sl = sl + rsc.Fields("gr").Value
            ' Val of the field's string form turns a null inventory sum into 0, so bl is
            ' unaffected for parties without inventory. The gross sum is added directly, without
            ' Val.
            bl = bl + Val(vrd.Fields("inv").Value.ToString)

            myform.MSHFlexGrid1.set_TextMatrix(frow, 0, rs.Fields("pcode").Value)
            myform.MSHFlexGrid1.set_TextMatrix(frow, 1, rs.Fields("pname").Value)
            myform.MSHFlexGrid1.set_TextMatrix(frow, 2, rs.Fields("city").Value)
            If rsc.Fields("gr").Value > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(frow, 3, Format(rsc.Fields("gr").Value, "########0.00"))
            Else
                ' tpnd is set only to 0 in this method, so a non-positive amount is shown as 0.00
                ' rather than left blank or negative.
                myform.MSHFlexGrid1.set_TextMatrix(frow, 3, Format(tpnd, "########0.00"))
            End If
            If Val(vrd.Fields("inv").Value.ToString) > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(frow, 4, Format(vrd.Fields("inv").Value, "########0.00"))
            Else
                myform.MSHFlexGrid1.set_TextMatrix(frow, 4, Format(tpnd, "########0.00"))
            End If

            ' Secondary sale is gross minus inventory. For example, gross 1000 and inventory 300
            ' give 700. If the inventory sum is null, columns 5 and 6 stay blank and fsl and pnd
            ' are not increased.
            If Not IsDBNull(vrd.Fields("inv").Value) Then
                If rsc.Fields("gr").Value - vrd.Fields("inv").Value > 0 Then
                    myform.MSHFlexGrid1.set_TextMatrix(frow, 5, Format(rsc.Fields("gr").Value - vrd.Fields("inv").Value, "########0.00"))
                    fsl = fsl + rsc.Fields("gr").Value - vrd.Fields("inv").Value
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(frow, 5, Format(tpnd, "########0.00"))
                End If
            End If

            If Not IsDBNull(vrd.Fields("inv").Value) Then
                ' Order expectation is twice the secondary sale minus inventory. Gross 1000 and
                ' inventory 300 give 700 * 2 - 300 = 1100. Gross 1000 and inventory 800 give 200 *
                ' 2 - 800 = -400, which is shown as 0.00 and not added to pnd.
                If ((rsc.Fields("gr").Value - vrd.Fields("inv").Value) * 2) - vrd.Fields("inv").Value > 0 Then

                    myform.MSHFlexGrid1.set_TextMatrix(frow, 6, Format(((rsc.Fields("gr").Value - vrd.Fields("inv").Value) * 2) - vrd.Fields("inv").Value, "########0.00"))
                    pnd = pnd + (((rsc.Fields("gr").Value - vrd.Fields("inv").Value) * 2) - vrd.Fields("inv").Value)
                Else
                    myform.MSHFlexGrid1.set_TextMatrix(frow, 6, Format(tpnd, "########0.00"))
                End If
            End If
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            frow = frow + 1
            rs.MoveNext()

            ' The per-party recordsets are closed after each row so a fresh pair is opened for the
            ' next party.
            If Not IsNothing(rsc) Then
                If rsc.State = 1 Then rsc.Close()
                rsc = Nothing
            End If
            If Not IsNothing(vrd) Then
                If vrd.State = 1 Then vrd.Close()
                vrd = Nothing
            End If
        End While

        If Not IsNothing(rs) Then
            If rs.State = 1 Then rs.Close()
            rs = Nothing
        End If

        myform.MSHFlexGrid1.set_TextMatrix(frow, 0, rsc.Fields("pno1").Value)
        myform.MSHFlexGrid1.set_TextMatrix(frow, 1, rsc.Fields("pname").Value)

        tt = tt + 15

        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        frow = frow + 1

        ' After the loop frow equals the party count plus 1, and after the extra row it is the
        ' count plus 2. So frow - 2 is the number of parties: 3 parties put the total on row 5,
        ' labelled "G TOTAL3".
        myform.MSHFlexGrid1.set_TextMatrix(frow, 1, "G TOTAL" & CStr(frow - 2))
        myform.MSHFlexGrid1.set_TextMatrix(frow, 3, Format(sl, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(frow, 4, Format(bl, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(frow, 5, Format(fsl, "########0.00"))
        myform.MSHFlexGrid1.set_TextMatrix(frow, 6, Format(pnd, "########0.00"))

        ' CellBackColor applies to the currently selected Row and Col. Only columns 1, 3, 4, 5 and
        ' 6 of the total row are painted yellow; columns 0 and 2 are selected but left uncoloured.
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 0
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 2
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 3
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 4
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 5
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.Row = frow
        myform.MSHFlexGrid1.Col = 6
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        pmsCloseProcess(wsp)


        ' The log entry takes the form title and at most the first 200 characters of the caption.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        conn.Close()

        rs = Nothing
        rsc = Nothing
        vrd = Nothing

        GC.Collect()


    End Sub

    ''' <summary>
    ''' Builds a text command with three positional input parameters, which must be appended in the
    ''' same order as the ? placeholders in sql. Both dates are sent as wide strings sized to their
    ''' length, but never below 1, so an empty string still gets a positive size. The party-code
    ''' parameter copies the field's type and defined size and takes the current record's value, so
    ''' it matches the column's own type.
    ''' </summary>
    Private Function CreateRangeCommand(ByVal conn As ADODB.Connection, ByVal sql As String, ByVal dt1 As String, ByVal dt2 As String, ByVal pcodeField As ADODB.Field) As ADODB.Command
        Dim cmd As New ADODB.Command
        cmd.ActiveConnection = conn
        cmd.CommandText = sql
        cmd.CommandType = CommandTypeEnum.adCmdText
        cmd.Parameters.Append(cmd.CreateParameter("dt1", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(dt1)), dt1))
        cmd.Parameters.Append(cmd.CreateParameter("dt2", DataTypeEnum.adVarWChar, ParameterDirectionEnum.adParamInput, Math.Max(1, Len(dt2)), dt2))
        cmd.Parameters.Append(cmd.CreateParameter("pcode", pcodeField.Type, ParameterDirectionEnum.adParamInput, Math.Max(1, pcodeField.DefinedSize), pcodeField.Value))
        Return cmd
    End Function

End Class
