' Runs the state and bill-wise sale report. It settles the report period, asks the user to pick
' invoice types and states through SK_FrmCusparty, then passes the period, a type flag and the
' state list to SK_StateBillWiseSale. The dates come from the caller, from the company's
' yearfrom/yearto when no usable date was passed, or from the date dialog. Before the report runs,
' one entry holding every argument needed to run it again is pushed onto the DispStack/DispRecord
' pair, and both are returned in a ListDictionary. Cancelling the date dialog or the selection
' form, or finding no states to pick, ends the function and returns Nothing.
Option Strict Off
Option Explicit On

Partial Public Class PmsMGTReportNet4

    Function SK_StateBillWiseSale_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' With this setting any runtime error, such as a failed connection open or a missing
        ' field, moves on to the next statement instead of stopping the function.
        On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        Dim cn1 As New ADODB.Connection
        cn1.Open(constring)
        With myform
            .MSHFlexGrid1.Rows = 0
            .MSHFlexGrid1.Cols = 0
            .Label3.Text = ""
            .Text = ""
        End With
        ' cdt1 and cdt2 are class fields, not locals; the rest of the function reads the period
        ' from them, and they keep the caller's dates unless replaced below.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim dt1, dt2, d1, partyname, partyno, wsaleno, sfa As String
        Dim cwh As String
        Dim cate As String
        Dim fifld As String
        Dim ffld As String
        Dim lfld As String
        Dim tfld As String
        Dim disptitle As String
        Dim flname As String
        Dim sSql As String

        Dim rs11 As ADODB.Recordset
        Dim reno As Integer
        Dim chk As Integer, i As Object
        If UseReportDateUniv = False Then
            rs11 = New ADODB.Recordset
            'Code added on 06/05/2008 Start
            sSql = "SELECT yearfrom, yearto,prefix From company"
            'Code added on 06/05/2008 End
            rs11.Open(sSql, cn1, 3, -1)
            ' A Date that was never set shows as "12:00:00 AM", so such a value counts as missing,
            ' and the period is then taken from the company row's yearfrom and yearto.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                cdt1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rs11.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim coy1 As Date

                coy1 = rs11.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            rs11.Close()
            ' On this path the date dialog is shown whatever dates were passed; a result of 5
            ' closes the connection and returns Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Function
        Else
            ' When the caller uses the shared report dates, the dialog is shown only if either
            ' date is missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or (Not IsDate(cdt2) Or cdt2 = "12:00:00 AM") Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then cn1.Close() : Exit Function
            End If
        End If

        ' d1 is the start and dt1 the end of the period, both as month/day/year text, e.g. 1 April
        ' 2010 becomes "04/01/2010".
        d1 = Format(cdt1, "MM/dd/yyyy")
        dt1 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If Not IsDate(cdt1) Then
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Exit Function
        End If


        Dim tcond As String
        Dim wcond As Integer
        Dim Fromscreen1 As String = "|SL|SALE,TRANSFEROUT"
        Dim wdth0 As String
        Dim isl0 As String
        Dim fcaption0 As String
        Dim lnth0 As String
        Dim hd0 As String
        Dim isl1 As String
        Dim fcaption1 As String
        Dim lnth1 As String
        Dim wdth1 As String
        Dim hd1 As String

        fcaption0 = "SELECT SALE TYPE"
        isl0 = "1"
        wdth0 = "3000"

        ' The state list is filled from a query giving each state's name and number ordered by
        ' name; lnth1 and wdth1 hold two column titles and two widths to match.
        fcaption1 = "SELECT STATENAME,STATENO from [STATE] ORDER BY STATEname"
        isl1 = "1"
        lnth1 = "STATE NAME,NO"

        wdth1 = "3000,1000"
        disptitle = "Select Invoice Type / State Wise Report"
        ' The choices are read back afterwards from SK_FrmCusparty: its reject checkbox,
        ' MSHFlexGrid1 for invoice types and MSHFlexGrid2 for states.
        Sk_ModCusparty.Sk_LoadCusparty(Fromscreen1, (1), fcaption0, wdth0, isl0, 1, cn1, 0, "", "", fcaption1, 0, lnth1, wdth1, isl1, 1, cn1, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, disptitle, "", "", False)

        Dim K As Integer
        Dim i1 As Integer
        Dim noofsales As Integer
        Dim codeofsales As String
        Dim le1 As String
        Dim HEADER1 As String
        Dim counter As Object
        Dim tcondit As String
        Dim tflag As Integer
        Dim xcounter As Integer

        ' A ticked reject box closes the connection and the form and returns Nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn1.Close()
            SK_FrmCusparty.Close()
        Else

            Dim flag As Integer

            ' Rows 1 and 2 of the first grid give flag: both ticked or both unticked gives 3, only
            ' row 1 gives 1, only row 2 gives 2. Cell text is compared with numbers because Option
            ' Strict is off, so "1" = 1 is true.
            If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
                flag = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                flag = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                flag = 2
            End If
            Dim con_str As String
            Dim con As ADODB.Connection
            Dim rs1 As ADODB.Recordset
            'code changed for chk 29/3/2011
            chk = 0
            Dim chk_str As String
            Dim CNT As Integer
            'code end
            If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
                cn1.Close()
                SK_FrmCusparty.Close()
                Exit Function
            End If
            ' Column 3 of each ticked state row is joined with commas, e.g. ticked rows holding 4
            ' and 9 give "4,9"; CNT and chk count the rows taken.
            For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 1) = 1 Then
                    If chk_str = "" Then
                        chk_str = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        chk_str = chk_str & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    CNT = CNT + 1
                    chk = chk + 1
                End If
            Next i
            'code changed for chk 29/3/2011
            If chk = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If chk_str = "" Then
                        chk_str = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    Else
                        chk_str = chk_str & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(i, 3)
                    End If
                    CNT = CNT + 1
                Next i
            End If
            'code end
            cn1.Close()

            SK_FrmCusparty.Close()
            If cn1.State = 1 Then
                cn1.Close()
            End If

            ' DispStack is passed by value, so the caller sees the new depth only through the
            ' returned dictionary; this row stores the title and every argument needed to run the
            ' report again.
            DispStack = DispStack + 1  '## Add code for CalledFrom Support.  ##
            DispRecord(DispStack, 0) = "State / Bill Wise Sale Report|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = d1
            DispRecord(DispStack, 4) = dt1
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = CStr(flag)
            DispRecord(DispStack, 8) = chk_str


            SK_StateBillWiseSale(myform, constring, d1, dt1, cdt1, cdt2, flag, chk_str, LoginOperator, RptMenuPath, RptLegend, 0)
            ' Key "1" holds the new stack depth and key "2" the record table; retval11 is a class
            ' field, not a local.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11

        End If

    End Function

End Class
