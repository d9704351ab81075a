' Builds the sales expense detail report for one chosen MSR. It settles the report dates, lets the
' user pick a type, an MSR and products in a selection dialog, then passes those choices to
' SalesExeSalesExpenseDetailsub to fill the grid. It records the run on the caller's display stack
' and returns the stack count and array together in a ListDictionary, because DispStack and
' DispRecord are passed ByVal.
Imports System.Runtime.InteropServices
Imports System.Collections.Specialized
Partial Public Class PmsMGTReportNet4

    Public Function SalesExeSalesExpenseDetail(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error is skipped and execution goes on with the next statement, so a failed
        ' query or a missing field leaves variables unset rather than stopping the report.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        ' This one connection serves every query and dialog below, and each exit path closes it.
        Dim rsconst As New ADODB.Connection : rsconst.Open(constring)

        ' Clears the target form's grid, label and title before any new rows are added.
        myform.mshflexgrid1.rows = 0 : myform.mshflexgrid1.cols = 0 : myform.Label3.Text = "" : myform.Text = ""

        Dim [cstr] As String, GridColString As String, ColCaption As String, ColMask As String, ColWidth As String, GridType As String, reply As String, DrillDown As String, msg As String, straccess As String, XPath As String, parRight As String
        Dim filepath As String, act As Integer, recct As Integer, i As Integer, recno As Long, ColStart As Integer
        Dim recd As Date, trandt As String, aday As String, pname As String, pno1 As String, pno2 As String, pno3 As String, pno4 As String, pno5 As String, pno6 As String, qty As String, op As String, partyfilter As String, semicolon As String, docno As String
        Dim month1 As String, year1 As String, sdocno As String, docfilter As String, filNo As String, desc As String, totgst As String


        Dim rsAccessname As New ADODB.Recordset, rsgrid As New ADODB.Recordset, rsdt As New ADODB.Recordset, rs As New ADODB.Recordset, rsextra As New ADODB.Recordset, rscompany As New ADODB.Recordset, rsextra1 As New ADODB.Recordset, rsMSRAll As New ADODB.Recordset, rsData As New ADODB.Recordset
        Dim rst As New ADODB.Recordset, rsti As New ADODB.Recordset, rsCompany2 As New ADODB.Recordset, rsextra2 As New ADODB.Recordset, rsextra3 As New ADODB.Recordset, rsextra4 As New ADODB.Recordset, rsextra5 As New ADODB.Recordset, rsmsr As New ADODB.Recordset, rsextra6 As New ADODB.Recordset, rsextra7 As New ADODB.Recordset
        ' Works from copies of the incoming dates, which are written back to cddt1 and cddt2 once
        ' they are settled.
        cdt1 = cddt1 : cdt2 = cddt2

        ' Without the universal report dates, the company's financial year bounds are read as a
        ' fallback range.
        If UseReportDateUniv = False Then
            Dim rscom As New ADODB.Recordset
            [cstr] = "SELECT yearfrom, yearto,prefix" & " From company"

            rscom.Open([cstr], rsconst, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' A date equal to "12:00:00 AM" is the default, unset Date value, so either bound
            ' being unset or invalid replaces both with yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rscom.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rscom.Fields("yearto").Value


                cdt1.AddDays(1)
                recd = rscom.Fields("yearfrom").Value


                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If
            rscom.Close()

            ' The date dialog runs either way in this branch, and a result of 5 ends the report
            ' with no return value after closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then rsconst.Close() : Exit Function
        Else

            ' With universal dates, the dialog appears only when a bound is missing or unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then

                If Sk_CallDateDialog(constring, 0) = 5 Then rsconst.Close() : Exit Function
            End If


        End If


        ' The short dd/MM/yy strings feed the report and the stack record, while cdt1 and cdt2
        ' keep the full dates.
        Dim fromdt As String = Format(cdt1, "dd/MM/yy")
        Dim todt As String = Format(cdt2, "dd/MM/yy")
        cddt1 = cdt1
        cddt2 = cdt2
        Dim cusmastr As String, cuscaption As String, cusparam As String, filenam As String
        ' These settings describe the dialog's three lists: report types, the MSR list from
        ' sqlofmsr and the product list from sqlofPname, each with its column captions, widths and
        ' mask flags.
        cusmastr = "|SL|Distribution,Transferout"
        cuscaption = "Select:"
        cusparam = "3000"
        filenam = "1"
        Dim sqlofmsr As String = "select msrname,msrno from msr order by msrname"
        Dim colofmsr As String = "MSR,CODE"
        Dim lenofmsr As String = "3000,1000"
        Dim masofmsr As String = "1,1"

        Dim sqlofPname As String = "select product.pname,product.pno1 from product order by pname"
        Dim colofPname As String = "PRODUCT,PCODE"
        Dim lenofPname As String = "4000,1000"
        Dim masofPname As String = "1,1"

        Dim cuscopt As String
        Dim curindex As Integer
        Dim counter As Integer
        Dim custcode As Long
        Dim msrcode As Long
        Dim msrname As Long
        Dim i2 As Integer

        Dim optCarForwarding As Integer
        Dim optDeliveryBoy As Integer
        Dim xtPList As String
        Dim caption1 As String
        Dim sql1 As String


        caption1 = "Select Type / MSR Wise / Product Wise Report"

        Sk_LoadCusparty(cusmastr, 1, cuscaption, cusparam, filenam, 1, rsconst, 0, "", "", sqlofmsr, 0, colofmsr, lenofmsr, masofmsr, 2, rsconst, sqlofPname, 0, colofPname, lenofPname, masofPname, 1, rsconst, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, caption1, "", "", False)
        ' A checked reject box means the user cancelled, so only the connection is closed and
        ' nothing is returned.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            rsconst.Close()
        Else
            cuscopt = 1
            counter = 0
            custcode = 0
            msrcode = 0

            ' Column 1 marks a checked row and column 3 holds its code. If several MSRs are
            ' checked, custcode keeps the last one, because the loop overwrites it each time.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    custcode = Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3))
                    curindex += 1
                    counter += 1
                End If
            Next
            ' A code of 0 means no MSR row was checked, since Val gives a real code for any
            ' checked row.
            If custcode = 0 Then
                MsgBox("No MSR Selected, So Exiting!!")
                rsconst.Close()
                Exit Function
            End If
            msrcode = custcode
            If rsmsr.State = ADODB.ObjectStateEnum.adStateOpen Then rsmsr.Close()
            ' The MSR's pcode value is passed on as msrname. If no row matches, msrname is 0.
            rsmsr.Open("select * from msr where msrno = " & msrcode, rsconst, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not rsmsr.EOF Then
                msrname = rsmsr.Fields("pcode").Value
            Else
                msrname = 0
            End If

            optCarForwarding = 0
            optDeliveryBoy = 0
            ' Rows 1 and 2 of the type grid set separate flags, 1 for car forwarding and 2 for
            ' delivery boy, so either one or both may be active.
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                optCarForwarding = 1
            End If
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                optDeliveryBoy = 2
            End If
            counter = 0
            ' Checked product codes are joined with commas. For example, checked rows with codes
            ' 12 and 15 give "12,15".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 1) = 1 Then
                    If xtPList = "" Then
                        xtPList = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        xtPList = xtPList & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                    curindex += 1
                    counter += 1
                End If
            Next

            ' If no product is checked, every listed code is joined, so the report then covers all
            ' products.
            If counter = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid3.Rows - 1
                    If xtPList = "" Then
                        xtPList = SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    Else
                        xtPList = xtPList & "," & SK_FrmCusparty.MSHFlexGrid3.TextMatrix(i, 3)
                    End If
                Next
            End If

            SK_FrmCusparty.Close()
            ' Pushes a record of this run (title, form, connection string, both date forms and the
            ' product list) onto the next slot of the display stack.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sale Expance Detail|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = fromdt
            DispRecord(DispStack, 4) = todt
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = xtPList
            '****Calling 'SalesExeSalesExpenseDetailSub' Sub****
            SalesExeSalesExpenseDetailsub(myform, constring, fromdt, todt, cdt1, cdt2, optCarForwarding, optDeliveryBoy, xtPList, custcode, msrcode, msrname, LoginOperator, RptMenuPath, RptLegend, letterformat)
            retval11.Clear()
            ' A fresh dictionary holds the updated stack count under "1" and the record array
            ' under "2", since the caller's own variables are not changed.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            rsconst.Close()

            Return retval11

        End If
    End Function
End Class
