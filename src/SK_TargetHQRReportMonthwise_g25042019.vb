Imports MSHierarchicalFlexGridLib.AlignmentSettings
Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Builds a product-by-month target grid on myform. Each district in P_TPROD1 that has targets
    ''' in the P_Pmnth months gets a yellow name row and one row per product. Each product row shows
    ''' a quantity and amount pair for each month in P_GMonth, plus a total pair when there are
    ''' several months. Each district ends with an HQR TOTAL row, and a Grand Total row follows the
    ''' last district.
    ''' </summary>
    Public Sub SK_TargetHQRReportMonthwise_g25042019(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal stype As Object, _
                                   ByVal Qtyvalue As Boolean, ByVal P_Pmnth As String, ByVal P_GMonth() As Object, _
                                   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A failing statement is skipped and the next one runs, so a failed query leaves cells
        ' blank or stale rather than stopping the report.
        On Error Resume Next
        Dim cnt1 As New ADODB.Connection
        Dim OP As String
        Dim i As Integer
        Dim p_d As String
        Dim ch As String
        Dim col As String
        Dim J As Integer
        Dim mgradeno As Double
        Dim srno As Integer
        Dim rw As Integer
        Dim amt2 As Double

        Dim TWften As String
        Dim tpamt As Double
        Dim g, ln, tg As Double
        Dim m As Integer
        Dim funmgid As Integer

        ' ADOStrcnn is not declared here, so this assignment outlives the call.
        ADOStrcnn = constring
        cnt1.Open(constring)
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString(), myform.Label3.Font.size, System.Drawing.FontStyle.Bold)
        myform.Label3.Text = "TARGET DETAIL REPORT [PRODUCT WISE]"

        Dim rs As New ADODB.Recordset
        Dim rs1 As New ADODB.Recordset
        Dim rs2 As New ADODB.Recordset
        ' The grid starts as a header row, one empty row and the product-name column 0; month
        ' columns are appended from column 1.
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(1)


        ' Each month adds two columns, quantity at i and amount at i + 1. For three months these
        ' are columns 1-2, 3-4 and 5-6.
        For J = LBound(P_GMonth) To UBound(P_GMonth)
            i = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
            myform.MSHFlexGrid1.set_ColWidth(0, 3000)
            myform.MSHFlexGrid1.set_ColAlignment(0, flexAlignLeftCenter)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(0, flexAlignLeftCenter)

            myform.MSHFlexGrid1.set_TextMatrix(0, i, P_GMonth(J) & " (Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1200)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, flexAlignLeftCenter)
            myform.MSHFlexGrid1.set_ColAlignment(i, flexAlignRightCenter)

            myform.MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(i + 1, 1200)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i + 1, flexAlignLeftCenter)
            myform.MSHFlexGrid1.set_ColAlignment(i + 1, flexAlignRightCenter)

        Next J


        ' With a zero-based month array, UBound above 0 means two or more months, so a total pair
        ' is appended. For three months it lands at columns 7-8.
        If UBound(P_GMonth) > 0 Then
            i = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(myform.MSHFlexGrid1.get_Cols + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, i, "TOTAL(Q)")
            myform.MSHFlexGrid1.set_ColWidth(i, 1200)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i, flexAlignLeftCenter)
            myform.MSHFlexGrid1.set_ColAlignment(i, flexAlignRightCenter)

            myform.MSHFlexGrid1.set_TextMatrix(0, i + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(i + 1, 1200)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(i + 1, flexAlignLeftCenter)
            myform.MSHFlexGrid1.set_ColAlignment(i + 1, flexAlignRightCenter)

        End If

        ' TWften is the last index of the totals arrays. Months use slots 0 to UBound and the
        ' total pair uses slot UBound + 1. Three months (UBound 2) give slots 0 to 3; one month
        ' gives slot 0 only.
        If UBound(P_GMonth) > 0 Then
            TWften = UBound(P_GMonth) + 1
        Else
            TWften = UBound(P_GMonth)
        End If

        ' gtq and gta are per-district sums cleared after each district, while gtn and gtd keep
        ' running for the Grand Total row.
        Dim gtq(), gta(), gtn(), gtd() As Object
        ReDim gtq(TWften)
        ReDim gta(TWften)
        ReDim gtn(TWften)
        ReDim gtd(TWften)


        For J = 0 To TWften
            gtq(J) = 0
            gta(J) = 0
            gtn(J) = 0
            gtd(J) = 0
        Next J


        Dim rsmain As New ADODB.Recordset

        ' P_TPROD1 is placed unquoted in the IN list, so it must be comma-separated numbers such
        ' as 12,15.
        OP = "select district.* from district where districtno in (" & P_TPROD1 & ") order by district.districtname"

        rsmain.Open(OP, cnt1, ADODB.CursorTypeEnum.adOpenStatic)

        While rsmain.EOF <> True

            If letterformat = 0 Then
                srno = rsmain.AbsolutePosition
            End If

            ' P_Pmnth must be quoted "MMM yy" text such as 'Apr 23','May 23' to match
            ' Format(targetmonth,'MMM yy'). A district with no matching rows gets no block at all.
            rs2.Open("Select * From Target INNER JOIN " & _
                            "Targetdetail On Target.targetno = Targetdetail.targetno Where Format(Target.targetmonth,'MMM yy') In(" & P_Pmnth & ") And Target.districtno = " & rsmain.Fields("districtno").Value & "", cnt1, ADODB.CursorTypeEnum.adOpenStatic)
            tpamt = rs2.RecordCount

            If tpamt > 0 Then
                ' amt2 counts districts that got a block; the Grand Total row appears only when it
                ' exceeds 1.
                amt2 = Val(amt2) + 1
                ' tg gains 1 per product and 1 per month of that product, so it exceeds 1 once any
                ' product row is written.
                tg = 0
                rw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rw + 1

                myform.MSHFlexGrid1.set_TextMatrix(rw, 0, rsmain.Fields("districtname").Value)
                myform.MSHFlexGrid1.Row = rw
                myform.MSHFlexGrid1.Col = 0
                myform.MSHFlexGrid1.CellBackColor = System.Drawing.Color.Yellow


                ' Distinct products of this district in the chosen months, ordered by group name
                ' and then product name.
                rs1.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target INNER JOIN (Targetdetail " & _
                               "INNER JOIN Product On Targetdetail.Pno = Product.Pno1) on Targetdetail.targetno = Target.targetno " & _
                               "Where Format(Target.targetmonth,'MMM yy') In(" & P_Pmnth & ") And Target.districtno = " & rsmain.Fields("districtno").Value & _
                               " Group By Product.pname , Product.Pno1,Product.Groupname Order By Product.Groupname,Product.pname , Product.Pno1", cnt1, ADODB.CursorTypeEnum.adOpenStatic)
                While rs1.EOF <> True
                    rw = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rw + 1

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 0, rs1.Fields("Product").Value)

                    mgradeno = rs1.Fields("Prdno").Value
                    ' ch is the column of the current month's quantity; it starts at 1 and moves
                    ' by 2 per month.
                    ch = 1
                    tg = Val(tg) + 1
                    For J = LBound(P_GMonth) To UBound(P_GMonth)

                        ' Sums quantity and quantity times rate for one district, one month and
                        ' one product. With no matching rows both sums come back null.
                        rs.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target INNER JOIN Targetdetail on Target.targetno = Targetdetail.targetno " & _
                            "Where Format(Target.targetmonth,'MMM yy') = '" & P_GMonth(J) & "' And Target.districtno = " & rsmain.Fields("districtno").Value & " And Val(Targetdetail.Pno) = '" & mgradeno & "'", cnt1, ADODB.CursorTypeEnum.adOpenStatic)
                        tg = Val(tg) + 1
                        ' A null sum is shown as 0, so each month cell always holds a number for
                        ' the totals below.
                        If Not IsDBNull(rs.Fields("Qty").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rw, ch, rs.Fields("Qty").Value)
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rw, ch, 0)
                            GoTo labb
                        End If
labb:
                        If Not IsDBNull(rs.Fields("Amount").Value) Then
                            myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, Format(rs.Fields("Amount").Value, "########0.00"))
                        Else
                            myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, "0.00")
                            GoTo labb1
                        End If
labb1:
                        ' g and ln sum this product's quantity and amount across months, read back
                        ' from the grid text; both are cleared after the row.
                        g = Val(g) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch))
                        ln = Val(ln) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch + 1))


                        gtq(J) = Val(gtq(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch))
                        gta(J) = Val(gta(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch + 1))
                        gtn(J) = Val(gtn(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch))
                        gtd(J) = Val(gtd(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch + 1))

                        ch = ch + 2
                        rs.Close()
                    Next J

                    ' After the loop J equals UBound + 1, the totals slot, and ch points at the
                    ' total pair. With three months, J is 3 and ch is 7.
                    If UBound(P_GMonth) > 0 Then
                        myform.MSHFlexGrid1.set_TextMatrix(rw, ch, Val(g))
                        myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, Format(Val(ln), "########0.00"))

                        gtq(J) = Val(gtq(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch))
                        gta(J) = Val(gta(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch + 1))
                        gtn(J) = Val(gtn(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch))
                        gtd(J) = Val(gtd(J)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rw, ch + 1))
                    End If
                    g = 0
                    ln = 0
                    rs1.MoveNext()
                End While
                rs1.Close()


                ' Only the amount columns (ch + 1) are filled in this row; the quantity columns
                ' stay blank.
                If Val(tg) > 1 Then
                    rw = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = rw + 1

                    myform.MSHFlexGrid1.set_TextMatrix(rw, 0, "HQR TOTAL")
                    ch = 1
                    For J = LBound(P_GMonth) To UBound(P_GMonth)
                        myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, Format(Val(gta(J)), "########0.00"))
                        ch = ch + 2
                    Next J
                    If UBound(P_GMonth) > 0 Then
                        ' J is again UBound + 1 here, so this reads the district's accumulated
                        ' total amount.
                        myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, Format(Val(gta(J)), "########0.00"))
                    End If
                End If

                If UBound(P_GMonth) > 0 Then
                    TWften = UBound(P_GMonth) + 1
                Else
                    TWften = UBound(P_GMonth)
                End If


                ' Only gtq and gta are cleared; gtn and gtd carry over to the next district.
                For m = 0 To TWften
                    gtq(m) = 0

                    gta(m) = 0

                Next m

                ' Adds a blank spacer row after each district block.
                rw = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rw + 1
            End If

            rs2.Close()
            rsmain.MoveNext()

        End While
        ' The connection closes before the Grand Total row, which reads only the in-memory arrays.
        rsmain.Close()
        cnt1.Close()


        If Val(amt2) > 1 Then
            rw = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rw + 1
            myform.MSHFlexGrid1.set_TextMatrix(rw, 0, "Grand Total")

            ch = 1
            For J = LBound(P_GMonth) To UBound(P_GMonth)
                ' gtd holds amounts summed over every district, so each cell here is a
                ' cross-district total.
                myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, Format(Val(gtd(J)), "########0.00"))
                ch = ch + 2
            Next J
            If UBound(P_GMonth) > 0 Then
                myform.MSHFlexGrid1.set_TextMatrix(rw, ch + 1, Format(Val(gtd(J)), "########0.00"))
            End If
        End If

        ' A trailing empty row is added, and only row 0 stays fixed as the header.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.Show()
        ' The log receives the form caption and at most the first 200 characters of the report
        ' title.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        pmsCloseProcess(funmgid)

        ' This clears only the local parameter; the caller's form reference is unaffected.
        myform = Nothing
        Exit Sub
l:

        MsgBox(Err.Description & " " & Err.Number)
        Resume Next

    End Sub


End Class
