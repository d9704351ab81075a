Imports ADODB
Imports System.Math
Imports Microsoft.VisualBasic.Collection
Imports PmsFunc

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Fills myform's grid with one row per party that has a party-type-2 target between p_Dt1 and
    ''' p_Dt2, giving its target amount, achieved sale amount and the balance, then adds a yellow
    ''' total row. P_TPROD1 and M_ONTH are pasted straight into SQL IN lists, so they must already
    ''' be comma lists in SQL form. p_Dt1 and p_Dt2 go between # delimiters, while cdt1 and cdt2 are
    ''' used only for the captions.
    ''' </summary>
    Public Sub MR_TargetPartyReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal qtype As Object, ByVal P_TPROD1 As Object, ByVal M_ONTH As Object, ByVal ntrt As Integer, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failed query or a missing field does not stop the report; the grid is still built from
        ' whatever values the earlier steps left.
        On Error Resume Next
        Dim pps As New clsPmsErrorLog
        Dim NewCnnTmp As New ADODB.Connection
        NewCnnTmp.Open(constring)
        Dim i As Integer
        Dim TargetValue(2) As Double
        Dim ptr_rs As New ADODB.Recordset, cns_rs As New ADODB.Recordset, lbl_rs1 As New ADODB.Recordset, lbl_rs2 As New ADODB.Recordset, lbl_rs3 As New ADODB.Recordset
        ' letterformat 0 shows the form and turns on the progress dialog inside the loop. Any
        ' other value hides the form and skips that dialog.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), CType(myform.Label3.Font.size, Single), System.Drawing.FontStyle.Bold)
        myform.Text = "||Outlet Target Vs Achievement Report||"
        myform.Label3.Text = "Outlet Target Vs Achievement Report From : " + Format(cdt1, "MMM yyyy") + " To " + Format(cdt2, "MMM yyyy")
        ' Two rows with one fixed row leave row 0 as the header that the next block fills.
        myform.MSHFlexGrid1.rows = 2
        myform.MSHFlexGrid1.set_Cols(6)
        myform.MSHFlexGrid1.fixedrows = 1

        ' fgcol walks the six header columns from 0 to 5, and the column indexes used later follow
        ' this order.
        Dim fgcol As Integer = 0
        myform.MSHFlexGrid1.set_TextMatrix(0, fgcol, "PARTY CODE")
        myform.MSHFlexGrid1.set_ColWidth(fgcol, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(fgcol, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(fgcol, 1)
        fgcol += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, fgcol, "PARTY NAME")
        myform.MSHFlexGrid1.set_ColWidth(fgcol, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(fgcol, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(fgcol, 1)

        fgcol += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, fgcol, "PLG")
        myform.MSHFlexGrid1.set_ColWidth(fgcol, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(fgcol, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(fgcol, 1)

        fgcol += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, fgcol, "TARGET")
        myform.MSHFlexGrid1.set_ColWidth(fgcol, 1500)
        ' In the flex grid, alignment 7 is right-centre for the amount columns and 1 is
        ' left-centre for the text columns.
        myform.MSHFlexGrid1.set_ColAlignment(fgcol, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(fgcol, 7)

        fgcol += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, fgcol, "ACHIEVED")
        myform.MSHFlexGrid1.set_ColWidth(fgcol, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(fgcol, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(fgcol, 7)

        fgcol += 1
        myform.MSHFlexGrid1.set_TextMatrix(0, fgcol, "BALANCE")
        myform.MSHFlexGrid1.set_ColWidth(fgcol, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(fgcol, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(fgcol, 7)

        fgcol += 1

        Dim Trn_target() As Double, Trn_achieve() As Double
        ReDim Trn_target(fgcol)
        ReDim Trn_achieve(fgcol)

        Dim S1 As String, R As Integer
        R = 0
        ' pcode is aliased as msrno, and every later query reads that field to match target.msrno
        ' or sale.pcode for the current party.
        S1 = "SELECT DISTINCT party.pname,party.pcode as msrno,party.prefby FROM party RIGHT JOIN (target left join  targetdetail ON  target.targetno=targetdetail.targetno) ON [target].msrNO=party.PCODE " &
             "WHERE [target].partytype=2 and targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
             "AND [TARGET].MSRNO IN (" & P_TPROD1 & ") and targetdetail.groupname in (" & M_ONTH & ") " &
             " ORDER BY party.pname"

        ptr_rs = Nothing

        ptr_rs = New ADODB.Recordset
        ptr_rs.Open(S1, NewCnnTmp, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If ptr_rs.RecordCount > 0 Then ptr_rs.MoveFirst()

        Dim status_p As String, status_dlg As String, status_msg As String, vProcessCount As Long, TotalRecord As Long, AbPos As Integer
        TotalRecord = ptr_rs.RecordCount
        ' Data starts at row 1. Each pass fills row R and then adds a row, so with 2 parties the
        ' data sits in rows 1 and 2, row 3 stays empty, and the totals go in row 4.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        R = R + 1

        ' At the first record the progress dialog opens. On each later record, a True from
        ' pmsProcessStatus closes the recordset and connection and returns at once, leaving the
        ' rows drawn so far with no total row and no user log entry.
        Do Until ptr_rs.EOF
            If letterformat = 0 Then
                AbPos = ptr_rs.AbsolutePosition
                vProcessCount = AbPos
                status_dlg = "Outlet Target Vs Achievement Report form : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                If Val(vProcessCount) = 1 Then
                    status_p = pmsSetProcess("Please Wait !!! Preparing Report.....", status_dlg)
                Else
                    If pmsProcessStatus(status_p, "") Then
                        If ptr_rs.State = 1 Then ptr_rs.Close()
                        NewCnnTmp.Close()
                        Exit Sub
                    End If
                End If
                status_msg = "Gathering Information....."
            End If
            ' Only the first group name this query returns is written to the PLG column.
            S1 = "SELECT DISTINCT product.groupname FROM product INNER JOIN (targetdetail INNER JOIN target ON targetdetail.targetno = target.targetno) ON product.pno1 = targetdetail.pno  where targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "# " &
                 "and [target].msrno in(" & ptr_rs.Fields("msrno").Value & ") and targetdetail.groupname in(" & M_ONTH & ") "
            cns_rs = Nothing

            cns_rs = New ADODB.Recordset
            cns_rs.Open(S1, NewCnnTmp, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            i = 0
            i = 0
            ' Column 0, headed PARTY CODE, shows the prefby field rather than msrno.
            myform.MSHFlexGrid1.set_TextMatrix(R, i, ptr_rs.Fields("Prefby").Value)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(R, i, ptr_rs.Fields("pname").Value)
            i = i + 1
            myform.MSHFlexGrid1.set_TextMatrix(R, i, cns_rs.Fields("groupname").Value)
            i = i + 1
            'target
            S1 = "SELECT sum (targetdetail.quantity) AS qty, sum(targetdetail.amount) AS amt FROM targetdetail LEFT JOIN target ON [target].targetno=targetdetail.targetno where  target.msrno in (" & ptr_rs.Fields("msrno").Value & ") " &
                 "and targetdetail.groupname in(" & M_ONTH & ") and [target].targetmonth between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
            lbl_rs1 = Nothing
            lbl_rs1 = New ADODB.Recordset
            lbl_rs1.Open(S1, NewCnnTmp, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

            ' The format keeps two decimals with no thousands separator, so 1234.5 shows as
            ' "1234.50".
            myform.MSHFlexGrid1.set_TextMatrix(R, i, Format(Val(lbl_rs1.Fields("amt").Value), "########0.00"))
            TargetValue(0) = TargetValue(0) + Val(lbl_rs1.Fields("amt").Value)
            i = i + 1
            ' For ntrt 1, achieved is the sum of saledetail.netamount. For ntrt 2, it is quantity
            ' times rate less discount. For any other value, S1 still holds the target query, so
            ' the achieved column repeats the target amount.
            If ntrt = 1 Then
                S1 = "SELECT sum (saledetail.quantity) AS qty, sum(saledetail.netamount) AS amt FROM (SALEDETAIL LEFT JOIN sale ON sale.invno=saledetail.invno) left join product on saledetail.pno1=Product.pno1 where  sale.pcode in (" & ptr_rs.Fields("msrno").Value & ") " &
                    "and Product.groupname in(" & M_ONTH & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
            ElseIf ntrt = 2 Then
                S1 = "SELECT sum (saledetail.quantity) AS qty, sum((saledetail.quantity*saledetail.rate)-saledetail.discount) AS amt FROM (SALEDETAIL LEFT JOIN sale ON sale.invno=saledetail.invno) left join product on saledetail.pno1=Product.pno1 where  sale.pcode in (" & ptr_rs.Fields("msrno").Value & ") " &
                    "and Product.groupname in(" & M_ONTH & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#"
            End If
            lbl_rs2 = Nothing
            lbl_rs2 = New ADODB.Recordset
            lbl_rs2.Open(S1, NewCnnTmp, ADODB.CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            myform.MSHFlexGrid1.set_TextMatrix(R, i, Format(Val(lbl_rs2.Fields("amt").Value), "########0.00"))
            TargetValue(1) = TargetValue(1) + Val(lbl_rs2.Fields("amt").Value)
            i = i + 1
            ' The row balance is target less achieved; a target of 5000.00 and sales of 3200.00
            ' give 1800.00.
            myform.MSHFlexGrid1.set_TextMatrix(R, i, Format(Val(lbl_rs1.Fields("amt").Value) - Val(lbl_rs2.Fields("amt").Value), "########0.00"))
            ' This is recomputed from the running totals on every pass, so after the loop it
            ' equals total target minus total achieved.
            TargetValue(2) = TargetValue(0) - TargetValue(1)
            i = i + 1
            ' The per-party recordsets are closed on each pass so that the next party opens fresh
            ' ones on the same connection.
            If Not IsNothing(cns_rs) Then
                If cns_rs.State = 1 Then cns_rs.Close()
                cns_rs = Nothing
            End If
            If Not IsNothing(lbl_rs1) Then
                If lbl_rs1.State = 1 Then lbl_rs1.Close()
                lbl_rs1 = Nothing
            End If
            If Not IsNothing(lbl_rs2) Then
                If lbl_rs2.State = 1 Then lbl_rs2.Close()
                lbl_rs2 = Nothing
            End If

            ptr_rs.MoveNext()
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            R = R + 1
        Loop
        ' This extra row holds the totals, one below the empty row the loop leaves behind.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        R = R + 1
        ' CellBackColor colours only the current cell, so Row and Col are set before each colour.
        ' Of the total row, only the label cell and the three amount cells turn yellow.
        myform.MSHFlexGrid1.Row = R : myform.MSHFlexGrid1.Col = 1
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(R, 1, "TOTAL")
        i = 3
        myform.MSHFlexGrid1.Row = R : myform.MSHFlexGrid1.Col = i
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow

        myform.MSHFlexGrid1.set_TextMatrix(R, i, Format(TargetValue(0), "########0.00")) : i = i + 1
        myform.MSHFlexGrid1.Row = R : myform.MSHFlexGrid1.Col = i
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(R, i, Format(TargetValue(1), "########0.00")) : i = i + 1
        myform.MSHFlexGrid1.Row = R : myform.MSHFlexGrid1.Col = i
        myform.MSHFlexGrid1.CellBackColor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(R, i, Format(TargetValue(2), "########0.00"))

        If Not IsNothing(ptr_rs) Then
            If ptr_rs.State = 1 Then ptr_rs.Close()
            ptr_rs = Nothing
        End If

        ' WriteUserlog records the form title and at most the first 200 characters of the caption.
        pmsCloseProcess(status_p)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        NewCnnTmp.Close()
        ' All recordset references are dropped before the forced collection, which releases their
        ' objects together with the closed connection.
        cns_rs = Nothing : lbl_rs1 = Nothing : lbl_rs2 = Nothing : lbl_rs3 = Nothing : ptr_rs = Nothing
        GC.Collect()
    End Sub

End Class
