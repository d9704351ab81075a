' Prepares and launches an MSR-wise sale versus credit analysis. It settles the report date range
' and shows the SK_FrmCusparty selection form, first for MSRs and options and then, if asked, for
' product categories. It turns the checked grid rows into comma-separated code lists and 0/1 flags
' and passes them to Sk_MSRWiseSaleCredit_100210. The same values go onto a display stack record,
' and the function returns the stack depth and record array in a ListDictionary. cdt1, cdt2 and
' retval11 are not declared in the function, so their values outlive the call.
Partial Public Class PmsMGTReportNet4

    '----MSR WISE SALE VS CREDIT ANALYSIS
    Function Sk_MSRWiseSaleCredit_100210_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String) As Object
        ' Errors do not stop the function: a failing query, grid read or conversion is skipped and
        ' the next statement runs.
        On Error Resume Next
        Dim KK As Object
        Dim oPmsErrorLog As New clsPmsErrorLog

        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)

        ' The result grid and captions are cleared before any dialog is shown, so a cancelled run
        ' leaves the form empty.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.set_Cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim strsql As String
        Dim strcons1 As String
        Dim strcons2 As String
        Dim cmdstr As String
        Dim strdtfrom As Date
        Dim strdtto As Date
        Dim strmonthlist As String
        Dim qry6 As String
        Dim qry7 As String
        Dim qry8 As String
        Dim qry9 As String
        Dim qry10 As String
        Dim qry14 As String
        Dim qry15 As String
        Dim qry16 As String
        Dim qry17 As String
        Dim qry18 As String
        Dim qry21 As String

        Dim strcheck1 As Integer
        Dim strcheck3 As Integer
        Dim strinvnorem As Integer
        Dim stramtfig As Integer
        Dim stpasm As Integer
        Dim stphqr As Integer
        Dim CompanyDt1 As Date

        Dim str1 As String
        Dim str2 As String
        Dim str3 As String

        Dim y, PROD_SELECTION As String

        Dim CHK2 As Integer = 0

        Dim SELPCD As String
        Dim SELPRODNAME As String

        Dim strconfigpath As String

        Dim rs480 As New ADODB.Recordset

        cdt1 = cddt1
        cdt2 = cddt2

        Dim rs As ADODB.Recordset
        ' A Date with no value equals midnight of the minimum date, so comparing with "12:00:00
        ' AM" treats a default date as unset and falls back to the company year bounds.
        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            strsql = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(strsql, cn1, 3)
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs.Fields("yearto").Value
                cdt1.AddDays(1)
                CompanyDt1 = rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()
            ' In this branch the date dialog is shown whether or not dates were given; a return of
            ' 5 closes the connection and ends the function with no result.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn1.Close()
                Exit Function
            End If
        Else
            ' With universal report dates, the dialog appears only when either end of the range is
            ' unset.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn1.Close()
                    Exit Function
                End If
            End If
        End If

        ' The month/day/year strings travel with the report call and are stored in record slots 6
        ' and 7.
        strcons1 = Format(cdt1, "MM/dd/yyyy")
        strcons2 = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        ' Errors are skipped, so this guard is what keeps an invalid range from reaching the
        ' report.
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If

        ' These strings configure the first selection form: y holds the option list, qry6 the
        ' three-column MSR query with headers in str3, and qry9 four option captions.
        y = "|SL|DISTRIBUTION,|CURP|TRANSFEROUT"
        cmdstr = "SELECT"
        str1 = "3000"
        str2 = "1"

        qry6 = "Select msrname,msrno,pcode From msr Order By msrname"

        str3 = "M.S.R NAME,NO,PCODE"
        qry7 = "3000,1,1"
        qry10 = "1,1,1"

        qry9 = "ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME,USE MSR-TO-MSR CONVERSION"
        qry8 = "SELECT"
        qry14 = "3500"
        qry15 = "1"

        rs480 = Nothing
        rs480 = New ADODB.Recordset
        ' LevelProducts is read only for its row count, which decides whether the product category
        ' choice is offered; the recordset is closed straight after.
        rs480.Open("Select * From LevelProducts", cn1, 3)
        Dim itmloopP As Integer
        itmloopP = rs480.RecordCount

        If Not IsNothing(rs480) Then
            If rs480.State = 1 Then rs480.Close()
            rs480 = Nothing
        End If
        If itmloopP > 0 Then
            PROD_SELECTION = "PRODUCT CATEGORY SELECTION"
        Else
            PROD_SELECTION = ""
        End If

        strconfigpath = " Select Invoice Type MSR Wise Report"

        ' Sk_LoadCusparty fills SK_FrmCusparty, and everything below reads the user's choices back
        ' from that form's grids.
        Call Sk_LoadCusparty(y, 1, cmdstr, str1, str2, 1, cn1, 0, "", PROD_SELECTION, qry6, 0, str3, qry7, qry10, 1, cn1, qry9, 1, qry8, qry14, qry15, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, strconfigpath, "", "", False)

        'To exit if cancel button is pressed
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
            Exit Function
        End If

        ' A grid with only its header row leaves nothing to choose, so the function stops.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            cn1.Close()
            Exit Function
        End If
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            cn1.Close()
            Exit Function
        End If
        ' Row 1 checked alone gives 1, row 2 checked alone gives 2, and both or neither give 3.
        If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                strcheck1 = 3
            Else
                strcheck1 = 1
            End If
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                strcheck1 = 2
            Else
                strcheck1 = 3
            End If
        End If

        ' The first pass only checks whether any row is ticked. If none is, the second pass takes
        ' every row. Example: codes 4, 7 and 9 with none ticked give "4,7,9"; with only the second
        ' ticked, "7".
        CHK2 = 0
        For KK = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(KK, 1) = 1 Then
                CHK2 = 5
                Exit For
            End If
        Next
        For KK = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If CHK2 = 0 Or SK_FrmCusparty.MSHFlexGrid2.TextMatrix(KK, 1) = 1 Then
                If SELPCD = "" Then
                    SELPCD = Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(KK, 3))
                Else
                    SELPCD = SELPCD & "," & Val(SK_FrmCusparty.MSHFlexGrid2.TextMatrix(KK, 3))
                End If
            End If
        Next

        ' Each of the four option rows becomes a 0/1 flag, passed in the order read.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            strinvnorem = 1
        Else
            strinvnorem = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
            stramtfig = 1
        Else
            stramtfig = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(3, 1) = 1 Then
            stpasm = 1
        Else
            stpasm = 0
        End If
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(4, 1) = 1 Then
            stphqr = 1
        Else
            stphqr = 0
        End If

        ' The category form opens only when LevelProducts has rows and Check1 was ticked; it
        ' offers four category levels, each query also reading its parent level's number.
        If Val(itmloopP) > 0 And SK_FrmCusparty.Check1.Checked = True Then
            y = "Select Sname,Sno From ProdLevel1 Order By Sname"
            cmdstr = "CATEGORY-LEVEL1,NO"
            str1 = "3000,1"
            str2 = "1,1"

            qry6 = "Select Sname,Sno,Level1no From ProdLevel2 Order By Sname::2=1"

            str3 = "CATEGORY-LEVEL2,NO,Level1no"
            qry7 = "3000,1,1"
            qry10 = "1,1,1"

            qry9 = "Select Sname,Sno,Level2no From ProdLevel3 Order By Sname::2=1"

            qry8 = "CATEGORY-LEVEL3,NO,Level2no"
            qry14 = "3000,1,1"
            qry15 = "1,1,1"

            qry18 = "Select Sname,Sno,Level3no From ProdLevel4 Order By Sname::2=1"

            qry21 = "CATEGORY-LEVEL4,NO,Level3no"
            qry16 = "3000,1,1"
            qry17 = "1,1,1"

            strconfigpath = "Select Level Wise Report"
            Call Sk_LoadCusparty(y, 0, cmdstr, str1, str2, 1, cn1, 0, "", "GROUP BY PRODUCT CATEGORY", qry6, 0, str3, qry7, qry10, 1, cn1, qry9, 0, qry8, qry14, qry15, 1, cn1, qry18, 0, qry21, qry16, qry17, 1, cn1, "", 0, 0, 0, 0, 0, 0, 0, False, strconfigpath, "", "", False)

            ' Here all four grids must hold rows, or the function stops.
            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                cn1.Close()
                Exit Function

            End If
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid3.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If
            If SK_FrmCusparty.MSHFlexGrid4.Rows = 1 Then
                cn1.Close()
                Exit Function
            End If
            ' The product list comes from the fourth, deepest category grid and follows the same
            ' any-ticked-or-all rule as SELPCD.
            CHK2 = 0
            For KK = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid4.TextMatrix(KK, 1) = 1 Then
                    CHK2 = 5
                    Exit For
                End If
            Next
            For KK = 1 To SK_FrmCusparty.MSHFlexGrid4.Rows - 1
                If CHK2 = 0 Or SK_FrmCusparty.MSHFlexGrid4.TextMatrix(KK, 1) = 1 Then
                    If SELPRODNAME = "" Then
                        SELPRODNAME = Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(KK, 3))
                    Else
                        SELPRODNAME = SELPRODNAME & "," & Val(SK_FrmCusparty.MSHFlexGrid4.TextMatrix(KK, 3))
                    End If
                End If
            Next

            If SK_FrmCusparty.Check1.Checked = True Then
                strcheck3 = 1
            Else
                strcheck3 = 0
            End If
        End If

        ' The form is closed only after every grid it owns has been read.
        SK_FrmCusparty.Close()

        ' Starting on the first of the month matters: if the start were the 15th and the end the
        ' 10th of a later month, that last month would fail the comparison and be left out.
        strdtfrom = DateSerial(Year(cdt1), Month(cdt1), 1)
        strdtto = cdt2
        Dim strmon As String
        ' The loop steps one month at a time from the first day of the start month, so every
        ' month the range touches is named.
        Do Until strdtfrom > strdtto
            strmon = Format(strdtfrom, "MMM yy")
            ' Each name is wrapped in single quotes and joined by commas, e.g. a range from
            ' mid-March to early May gives 'Mar yy','Apr yy','May yy'.
            If strmonthlist = "" Then
                strmonthlist = "'" + strmon + "'"
            Else
                strmonthlist = strmonthlist + ",'" + strmon + "'"
            End If
            strdtfrom = DateAdd("m", 1, strdtfrom)

        Loop

        ' Slots 1 to 14 hold the form, connection string and each report argument in call order.
        ' DispStack is passed ByVal, so the new depth reaches the caller only through the returned
        ' dictionary.
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "MSR Wise Sale Vs Credit Analysis|PMS|" + CStr(4)
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = strmonthlist
        DispRecord(DispStack, 4) = CStr(cdt1)
        DispRecord(DispStack, 5) = CStr(cdt2)
        DispRecord(DispStack, 6) = strcons1
        DispRecord(DispStack, 7) = strcons2
        DispRecord(DispStack, 8) = SELPRODNAME
        DispRecord(DispStack, 9) = SELPCD
        DispRecord(DispStack, 10) = CStr(strcheck1)
        DispRecord(DispStack, 11) = CStr(strinvnorem)
        DispRecord(DispStack, 12) = CStr(stramtfig)
        DispRecord(DispStack, 13) = CStr(stpasm)
        DispRecord(DispStack, 14) = CStr(stphqr)


        ' The report routine gets the connection string, not cn1, and works from the values
        ' gathered above.
        Call Sk_MSRWiseSaleCredit_100210(myform, constring, strmonthlist, cdt1, cdt2, strcons1, strcons2, SELPRODNAME, SELPCD, strcheck1, strinvnorem, stramtfig, stpasm, stphqr, LoginOperator)

        ' Key "1" holds the stack depth and key "2" the record array.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        cn1.Close()
        Sk_MSRWiseSaleCredit_100210_Main = retval11
    End Function

End Class
