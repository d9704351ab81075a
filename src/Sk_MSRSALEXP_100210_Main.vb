' Collects the parameters for the MSR-wise salary and expenses report, runs it, and records what
' was used. The function first settles the date range, either from the company table or from the
' supplied dates. It then fills a selection dialog through Sk_LoadCusparty and turns the dialog's
' three grids and its text box into comma-joined lists and on/off flags. Those values go to
' Sk_MSRSALEXP_100210 and are also written into a new row of DispRecord. The incremented DispStack
' and DispRecord are returned in a ListDictionary under keys "1" and "2".
Imports System
Imports System.Data.OleDb
Imports System.EventArgs
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic
Imports ADODB

Partial Public Class PmsMGTReportNet4

    Function Sk_MSRSALEXP_100210_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        '*************** Param Declaration
        On Error Resume Next
        Dim Rs As ADODB.Recordset

        Dim I As Object

        Dim SK_msrlist As Object

        Dim SK_msrlist1 As Object

        Dim SK_msrlist2 As Object
        Dim SK_msrlist3 As Object

        Dim ss_cd1 As Object
        Dim ss_cd2 As Object

        Dim SK_prlist As Object

        Dim SK_prlist1 As Object
        Dim SK_prlist2 As Object
        Dim SK_prlist3 As Object
        Dim ss_rupees As Object
        Dim ss_print_asmname As Object
        Dim ss_print_hqname As Object

        Dim BoolVar As Object
        Dim SK_whereclause As Object
        Dim SK_whereclause2 As Object
        Dim SK_whereclause3 As Object

        Dim ss_approve As Object
        Dim ss_k As Object
        Dim ss_bokformat As Object

        Dim ss_msrset As Object
        Dim ML_YearVisited As Object

        Dim ErrLog As New clsPmsErrorLog()

        '*************** Connecting the database
        Dim OrdList_conn As New ADODB.Connection
        OrdList_conn.Open((constring))
        Form11.mshflexgrid1.rows = 0
        Form11.mshflexgrid1.set_cols(0)
        cdt1 = cddt1
        cdt2 = cddt2

        ' When dates do not come from the shared report date, the company table's yearfrom and
        ' yearto replace the range whenever either date is not a valid date or holds only
        ' midnight, the value of an unset Date.
        If UseReportDateUniv = False Then
            Rs = New ADODB.Recordset
            ss_k = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(ss_k, OrdList_conn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

            If (Not (IsDate(cdt1))) Or (cdt1 = "12:00:00 AM") Or ((Not (IsDate(cdt2))) Or (cdt2 = "12:00:00 AM")) Then
                cdt1 = (CDate(Rs.Fields("yearfrom").Value))
                cdt1.AddDays(-1)
                cdt2 = (CDate(Rs.Fields("yearto").Value))
                cdt1.AddDays(1)
                'Retaining the original cdt1 in h_cdt1
                h_cdt1 = (CDate(Rs.Fields("yearfrom").Value))
                cdt1.AddDays(-1)
            Else
                cdt1 = (cddt1)
                cdt2 = (cddt2)
            End If

            Rs.Close()
            ' A return of 5 from Sk_CallDateDialog ends the function after closing the connection,
            ' so DispStack and DispRecord are left unchanged and nothing is returned.
            If Sk_CallDateDialog((constring), 0) = 5 Then
                OrdList_conn.Close()
                Exit Function
            End If
        Else ' If obtained from univ

            ' On this path the date dialog is shown only when a supplied date is missing; valid
            ' dates go straight on to the selection step.
            If (Not (IsDate(cdt1))) Or (cdt1 = "12:00:00 AM") Or ((Not (IsDate(cdt2))) Or (cdt2 = "12:00:00 AM")) Then
                If Sk_CallDateDialog((constring), 0) = 5 Then
                    OrdList_conn.Close()
                    Exit Function
                End If
            End If
        End If ' If obtained from univ

        ss_cd1 = Format(cdt1, "MM/dd/yyyy")
        ss_cd2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim ss_reportbody As Object
        ' Each dialog list pairs a query with three comma-separated strings holding one entry per
        ' query column, e.g. msrname, msrno and pcode line up with "M.S.R NAME,NO,PCODE".
        SK_msrlist = "Select msrname,msrno,pcode From msr Order By msrname"
        SK_msrlist1 = "M.S.R NAME,NO,PCODE"
        SK_msrlist2 = "3000,1,1"
        SK_msrlist3 = "1,1,1"

        ' Only parties whose accounttype is 10 or 11 are offered, ordered by name.
        SK_prlist = "Select pname,pcode From Party Where accounttype = (10) or accounttype = (11) order by Pname"
        SK_prlist1 = "PARTY NAME,PCODE"
        SK_prlist2 = "3000,1"
        SK_prlist3 = "1,1"
        ' ss_rupees first carries the three option names given to the dialog; it is cleared below
        ' and reused for the first grid's column 4 values.
        ss_rupees = "ROUNDED AMT FIGURE,PRINT ASM NAME,PRINT HQR NAME"
        SK_whereclause = "SELECT"
        SK_whereclause2 = "3000"
        SK_whereclause3 = "1"

        Sk_LoadCusparty(SK_msrlist, 0, SK_msrlist1, SK_msrlist2, SK_msrlist3, 1, OrdList_conn, 0, "EXPENSE INCREASE/DECREASE BY %", "", SK_prlist, 0, SK_prlist1, SK_prlist2, SK_prlist3, 1, OrdList_conn, ss_rupees, 1, SK_whereclause, SK_whereclause2, SK_whereclause3, 1, OrdList_conn, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)

        ' Ticking the dialog's reject box cancels the report and closes the connection.
        If SK_FrmCusparty.cbCheckReject.Checked Then
            OrdList_conn.Close()
            Exit Function
        End If

        BoolVar = 0

        ' BoolVar becomes 5 as soon as any row holds 1 in column 1; if no row is ticked it stays
        ' 0, and the next loop then takes every row.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1) = 1 Then
                BoolVar = 5

                Exit For

            End If
        Next I

        ss_print_asmname = ""
        ss_print_hqname = ""
        ss_rupees = ""

        ' Columns 2, 3 and 4 of each chosen row are joined with commas; for example, with rows 1
        ' and 3 ticked and column 2 holding "A" and "C", ss_print_asmname becomes "A,C".
        For I = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
            If BoolVar = 0 Or SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 1) = 1 Then

                If ss_print_asmname = "" Then
                    ss_print_asmname = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2))
                Else
                    ss_print_asmname = ss_print_asmname & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 2))
                End If

                If ss_print_hqname = "" Then
                    ss_print_hqname = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 3))
                Else
                    ss_print_hqname = ss_print_hqname & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 3))
                End If

                If ss_rupees = "" Then
                    ss_rupees = (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 4))
                Else
                    ss_rupees = ss_rupees & "," & (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(I, 4))
                End If
            End If
        Next I

        BoolVar = 0


        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                BoolVar = 5

                Exit For

            End If
        Next I
        ' ss_approve starts as Nothing, which compares equal to "", so the first chosen party code
        ' opens the list; each code is quoted, e.g. P1 and P2 give 'P1','P2'.
        For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If BoolVar = 0 Or SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1) = 1 Then
                If ss_approve = "" Then
                    ss_approve = "'" & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2)) & "'"
                Else
                    ss_approve = ss_approve & ",'" & (SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2)) & "'"

                End If

            End If
        Next I

        ' Rows 1 to 3 of the third grid are read by position as three on/off flags, each set to 1
        ' only when column 1 of that row holds 1.
        If (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1)) = 1 Then
            ss_bokformat = 1
        Else
            ss_bokformat = 0
        End If

        If (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1)) = 1 Then
            ML_YearVisited = 1
        Else
            ML_YearVisited = 0
        End If

        If (SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1)) = 1 Then
            ss_msrset = 1
        Else
            ss_msrset = 0
        End If

        ' Val reads only the leading number of the typed percentage, e.g. "12.5%" gives 12.5,
        ' while empty or non-numeric text gives 0.
        ss_reportbody = Val(SK_FrmCusparty.Text1.Text)

        ' DispStack is passed by value, so the new count reaches the caller only through the
        ' returned dictionary.
        DispStack = DispStack + 1
        ' The title holds fields separated by "|", and columns 1 to 11 keep the values in the same
        ' order as they are passed to the report call below.
        DispRecord(DispStack, 0) = "MSR Wise Salary & Expenses Details|PMS|" & 3
        DispRecord(DispStack, 1) = (ss_reportbody)
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = CStr(cdt1)
        DispRecord(DispStack, 4) = CStr(cdt2)
        DispRecord(DispStack, 5) = CStr(ss_approve)
        DispRecord(DispStack, 6) = CStr(ss_rupees)
        DispRecord(DispStack, 7) = CStr(ss_print_hqname)
        DispRecord(DispStack, 8) = CStr(ss_print_asmname)
        DispRecord(DispStack, 8) = CStr(ss_print_asmname)

        DispRecord(DispStack, 9) = CStr(ss_bokformat)
        DispRecord(DispStack, 10) = CStr(ML_YearVisited)

        DispRecord(DispStack, 11) = CStr(ss_msrset)


        Sk_MSRSALEXP_100210(Form11, constring, cdt1, cdt2, ss_approve, ss_rupees, ss_print_hqname, ss_print_asmname, ss_bokformat, ML_YearVisited, ss_msrset, LoginOperator, ss_reportbody)


        ' The dialog and the connection are closed only after the report call has returned.
        SK_FrmCusparty.Close()
        OrdList_conn.Close()

        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add(key:="1", value:=DispStack)
        retval11.Add(key:="2", value:=DispRecord)

        Return retval11
    End Function

End Class
