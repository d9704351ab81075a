' Lets an operator pick products sold within a date range and then runs the past-budgeting product
' report for them. The dates come from the caller, from the company financial year, or from a date
' dialog, and they are kept in the shared values cdt1 and cdt2. A product list built from sales in
' that range goes to the selection form SK_FrmCusparty, and the checked product numbers are joined
' into a comma-separated string. The call's settings are pushed onto DispRecord,
' PastBudgetingProduct is called, and the new stack depth and the array are returned in a
' ListDictionary.
Partial Public Class PmsMGTReportNet4
    Function PastBudgetingProduct_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any failing statement, such as a failed connection or query, is skipped and the rest of
        ' the function still runs.
        On Error Resume Next
        Dim j As Object

        Dim w, w1, w2 As String
        Dim cn As New ADODB.Connection
        Dim m, n As Integer
        Dim cdd2 As New clsPmsErrorLog
        Dim pastdt As Date

        cn.Open(constring)

        'open connection

        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1 and cdt2 are not declared here, so they hold values shared with other members of
        ' the class.
        cdt1 = cddt1

        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rs As New ADODB.Recordset
            Dim [cstr] As String

            [cstr] = "SELECT yearfrom, yearto,prefix From company"
            rs.Open([cstr], cn, 3, -1)

            ' Comparing with "12:00:00 AM" catches a Date left at its default value.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                ' Missing dates fall back to the company table's yearfrom and yearto.
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(+1)

                pastdt = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs.Close()


            ' The dialog runs even after the dates are set; a return of 5 closes the connection
            ' and ends the function without a result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' MM/dd/yyyy inside # marks forms the date literals for the query below.
        w1 = Format(cdt1, "MM/dd/yyyy")
        w2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' The right joins start from sales dated in the range, so only products on those invoices
        ' are listed.
        w = "SELECT DISTINCT product.pname,product.pno1 FROM (product RIGHT JOIN saledetail ON saledetail.pno1=product.pno1)RIGHT JOIN sale ON SALE.invno=saledetail.invno WHERE SALE.invdate BETWEEN #" & w1 & "# AND #" & w2 & "# ORDER BY product.pname"
        Dim txtDispHeading As String
        txtDispHeading = "Select Product Wise Report"
        Sk_LoadCusparty(w, 0, "PRODUCT NAME,PNO1", "3000,2000", "1,1", 1, cn, False, "", "", "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, "", "", "", False, Nothing, "", False, False, False, False, False, False, 0, False, txtDispHeading, "", "", False)
        Dim selstring As String
        ' A checked reject box cancels the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            Exit Function
        End If

        m = 0
        ' One row is just the header, so there are no products to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn.Close()
            Exit Function
        End If

        ' Column 1 equal to 1 marks a checked row, and column 3 holds its product number; checked
        ' rows A and B give "A,B".
        For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 1) = 1 Then
                If selstring = "" Then
                    selstring = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                Else
                    selstring = selstring + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                End If
                n += 1
                m = m + 1
            End If
        Next
        ' With nothing checked, every listed product is used.
        If m = 0 Then
            For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If selstring = "" Then
                    selstring = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                Else
                    selstring = selstring + "," + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                End If
                n += 1
            Next
        End If

        SK_FrmCusparty.Close()
        cn.Close()

        If selstring = "" Then
            Exit Function
        End If
        ' The stack depth is raised before writing, so this call's title, form, connection and
        ' dates fill the next row.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Monthly Product Promotional Analysis|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = w1
        DispRecord(DispStack, 4) = w2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = selstring
        PastBudgetingProduct(myform, constring, w1, w2, cdt1, cdt2, selstring, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' Key "1" holds the new depth and key "2" holds the array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function

End Class
