Imports MSHierarchicalFlexGridLib
Imports ADODB
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic.Compatibility
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Math
Partial Public Class PmsMGTReportNet4
    Public Sub SK_SaleVsSampleReport(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
    ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim PmsErrorLog As New clsPmsErrorLog
        Dim PmsCnn As New ADODB.Connection
        PmsCnn.Open(constring)
        Dim I As Integer, J As Integer, K As Integer, L As Integer, sno As Integer, tableflag As Integer, ftdt As Date, ilevel As Integer
        Dim i1 As Long, i2 As Long, msg1 As String, msg2 As String, sql As String, f As Double
        Dim p_Fdt1 As String = ""
        Dim p_Fdt2 As String = ""
        Dim prdno1 As String = ""
        Dim mcheck As String = "", mcheck1 As Double = 0
        Dim mtotal_sale As Double = 0, mtotal_sample As Double = 0
        Dim stop_sample As Integer = 0
        Dim sampno As String
        Dim rsreport As New ADODB.Recordset
        Dim rsTable As New ADODB.Recordset
        Dim rssale As New ADODB.Recordset
        Dim rssample As New ADODB.Recordset
        ' letterformat 0 shows the form while the grid fills. Any other value keeps it hidden.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        myform.Text = "Sale VS Sample Report HQtr Wise"
        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Label3.Text = "Sale VS Sample Report HQtr Wise From : " & Format(cdt1, "dd/MM/yy") & "To" & Format(cdt2, "dd/MM/yy")
        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 2
        myform.MSHFlexGrid1.set_Cols(2)

        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "HQtr / PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "SAMPLE PRODUCT")
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)

        ' Month columns start from the first day of cdt1's month, so a range that begins mid-month
        ' still gets a column pair for that month. Each pass adds a SALE and a SAMPLE column up to
        ' cdt2. A range from the 15th of one month to the 10th of the month two later adds three
        ' pairs, at columns 2 to 7.
        ftdt = DateSerial(Year(cdt1), Month(cdt1), 1)
        Do While ftdt <= cdt2
            K = myform.MSHFlexGrid1.get_Cols()
            myform.MSHFlexGrid1.set_Cols(K + 2)
            myform.MSHFlexGrid1.set_TextMatrix(0, K, UCase(Format(ftdt, "MMM yy")) & "(SALE)")
            myform.MSHFlexGrid1.set_ColWidth(K, 1600)
            myform.MSHFlexGrid1.set_ColAlignment(K, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(K, 1)

            myform.MSHFlexGrid1.set_TextMatrix(0, K + 1, "SAMPLE")
            myform.MSHFlexGrid1.set_ColWidth(K + 1, 1600)
            myform.MSHFlexGrid1.set_ColAlignment(K + 1, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(K + 1, 1)

            ftdt = DateAdd("M", 1, ftdt)
        Loop
        ' K is now the first column after the month pairs (8 in the three-month example). So
        ' TOTAL(SALE), TOTAL(SAMPLE) and the percentage land at 8, 9 and 10, and Cols becomes 11.
        K = myform.MSHFlexGrid1.get_Cols()
        myform.MSHFlexGrid1.set_Cols(K + 3)
        myform.MSHFlexGrid1.set_TextMatrix(0, K, "TOTAL(SALE)")
        myform.MSHFlexGrid1.set_ColWidth(K, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(K, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(K, 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, K + 1, "TOTAL(SAMPLE)")
        myform.MSHFlexGrid1.set_ColWidth(K + 1, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(K + 1, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(K + 1, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, K + 2, "SALE/SAMPLE(%)")
        myform.MSHFlexGrid1.set_ColWidth(K + 2, 1800)
        myform.MSHFlexGrid1.set_ColAlignment(K + 2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(K + 2, 1)
        Dim tot_sale(K + 3) As Double
        Dim tot_sample(K + 3) As Double
        Dim grtot_sale(K + 3) As Double
        ' P_TPROD1 is pasted into the IN list as it stands, so it must already be comma-separated
        ' district numbers.
        sql = "Select Distinct District.Districtname As HQR,district.districtno From District WHERE DISTRICT.DISTRICTNO IN(" & P_TPROD1 & ") "
        rsreport = Nothing
        rsreport = New ADODB.Recordset
        rsreport.Open(sql, PmsCnn, CursorTypeEnum.adOpenStatic)
        ' A static cursor is used so that RecordCount and AbsolutePosition give real values. With
        ' no matching district, none of the report body runs and only the closing steps follow.
        If rsreport.RecordCount > 0 Then
            rsreport.MoveFirst()
            i1 = rsreport.RecordCount
            tableflag = 0
            Do While rsreport.EOF = False
                ilevel = rsreport.AbsolutePosition
                i2 = ilevel
                msg1 = "Sale VS Sample Report HQtr Wise From : " & Format(cdt1, "dd/MM/yy") & "To" & Format(cdt2, "dd/MM/yy")
                ' On the first district a progress display is set up and its handle is kept in L.
                ' On later districts a True result from pmsProcessStatus(L, "") closes the
                ' recordset and the connection and returns, so no totals rows and no user log are
                ' written.
                If Val(i2) = 1 Then
                    L = pmsSetProcess("Please Wait !!! Preparing Report.....", msg1)
                Else
                    If pmsProcessStatus(L, "") = True Then
                        If rsreport.State = 1 Then rsreport.Close()
                        PmsCnn.Close()
                        Exit Sub
                    End If
                    msg2 = "Gathering Information....."
                End If
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                sno = sno + 1
                f = rsreport.Fields("districtno").Value
                ' The UNION gathers two product lists for this district. The first is products
                ' sold to parties of the district within p_Dt1..p_Dt2 whose Val(saleableno)
                ' exceeds mcheck1. The second is saleable products whose mapped sample
                ' (saleableno) was issued at this headquarters in the same range. Rows are ordered
                ' by product name, and a new sample group starts whenever SAMPNO differs from the
                ' row before.
                p_Fdt1 = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno , Product.saleableno As Sampno,Product.sampleconvfactor As Conv From (((Product RIGHT JOIN saledetail ON saledetail.pno1=product.pno1)RIGHT JOIN sale ON SALE.invno=saledetail.invno)RIGHT JOIN party ON party.pcode=SALE.pcode)WHERE party.partydistrict IN(" & f & ") And Val(Product.saleableno) > " & mcheck1 & " And Product.saleable = true AND SALE.INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  "
                p_Fdt2 = "Select Distinct Product.Pname As Product , Product.Pno1 As Prdno,Product.saleableno As Sampno,Product.sampleconvfactor As Conv From ((Product RIGHT JOIN sampledetail ON Sampledetail.Pno1 = Product.saleableno)RIGHT JOIN [sample] ON [sample].invno=sampledetail.invno) WHERE [sample].headqtr IN(" & CStr(f) & ") AND [sample].INVDATE between # " & p_Dt1 & "# and # " & p_Dt2 & "#  And Product.saleable = true "
                sql = p_Fdt1 & " UNION " & p_Fdt2 & " ORDER BY product"
                rsTable = Nothing
                rsTable = New ADODB.Recordset
                rsTable.Open(sql, PmsCnn, CursorTypeEnum.adOpenStatic)
                ' The district's heading row is added only when the district has at least one
                ' product, with its name highlighted yellow in column 0.
                If rsTable.RecordCount > 0 Then
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    sno = sno + 1
                    myform.MSHFlexGrid1.Row = sno
                    myform.MSHFlexGrid1.Col = 0
                    myform.MSHFlexGrid1.CellBackColor = Color.Yellow
                    myform.MSHFlexGrid1.set_TextMatrix(sno, 0, rsreport.Fields("hqr").Value)
                    rsTable.MoveFirst()
                End If
                Do While rsTable.EOF = False
                    prdno1 = rsTable.Fields("Prdno").Value
                    sampno = rsTable.Fields("SAMPNO").Value

                    ' mcheck holds the previous row's SAMPNO and starts empty, so the first
                    ' product opens a group. A change closes the previous group, but its "TOTAL :"
                    ' row is written only when tableflag shows more than one product row was
                    ' listed.
                    If sampno <> mcheck Then

                        If tableflag > 1 Then
                            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                            sno = sno + 1
                            myform.MSHFlexGrid1.row = sno
                            myform.MSHFlexGrid1.col = 1
                            myform.MSHFlexGrid1.cellfontbold = True
                            myform.MSHFlexGrid1.set_TextMatrix(sno, 1, "TOTAL :")
                            ' With three months stop_sample is 11, so columns 2 to 9 (the month
                            ' pairs and both totals) are written. The percentage column 10 is
                            ' skipped, and every slot up to 11 is reset.
                            For I = 2 To stop_sample
                                If I < stop_sample - 1 Then myform.MSHFlexGrid1.set_TextMatrix(sno, I, Format(grtot_sale(I), "#######0.00"))
                                grtot_sale(I) = 0
                            Next
                        End If
                        ' The sample product's name goes into column 1 of row sno+1, the row the
                        ' next product line is about to take. So it shares a line with the group's
                        ' first product.
                        sql = "select product.pname from product where product.pno1 in (" & sampno & ")"
                        rssample = Nothing
                        rssample = New ADODB.Recordset
                        rssample.Open(sql, PmsCnn, CursorTypeEnum.adOpenStatic)
                        myform.MSHFlexGrid1.set_TextMatrix(sno + 1, 1, rssample.Fields("PNAME").Value)
                        ' J = 0 lets the sample quantities be fetched only for the group's first
                        ' product. J becomes 1 after that row, so a sample mapped to several
                        ' products is counted once per group.
                        J = 0
                        If IsNothing(rssample) = False Then
                            If rssample.State = 1 Then rssample.Close()
                            rssample = Nothing
                        End If
                        ' tableflag restarts and grtot_sale is cleared, so the next subtotal
                        ' covers only this group.
                        tableflag = 0
                        For I = 2 To stop_sample
                            grtot_sale(I) = 0
                        Next
                    End If
                    mcheck = rsTable.Fields("SAMPNO").Value
                    myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                    sno = sno + 1
                    myform.MSHFlexGrid1.set_TextMatrix(sno, 0, rsTable.Fields("Product").Value)
                    I = 2
                    ftdt = DateSerial(Year(cdt1), Month(cdt1), 1)
                    Do Until ftdt > cdt2
                        ' The month is matched by comparing the invoice date's yyMM text with
                        ' ftdt's. The BETWEEN clause still applies, so the first and last months
                        ' count only days inside p_Dt1..p_Dt2.
                        sql = "Select Sum(Saledetail.Quantity) As Qty From ((Saledetail left join sale on sale.invno=saledetail.invno)left join party on party.pcode=sale.pcode) where party.partydistrict in(" & CStr(f) & ") and saledetail.pno1 in(" & prdno1 & ") and sale.invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# AND Format(SALE.INVDATE, 'yyMM')=Format('" & CStr(ftdt) & "', 'yyMM')"
                        rssale = Nothing
                        rssale = New ADODB.Recordset
                        rssale.Open(sql, PmsCnn, CursorTypeEnum.adOpenStatic)
                        ' Sum returns one row even when nothing matches, holding DBNull. The
                        ' DBNull checks then leave the cell blank and the totals unchanged.
                        rssale.MoveFirst()
                        If rssale.RecordCount > 0 Then
                            If IsDBNull(rssale.Fields("qty").Value) = False Then myform.MSHFlexGrid1.set_TextMatrix(sno, I, rssale.Fields("qty").Value)
                            If IsDBNull(rssale.Fields("qty").Value) = False Then mtotal_sale = mtotal_sale + rssale.Fields("qty").Value
                            If IsDBNull(rssale.Fields("qty").Value) = False Then grtot_sale(I) = grtot_sale(I) + rssale.Fields("qty").Value

                            If IsDBNull(rssale.Fields("qty").Value) = False Then tot_sale(I) = tot_sale(I) + rssale.Fields("qty").Value
                            If IsDBNull(rssale.Fields("qty").Value) = False Then tot_sample(I) = tot_sample(I) + rssale.Fields("qty").Value
                        End If
                        If IsNothing(rssale) = False Then
                            If rssale.State = 1 Then rssale.Close()
                            rssale = Nothing
                        End If
                        I = I + 1
                        If J = 0 Then
                            sql = "Select Sum(Sampledetail.Quantity) As Qty From (Sampledetail left join [sample] on [sample].invno=sampledetail.invno) where sampledetail.pno1 in(" & sampno & ") and [sample].headqtr in(" & CStr(f) & ") and [sample].invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# and Format([SAMPLE].INVDATE, 'yyMM')=Format('" & CStr(ftdt) & "', 'yyMM') "
                            rssample = Nothing
                            rssample = New ADODB.Recordset
                            rssample.Open(sql, PmsCnn, CursorTypeEnum.adOpenStatic)
                            rssample.MoveFirst()
                            If rssample.RecordCount > 0 Then
                                If IsDBNull(rssample.Fields("qty").Value) = False Then myform.MSHFlexGrid1.set_TextMatrix(sno, I, rssample.Fields("qty").Value)
                                If IsDBNull(rssample.Fields("qty").Value) = False Then mtotal_sample = mtotal_sample + rssample.Fields("qty").Value
                                If IsDBNull(rssample.Fields("qty").Value) = False Then grtot_sale(I) = grtot_sale(I) + rssample.Fields("qty").Value

                                If IsDBNull(rssample.Fields("qty").Value) = False Then tot_sale(I) = tot_sale(I) + rssample.Fields("qty").Value
                                If IsDBNull(rssample.Fields("qty").Value) = False Then tot_sample(I) = tot_sample(I) + rssample.Fields("qty").Value
                            End If
                            If IsNothing(rssample) = False Then
                                If rssample.State = 1 Then rssample.Close()
                                rssample = Nothing
                            End If
                        End If
                        I = I + 1
                        ftdt = DateAdd("M", 1, ftdt)
                    Loop
                    J = 1
                    tableflag = tableflag + 1
                    grtot_sale(I) = grtot_sale(I) + mtotal_sale
                    myform.MSHFlexGrid1.set_TextMatrix(sno, I, Format(mtotal_sale, "#######0.00"))
                    tot_sale(I) = tot_sale(I) + mtotal_sale
                    tot_sample(I) = tot_sample(I) + mtotal_sale

                    I = I + 1
                    grtot_sale(I) = grtot_sale(I) + mtotal_sample
                    myform.MSHFlexGrid1.set_TextMatrix(sno, I, Format(mtotal_sample, "#######0.00"))
                    tot_sale(I) = tot_sale(I) + mtotal_sample
                    tot_sample(I) = tot_sample(I) + mtotal_sample

                    I = I + 1

                    ' The percentage is mtotal_sample / mtotal_sale * 100; a sale of 200 with
                    ' samples of 50 gives 25.00. A zero sale leaves the cell blank and avoids
                    ' division by zero.
                    If mtotal_sale <> 0 Then myform.MSHFlexGrid1.set_TextMatrix(sno, I, Format((mtotal_sample / mtotal_sale * 100), "#######0.00"))

                    I = I + 1
                    ' Row sums are cleared for the next product. stop_sample keeps the final I,
                    ' which is one past the percentage column, and the totals loops use it as
                    ' their upper bound.
                    mtotal_sale = 0
                    mtotal_sample = 0

                    stop_sample = I
                    rsTable.MoveNext()
                Loop
                ' The next district is fetched before this district's total row is written. The
                ' outer loop's EOF test then decides whether another district follows.
                rsreport.MoveNext()
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                sno = sno + 1
                myform.MSHFlexGrid1.row = sno
                myform.MSHFlexGrid1.col = 1
                myform.MSHFlexGrid1.cellfontbold = True
                myform.MSHFlexGrid1.set_TextMatrix(sno, 1, "HQtr TOTAL : ")
                ' tot_sale holds sale figures in sale columns and sample figures in sample
                ' columns. The loop writes them (the percentage column excepted) and clears every
                ' slot for the next district.
                For I = 2 To stop_sample
                    If I < stop_sample - 1 Then myform.MSHFlexGrid1.set_TextMatrix(sno, I, Format(tot_sale(I), "#######0.00"))
                    tot_sale(I) = 0
                Next
                ' rsTable is released at the end of each district, so the next district opens a
                ' fresh recordset.
                If IsNothing(rsTable) = False Then
                    If rsTable.State = 1 Then rsTable.Close()
                    rsTable = Nothing
                End If
            Loop
            ' Two rows are added so that one blank line separates the last district from the grand
            ' total.
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            sno = sno + 1
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            sno = sno + 1
            myform.MSHFlexGrid1.Row = sno
            myform.MSHFlexGrid1.Col = 1
            myform.MSHFlexGrid1.CellBackColor = Color.Yellow

            myform.MSHFlexGrid1.set_TextMatrix(sno, 1, "G TOTAL : ")
            ' tot_sample is never cleared, so the grand total row sums every district. As in the
            ' other totals rows, the percentage column is left blank.
            For I = 2 To stop_sample
                If I < stop_sample - 1 Then myform.MSHFlexGrid1.set_TextMatrix(sno, I, Format(tot_sample(I), "#######0.00"))
                myform.MSHFlexGrid1.Row = sno
                myform.MSHFlexGrid1.CellBackColor = Color.Yellow
            Next
        End If
        ' The progress display is closed, and a user log entry is written with the form caption
        ' and at most the first 200 characters of the heading.
        pmsCloseProcess(L)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        myform = Nothing
        ' The single connection opened at the start carried every query and is closed here.
        PmsCnn.Close()
        rsreport = Nothing : rsTable = Nothing : rssale = Nothing : rssample = Nothing
        GC.Collect()
    End Sub

End Class
