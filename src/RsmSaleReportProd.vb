Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Product-wise sale of the MSRs under the RSMs in msrn (a comma list of rsmno): the grid of
    ''' AsmSaleReportProd one level up, through asm.rsmno.
    ''' </summary>
    Public Sub RsmSaleReportProd(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' The RSM codes go to the helper as codes. The helper fills the asm query's {0}, so the
        ' selection runs from RSM to ASM to MSR.
        SaleReportProdOfMsrs(myform, constring, p_Dt1, p_Dt2, cdt1, cdt2, "Product Wise Rsm Wise Sale Report", "select asm.asmno from asm where asm.rsmno in ({0})", msrn, LoginOperator, letterformat)
    End Sub

    ''' <summary>
    ''' Fills the grid of AsmSaleReportProd (NO., NAME, QTY, AMT per product and a G TOTAL row):
    ''' each sale of a party counts for an MSR at the share (msrper) that partysharedetail gives
    ''' that MSR in the period. The MSRs are those whose asmno is in asmSql, where {0} stands for
    ''' the markers of the codes.
    ''' </summary>
    Private Sub SaleReportProdOfMsrs(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal title As String, ByVal asmSql As String, ByVal codes As Object, ByVal LoginOperator As String, ByVal letterformat As Integer)
        ' Each failing statement is skipped and the next one runs.
        On Error Resume Next
        Dim mysql As String
        Dim gtotal As Double
        Dim procid As Integer
        Dim errobj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ADOStrcnn = constring
        cn.Open(constring)
        Dim i1 As Integer, r As Integer
        Dim mRsSale As ADODB.Recordset
        Dim mheading(4) As String
        Dim ts As Double
        Dim values As New List(Of Object)
        ' The four dates follow the order of the ? markers: the share period first, then the
        ' invoice period. The helper that makes the code markers also receives values, so any code
        ' values come after these four.
        values.Add(AsmParseQueryDate(p_Dt1))
        values.Add(AsmParseQueryDate(p_Dt2))
        values.Add(AsmParseQueryDate(p_Dt1))
        values.Add(AsmParseQueryDate(p_Dt2))
        ' Inner joins drop sales whose party has no share row. A share row counts only if both its
        ' sdate and the sale's invdate fall in the period. For example, 10 units at rate 5 with
        ' msrper 40 add 4 to qty and 20 to amt.
        mysql = "select product.pno1, product.pname, sum(saledetail.quantity*partysharedetail.msrper/100) as qty, sum(saledetail.quantity*saledetail.rate*partysharedetail.msrper/100) as amt " & _
            "from ((partysharedetail inner join sale on sale.pcode = partysharedetail.partycode) inner join saledetail on saledetail.invno = sale.invno) inner join product on product.pno1 = saledetail.pno1 " & _
            "where (partysharedetail.sdate between ? and ?) and (sale.invdate between ? and ?) and partysharedetail.msrno in (select msr.msrno from msr where msr.asmno in (" & String.Format(asmSql, AsmInListPlaceholders(codes, values)) & ")) " & _
            "group by product.pno1, product.pname order by product.pno1"
        mRsSale = AsmOpenStaticRecordset(cn, mysql, values)
        ' mheading is read from index 1, so header k fills grid column k-1.
        ts = 0 : mheading(1) = "NO." : mheading(2) = "NAME" : mheading(3) = "QTY" : mheading(4) = "AMT"

        ' Rows starts at 5 and grows by one per product, which leaves two blank rows before the
        ' total. Three products give rows 0 to 7, with the total in row 6.
        myform.MSHFlexGrid1.Rows = 5
        myform.MSHFlexGrid1.set_Cols(4)
        myform.MSHFlexGrid1.FixedCols = 0

        For i1 = 1 To 4
            myform.MSHFlexGrid1.set_TextMatrix(0, i1 - 1, mheading(i1))
        Next i1

        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 3000)
        myform.MSHFlexGrid1.set_ColWidth(2, 1200)
        myform.MSHFlexGrid1.set_ColWidth(3, 1500)

        myform.MSHFlexGrid1.set_ColAlignment(0, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignment(1, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignLeftCenter)
        myform.MSHFlexGrid1.set_ColAlignment(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignment(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, MSHierarchicalFlexGridLib.AlignmentSettings.flexAlignRightCenter)

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = title
        myform.Label3.Text = title & " From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        r = 1
        ' The first product opens the progress display and later ones poll it. A True answer exits
        ' before the form is shown and before the total row and user log are written.
        While Not mRsSale.EOF
            If letterformat = 0 Then
                If r = 1 Then
                    procid = pmsSetProcess("Please Wait !!! Preparing Report.....", title & cdt1 & " To " & cdt2)
                Else
                    If pmsProcessStatus(procid, "") Then cn.Close() : Exit Sub
                End If
            End If
            myform.MSHFlexGrid1.set_TextMatrix(r, 0, mRsSale.Fields("pno1").Value)
            myform.MSHFlexGrid1.set_TextMatrix(r, 1, mRsSale.Fields("pname").Value)
            ' Quantity is written unformatted, while the amount gets two decimals.
            myform.MSHFlexGrid1.set_TextMatrix(r, 2, CDbl(mRsSale.Fields("qty").Value))
            ts = ts + mRsSale.Fields("qty").Value
            myform.MSHFlexGrid1.set_TextMatrix(r, 3, Format(mRsSale.Fields("amt").Value, "########0.00"))
            gtotal = gtotal + mRsSale.Fields("amt").Value
            myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
            r = r + 1
            mRsSale.MoveNext()
        End While
        mRsSale.Close()
        myform.MSHFlexGrid1.set_TextMatrix(r + 2, 0, "G TOTAL")
        ' r - 1 is the product count. Str puts a leading space before a non-negative number.
        myform.MSHFlexGrid1.set_TextMatrix(r + 2, 1, r - 1) : myform.MSHFlexGrid1.set_TextMatrix(r + 2, 2, Str(ts))
        myform.MSHFlexGrid1.set_TextMatrix(r + 2, 3, Format(gtotal, "########0.00"))

        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        pmsCloseProcess(procid)
        ' The log entry takes at most 200 characters of the title line.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        cn.Close()
    End Sub

End Class
