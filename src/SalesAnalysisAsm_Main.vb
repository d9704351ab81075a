' Gathers the options for a sales analysis report, runs the report and records the run so it can
' be shown again. It first settles the date range, either from the company's financial year or
' through the date dialog, then loads the SK_FrmCusparty selection form with the sale types, the
' RSM list and three calculation choices. The form's grids are read back into an invoice type
' code, a comma-separated RSM list, a choice code and an integer percentage, and these are passed
' to SalesAnalysisAsm. The same arguments are pushed onto DispStack/DispRecord, and both are
' returned in a ListDictionary.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    Function SalesAnalysisAsm_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With On Error Resume Next, a failed query or grid read does not stop the function, and
        ' the affected variable keeps its earlier or default value.
        On Error Resume Next
        Dim err As New clsPmsErrorLog()

        Dim cn As New ADODB.Connection
        cn.Open(constring)

        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        cdt1 = cddt1
        cdt2 = cddt2

        Dim datefrom, dateto, sql As String
        Dim rssql As ADODB.Recordset
        ' When UseReportDateUniv is False, the company table's yearfrom and yearto are used as the
        ' range if either date is not a real date or is only midnight.
        If UseReportDateUniv = False Then
            rssql = New ADODB.Recordset
            sql = "SELECT yearfrom, yearto,prefix From company"
            rssql.Open(sql, cn, ADODB.CursorTypeEnum.adOpenStatic)

            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rssql("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssql("yearto").Value
                cdt1.AddDays(1)
                Dim mydate As Date
                mydate = rssql("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssql.Close()
            ' If the date dialog returns 5, the connection is closed and the function returns
            ' without a value.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If

        Else
            ' When UseReportDateUniv is True, the date dialog is shown only if a date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If

        ' The dates are passed to the report as MM/dd/yyyy text, while cdt1/cdt2 are kept in the
        ' history record as date strings.
        datefrom = Format(cdt1, "MM/dd/yyyy")
        dateto = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        Dim opt, opt1 As String
        Dim resultSet, resultset1, KeyWord, KeyWord1 As String
        Dim mainMenu As String
        mainMenu = "Select Invoice Type / RSM Wise Report"
        resultSet = "|SL|SALE,TRANSFEROUT"
        opt = "1"
        KeyWord = "SELECT SALE TYPE"
        Dim sqlrss As String
        sqlrss = "SELECT rsmname,rsmno from rsm ORDER BY rsmname"
        resultset1 = "RSM NAME,NO."
        Dim headerwidth3 As String
        headerwidth3 = "3000,1000"
        Dim headings, headerwidth2, headerwidth1 As String
        headerwidth1 = "3000"
        headings = "|SL|ON GROSS,ON SALE,ON SALE-DIS"
        opt1 = "1"
        headerwidth2 = "3000"
        KeyWord1 = "SELECT TYPE"


        Dim sqllot As String
        Dim tmpadodc As ADODB.Recordset
        tmpadodc = New ADODB.Recordset
        sqllot = "select reportlessdis from parameter"

        tmpadodc = Nothing
        tmpadodc = New ADODB.Recordset
        tmpadodc.Open(sqllot, cn, ADODB.CursorTypeEnum.adOpenStatic)
        ' The parameter table's reportlessdis pre-fills the percentage box, so 5 is shown as
        ' "5.00".
        SK_FrmCusparty.Text1.Text = Format(tmpadodc("reportlessdis").Value, "########0.00#")

        Call Sk_LoadCusparty(resultSet, 1, KeyWord, headerwidth1, opt, 1, cn, 0, "% Less For Sales Figure", "", sqlrss, 0, resultset1, headerwidth3, opt, 1, cn, headings, 1, KeyWord1, headerwidth2, opt1, 2, cn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, mainMenu, "", "", False)
        Dim inv_type, cus As Integer
        With SK_FrmCusparty
            ' If the form is rejected, control goes to ending, which closes the connection and
            ' returns Nothing.
            If .cbCheckReject.Checked = True Then GoTo ending
            ' And binds tighter than Or, so both sale types checked, or neither checked, gives 3;
            ' only row 1 checked gives 1 and only row 2 checked gives 2.
            If .MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And .MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Or .MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And .MSHFlexGrid1.get_TextMatrix(2, 1) = 0 Then
                inv_type = 3
            Else
                If .MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    inv_type = 1
                Else
                    If .MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                        inv_type = 2
                    End If
                End If
            End If

            Dim k
            Dim id1 As String
            Dim flag As Integer
            flag = 0
            ' A grid with only its header row has no RSM rows, so the function stops without a
            ' result.
            If .MSHFlexGrid2.Rows = 1 Then cn.Close() : Exit Function
            Dim cmp As Integer
            cmp = 0
            ' The column 3 values of checked rows are joined, so checked rows holding 4 and 7 give
            ' "4,7".
            For k = 1 To .MSHFlexGrid2.Rows - 1
                If .MSHFlexGrid2.get_TextMatrix(k, 1) = 1 Then

                    If id1 = "" Then
                        id1 = .MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        id1 = id1 & "," & .MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                    cmp = cmp + 1
                    flag = flag + 1
                End If
            Next k
            ' If no row is checked, every row's value is joined instead.
            If flag = 0 Then
                For k = 1 To .MSHFlexGrid2.Rows - 1
                    If id1 = "" Then
                        id1 = .MSHFlexGrid2.get_TextMatrix(k, 3)
                    Else
                        id1 = id1 & "," & .MSHFlexGrid2.get_TextMatrix(k, 3)
                    End If
                    cmp = cmp + 1
                Next k

            End If


            Dim brd As String
            brd = 0
            ' The first checked row among rows 1 to 3 sets brd, and brd stays 0 if none is
            ' checked.
            If .MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                brd = 1
            Else
                If .MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    brd = 2
                Else
                    If .MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                        brd = 3
                    End If
                End If
            End If

            Dim cm_pcs As Integer
            ' Val gives a Double, and storing it in an Integer rounds it, so "12.75" becomes 13.
            cm_pcs = Val(.Text1.Text)
            cus = 1
            cus = cm_pcs
            cn.Close()

            ' The arguments are pushed as a new stack entry so that the report can be shown again
            ' later with the same options.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Monthly Msr Wise Product Wise Sale Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring

            DispRecord(DispStack, 3) = datefrom
            DispRecord(DispStack, 4) = dateto
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(inv_type)
            DispRecord(DispStack, 8) = id1
            DispRecord(DispStack, 9) = brd
            DispRecord(DispStack, 10) = CStr(cus)

            SalesAnalysisAsm(myform, constring, datefrom, dateto, cdt1, cdt2, inv_type, id1, brd, cus, LoginOperator, RptMenuPath, RptLegend, letterformat)

            ' The caller gets back the new stack depth under key "1" and the record array under
            ' key "2".
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

ending:
            cn.Close()
        End With
    End Function
End Class
