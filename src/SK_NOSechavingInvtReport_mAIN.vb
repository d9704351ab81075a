' Builds the inputs for a headquarters and product inventory-versus-secondary report, then passes
' them to SK_NOSechavingInvtReport. The function resolves a date range, then uses the shared
' SK_FrmCusparty form twice. The first pass picks the invoice source: sales, transfers out, or
' both. The second pass picks headquarters rows, product rows and a percentage. Checked codes are
' joined into comma lists, or every row is used when none is checked. The run is then pushed onto
' the DispRecord stack, and the new stack count and array are returned in a ListDictionary.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Collections.Specialized
Partial Public Class PmsMGTReportNet4

	Public Function SK_NOSechavingInvtReport_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        Dim i As Integer
        ' From here on a failing statement is skipped rather than raised, so a failed query or
        ' grid read leaves the affected variables at their defaults and execution carries on.
        On Error Resume Next
        Dim strStartDt, strEndDt As String
        Dim common As String
        Dim Subtitle, constr_splitup As String
        Dim constr_Head, constr_Head4 As String
        Dim counting1 As Integer
        Dim value As Object
        Dim MinMonths As Integer

        Dim cmdCustomerHQR As String
        Dim cmdProduct As String
        Dim invtype As String
        Dim cconstr As New clsPmsErrorLog
        Dim gstr29 As ADODB.Connection
        gstr29 = New ADODB.Connection
        ' The connection is closed on each exit path below before the function returns.
        gstr29.Open(constring)

        ' The target form is emptied first, so a run that is cancelled later leaves it blank.
        myform.MSHFlexGrid1.Rows = 0

        myform.MSHFlexGrid1.set_Cols(0)

        myform.Label3.Text = ""
        myform.Text = ""

        ' cdt1 and cdt2 are class-level fields, and the rest of the run reads the dates from them.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim rsCompany As New ADODB.Recordset
        Dim bkp As String
        If UseReportDateUniv = False Then
            bkp = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(bkp, gstr29, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            ' A Date equal to 12:00:00 AM is the unset Date value, so an unset start or end date
            ' is taken from the company year.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsCompany.Fields("yearto").Value)
                cdt1.AddDays(1)
                Dim tempDate As Date
                tempDate = CDate(rsCompany.Fields("yearfrom").Value)
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            '        '******GETTING DATE*******
            If Sk_CallDateDialog(constring, 0) = 5 Then
                gstr29.Close()
                Exit Function
            End If
        Else
            ' With report-wide dates, the dialog appears only when either date is unset.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    gstr29.Close()
                    Exit Function
                End If
            End If

        End If

        ' MM/dd/yyyy is used because the dates are placed between # delimiters in the SQL, which
        ' Jet/Access reads in US month-day order.
        strStartDt = Format(cdt1, "MM/dd/yyyy")
        strEndDt = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim list_Moncusparty As String
        Dim list_Qtrcusparty As String

        Dim invTrans As Integer
        Dim codeword As Integer

        ' This first Sk_LoadCusparty pass offers the invoice types, and rows 1 and 2 of its grid
        ' are read right after it returns.
        invtype = "|SL|SALE, TRANSEROUT"

        common = "SELECT TYPE"
        constr_Head = "3000,1000"
        constr_Head4 = "1,1"

        Sk_LoadCusparty(invtype, 1, common, constr_Head, constr_Head4, 1, gstr29, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type", "", "", False)

        ' A checked reject box closes the connection, and the function falls through to its end
        ' and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            gstr29.Close()
        Else
            ' And binds tighter than Or here. Both rows checked or both unchecked gives 3, row 1
            ' alone gives 1, and row 2 alone gives 2. For example, row1=1 and row2=0 gives 1,
            ' which selects sales only.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 And (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 0 And (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 0 Then
                invTrans = 3
            Else
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
                    invTrans = 1
                Else
                    If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
                        invTrans = 2
                    End If
                End If
            End If


            ' Each query pair returns distinct names with their numbers for invoices dated inside
            ' the range; for the both-sources case, Union also drops duplicates found in both
            ' tables.
            If invTrans = 1 Then
                '            '****HQR
                cmdCustomerHQR = "Select Distinct District.Districtname As HQR,DISTRICT.DISTRICTNO" & " From sale INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On sale.pcode = Party.Pcode Where sale.invdate between #" & strStartDt & "# And #" & strEndDt & "# Order By District.Districtname"
                '*****SELECTing product
                cmdProduct = "Select Distinct Product.Pname As Product,PRODUCT.PNO1 From sale INNER Join " & " (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On sale.Invno = Saledetail.Invno Where sale.invdate between #" & strStartDt & "# And #" & strEndDt & "# Order By Product.Pname"
            Else

                If invTrans = 2 Then
                    '                '****HQR
                    cmdCustomerHQR = "Select Distinct District.Districtname As HQR,DISTRICT.DISTRICTNO" & " From transferout INNER Join (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On transferout.pcode = Party.Pcode Where transferout.invdate between #" & strStartDt & "# And #" & strEndDt & "# Order By District.Districtname"
                    '*****SELECTing product
                    cmdProduct = "Select Distinct Product.Pname As Product,PRODUCT.PNO1 From Transferout INNER Join " & " (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Transferout.invdate between #" & strStartDt & "# And #" & strEndDt & "# Order By Product.Pname"

                Else
                    If invTrans = 3 Then
                        '            '****HQR
                        cmdCustomerHQR = "Select Distinct District.Districtname As HQR,DISTRICT.DISTRICTNO" & " From sale INNER Join  (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On sale.pcode = Party.Pcode Where sale.invdate between #" & strStartDt & "# And #" & strEndDt & "# Union Select Distinct District.Districtname As HQR,DISTRICT.DISTRICTNO" & " From transferout INNER Join (Party INNER JOIN District On Party.Partydistrict = District.Districtno) On transferout.pcode = Party.Pcode Where transferout.invdate between #" & strStartDt & "# And #" & strEndDt & "# Order By HQR"
                        '*****SELECTing product
                        cmdProduct = "Select Distinct Product.Pname As Product,PRODUCT.PNO1 From sale INNER Join " & " (Saledetail INNER JOIN Product On Saledetail.Pno1 = Product.Pno1) On sale.Invno = Saledetail.Invno Where sale.invdate between #" & strStartDt & "# And #" & strEndDt & "# Union Select Distinct Product.Pname As Product,PRODUCT.PNO1 From Transferout INNER Join " & " (Transferoutdetail INNER JOIN Product On Transferoutdetail.Pno1 = Product.Pno1) On Transferout.Invno = Transferoutdetail.Invno Where Transferout.invdate between #" & strStartDt & "# And #" & strEndDt & "# Order By Product"
                    End If
                End If
            End If
            '****HQR
            constr_Head = " HQtr, HQtr No"
            ' The same column widths are later reused for the product list.
            constr_Head4 = "2500,1000"
            '*****SELECTing product
            common = "PRODUCT NAME, PNo"


            Dim product_list() As Object
            ' Text1 is preset to 100, and after the dialog it is read back as MinMonths.
            SK_FrmCusparty.Text1.Text = "100"

            ' This second pass shows both the headquarters and the product queries; afterwards
            ' column 1 of each grid holds 1 for a checked row, and column 3 supplies the value
            ' collected.
            Sk_LoadCusparty(cmdCustomerHQR, 0, constr_Head, constr_Head4, "1,1", 1, gstr29, 0, "PERCENTAGE FOR INVT VS SEC", "", cmdProduct, 0, common, constr_Head4, "1,1", 1, gstr29, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select HQtr Wise / Product Wise Report ", "", "", False)


            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                gstr29.Close()
                Exit Function
            End If

            ' rsCompany is reopened on the headquarters query only to size product_list by its
            ' record count; no matching rows ends the run.
            rsCompany.Open(cmdCustomerHQR, gstr29, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rsCompany.RecordCount > 0 Then
                ReDim product_list(rsCompany.RecordCount)

            Else
                gstr29.Close()
                Exit Function
            End If

            '****COL*****
            codeword = 0
            ' A grid with one row holds only its header, so there is nothing to report.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                gstr29.Close()
                Exit Function
            End If

            ' Each checked row adds its column-3 value to list_Moncusparty and to product_list at
            ' index i-1, so unchecked rows leave empty slots. For example, if rows 1 and 3 of 3
            ' are checked, the list is "A,C", product_list(0)=A and product_list(2)=C.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1)) = 1 Then
                    product_list(i - 1) = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)


                    If list_Moncusparty = "" Then
                        list_Moncusparty = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3))
                    Else

                        list_Moncusparty = list_Moncusparty & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3))
                    End If
                    counting1 = counting1 + 1
                    codeword = codeword + 1
                End If

            Next

            ' When nothing was checked, every row is taken, so an empty selection means all rows.
            If codeword = 0 Then

                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    value = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    product_list(i - 1) = value

                    If list_Moncusparty = "" Then
                        list_Moncusparty = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3))
                    Else

                        list_Moncusparty = list_Moncusparty & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3))
                    End If
                    counting1 = counting1 + 1
                Next
            End If

            ' codeword is reset so that the second grid's checks are counted on their own.
            codeword = 0
            '*****ROW******
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                gstr29.Close()
                Exit Function
            End If

            ' The product grid follows the same checked-or-all rule, but it fills only the comma
            ' list.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1

                If (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 1)) = 1 Then

                    If list_Qtrcusparty = "" Then
                        list_Qtrcusparty = (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3))
                    Else
                        list_Qtrcusparty = list_Qtrcusparty & "," & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3))
                    End If
                    counting1 = counting1 + 1
                    codeword = codeword + 1
                End If
            Next

            If codeword = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If list_Qtrcusparty = "" Then
                        list_Qtrcusparty = (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3))

                    Else
                        list_Qtrcusparty = list_Qtrcusparty & "," & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i, 3))
                    End If
                    counting1 = counting1 + 1

                Next

            End If

            ' Val reads the leading number from the text, so "100" gives 100 and non-numeric text
            ' gives 0.
            MinMonths = CInt(Val(SK_FrmCusparty.Text1.Text))

            ' An empty list here means every collected column-3 value was blank, and the run
            ' stops.
            If (list_Qtrcusparty = "") Then
                gstr29.Close()
                Exit Function

            End If


            ' The selection form is closed only after every value has been read from it.
            SK_FrmCusparty.Close()
            gstr29.Close()

            '        'storing values intoarray to dispay while un-docking
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Past Budget Analysis Of Head Qtr" & "|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = strStartDt
            DispRecord(DispStack, 4) = strEndDt
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = Subtitle
            DispRecord(DispStack, 8) = constr_splitup

            ' invTrans tells the report which source tables to use, and the two comma lists and
            ' product_list carry the selections.
            SK_NOSechavingInvtReport(myform, constring, strStartDt, strEndDt, cdt1, cdt2, invTrans, Subtitle, list_Moncusparty, list_Qtrcusparty, product_list, MinMonths, LoginOperator, RptMenuPath, RptLegend, 0)

            ' retval11 is a class-level field. Key "1" returns the raised stack count, which the
            ' ByVal parameter cannot pass back, and key "2" returns the array with its new entry.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            SK_NOSechavingInvtReport_mAIN = retval11
        End If

    End Function
End Class
