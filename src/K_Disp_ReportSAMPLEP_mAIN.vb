' Asks for a date range and a set of parties, records the choice as a new row on a display stack,
' and runs the product-wise sample report with it. The dates come from the arguments, the
' company's year, or a date dialog, and the parties come from a picker grid of accounttype 30
' parties. The chosen values are written to DispRecord and passed to K_Disp_ReportSAMPLEP. The new
' stack depth and the array are returned together in a ListDictionary.
#Region "Imports..."
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports Microsoft.VisualBasic.Compatibility
#End Region

Partial Public Class PmsMGTReportNet4

    Public Function K_Disp_ReportSAMPLEP_mAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Boolean, ByVal cddt1 As Date, ByVal cddt2 As Date, _
                                ByVal DispStack As Integer, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, _
                                Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' Errors do not stop the function, apart from a failed connection; any other failing step
        ' is passed over and the next one runs.
        On Error Resume Next

        Dim i As Object
        Dim ERLog As New clsPmsErrorLog

        Dim SqlStr As String


        Dim Fld1 As String
        Dim fldh1 As String
        Dim fldw As String

        Dim CountRecords As Integer
        Dim RecordList As String

        Dim UnivConnection As New ADODB.Connection

        ADOStrcnn = constring


        UnivConnection.Open(constring)
        If Err.Number <> 0 Then Exit Function


        Dim CurrCDT1 As Date

        ' CDT1 and CDT2 are declared outside this method and carry the range through the rest of
        ' the code and into the report call.
        CDT1 = cddt1
        CDT2 = cddt2
        If UseReportDateUniv = False Then
            Dim CTable As New ADODB.Recordset
            SqlStr = "SELECT yearfrom, yearto,prefix From company"
            CTable.Open(SqlStr, UnivConnection, 3)
            ' Comparing with "12:00:00 AM" converts the string to a Date, so this matches a date
            ' still at its default value; an unset range falls back to the company's yearfrom and
            ' yearto.
            If IsDate(CDT1) = False Or CDT1 = "12:00:00 AM" Or IsDate(CDT2) = False Or CDT2 = "12:00:00 AM" Then
                CDT1 = CTable("yearfrom").Value
                CDT1.AddDays(-1)
                CDT2 = CTable("yearto").Value
                CDT1.AddDays(1)
                CurrCDT1 = CTable("yearfrom").Value
                CDT1.AddDays(-1)
            Else
                CDT1 = cddt1
                CDT2 = cddt2
            End If
            CTable.Close()

            ' The dialog is shown whatever dates were chosen above; a return of 5 closes the
            ' connection and exits, so the function returns Nothing.
            If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                UnivConnection.Close()
                Exit Function
            End If
        Else
            ' With UseReportDateUniv set, the dialog appears only when a passed date is unset or
            ' not a date.
            If IsDate(CDT1) = False Or CDT1 = "12:00:00 AM" Or IsDate(CDT2) = False Or CDT2 = "12:00:00 AM" Then
                If SK_ModGlobal.Sk_CallDateDialog(constring, 0) = 5 Then
                    UnivConnection.Close()
                    Exit Function
                End If
            End If
        End If

        ' Month-first text versions of the range, stored and passed alongside the raw dates.
        Dim useDate1 As Object = VB.Format(CDT1, "MM/dd/yyyy")
        Dim useDate2 As Object = VB.Format(CDT2, "MM/dd/yyyy")
        cddt1 = CDT1
        cddt2 = CDT2

        SqlStr = "select distinct(party.pname),party.pcode from party where accounttype=30 ORDER BY PARTY.PNAME"
        Fld1 = "SELECT PARTY NAME, NO"

        fldh1 = "1,1"
        fldw = "3000,2000"

        ' Everything after this reads the picker's reject checkbox and grid, so they must hold the
        ' user's choice once this call returns.
        Sk_ModCusparty.Sk_LoadCusparty(SqlStr, 0, Fld1, fldw, fldh1, _
                                    1, UnivConnection, 0, "", "", "", 0, "", "", "", _
                                    0, Nothing, "", 0, "", "", "", 0, _
                                    Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, _
                                    "Select The Range", "", "", False)

        Dim CountAc As Integer
        CountAc = 0

        If Sk_ModCusparty.SK_FrmCusparty.cbCheckReject.Checked = True Then
            UnivConnection.Close()
            Exit Function
        Else
            ' A single row is only the header, meaning there are no parties to choose.
            If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                UnivConnection.Close()
                Exit Function
            End If

            ' A row whose column 1 holds 1 is checked; its column 3 code is appended with commas,
            ' so checked codes P01 and P07 give "P01,P07".
            For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                If Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 1) = 1 Then
                    If RecordList = "" Then
                        RecordList = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        RecordList = RecordList & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    CountRecords = CountRecords + 1

                    CountAc = CountAc + 1
                End If
            Next i

            ' No checked row means every listed party is used.
            If CountAc = 0 Then

                For i = 1 To Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.Rows - 1

                    If RecordList = "" Then
                        RecordList = Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    Else
                        RecordList = RecordList & "," & Sk_ModCusparty.SK_FrmCusparty.MSHFlexGrid1.TextMatrix(i, 3)
                    End If
                    CountRecords = CountRecords + 1
                Next i
            End If


            If RecordList = "" Then
                UnivConnection.Close()
                Exit Function
            End If
            UnivConnection.Close()
            Call Sk_ModCusparty.SK_FrmCusparty.Close()

            If UnivConnection.State = 1 Then UnivConnection.Close()

            ' DispStack is passed by value, so the caller sees the new depth only through the
            ' returned dictionary; the array is a reference, so the row written here is visible to
            ' the caller.
            DispStack = DispStack + 1

            ' Column 0 joins the title, "PMS" and 5 with pipes; columns 1 to 7 keep the form,
            ' connection string, formatted and raw dates and party list.
            DispRecord(DispStack, 0) = "Product Wise Sample Report" & "|PMS|" & CStr(5)
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(useDate1)
            DispRecord(DispStack, 4) = CStr(useDate2)

            DispRecord(DispStack, 5) = CStr(CDT1)
            DispRecord(DispStack, 6) = CStr(CDT2)
            DispRecord(DispStack, 7) = RecordList

            K_Disp_ReportSAMPLEP(myform, constring, useDate1, useDate2, CDT1, CDT2, RecordList, LoginOperator, RptMenuPath, RptLegend, 0)

            ' Key "1" holds the new stack depth and key "2" the updated array.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)

            Return retval11
        End If

    End Function
End Class
