Option Strict Off
Option Explicit On
Imports System.Math
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' For each party of account type 30 whose code is in P_TPROD1, in name order, fills
    ''' myform.MSHFlexGrid1 with a yellow party heading, one row per product summing that party's
    ''' samples between p_Dt1 and p_Dt2, and a Total row, then a yellow G Total row over all
    ''' parties. With letterformat 0, a progress display runs and can stop the report part way.
    ''' </summary>
    Public Sub K_Disp_ReportSAMPLEP_g160318(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped and the next one runs, so a bad field value leaves its
        ' cell and running total unchanged.
        On Error Resume Next
        ' Each of these names is Object. val_c1 serves first as the header column index and later
        ' as the last grid row written, and val_c2 holds the current party code.
        Dim val_c1, val_c2, val_c3, val_c4, val_c5 As Object
        Dim mySQL, left1, mid1, right1 As Object
        ' frmaprcnt is declared outside the loop, so the display created for the first party is
        ' still held for later status checks and the final close.
        Dim frmaprcnt As Object
        Dim conCoSec As New ADODB.Connection
        ADOStrcnn = constring
        conCoSec.Open(constring)

        myform.Label3.Text = "Product Wise Sample Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        ' Both are Double arrays with slots 1 to 6 in use: 1 quantity, 2 free, 3 replacement, 4
        ' amount, 5 discount and 6 net. stTOT is the current party's subtotal and grdTOT the grand
        ' total.
        Dim stTOT(6), grdTOT(6) As Double

        With myform
            .Show()
            val_c1 = 0
            .MSHFlexGrid1.Cols = 6
            ' Each heading block writes row 0, sets width and alignment for body and fixed cells,
            ' then advances val_c1 to the next column.
            .MSHFlexGrid1.TextMatrix(0, val_c1) = "P.NAME"
            .MSHFlexGrid1.ColWidth(val_c1) = 3000
            .MSHFlexGrid1.ColAlignment(val_c1) = 1
            .MSHFlexGrid1.ColAlignmentFixed(val_c1) = 1
            val_c1 = val_c1 + 1
            .MSHFlexGrid1.TextMatrix(0, val_c1) = "QTY"
            .MSHFlexGrid1.ColWidth(val_c1) = 1200
            .MSHFlexGrid1.ColAlignment(val_c1) = 7
            .MSHFlexGrid1.ColAlignmentFixed(val_c1) = 7
            val_c1 = val_c1 + 1
            .MSHFlexGrid1.TextMatrix(0, val_c1) = "FREE/RPL"
            .MSHFlexGrid1.ColWidth(val_c1) = 1500
            .MSHFlexGrid1.ColAlignment(val_c1) = 7
            .MSHFlexGrid1.ColAlignmentFixed(val_c1) = 7
            val_c1 = val_c1 + 1
            .MSHFlexGrid1.TextMatrix(0, val_c1) = "AMT"
            .MSHFlexGrid1.ColWidth(val_c1) = 1500
            .MSHFlexGrid1.ColAlignment(val_c1) = 7
            .MSHFlexGrid1.ColAlignmentFixed(val_c1) = 7
            val_c1 = val_c1 + 1
            .MSHFlexGrid1.TextMatrix(0, val_c1) = "DISC"
            .MSHFlexGrid1.ColWidth(val_c1) = 1200
            .MSHFlexGrid1.ColAlignment(val_c1) = 7
            .MSHFlexGrid1.ColAlignmentFixed(val_c1) = 7
            val_c1 = val_c1 + 1
            .MSHFlexGrid1.TextMatrix(0, val_c1) = "NET AMT"
            .MSHFlexGrid1.ColWidth(val_c1) = 1500
            .MSHFlexGrid1.ColAlignment(val_c1) = 7
            .MSHFlexGrid1.ColAlignmentFixed(val_c1) = 7
            val_c1 = val_c1 + 1

            mySQL = ""
            ' After one row is added val_c1 is 1, so if the grid held only its header, row 1 stays
            ' blank and the first party heading lands in row 2.
            val_c1 = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            val_c1 = val_c1 + 1
            Dim rsPRODA As New ADODB.Recordset
            Dim RsCoTyp As New ADODB.Recordset

            ' P_TPROD1 goes into IN(...) as it stands, so it must be a comma-separated code list
            ' such as "101,205".
            mySQL = "select distinct(party.pname),party.pcode from party where accounttype=30 and party.pcode in(" & P_TPROD1 & ") ORDER BY PARTY.PNAME"
            ' The static cursor gives a usable RecordCount and AbsolutePosition.
            RsCoTyp.Open(mySQL, conCoSec, ADODB.CursorTypeEnum.adOpenStatic)

            If RsCoTyp.RecordCount > 0 Then
                RsCoTyp.MoveFirst()
                Dim label As String
                Dim filerec As Long = RsCoTyp.RecordCount
                Dim aprcnt As Object
                Dim aprstr As Object
                Do While RsCoTyp.EOF = False

                    If letterformat = 0 Then
                        ' AbsolutePosition counts from 1, so the first party creates the progress
                        ' display and each later party checks its status.
                        aprcnt = RsCoTyp.AbsolutePosition
                        Dim currec As Long
                        currec = CType(aprcnt, Long)
                        Dim partstr As Object
                        ' The caption uses the default Date-to-string form of cdt1 and cdt2, not
                        ' the dd/MM/yyyy of the label.
                        partstr = "SAMPLE REPORT PRODUCT WISE FROM " & cdt1 & " To " & cdt2
                        If Val(currec) = 1 Then
                            frmaprcnt = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", partstr)
                        Else
                            ' A True status closes the party recordset and connection and returns
                            ' at once. The rows already written stay, no G Total is added, and
                            ' rsPRODA is already closed from the previous pass.
                            If SK_ModGlobal.pmsProcessStatus(frmaprcnt, "") = True Then
                                RsCoTyp.Close()
                                conCoSec.Close()
                                Exit Sub
                            End If
                        End If
                        label = "Gathering Information....."
                    End If
                    val_c2 = RsCoTyp.Fields("pcode").Value
                    ' The party code stands alone in IN(...), so each query groups one party's
                    ' lines in the range by product. namt sums amount minus discount per line, so
                    ' 500 less 20 and 300 less 0 give 780.
                    mySQL = "SELECT SAMPLEDETAIL.pno1,product.pname, sum(quantity) AS qty, sum(freequantity) AS free, sum(SAMPLEDETAIL.amount) AS total, sum(repqty) AS rpl, sum(discount) AS dis,sum(SAMPLEDETAIL.amount-sampledetail.discount)as namt From (sampledetail LEFT JOIN product ON product.pno1=sampledetail.pno1) LEFT JOIN [sample] ON [sample].invno=sampledetail.invno  where [sample].pcode in(" & val_c2 & ") and [sample].invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by SAMPLEDETAIL.pno1,product.pname order by product.pname"
                    ' rsPRODA is one object reused for every party, and it is closed after each
                    ' pass so the next Open can run.
                    rsPRODA.Open(mySQL, conCoSec, ADODB.CursorTypeEnum.adOpenStatic)
                    ' A party with no sample lines in the range gets no heading and no Total row.
                    If rsPRODA.RecordCount > 0 Then
                        rsPRODA.MoveFirst()
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        val_c1 = val_c1 + 1
                        ' Row and Col select the heading cell because CellBackColor acts on the
                        ' current cell, so only column 0 turns yellow.
                        .MSHFlexGrid1.Row = val_c1
                        .MSHFlexGrid1.Col = 0
                        .MSHFlexGrid1.CellBackColor = Color.Yellow
                        .MSHFlexGrid1.TextMatrix(val_c1, 0) = RsCoTyp.Fields("pname").Value
                        Do While rsPRODA.EOF = False
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            val_c1 = val_c1 + 1
                            .MSHFlexGrid1.TextMatrix(val_c1, 0) = rsPRODA.Fields("pname").Value
                            .MSHFlexGrid1.TextMatrix(val_c1, 1) = Format(rsPRODA.Fields("qty").Value, "#####0")
                            stTOT(1) = stTOT(1) + rsPRODA.Fields("qty").Value
                            ' Free and replacement are shown as "free+rpl", e.g. "2+1", but summed
                            ' in separate slots.
                            .MSHFlexGrid1.TextMatrix(val_c1, 2) = rsPRODA.Fields("free").Value & "+" & rsPRODA.Fields("rpl").Value
                            stTOT(2) = stTOT(2) + rsPRODA.Fields("free").Value
                            stTOT(3) = stTOT(3) + rsPRODA.Fields("rpl").Value
                            .MSHFlexGrid1.TextMatrix(val_c1, 3) = Format(rsPRODA.Fields("total").Value, "#######0.00")
                            stTOT(4) = stTOT(4) + rsPRODA.Fields("total").Value
                            .MSHFlexGrid1.TextMatrix(val_c1, 4) = Format(rsPRODA.Fields("dis").Value, "#######0.00")
                            stTOT(5) = stTOT(5) + rsPRODA.Fields("dis").Value
                            .MSHFlexGrid1.TextMatrix(val_c1, 5) = Format(rsPRODA.Fields("namt").Value, "#######0.00")
                            stTOT(6) = stTOT(6) + rsPRODA.Fields("namt").Value
                            rsPRODA.MoveNext()
                        Loop
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        val_c1 = val_c1 + 1
                        .MSHFlexGrid1.TextMatrix(val_c1, 0) = "Total"
                        .MSHFlexGrid1.TextMatrix(val_c1, 1) = Format(stTOT(1), "#######0")
                        ' The party Total joins the free and replacement subtotals the same way,
                        ' so lines "2+1" and "3+0" give "5+1".
                        .MSHFlexGrid1.TextMatrix(val_c1, 2) = stTOT(2) & "+" & stTOT(3)
                        .MSHFlexGrid1.TextMatrix(val_c1, 3) = Format(stTOT(4), "##########0.00")
                        .MSHFlexGrid1.TextMatrix(val_c1, 4) = Format(stTOT(5), "##########0.00")
                        .MSHFlexGrid1.TextMatrix(val_c1, 5) = Format(stTOT(6), "##########0.00")
                        ' Each subtotal is added into the grand total and zeroed for the next
                        ' party, so quantities 10 and 5 give a G Total of 15.
                        grdTOT(1) = grdTOT(1) + stTOT(1) : stTOT(1) = 0
                        grdTOT(2) = grdTOT(2) + stTOT(2) : stTOT(2) = 0
                        grdTOT(3) = grdTOT(3) + stTOT(3) : stTOT(3) = 0
                        grdTOT(4) = grdTOT(4) + stTOT(4) : stTOT(4) = 0
                        grdTOT(5) = grdTOT(5) + stTOT(5) : stTOT(5) = 0
                        grdTOT(6) = grdTOT(6) + stTOT(6) : stTOT(6) = 0
                    End If
                    rsPRODA.Close()
                    RsCoTyp.MoveNext()
                Loop
                ' A blank spacer row comes first, then the G Total row, whose six cells are each
                ' selected in turn so all of them turn yellow.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                val_c1 = val_c1 + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                val_c1 = val_c1 + 1
                .MSHFlexGrid1.Row = val_c1
                .MSHFlexGrid1.Col = 0
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.TextMatrix(val_c1, 0) = "G Total"
                .MSHFlexGrid1.Row = val_c1
                .MSHFlexGrid1.Col = 1
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.TextMatrix(val_c1, 1) = Format(grdTOT(1), "#######0")
                .MSHFlexGrid1.Row = val_c1
                .MSHFlexGrid1.Col = 2
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.TextMatrix(val_c1, 2) = grdTOT(2) & "+" & grdTOT(3)
                .MSHFlexGrid1.Row = val_c1
                .MSHFlexGrid1.Col = 3
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.TextMatrix(val_c1, 3) = Format(grdTOT(4), "##########0.00")
                .MSHFlexGrid1.Row = val_c1
                .MSHFlexGrid1.Col = 4
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.TextMatrix(val_c1, 4) = Format(grdTOT(5), "##########0.00")
                .MSHFlexGrid1.Row = val_c1
                .MSHFlexGrid1.Col = 5
                .MSHFlexGrid1.CellBackColor = Color.Yellow
                .MSHFlexGrid1.TextMatrix(val_c1, 5) = Format(grdTOT(6), "##########0.00")
                ' A final blank row is left below the grand total.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                val_c1 = val_c1 + 1
            End If
            ' Ends the progress display. This is reached on every path except the early stop
            ' inside the loop, including when no party matched.
            SK_ModGlobal.pmsCloseProcess(frmaprcnt)
            RsCoTyp.Close()
            conCoSec.Close()
        End With
    End Sub
End Class
