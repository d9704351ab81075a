Option Strict Off
Option Explicit On
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.Compatibility
Imports System.Math
Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' For each party of account type 30 whose code is in P_TPROD1, in name order, fills
    ''' myform.MSHFlexGrid1 with a yellow party heading, one row per product summing that party's
    ''' samples between p_Dt1 and p_Dt2, and a Total row. A yellow G Total row across all parties
    ''' follows.
    ''' </summary>
    Public Sub K_Disp_ReportSAMPLEP(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' A failing statement is skipped, so a bad field value leaves its cell and running total
        ' unchanged.
        On Error Resume Next
        Dim MyErrorlog As New clsPmsErrorLog
        Dim objcon As New ADODB.Connection
        Dim rsbdetails As ADODB.Recordset
        Dim rssdetails As ADODB.Recordset
        Dim rsprod As ADODB.Recordset
        Dim sqlstr As String
        Dim scrst As Object
        Dim TPQTY As Double
        Dim TFREE As Double
        Dim Tnamt As Double
        Dim TRPL As Double
        Dim tdisc As Double
        Dim MTPQTY As Double
        Dim Mtfree As Double
        Dim Mtnamt As Double
        Dim Mtrpl As Double
        Dim Mtdisc As Double
        Dim P_Kindattention As String
        Dim TTPQTY() As Double
        Dim MTTPQTY() As Double
        Dim i As Integer
        ADOStrcnn = constring
        objcon.Open(constring)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "Product Wise Sample Report From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")
        ' Both arrays use slots 1 to 6: 1 quantity, 2 free, 3 replacement, 4 amount, 5 discount
        ' and 6 net. TTPQTY holds the current party's subtotal and MTTPQTY the grand total.
        ReDim TTPQTY(6), MTTPQTY(6)

        With myform
            .Show()
            i = 0
            .MSHFlexGrid1.Cols = 6
            ' Each header statement writes a heading into row 0, sets width and alignment for body
            ' and fixed cells, then moves i to the next column.
            .MSHFlexGrid1.set_TextMatrix(0, i, "P.NAME") : .MSHFlexGrid1.set_ColWidth(i, 3000) : .MSHFlexGrid1.set_ColAlignment(i, 1) : .MSHFlexGrid1.set_ColAlignmentFixed(i, 1) : i = i + 1
            .MSHFlexGrid1.set_TextMatrix(0, i, "QTY") : .MSHFlexGrid1.set_ColWidth(i, 1200) : .MSHFlexGrid1.set_ColAlignment(i, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1
            .MSHFlexGrid1.set_TextMatrix(0, i, "FREE/RPL") : .MSHFlexGrid1.set_ColWidth(i, 1500) : .MSHFlexGrid1.set_ColAlignment(i, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1
            .MSHFlexGrid1.set_TextMatrix(0, i, "AMT") : .MSHFlexGrid1.set_ColWidth(i, 1500) : .MSHFlexGrid1.set_ColAlignment(i, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1
            .MSHFlexGrid1.set_TextMatrix(0, i, "DISC") : .MSHFlexGrid1.set_ColWidth(i, 1200) : .MSHFlexGrid1.set_ColAlignment(i, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1
            .MSHFlexGrid1.set_TextMatrix(0, i, "NET AMT") : .MSHFlexGrid1.set_ColWidth(i, 1500) : .MSHFlexGrid1.set_ColAlignment(i, 7) : .MSHFlexGrid1.set_ColAlignmentFixed(i, 7) : i = i + 1
            sqlstr = ""
            ' From here i is the last grid row written. It is 1 after one row is added, so a grid
            ' that began with only its header leaves row 1 blank and the first party heading goes
            ' to row 2.
            i = 0
            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
            i = i + 1
            rssdetails = New ADODB.Recordset
            rsprod = New ADODB.Recordset
            ' P_TPROD1 is inserted as it stands, so it must be a comma-separated code list. The
            ' name order sets the order of the party blocks.
            sqlstr = "select distinct(party.pname),party.pcode from party where accounttype=30 and party.pcode in(" & P_TPROD1 & ") ORDER BY PARTY.PNAME"
            rsprod.Open(sqlstr, objcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rsprod.RecordCount > 0 Then
                rsprod.MoveFirst()
                Dim LBL_PROGRESS As String
                Dim P_PRODCOUNT As Long
                P_PRODCOUNT = rsprod.RecordCount
                Dim Pcode As Double
                While Not rsprod.EOF
                    If letterformat = 0 Then
                        LBL_PROGRESS = "Gathering Information....."
                    End If
                    ' The code is placed alone in IN(...), so each detail query covers one party,
                    ' e.g. "in(101)".
                    Pcode = rsprod.Fields("pcode").Value
                    ' Groups this party's detail lines in the date range by product. namt sums
                    ' amount minus discount line by line, so lines of 500 less 20 and 300 less 0
                    ' give 780. The WHERE test on [sample] drops detail lines with no sample
                    ' header.
                    sqlstr = "SELECT SAMPLEDETAIL.pno1,product.pname, sum(quantity) AS qty, sum(freequantity) AS free, sum(SAMPLEDETAIL.amount) AS total, sum(repqty) AS rpl, sum(discount) AS dis,sum(SAMPLEDETAIL.amount-sampledetail.discount)as namt From (sampledetail LEFT JOIN product ON product.pno1=sampledetail.pno1) LEFT JOIN [sample] ON [sample].invno=sampledetail.invno  where [sample].pcode in(" & Pcode & ") and [sample].invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#  group by SAMPLEDETAIL.pno1,product.pname order by product.pname"

                    ' rssdetails is reused for each party and closed after every pass, whether or
                    ' not it returned rows.
                    rssdetails.Open(sqlstr, objcon, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
                    ' A party with no sample lines in the range gets no heading and no Total row.
                    If rssdetails.RecordCount > 0 Then
                        rssdetails.MoveFirst()
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        ' Row and Col pick the heading cell first because CellBackColor acts on
                        ' the current cell, so only column 0 turns yellow.
                        i = i + 1 : .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 0, rsprod.Fields("pname").Value)

                        Do Until rssdetails.EOF
                            .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                            i = i + 1
                            .MSHFlexGrid1.set_TextMatrix(i, 0, rssdetails.Fields("pname").Value)

                            .MSHFlexGrid1.set_TextMatrix(i, 1, Format(rssdetails.Fields("qty").Value, "#####0"))
                            TTPQTY(1) = TTPQTY(1) + rssdetails.Fields("qty").Value
                            ' Free and replacement are shown together, e.g. 2 and 1 give "2+1",
                            ' but are added up in separate slots.
                            .MSHFlexGrid1.set_TextMatrix(i, 2, rssdetails.Fields("free").Value & "+" & rssdetails.Fields("rpl").Value)
                            TTPQTY(2) = TTPQTY(2) + rssdetails.Fields("free").Value
                            TTPQTY(3) = TTPQTY(3) + rssdetails.Fields("rpl").Value
                            .MSHFlexGrid1.set_TextMatrix(i, 3, Format(rssdetails.Fields("total").Value, "#######0.00"))
                            TTPQTY(4) = TTPQTY(4) + rssdetails.Fields("total").Value

                            .MSHFlexGrid1.set_TextMatrix(i, 4, Format(rssdetails.Fields("dis").Value, "#######0.00"))
                            TTPQTY(5) = TTPQTY(5) + rssdetails.Fields("dis").Value

                            .MSHFlexGrid1.set_TextMatrix(i, 5, Format(rssdetails.Fields("namt").Value, "#######0.00"))
                            TTPQTY(6) = TTPQTY(6) + rssdetails.Fields("namt").Value

                            rssdetails.MoveNext()
                        Loop
                        .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                        i = i + 1
                        ' The party Total row fills quantity, amount, discount and net. Its
                        ' FREE/RPL cell stays empty, while free and replacement still reach the
                        ' grand total.
                        .MSHFlexGrid1.set_TextMatrix(i, 0, "Total")
                        .MSHFlexGrid1.set_TextMatrix(i, 1, Format(TTPQTY(1), "#######0"))
                        .MSHFlexGrid1.set_TextMatrix(i, 3, Format(TTPQTY(4), "##########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 4, Format(TTPQTY(5), "##########0.00"))
                        .MSHFlexGrid1.set_TextMatrix(i, 5, Format(TTPQTY(6), "##########0.00"))
                        'SUBTOTAL
                        MTTPQTY(1) = MTTPQTY(1) + TTPQTY(1)
                        TTPQTY(1) = 0
                        MTTPQTY(2) = MTTPQTY(2) + TTPQTY(2)
                        TTPQTY(2) = 0
                        MTTPQTY(3) = MTTPQTY(3) + TTPQTY(3)
                        TTPQTY(3) = 0

                        MTTPQTY(4) = MTTPQTY(4) + TTPQTY(4)
                        TTPQTY(4) = 0
                        MTTPQTY(5) = MTTPQTY(5) + TTPQTY(5)
                        TTPQTY(5) = 0
                        MTTPQTY(6) = MTTPQTY(6) + TTPQTY(6)
                        TTPQTY(6) = 0

                    End If
                    rssdetails.Close()
                    rsprod.MoveNext()

                End While


                ' A blank spacer row comes first, then the G Total row, whose six cells are each
                ' selected in turn so all of them turn yellow.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1 : .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 0 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 0, "G Total")
                .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 1 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 1, Format(MTTPQTY(1), "#######0"))
                ' Grand free and replacement are joined without formatting, e.g. "7+3".
                .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 2 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 2, MTTPQTY(2) & "+" & MTTPQTY(3))
                .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 3 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 3, Format(MTTPQTY(4), "##########0.00"))
                .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 4 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 4, Format(MTTPQTY(5), "##########0.00"))
                .MSHFlexGrid1.Row = i : .MSHFlexGrid1.Col = 5 : .MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow : .MSHFlexGrid1.set_TextMatrix(i, 5, Format(MTTPQTY(6), "##########0.00"))

                ' A final blank row is left below the grand total.
                .MSHFlexGrid1.Rows = .MSHFlexGrid1.Rows + 1
                i = i + 1
            End If
            ' The log entry uses the form caption and the first 200 characters of the heading. It
            ' is written even when no party matched.
            WriteUserlog(.Text, Mid(.Label3.Text, 1, 200), constring, LoginOperator)
            rsprod.Close()
        End With
        objcon.Close()
    End Sub
End Class
