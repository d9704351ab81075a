Partial Public Class PmsMGTReportNet4

    ''' <summary>
    ''' Builds a product-by-headquarters sample quantity grid for the given period. GRP and bkgrp
    ''' are spliced straight into SQL IN lists, so they must already be comma lists: the main entry
    ''' passes unquoted headquarters numbers and quoted group names.
    ''' </summary>
    Public Sub SK_SampleReportHqrWise(ByVal myform As Object, ByVal constring As String, ByVal p_Dt1 As String, ByVal p_Dt2 As String, _
        ByVal cdt1 As Date, ByVal cdt2 As Date, ByVal P_TPROD1 As String, ByVal P_TPROD2 As String, _
        ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)


        ' Any failing statement is skipped and the next one runs, so a bad list or date leaves the
        ' grid partly filled instead of raising an error.
        On Error Resume Next
        Dim clsErrp = New clsPmsErrorLog
        Dim adodbcnn As ADODB.Connection
        adodbcnn = New ADODB.Connection
        ADOStrcnn = constring
        With adodbcnn
            .Open(constring) 'open the connection using connection string
        End With

        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        Dim rs, rs1 As New ADODB.Recordset, rsSet As Integer
        Dim C As Integer, i As Integer, tc As Integer, cpflg As Integer, Ccntdist As Integer
        Dim ProCode As String
        Dim sql As String, sqldist As String, ts As String
        Dim desc As String
        Dim X As Integer, k As Integer
        Dim numval As Double
        Dim TotMnth() As Object
        Dim mcnt As Integer
        Dim SumTOT As Double
        Dim GRP As String, bkgrp As String, tmpProd As String

        GRP = P_TPROD1
        bkgrp = P_TPROD2

        'Query string to take the Details
        sql = "Select Product.Pname As Product,Str(Product.Pack1) + ' X ' + Str(Product.Pack2) As Packing, " & _
            "District.districtname As district,district.districtno As districtno,Sum(Sampledetail.quantity) As Qty " & _
            "From ((Sample INNER JOIN Sampledetail On Sample.Invno = Sampledetail.Invno) INNER JOIN Product On Sampledetail.Pno1 = Product.Pno1) " & _
            "INNER JOIN district On Sample.HeadQtr = district.districtno " & _
             "Where district.districtno In (" & GRP & ") And Product.Groupname In (" & bkgrp & ") " & _
            "And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
            "Group By Product.Pname,Product.Pack1,Product.Pack2,district.districtname,district.districtno " & _
            "Order By Product.Pname,district.districtname"


        ' Only headquarters that actually have samples in the range and groups become columns, so
        ' an empty headquarters gets no column.
        sqldist = "Select Distinct District.districtname As district,district.districtno As districtno " & _
           "From ((Sample INNER JOIN Sampledetail On Sample.Invno = Sampledetail.Invno) INNER JOIN Product On Sampledetail.Pno1 = Product.Pno1) " & _
           "INNER JOIN district On Sample.HeadQtr = district.districtno " & _
             "Where district.districtno In (" & GRP & ") And Product.Groupname In (" & bkgrp & ") " & _
           "And Sample.Invdate Between #" & p_Dt1 & "# And #" & p_Dt2 & "# " & _
           "order By district.districtname"

        myform.MSHFlexGrid1.Clear()
        myform.MSHFlexGrid1.Rows = 1
        ' Columns 0 and 1 are product and packing, so headquarters columns start at index 2.
        myform.MSHFlexGrid1.set_Cols(2)
        myform.MSHFlexGrid1.set_TextMatrix(0, 0, "PRODUCT NAME")
        myform.MSHFlexGrid1.set_ColWidth(0, 3000)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(0, 1)

        myform.MSHFlexGrid1.set_TextMatrix(0, 1, "PACKING")
        myform.MSHFlexGrid1.set_ColWidth(1, 1000)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(1, 1)


        If rs1.State = 1 Then rs1.Close()
        rs1.Open(sqldist, adodbcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        'Header for Product Distinct Names

        While Not rs1.EOF
            tc = myform.MSHFlexGrid1.get_Cols
            myform.MSHFlexGrid1.set_Cols(tc + 1)
            myform.MSHFlexGrid1.set_TextMatrix(0, tc, rs1.Fields("District").Value)

            ' The headquarters number is stored as column data so each quantity row can find its
            ' column by number later.
            myform.MSHFlexGrid1.set_ColData(tc, rs1.Fields("districtno").Value)
            myform.MSHFlexGrid1.set_ColWidth(tc, 1500)
            myform.MSHFlexGrid1.set_ColAlignment(tc, 7)
            myform.MSHFlexGrid1.set_ColAlignmentFixed(tc, 1)

            mcnt = mcnt + 1
            rs1.MoveNext()
        End While
        rs1.Close()

        ' TOTAL QTY is added after the headquarters loop, so it is always the last column.
        tc = myform.MSHFlexGrid1.get_Cols
        myform.MSHFlexGrid1.set_Cols(tc + 1)
        myform.MSHFlexGrid1.set_TextMatrix(0, tc, "TOTAL QTY")
        myform.MSHFlexGrid1.set_ColWidth(tc, 1500)
        myform.MSHFlexGrid1.set_ColAlignment(tc, 7)
        myform.MSHFlexGrid1.set_ColAlignmentFixed(tc, 1)

        ' With n headquarters columns, TotMnth gets indexes 0 to n-1, one per column from 2 on.
        ' For example, 3 headquarters gives TotMnth(0 to 2). With none, a single slot remains.
        If mcnt > 0 Then
            mcnt = mcnt - 1
        End If
        ReDim TotMnth(mcnt)

        If rs1.State = 1 Then rs1.Close()
        rs1.Open(sql, adodbcnn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        cpflg = rs1.RecordCount
        If cpflg > 0 Then
            Dim stsmsg As String
            Dim current_k As Long
            Dim count_k As Long = rs1.RecordCount
            While Not rs1.EOF

                ' AbsolutePosition is 1-based. The first record opens the progress window, and the
                ' handle it returns is polled on every later record.
                k = rs1.AbsolutePosition
                current_k = k
                desc = "Debit Note Register " & cdt1 & " To " & cdt2

                If Val(current_k) = 1 Then
                    rsSet = pmsSetProcess("Please Wait !!! Preparing Report.....", desc)
                Else
                    ' A True status closes the recordset and connection and leaves before the form
                    ' is shown.
                    If pmsProcessStatus(rsSet, "") = True Then
                        rs1.Close()
                        adodbcnn.Close()
                        Exit Sub
                    End If
                End If

                stsmsg = "Gathering Information....."

                ProCode = rs1.Fields("Product").Value
                ' A new grid row starts only when the product name changes. Every headquarters
                ' cell and the total cell are preset to "0", so untouched cells still read as
                ' numbers.
                If ProCode <> tmpProd Then
                    i = myform.MSHFlexGrid1.Rows
                    myform.MSHFlexGrid1.Rows = i + 1
                    myform.MSHFlexGrid1.set_TextMatrix(i, 0, rs1.Fields("Product").Value)
                    ' Ccntdist counts product rows, not headquarters; it decides whether a grand
                    ' total is needed.
                    Ccntdist += 1

                    'code to populate packing details
                    If Not rs1.Fields("Packing").Value.ToString = "" Then myform.MSHFlexGrid1.set_TextMatrix(i, 1, rs1.Fields("Packing").Value)
                    For X = 2 To myform.MSHFlexGrid1.get_Cols - 1
                        myform.MSHFlexGrid1.set_TextMatrix(i, X, "0")
                    Next
                End If
                tmpProd = rs1.Fields("Product").Value

                ts = rs1.Fields("districtno").Value

                ' A Null sum counts as 0. Otherwise the value is rounded to two decimals through
                ' Format before CDbl.
                If Not rs1.Fields("Qty").Value.ToString = "" Then
                    numval = CDbl(Format(rs1.Fields("Qty").Value, "########0.00"))
                Else
                    numval = 0
                End If

                ' Finds the column whose stored headquarters number matches this record's number;
                ' Val makes the text number comparable.
                For X = 2 To myform.MSHFlexGrid1.get_Cols - 1
                    If myform.MSHFlexGrid1.get_ColData(X) = Val(ts) Then
                        C = X
                        Exit For
                    End If
                Next X
                'The following code is to populate the quantity value

                myform.MSHFlexGrid1.set_TextMatrix(i, C, Val(myform.MSHFlexGrid1.get_TextMatrix(i, C)) + Val(numval))
                TotMnth(C - 2) = Val(TotMnth(C - 2)) + Val(numval)

                ' The row total in the last column also grows with each record; for example,
                ' quantities 4 and 6 for one product give 10.
                C = myform.MSHFlexGrid1.get_Cols - 1 '// Last Column
                myform.MSHFlexGrid1.set_TextMatrix(i, C, Val(myform.MSHFlexGrid1.get_TextMatrix(i, C)) + Val(numval))

                stsmsg = ProCode
                rs1.MoveNext()
            End While

            '****************Grand Total Calculation
            If Ccntdist > 1 Then
                ' Two rows are added: the first stays blank as a separator, and GRAND TOTAL goes
                ' in the second.
                i = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = i + 1
                i = myform.MSHFlexGrid1.Rows
                myform.MSHFlexGrid1.Rows = i + 1
                myform.MSHFlexGrid1.set_TextMatrix(i, 0, "GRAND TOTAL")
                SumTOT = 0
                ' Stops at Cols-2 to skip TOTAL QTY. The district totals are summed into SumTOT,
                ' so column totals of 10 and 5 give 15.
                For X = 2 To myform.MSHFlexGrid1.get_Cols - 2
                    myform.MSHFlexGrid1.set_TextMatrix(i, X, Val(TotMnth(X - 2)))
                    SumTOT = Val(SumTOT) + Val(myform.MSHFlexGrid1.get_TextMatrix(i, X))
                Next X
                C = myform.MSHFlexGrid1.get_Cols - 1
                myform.MSHFlexGrid1.set_TextMatrix(i, C, Val(SumTOT))
            End If

        End If

        rs1.Close()


        adodbcnn.Close()


        myform.MSHFlexGrid1.Row = 1
        myform.MSHFlexGrid1.Col = 0
        ' The extra trailing row also guarantees at least two rows, which FixedRows = 1 needs even
        ' when no data was found.
        myform.MSHFlexGrid1.Rows = myform.MSHFlexGrid1.Rows + 1
        myform.MSHFlexGrid1.FixedRows = 1
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)
        myform.Label3.Text = "HQR Wise Sample Report From " & Format(cdt1, "dd/MM/yy") & " To " & Format(cdt2, "dd/MM/yy")
        myform.Text = "HQR Wise Sample Report"

        ' Closes the progress window opened for the first record; the early cancel exit above does
        ' not reach this line.
        Call pmsCloseProcess(rsSet)

        myform.Show()
        ' The form caption and the first 200 characters of the heading are passed to the user log
        ' along with the operator.
        WriteUserlog((myform.Text), (Mid(myform.Label3.Text, 1, 200)), constring, LoginOperator)
    End Sub

End Class
