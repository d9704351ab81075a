' Lets the user pick a report date range and a set of head-quarter districts, then runs
' HeadQtrSalesExpense for that choice. The range passes through the shared Module1.cdt1 and
' Module1.cdt2. Either the company year or the caller's dates seed it, and Sk_CallDateDialog may
' change it. Sk_LoadCusparty shows the districts with sales or transfers out in the range on
' SK_FrmCusparty. The ticked rows become a comma-separated list. The call is pushed onto
' DispRecord and a ListDictionary holding the new stack depth and the array is returned.
Option Strict Off
Option Explicit On


Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
Partial Public Class PmsMGTReportNet4

    Function HeadQtrSalesExpense_mAIN(ByVal myform As System.Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0) As Object
        ' Any failing statement, such as an unreachable database or an empty company table, is
        ' skipped, and the checks below see whatever values remain.
        On Error Resume Next
        Dim retval As Object
        Dim MyError As New clsPmsErrorLog
        Dim Sk_ans22 As Object
        Dim cn As New ADODB.Connection
        cn.Open(constring)
        Dim j As Object
        Dim i As Object
        Dim RecFound As Boolean
        Dim Sk_rs As ADODB.Recordset
        Dim Sk_sql As String
        Dim Sk_yearfrom As Date
        Dim Sk_cdt1 As String
        Dim Sk_cdt2 As String
        Dim TmpMkt As String
        Dim Counter11 As Integer


        ' The caller's grid and captions are cleared first, so a cancelled run leaves the form
        ' empty.
        myform.mshflexgrid1.Rows = 0
        myform.mshflexgrid1.set_Cols(0)
        myform.label3.Text = ""
        myform.text = ""
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2
        ' A date equal to "12:00:00 AM" counts as unset. In that case the company's yearfrom and
        ' yearto fill the range before the date dialog, which this branch always shows.
        If UseReportDateUniv <> True Then
            Sk_rs = New ADODB.Recordset

            Sk_sql = "SELECT yearfrom, yearto,prefix From company"
            Sk_rs.Open(Sk_sql, cn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                Module1.cdt1 = Sk_rs.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = Sk_rs.Fields("yearto").Value
                Module1.cdt1.AddDays(1)
                Sk_yearfrom = Sk_rs.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            Sk_rs.Close()
            ' A dialog result of 5 means the user cancelled, so the connection is closed and
            ' Nothing is returned.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                cn.Close()
                Exit Function
            End If
        Else
            ' With the universal report date, the dialog appears only when the range is unset.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    cn.Close()
                    Exit Function
                End If
            End If
        End If
        ' Month-first strings fit the #...# date literals in the district query below.
        Sk_cdt1 = Format(Module1.cdt1, "MM\/dd\/yyyy")
        Sk_cdt2 = Format(Module1.cdt2, "MM\/dd\/yyyy")
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        ' The union lists districts found through either sale or TRANSFEROUT rows once each. The
        ' right joins keep parties whose district is not matched, with null district fields.
        Sk_sql = "select distinct district.districtname,district.districtno " & "from (district right join party on party.partydistrict=district.districtno)" & "right join sale on sale.pcode=party.pcode " & "where sale.invdate between # " & Sk_cdt1 & "# and # " & Sk_cdt2 & "#  union " & "select distinct district.districtname,district.districtno " & "from (district right join party on party.partydistrict=district.districtno)" & "right join TRANSFEROUT on TRANSFEROUT.pcode=party.pcode " & "where TRANSFEROUT.invdate between # " & Sk_cdt1 & "# and # " & Sk_cdt2 & "# order by district.districtname"

        Dim Sk_flds = "HQtr NAME, NO"
        Dim Sk_flds11 = "1,1"
        Dim Sk_flds1 = "3000,2000"

        Dim Sk_headb As String = "Select HQtr Wise Report"
        ' This fills SK_FrmCusparty.MSHFlexGrid1, which the code below reads for the user's
        ' choice.
        Sk_LoadCusparty(Sk_sql, 0, Sk_flds, Sk_flds1, Sk_flds11, 2, cn, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk_headb, "", "", False)

        ' When cbCheckReject is checked, the connection is closed and the function ends without
        ' running the report or returning a value.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            cn.Close()
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Exit Function
            End If
        Else
            Dim Counter1 As Integer = 0
            ' A single row is only the header, meaning no districts were found.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                cn.Close()
                Exit Function
            End If
            ' Rows whose column 1 holds 1 are selected, and their column 3 values are joined. For
            ' example, ticked rows holding 7 and 12 give "7,12".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If TmpMkt = "" Then
                        TmpMkt = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        TmpMkt = TmpMkt & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If
                    Counter11 = Counter11 + 1
                    Counter1 = Counter1 + 1
                End If
            Next i
            ' If no row is ticked, every listed district is used.
            If Counter1 = 0 Then
                For j = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If TmpMkt = "" Then
                        TmpMkt = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    Else
                        TmpMkt = TmpMkt & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(j, 3)
                    End If
                    Counter11 = Counter11 + 1
                Next j
            End If
            If TmpMkt = "" Then
                cn.Close()
                Exit Function
            End If
            SK_FrmCusparty.Close()
            cn.Close()
            ' Slot 0 holds the title, slot 1 the form and slot 2 the connection string. Slots 3 to
            ' 7 hold the formatted dates, the raw dates as strings and the district list.
            DispStack += 1
            DispRecord(DispStack, 0) = "Head Qtr. Profit Analysis|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = Sk_cdt1
            DispRecord(DispStack, 4) = Sk_cdt2
            DispRecord(DispStack, 5) = CStr(Module1.cdt1)
            DispRecord(DispStack, 6) = CStr(Module1.cdt2)
            DispRecord(DispStack, 7) = TmpMkt
            HeadQtrSalesExpense(myform, constring, Sk_cdt1, Sk_cdt2, Module1.cdt1, Module1.cdt2, TmpMkt, LoginOperator, RptMenuPath, RptLegend)
            ' Key "1" carries the raised DispStack and key "2" the filled array, since both are
            ' passed in ByVal.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

End Class
