' Copies one period's party share headers and their detail rows into a later period, and sets up a
' sales-expense report from an MSR chosen in a selection dialog. Both routines open their own
' ADODB connection and resolve the report dates into the shared cdt1 and cdt2. When
' UseReportDateUniv is False they read the company year first, then call a date dialog; a dialog
' result of 5 closes the connection and exits. The copy reads the source period through rsMain and
' inserts through two updatable recordsets. The report routine records its parameters in
' DispRecord before calling SalesExeSalesExpenseSub.
Option Strict Off
Option Explicit On

Imports ADODB
Partial Public Class PmsMGTReportNet4

    Public Sub PartyShareReplicate(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Errors never stop the routine: a failing statement is skipped and the next one runs.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog

        Dim FinYearStart, prvdat1, nxtdat1, tyrfrom, tyrto As Date
        Dim name1, wc, name2 As String
        Dim IncVal, sno1 As Integer
        Dim ss As Long

        Dim rsMain As New Recordset
        Dim rsItax As New Recordset
        Dim rstransMain As New Recordset
        Dim rstmp1 As New Recordset
        Dim rsSalesitax As New Recordset
        Dim con_tran As New ADODB.Connection
        con_tran.Open(constring)

        cdt1 = cddt1
        cdt2 = cddt2

        Dim ititle As String
        Dim msg As String
        Dim Ans1 As String

        Dim rsCompany As ADODB.Recordset
        If UseReportDateUniv = False Then
            rsCompany = New ADODB.Recordset
            wc = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(wc, con_tran, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' An unset Date holds its default midnight value, which the string "12:00:00 AM"
            ' converts to under Option Strict Off, so a missing date falls back to the company's
            ' yearfrom and yearto.
            If Not (IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                FinYearStart = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            ' The dialog runs whether or not the dates were filled from the company year.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                con_tran.Close()
                Exit Sub
            End If
        Else
            If Not (IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    con_tran.Close()
                    Exit Sub
                End If
            End If
        End If

        name1 = Format(cdt1, "MM/dd/yyyy")
        name2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2

        Dim dtpFrom As Date
        Dim mthFrom As Date
        Dim mthTo As Date
        dtpFrom = cdt1
        ReturnDate(dtpFrom, mthFrom, mthTo)

        ' ReturnDate fills startmth and endmth from cdt1, and cdt1 is moved on by the days between
        ' them. For example, with startmth 1 March and endmth 31 March, ss is 30. The moved cdt1
        ' is used only in the closing message.
        ReturnDate(cdt1, startmth, endmth)
        ss = DateDiff("d", startmth, endmth)
        cdt1 = cdt1.AddDays(ss)

        ' The window startmth to endmth from cdt1 selects the source headers to copy.
        prvdat1 = startmth
        nxtdat1 = endmth

        If rsMain.State = 1 Then
            rsMain.Close()
        End If

        ' The dates are formatted as MM-dd-yyyy, which Jet reads month first inside # #.
        rsMain.Open("select partyshare.* from partyshare where (sdate between #" & Format(prvdat1, "MM-dd-yyyy") & "# and #" & Format(nxtdat1, "MM-dd-yyyy") & "#) order by sno", con_tran, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' MoveFirst is skipped on an empty result, where it would raise an error.
        If rsMain.RecordCount > 0 Then
            rsMain.MoveFirst()
        End If

        ititle = CStr(36)
        msg = "Are You Sure ?"
        ' Style 36 is Yes/No buttons plus a question icon, and the reply is compared with vbNo.
        Ans1 = MsgBox(msg, CInt(ititle))

        If Ans1 = vbNo Then
            MsgBox("No Forwarding Take Place")
            con_tran.Close()
            Exit Sub

        End If

        ' The target window comes from cdt2 in the same way as the source window came from cdt1.
        ReturnDate(cdt2, startmth, endmth)
        ss = DateDiff("d", startmth, endmth)
        tyrfrom = startmth
        tyrto = endmth

        rstransMain.Open("select partyshare.* from partyshare where (sdate between #" & Format(tyrfrom, "MM-dd-yyyy") & "# and #" & Format(tyrto, "MM-dd-yyyy") & "#) order by sno", con_tran, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' Any header already dated inside the target window stops the copy, so running the routine
        ' twice for one month does not duplicate rows.
        If rstransMain.RecordCount > 0 Then
            MsgBox("Partial Sharing Has Been Done For This Month. Please Check It.  !!!!!!!")
            con_tran.Close()
            Exit Sub
        End If
        ' These whole-table recordsets are opened dynamic and optimistic only so AddNew and Update
        ' can insert rows.
        rsItax.Open("select partyshare.* from partyshare", con_tran, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        rsSalesitax.Open("select partysharedetail.* from partysharedetail", con_tran, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        ' Each header is copied under a new sno counted on from the highest sno in partyshare, as
        ' details are found by sno alone. IncVal rises twice per header, so with 9 the highest the
        ' copies get 10, 12, 14 and so on, whatever the source numbers were.
        rstmp1.Open("select max(sno) as maxsno from partyshare", con_tran, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
        ' Appending an empty string turns a Null maximum into text, so an empty table gives 0 and
        ' the first copy gets sno 1.
        IncVal = Val(rstmp1.Fields("maxsno").Value & "")
        rstmp1.Close()
        Do While Not rsMain.EOF()
            IncVal = IncVal + 1
            rsItax.AddNew()

            rsItax.Fields("sno").Value = IncVal
            ' Every copied header and detail takes the single date cdt2, formatted day first,
            ' rather than its source date.
            rsItax.Fields("sdate").Value = Format(cdt2, "dd/MM/yyyy")
            rsItax.Fields("pcode").Value = rsMain.Fields("pcode").Value

            rsItax.Fields("noitem").Value = rsMain.Fields("noitem").Value


            rsItax.Fields("totalper").Value = rsMain.Fields("totalper").Value
            rsItax.Update()

            ' Detail rows are looked up by the source header's old sno. Str puts a leading space
            ' before positive numbers, and that space is trimmed off.
            sno1 = rsMain.Fields("sno").Value
            If rstmp1.State = 1 Then
                rstmp1.Close()
            End If
            rstmp1.Open("select partysharedetail.* from partysharedetail where sno=" & LTrim(RTrim(Str(sno1))) & " order by sno", con_tran, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If rstmp1.RecordCount > 0 Then
                rstmp1.MoveFirst()
            End If

            Do While Not rstmp1.EOF()
                rsSalesitax.AddNew()
                ' Each copied detail row takes the new header number, so it links to the copy and
                ' not to the original.
                rsSalesitax.Fields("sno").Value = IncVal
                rsSalesitax.Fields("sdate").Value = Format(cdt2, "dd/MM/yyyy")
                rsSalesitax.Fields("partycode").Value = rstmp1.Fields("partycode").Value
                rsSalesitax.Fields("msrper").Value = rstmp1.Fields("msrper").Value
                rsSalesitax.Fields("msrno").Value = rstmp1.Fields("msrno").Value

                rsSalesitax.Update()
                rstmp1.MoveNext()

            Loop


            rsMain.MoveNext()
            IncVal = IncVal + 1

        Loop
        MsgBox("Party Sharing 0f " & Format(cdt1, "MM/yyyy") & vbCr & " Has Been Carry Forward" & vbCr & "To Month " & Format(cdt2, "MM/yyyy"))
        ' The user log gets the form caption and at most the first 200 characters of Label3.
        SK_ModGlobal.WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        con_tran.Close()
    End Sub
    ''' <summary>
    ''' Resolves the report dates, shows a selection dialog for the invoice type and MSR, then
    ''' records the choices in DispRecord and runs SalesExeSalesExpenseSub. On success it returns a
    ''' ListDictionary holding the new DispStack under key "1" and DispRecord under key "2". An
    ''' early exit through finish returns no value.
    ''' </summary>
    Function SalesExeSalesExpense(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog

        Dim con_tran As New ADODB.Connection
        con_tran.Open(constring)
        ' The result grid and captions on myform are cleared through late binding before the
        ' dialog opens.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""

        Dim ii1, iii1 As Integer
        Dim newsno02 As Integer

        Dim rsmain As New Recordset
        Dim rsmain1 As New Recordset
        Dim rsmain2 As New Recordset
        Dim rsmain3 As New Recordset
        Dim rs12 As New Recordset, rsa As New Recordset, rsb As New Recordset, rsc As New Recordset
        Dim rsTmp As New Recordset
        Dim Title As String

        Dim FinYearStart As Date

        Dim rsCom As New Recordset()
        Dim str As String
        Dim rscanPart1 As New Recordset
        Dim rscanPart2 As New Recordset
        Dim rstransMain As New ADODB.Recordset
        Dim rstransMain1 As New ADODB.Recordset

        Dim FINC1 As String

        Dim name1 As String
        Dim name2 As String
        Dim wc2 As String
        Dim pcnt0Caption, pcnt0Width, pcnt0Flag As String
        Dim pcnt1Caption, pcnt1Width, pcnt1Flag As String
        Dim i0 As Object

        ' Dates are resolved exactly as in PartyShareReplicate, including the company-year
        ' fallback and the exit when the dialog returns 5.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim rsCompany As ADODB.Recordset
        If UseReportDateUniv = False Then
            rsCompany = New ADODB.Recordset
            str = "SELECT yearfrom, yearto,prefix From company"
            rsCompany.Open(str, con_tran, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            If Not (IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rsCompany.Fields("yearto").Value
                cdt1.AddDays(1)
                FinYearStart = rsCompany.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rsCompany.Close()
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                con_tran.Close()
                Exit Function
            End If
        Else
            If Not (IsDate(cdt1) = True) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2) = True) Or cdt2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    con_tran.Close()
                    Exit Function
                End If
            End If
        End If

        name1 = Format(cdt1, "MM/dd/yyyy")
        name2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2


        ' FINC1 and the pcnt0 settings fill the dialog's first grid. wc2 and the pcnt1 settings
        ' fill the second grid with MSR names and codes, and each comma-separated list has one
        ' entry per column.
        FINC1 = "|SL|Distribution,Transferout"
        pcnt0Caption = "Select:"
        pcnt0Width = "3000"
        pcnt0Flag = "1"
        wc2 = "select msrname,msrno from msr order by msrname"
        pcnt1Caption = "MSR,CODE"
        pcnt1Width = "3000,1000"
        pcnt1Flag = "1,1"


        Title = "Select Invoice Type / MSR Wise Report"
        Call Sk_ModCusparty.Sk_LoadCusparty(FINC1, 1, pcnt0Caption, pcnt0Width, pcnt0Flag, 1, con_tran, 0, "", "", wc2, 0, pcnt1Caption, pcnt1Width, pcnt1Flag, 2, con_tran, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Title, "", "", False)
        ' A ticked reject box ends the routine without running the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            GoTo finish
        End If

        Dim i0reject As Integer
        Dim msrlist, transtolist As Long


        i0reject = 0
        msrlist = 0
        transtolist = 0

        ' One row means the first grid holds only its header, so there is nothing to choose.
        If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            GoTo finish
        End If

        ' For each ticked row of the second grid, msrlist takes the code in column 3, so when
        ' several rows are ticked the last one wins. The ticks are also counted in newsno02 and
        ' i0reject.
        For i0 = 1 To (SK_FrmCusparty.MSHFlexGrid2.Rows - 1)
            If SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i0, 1) = 1 Then
                msrlist = Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(i0, 3))
                newsno02 = newsno02 + 1
                i0reject = i0reject + 1
            End If
        Next
        If msrlist = 0 Then
            MsgBox("No MSR Selected, So Exiting!!")
            GoTo finish
        End If

        ii1 = 1
        iii1 = 0
        ' transtolist becomes 2 when row 2 of the first grid is ticked and stays 0 otherwise. ii1
        ' is 1 either way.
        If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1)) = 1 Then
            ii1 = 1
        End If

        If Val(SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1)) = 1 Then
            iii1 = 2
        End If
        transtolist = iii1

        SK_FrmCusparty.Close()
        ' DispStack is passed by value, so its new value reaches the caller only through the
        ' returned dictionary. DispRecord is an array, so the writes to its elements are seen by
        ' the caller directly.
        DispStack = DispStack + 1
        ' Slot 0 holds the report label, slots 1 and 2 the form and connection string, slots 3 to
        ' 6 the date texts and dates, and slots 7 and 8 the MSR code and invoice-type choice.
        DispRecord(DispStack, 0) = "Sale Expance|PMS|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = name1
        DispRecord(DispStack, 4) = name2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(msrlist)
        DispRecord(DispStack, 8) = CStr(transtolist)
        SalesExeSalesExpenseSub(myform, constring, name1, name2, cdt1, cdt2, msrlist, transtolist, LoginOperator, RptMenuPath, RptLegend, letterformat)

        ' retval11 is shared state. It is rebuilt on each successful call, so a previous result
        ' does not survive the next one.
        retval11.Clear()
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        con_tran.Close()
        Return retval11

' This exit path returns Nothing, because no return value has been set by this point.
finish:
        Exit Function

    End Function
End Class
