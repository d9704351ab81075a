Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing

Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a product-by-HQtr target grid on myform: one row per product that has a target in any
    ''' chosen district between p_Dt1 and p_Dt2, a quantity and amount column pair per district, a
    ''' total pair, and a grand amount row. P_TPROD1 is the comma-separated list of district numbers
    ''' put straight into an IN clause, and p_d is how many districts were chosen. The two date
    ''' strings go inside #...# literals, so they must already be month-first.
    ''' </summary>
    Public Sub SK_TargetHQRReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
                   ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_RTYPE As Object, ByVal P_TPROD1 As Object, ByVal p_d As Object, _
                   ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        'p_d -> Total No Of Hqtr  Selected
        On Error Resume Next
        Dim objErrLog As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        cn.Open(constring)

        Dim p_level As String
        Dim xAmt As Double, xqty As Long
        Dim k As Integer, proccnt As Long, i2 As Integer '
        Dim proc1 As Integer, x As Integer, jcol As Integer, jrow As Integer
        Dim r_typ As String
        Dim ID As Long, v As Double
        Dim rcount_pb As Long
        Dim t1, t2 As String
        Dim strDistrictNo As String, ColCnt As Integer, tmp As Object

        Dim PrdQty() As Object, PrdAmt() As Object, PrdRate() As Object
        Dim pcol As String, gExec As Double, gExecAmt As Double, prow As Integer, rowcount As Integer
        Dim Product As String
        Dim ClientName As String
        Dim ibase As Integer, mlen As Integer
        Dim PrdNo As Long, xCnt As Integer, permonth As Integer
        Dim ADORs As New ADODB.Recordset
        Dim Rs As New ADODB.Recordset
        Dim RsGroup As New ADODB.Recordset
        Dim HQTRRs As New ADODB.Recordset
        Dim rcnt As Integer
        Dim ccnt As Integer
        Dim Mcnt As Integer, lasti As Integer
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, Drawing.FontStyle.Bold)
        myform.Text = "|| TARGET DETAIL REPORT HQtr WISE ||"
        myform.Label3.Text = "Target Detail Report HQtr Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        ' pcol keeps the count as given, so the arrays below get one zero-based slot per chosen
        ' district: a p_d of 3 gives slots 0 to 2. A count of 0 still leaves one slot.
        pcol = p_d
        If p_d < 0 Then p_d = 0
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        myform.MSHFlexGrid1.set_Cols(1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)

        If pcol > 0 Then
            ReDim PrdQty(pcol - 1)
            ReDim PrdAmt(pcol - 1)
            ReDim PrdRate(pcol - 1)
        End If
        If pcol = 0 Then
            ReDim PrdQty(p_d)
            ReDim PrdAmt(p_d)
            ReDim PrdRate(p_d)
        End If

        x = 0
        ' Districts are read in name order, which fixes the left-to-right order of the column
        ' pairs and of the slots in PrdRate.
        tmp = "Select * From District Where DistrictnO in (" & P_TPROD1 & ") order by DISTRICTNAME"
        HQTRRs = Nothing
        HQTRRs = New ADODB.Recordset
        HQTRRs.Open(tmp, cn, ADODB.CursorTypeEnum.adOpenStatic)
        Dim strhqtr As String
        Do While Not HQTRRs.EOF
            ADORs = Nothing
            ADORs = New ADODB.Recordset
            ADORs = AsmOpenStaticRecordset(cn, "Select * From District Where Districtno = ?", New List(Of Object) From {Val("" & HQTRRs.Fields("DISTRICTNO").Value)})
            tmp = ADORs.Fields("Districtno").Value
            ' PrdRate holds district numbers, not rates. Slot x is the district shown in columns
            ' 1+2x and 2+2x, and the per-product loop below reads the districts back from it in
            ' the same order.
            PrdRate(x) = tmp
            x = x + 1
            ' strhqtr collects the same numbers as a quoted list for the IN clause of the product
            ' query, so districts 4 and 9 give "'4','9'".
            If strhqtr = "" Then
                strhqtr = "'" & tmp & "'"
            Else
                strhqtr = strhqtr & ",'" & tmp & "'"
            End If
            If Not IsNothing(ADORs) Then
                If ADORs.State = 1 Then
                    ADORs.Close()
                End If
                ADORs = Nothing
            End If

            ' Each district appends a quantity column headed with its name, then an AMT column.
            ' Alignment 7 right-aligns both the cells and the header.
            ColCnt = myform.MSHFlexGrid1.get_Cols()

            myform.MSHFlexGrid1.set_Cols(ColCnt + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, HQTRRs.Fields("DISTRICTNAME").Value & "(Q)")
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 2000)
            myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 7)


            myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt + 1, "AMT")
            myform.MSHFlexGrid1.set_ColWidth(ColCnt + 1, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(ColCnt + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt + 1, 7)
            HQTRRs.MoveNext()
        Loop
        If Not IsNothing(HQTRRs) Then
            If HQTRRs.State = 1 Then
                HQTRRs.Close()
            End If
            HQTRRs = Nothing
        End If

        ' ColCnt is the column count before the total pair is added. With a single district it is
        ' 3, and the total pair gets width 7, which all but hides figures that would only repeat
        ' that district's. With two districts ColCnt is 5 and the pair gets full width.
        ColCnt = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(ColCnt + 2)
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt, "TOTAL(Q)")
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt, 7)
        If ColCnt > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(ColCnt, 7)
        End If
        myform.MSHFlexGrid1.set_TextMatrix(0, ColCnt + 1, "AMT")
        myform.MSHFlexGrid1.set_ColAlignment(ColCnt + 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(ColCnt + 1, 7)
        If ColCnt > 3 Then
            myform.MSHFlexGrid1.set_ColWidth(ColCnt + 1, 1500)
        Else
            myform.MSHFlexGrid1.set_ColWidth(ColCnt + 1, 7)
        End If
        Rs = Nothing
        Rs = New ADODB.Recordset

        ' Only products with a target detail in one of the chosen districts during the period
        ' appear, grouped by product group and then by name. Each one becomes one grid row.
        Rs.Open("Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.Groupname As Groupname From Target,Targetdetail,Product,District Where Target.targetno = Targetdetail.targetno And Targetdetail.Pno = Product.Pno1 And Target.Districtno = District.Districtno And Val(District.Districtno) In (" & strhqtr & ") And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# Order By Product.Groupname,Product.Pname ASC", cn, ADODB.CursorTypeEnum.adOpenStatic)
        Mcnt = Rs.RecordCount
        If Mcnt > 0 Then
            Do While Not Rs.EOF
                ' The progress window is driven only when letterformat is 0. The first record
                ' opens it. From then on, a True from pmsProcessStatus closes the recordset and
                ' connection and leaves before the form is shown or the run is logged.
                If letterformat = 0 Then
                    rcnt = Rs.AbsolutePosition
                    proccnt = rcnt
                    t1 = "Target Detail Report HQtr Wise From : " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
                    If Val(proccnt) = 1 Then
                        proc1 = SK_ModGlobal.pmsSetProcess("Please Wait !!! Preparing Report.....", t1)
                    Else
                        If SK_ModGlobal.pmsProcessStatus(proc1, "") Then
                            Rs.Close()
                            cn.Close()
                            Exit Sub
                        End If
                    End If
                    t2 = "Gathering Information....."
                End If

                PrdNo = Rs.Fields("Prdno").Value
                gExecAmt = 0
                gExec = 0
                rowcount = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = rowcount + 1
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, 0, Rs.Fields("Product").Value)
                ccnt = 1
                ' One aggregate query runs per district per product, and the sum of quantity times
                ' rate is the amount. A product with no target in a district gets null sums, shown
                ' as 0. ccnt walks the pairs, so district slot i fills columns 1+2i and 2+2i.
                For tmp = LBound(PrdRate) To UBound(PrdRate)
                    ADORs = Nothing
                    ADORs = New ADODB.Recordset
                    ADORs.Open("Select Sum(Targetdetail.quantity) As Qty , Sum(Targetdetail.quantity * Targetdetail.rate) As Amount From Target,Targetdetail,District Where Target.targetno = Targetdetail.targetno And Target.Districtno = District.Districtno And Val(District.Districtno) = '" & PrdRate(tmp) & "' And Val(Targetdetail.Pno) = '" & PrdNo & "' And Target.Targetmonth Between #" & p_Dt1 & "# And #" & p_Dt2 & "# ", cn, ADODB.CursorTypeEnum.adOpenStatic)
                    If Not IsDBNull(ADORs.Fields("Qty").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt, ADORs.Fields("Qty").Value)
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt, 0)
                    End If
                    If Not IsDBNull(ADORs.Fields("Amount").Value) Then
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt + 1, Format(ADORs.Fields("Amount").Value, "########0.00"))
                    Else
                        myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt + 1, 0)
                    End If
                    ' Totals are read back from the grid text with Val, so a null sum counts as 0.
                    ' If district A shows 10 and 250.00 and district B shows 5 and 100.00, the row
                    ' total is 15 and 350.00. PrdAmt then gains 250 in slot 0 and 100 in slot 1.
                    gExec = Val(gExec) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcount, ccnt))
                    gExecAmt = Val(gExecAmt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcount, ccnt + 1))

                    PrdQty(tmp) = Val(PrdQty(tmp)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcount, ccnt))
                    PrdAmt(tmp) = Val(PrdAmt(tmp)) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcount, ccnt + 1))
                    If Not IsNothing(ADORs) Then
                        If ADORs.State = 1 Then
                            ADORs.Close()
                        End If
                        ADORs = Nothing
                    End If
                    ccnt = ccnt + 2
                Next
                ' After the loop, ccnt points at the total pair, just past the last district.
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt, gExec)
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt + 1, Format(Val(gExecAmt), "########0.00"))
                ' lasti counts the product rows written, for the grand-total test below.
                lasti = lasti + 1
                Rs.MoveNext()
            Loop
        End If

        If Not IsNothing(Rs) Then
            If Rs.State = 1 Then
                Rs.Close()
            End If
            Rs = Nothing
        End If

        ' A grand total is written only when there are at least two product rows. The row count is
        ' raised twice, so one blank row separates the products from the yellow total row.
        If Val(lasti) > 1 Then
            gExec = 0
            gExecAmt = 0
            rowcount = myform.MSHFlexGrid1.Rows
            rowcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcount + 1
            rowcount = myform.MSHFlexGrid1.Rows
            myform.MSHFlexGrid1.Rows = rowcount + 1

            myform.MSHFlexGrid1.row = rowcount
            myform.MSHFlexGrid1.col = 0
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcount, 0, "G TOTAL : ")
            ccnt = 1
            ' Only the amount columns are filled in this row; the quantity columns stay empty. The
            ' last amount cell is the sum of the per-district amounts, so 250 + 100 gives 350.00.
            For tmp = LBound(PrdRate) To UBound(PrdRate)
                myform.MSHFlexGrid1.row = rowcount
                myform.MSHFlexGrid1.col = ccnt + 1
                myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
                myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt + 1, Format(Val(PrdAmt(tmp)), "########0.00"))
                gExecAmt = Val(gExecAmt) + Val(myform.MSHFlexGrid1.get_TextMatrix(rowcount, ccnt + 1))
                ccnt = ccnt + 2
            Next
            myform.MSHFlexGrid1.row = rowcount
            myform.MSHFlexGrid1.col = ccnt + 1
            myform.MSHFlexGrid1.cellbackcolor = Color.Yellow
            myform.MSHFlexGrid1.set_TextMatrix(rowcount, ccnt + 1, Format(Val(gExecAmt), "########0.00"))
        End If
        ' A trailing blank row is added and row 0 is fixed as the header. The form is then shown,
        ' and the run is logged with the label text cut to 200 characters.
        rowcount = myform.MSHFlexGrid1.Rows
        myform.MSHFlexGrid1.Rows = rowcount + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        myform.Show()
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

        SK_ModGlobal.pmsCloseProcess(proc1)
        myform = Nothing
        cn.Close()
        ADORs = Nothing
        Rs = Nothing
        HQTRRs = Nothing
        GC.Collect()
    End Sub

End Class
