' Collects a date range and a set of MSR numbers, runs the product-wise overall performance
' report, and records how it was run. The dates come from the caller. When UseReportDateUniv is
' False and the dates are unset, they come from the company table's yearfrom and yearto, and a
' date dialog can then cancel the run. A selection grid filled from the msr table supplies the
' chosen MSR numbers as a comma-separated list. The run's arguments are pushed onto DispStack and
' DispRecord before MsrPerformanceMonth is called, and both are returned in a ListDictionary.
Partial Public Class PmsMGTReportNet4

    '----------------- Product Wise Overall Performance-------------------------------

    Function MsrPerformanceMonth_Main(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date,
                                      ByVal DispStack As Object, ByVal DispRecord As Object(,), ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "",
                              Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Under On Error Resume Next, a failing statement such as the connection, a query or a
        ' grid read is skipped and execution continues.
        On Error Resume Next

        Dim i As Object

        Dim objerr As New clsPmsErrorLog
        Dim sqlConnection1 As New ADODB.Connection()
        sqlConnection1.Open(constring)

        ' The checks below read Module1.cdt1 and cdt2, not the parameters, so the parameters are
        ' copied there first.
        Module1.cdt1 = cddt1
        Module1.cdt2 = cddt2

        Dim sqlstring, hidestring1, hidestring2, studentfee, orderby, orderbywise As String
        Dim trcno As Integer

        Dim msrstring As String
        Dim msrcnt As Integer
        Dim Rs1 As ADODB.Recordset

        If UseReportDateUniv = False Then
            Rs1 = New ADODB.Recordset
            sqlstring = "SELECT yearfrom, yearto,prefix From company"
            Rs1.Open(sqlstring, sqlConnection1, ADODB.CursorTypeEnum.adOpenStatic)

            ' A non-date or a bare midnight value counts as unset, and the company's yearfrom and
            ' yearto are used instead.
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                Module1.cdt1 = Rs1.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
                Module1.cdt2 = Rs1.Fields("yearto").Value
                Module1.cdt1.AddDays(1)
                hidestring1 = Rs1.Fields("yearfrom").Value
                Module1.cdt1.AddDays(-1)
            Else
                Module1.cdt1 = cddt1
                Module1.cdt2 = cddt2
            End If
            Rs1.Close()

            ' A dialog result of 5 ends the function without a report, returning nothing after
            ' closing the connection.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                sqlConnection1.Close()
                Exit Function
            End If
        Else
            If Not IsDate(Module1.cdt1) Or Module1.cdt1 = "12:00:00 AM" Or Not IsDate(Module1.cdt2) Or Module1.cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    sqlConnection1.Close()
                    Exit Function
                End If
            End If
        End If
        ' The text forms put the month first.
        hidestring1 = Format(Module1.cdt1, "MM/dd/yyyy")
        hidestring2 = Format(Module1.cdt2, "MM/dd/yyyy")

        ' The resolved dates replace the ByVal parameters, so only this call sees the change.
        cddt1 = Module1.cdt1
        cddt2 = Module1.cdt2

        sqlstring = "select msrname,msrno from msr order by msrname"
        studentfee = "MSR NAME"
        orderby = "3000,800"
        orderbywise = "1,1"

        Call Sk_LoadCusparty(sqlstring, 0, studentfee, orderby, orderbywise, 1, sqlConnection1, 0, , , , 0, , , , 0, Nothing, "", 0,, , , 0, Nothing, "", 0,,
                             , , 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select MSR Wise Report", , , False)

        ' A rejected selection, or a grid with only its header row, closes the connection and
        ' returns nothing.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            sqlConnection1.Close()
        ElseIf SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
            sqlConnection1.Close()
        Else
            trcno = 0

            ' A row counts as chosen when column 1 equals 1, and column 3's text is appended;
            ' chosen rows holding 4 and 9 give "4,9".
            For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 1) = 1 Then
                    If msrstring = "" Then
                        msrstring = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        msrstring = msrstring & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If

                    msrcnt += 1

                    trcno = trcno + 1
                End If
            Next i

            ' With no row chosen, every row's column 3 is joined, so an empty choice means all
            ' MSRs.
            If trcno = 0 Then
                For i = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If msrstring = "" Then
                        msrstring = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    Else
                        msrstring = msrstring & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(i, 3)
                    End If


                    msrcnt += 1
                Next i
            End If

            ' Slot 0 holds the title, the module tag and 3 separated by "|", and slots 1 to 7 hold
            ' the arguments needed to run the report again.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Product Wise Overall Performance" & "|" & "PMS" & "|" & 3
            DispRecord(DispStack, 1) = Form11
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = hidestring1
            DispRecord(DispStack, 6) = hidestring2
            DispRecord(DispStack, 7) = msrstring
            MsrPerformanceMonth(Form11, constring, cdt1, cdt2, hidestring1, hidestring2, msrstring, LoginOperator)

            ' Key "1" holds the new stack depth and key "2" the record array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            sqlConnection1.Close()
            Return retval11
        End If

    End Function

End Class
