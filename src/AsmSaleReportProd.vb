Option Strict Off
Option Explicit On

Imports ADODB

Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Sums each product's sale quantity and amount across all MSRs under the ASMs in msrn,
    ''' weighting each by the MSR's party share. It then lists every product with a positive
    ''' quantity and ends with a grand-total row. msrn is placed into the SQL in() as it stands, so
    ''' it must be a comma list of asmno values.
    ''' </summary>
    Public Sub AsmSaleReportProd(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal msrn As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error skips only the failing statement, so the report still reaches the
        ' logging step at the end.
        On Error Resume Next
        Dim mysql As Object
        Dim gtotal As Object
        Dim procid As Object

        Dim errobj As New clsPmsErrorLog
        Dim cn As New ADODB.Connection
        ADOStrcnn = constring
        cn.Open(constring)
        Dim i1, i2 As Integer, r As Object, massage As Object
        Dim mRsFdt, mRsSsm As New ADODB.Recordset, mRsPrt As New ADODB.Recordset, mRsSale As New ADODB.Recordset, mRsProduct As New ADODB.Recordset
        mysql = " select max(pno1) as pno  from product"
        mRsFdt.Open(mysql, cn, CursorTypeEnum.adOpenStatic)
        massage = Val(mRsFdt.Fields("pno").Value & "")
        ' itot and sale are indexed directly by pno1, with 10 spare slots above the highest
        ' product number.
        Dim itot(massage + 10), sale(massage + 10) As Double
        Dim mheading(4) As String
        Dim ts As Double
        Dim mst As String
        Dim mmsrno As Object
        For i2 = 1 To massage
            itot(i2) = 0
            sale(i2) = 0
        Next
        ' p_Dt1 and p_Dt2 go between the # delimiters unchanged, so the caller must pass them
        ' already formatted. Each share row ties a party code to an MSR and a percentage.
        mysql = "select partysharedetail.* from partysharedetail where (sdate between # " & p_Dt1 & "# and # " & p_Dt2 & "# ) and (msrno in (select msr.msrno from msr where asmno in  ( " & msrn & " ) ))"
        mRsSsm.Open(mysql, cn, CursorTypeEnum.adOpenStatic)
        ts = 0 : mheading(1) = "NO." : mheading(2) = "NAME" : mheading(3) = "QTY" : mheading(4) = "AMT"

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

        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignment(2, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(2, 7)
        myform.MSHFlexGrid1.set_ColAlignment(3, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(3, 7)

        myform.Label3.Font = New System.Drawing.Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Text = "Product Wise Asm Wise Sale Report"
        myform.Label3.Text = "Product Wise Asm Wise Sale Report" & " From " & Format(cdt1, "dd/MM/yyyy") & " To " & Format(cdt2, "dd/MM/yyyy")

        If mRsSsm.RecordCount > 0 Then mRsSsm.MoveFirst()
        Dim tot_rec As Long : tot_rec = mRsSsm.RecordCount
        Dim selno As Long
        Dim fn_nme As Object
        While Not mRsSsm.EOF
            ' With letterformat 0, the first share row opens a progress window. On later rows, a
            ' True from pmsProcessStatus closes the connection and ends the report before anything
            ' is shown or logged.
            If letterformat = 0 Then
                r = mRsSsm.AbsolutePosition
                selno = r : fn_nme = "Product Wise Asm Wise Sale Report" & cdt1 & " To " & cdt2
                If Val(selno) = 1 Then
                    procid = pmsSetProcess("Please Wait !!! Preparing Report.....", fn_nme)
                Else
                    If pmsProcessStatus(procid, "") Then cn.Close() : Exit Sub
                End If
                mst = "Gathering Information....."
            End If
            ' mmsrno holds the party code, which is matched against the sale's pcode.
            mmsrno = mRsSsm.Fields("partycode").Value
            mysql = "select saledetail.* from saledetail where invno in (select sale.invno from sale where ((invdate between # " & p_Dt1 & "# and # " & p_Dt2 & "#) and pcode =" & LTrim(RTrim(Str(mmsrno))) & "))"
            ' A party with several share rows in the range is summed once per row, each time at
            ' that row's msrper.
            mRsSale.Open(mysql, cn, CursorTypeEnum.adOpenStatic)
            If mRsSale.RecordCount > 0 Then mRsSale.MoveFirst()
            While Not mRsSale.EOF
                i2 = mRsSale.Fields("pno1").Value
                ' msrper is a percentage: 20 units at msrper 50 add 10 to itot, and at rate 8 they
                ' add 20*8*50/100 = 80 to sale.
                itot(i2) = itot(i2) + (mRsSale.Fields("quantity").Value * mRsSsm.Fields("msrper").Value) / 100
                sale(i2) = sale(i2) + (mRsSale.Fields("quantity").Value * mRsSale.Fields("rate").Value * mRsSsm.Fields("msrper").Value) / 100
                mRsSale.MoveNext()
            End While
            mRsSale.Close()
            mRsSsm.MoveNext()
        End While
        mRsSsm.Close()
        i1 = 1 : r = 1
        While i1 <= massage
            ' Only products whose summed quantity is above zero are listed, on consecutive rows
            ' starting at row 1.
            If itot(i1) > 0 Then
                mysql = "select pno1,pname from product where pno1 in ( " & i1 & " )"
                mRsPrt.Open(mysql, cn, CursorTypeEnum.adOpenStatic)
                myform.MSHFlexGrid1.set_TextMatrix(r, 0, mRsPrt.Fields("pno1").Value)
                myform.MSHFlexGrid1.set_TextMatrix(r, 1, mRsPrt.Fields("pname").Value)
                myform.MSHFlexGrid1.set_TextMatrix(r, 2, itot(i1))
                ts = ts + itot(i1)
                myform.MSHFlexGrid1.set_TextMatrix(r, 3, Format(sale(i1), "########0.00"))
                gtotal = gtotal + sale(i1)
                ' Rows starts at 5 and grows by one per listed product, which leaves room for the
                ' total two rows below the last product. With 2 products, Rows ends at 7 and the
                ' total lands on row 5.
                myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
                r = r + 1
            End If
            i1 = i1 + 1
            mRsPrt.Close()
        End While
        myform.MSHFlexGrid1.set_TextMatrix(r + 2, 0, "G TOTAL")
        ' Column 1 of the total row holds the number of products listed, not a name.
        myform.MSHFlexGrid1.set_TextMatrix(r + 2, 1, r - 1) : myform.MSHFlexGrid1.set_TextMatrix(r + 2, 2, Str(ts))
        myform.MSHFlexGrid1.set_TextMatrix(r + 2, 3, Format(gtotal, "########0.00"))
        cn.Close()

        ' A non-zero letterformat hides the form instead of showing it; the run is logged either
        ' way.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If

        pmsCloseProcess(procid)
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)

    End Sub

End Class
