' Builds the product-description report for a date range and a chosen set of products, then
' records the request on a caller-supplied display stack. Dates come from the parameters, from the
' company year bounds, or from a date dialog. Products are chosen in SK_FrmCusparty, and the
' checked names become a comma-separated list. That list and the dates are passed to
' Sk_ProductDetailDescriptionSub. The updated stack count and record array are returned in a
' ListDictionary.
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Math
Imports ADODB
Imports System.Object
Imports System.Drawing.Printing
Imports System.Data.OleDb


Partial Public Class PmsMGTReportNet4

    Public Function Sk_ProductDetailDescription(ByVal myform As Object, ByVal constring As String, _
           ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, _
            ByVal cddt2 As Date, ByVal DispStack As Object, _
            ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", _
            Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement, including a failed connection or query, is skipped and execution
        ' continues with the next line.
        On Error Resume Next
        Dim SK_Error_Log As New clsPmsErrorLog
        Dim sk_DataSet As ADODB.Recordset
        Dim YearDate As String
        Dim connection1 As ADODB.Connection
        connection1 = New ADODB.Connection
        connection1.Open(constring)
        '---------------------------------
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.cols = 0
        myform.label3.text = ""
        myform.text = ""
        '---------------------------------
        Dim TempStartDate As String = ""
        Dim cdtd1, cdtd2 As String
        Dim SelectCaption As String
        sk_DataSet = New ADODB.Recordset
        '-------------------------------
        cdt1 = cddt1
        cdt2 = cddt2
        If UseReportDateUniv = False Then
            Dim rsd As ADODB.Recordset
            rsd = New ADODB.Recordset
            TempStartDate = "SELECT yearfrom, yearto,prefix From company"
            rsd.Open(TempStartDate, connection1, , , 1)
            '--------------------------
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsd.Fields("yearto").Value
                cdt1.AddDays(1)
                YearDate = rsd.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsd.Close()
            '----------------------------------------------------
            If Sk_CallDateDialog(constring, 0) = 5 Then
                connection1.Close()
                Exit Function
            End If
            '--------
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    connection1.Close()
                    Exit Function
                End If
            End If
        End If
        '----------------------------------------------------
        cdtd1 = Format(cdt1, "MM/dd/yyyy")
        cdtd2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        'LOAD ALL ITEMS IN FRMCUSPARTY, OTHERWISE THE FORM COULD NOT BE OPENED ANOTHER TIME
        SelectCaption = "Select Product Wise Report"
        ' Fills SK_FrmCusparty with every product name from the open connection so the user can
        ' pick products.
        Sk_LoadCusparty("Select Pname,pno1 From Product Order By Pname", 0, _
                                         "PRODUCT NAME", "3000", "1", 1, _
                                         connection1, 3, "", "", "", 0, "", _
                                         "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, _
                                         "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, _
                                         SelectCaption, "", "", False)
        ' Ticking the reject box cancels the report the same way as cancelling the date dialog.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            connection1.Close()
            Exit Function
        End If
        Dim clcount As Integer
        Dim selindex As Integer
        Dim seldetail As String = ""
        clcount = 0
        ' A grid with one row holds no products, so there is nothing to report.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            connection1.Close()
            Exit Function
        End If
        ' Column 1 marks a checked row with 1, and column 3 supplies the text; for example,
        ' checked rows "Bolt" and "Nut" give "Bolt, Nut".
        For tcount = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tcount, 1) = 1 Then

                If seldetail = "" Then
                    seldetail = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tcount, 3)
                Else

                    seldetail = seldetail + ", " + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tcount, 3)
                End If
                selindex += 1
                clcount = clcount + 1
            End If
        Next tcount
        ' When nothing is checked, every product row goes into the list instead.
        If clcount = 0 Then
            For tcount = 1 To (SK_FrmCusparty.MSHFlexGrid1.Rows - 1)
                If seldetail = "" Then
                    seldetail = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tcount, 3)
                Else
                    seldetail = seldetail + ", " + SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(tcount, 3)
                End If
                selindex += 1
            Next tcount
        End If

        connection1.Close()
        ' Pushes a new stack entry; row DispStack stores the module name, report id and menu path,
        ' followed by the form, connection string, both date forms and the product list.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "Product Description|PMS|" & RptMenuPath 'Module Name|RptID|RptPath
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = cdtd1
        DispRecord(DispStack, 4) = cdtd2
        DispRecord(DispStack, 5) = cdt1
        DispRecord(DispStack, 6) = cdt2
        DispRecord(DispStack, 7) = seldetail
        Call Sk_ProductDetailDescriptionSub(myform, constring, cdtd1, cdtd2, cdt1, cdt2, seldetail, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ' Key "1" holds the new stack count and key "2" holds the filled array, so the caller can
        ' keep both.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        Return retval11

    End Function

End Class
