' Collects the date range and selection options for a party-wise monthly comparison report,
' records them on a caller-supplied display stack, and runs the report. Dates come from the
' arguments, falling back to the company table's year bounds or a date dialog when unset. A
' selection dialog then supplies ten 1/0 flags and a quoted list of values picked from its second
' grid. The same values are written into the next DispRecord row and passed to
' Sk_MonthlyComparisonPartyWise_240310. The new stack index and the array are returned in a
' ListDictionary; a cancel, reject or empty selection closes the connection and returns Nothing.
Imports VB = Microsoft.VisualBasic
Imports PmsMGTReportNet4.PmsMGTReportNet4
Partial Public Class PmsMGTReportNet4
'.............................MONTHLY COMPARISON REPORT (PARTY WISE)...................
    Function Sk_MonthlyComparisonPartyWise_240310_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' Every runtime error is skipped and execution continues at the next statement, so a
        ' failed query or unreadable grid cell leaves the affected variable at its previous value
        ' instead of stopping the report.
        On Error Resume Next
        Dim I
        Dim sk As New clsPmsErrorLog
        Dim Sk_Con1 As New ADODB.Connection
        Sk_Con1.Open(constring)

        myform.Label3.Text = ""
        myform.Text = ""
        ' cdt1 and cdt2 are shared date fields that the later checks, the date dialog and the
        ' report call all read; they start from the arguments.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim Sk_StartDate As String
        Dim Sk_EndDate As String




        Dim Sk_Str As String
        Dim Sk_Weight_1 As String
        Dim Sk_Weight_2 As String
        Dim Sk_Head_2 As Double
        Dim Sk_Head_3 As Double
        Dim Sk_Cri_1 As String
        Dim Sk_Cri_2 As String
        Dim Sk_Cri_3 As String
        Dim Sk_Cri_4 As String
        Dim Sk_Cri_5 As String
        Dim Sk_Cri_6 As Double
        Dim Sk_Cri_7 As Double
        Dim Sk_Cri_8 As Double
        Dim Sk_Cri_9 As Double
        Dim Sk_Cri_10 As Double
        Dim Sk_Cri_11 As String
        Dim Sk_Caption As String
        Dim Sk_Weight_3 As Double
        Dim Sk_Weight_4 As Double
        Dim Sk_Cri_13 As String
        Dim Sk_Weight As Double
        Dim Sk_Weight_5 As String
        Dim Sk_Weight_6 As String
        Dim Sk_head_4 As String


        ' When the universal report date is not in use, unset dates fall back to the company's
        ' year bounds before the date dialog is always shown; otherwise the dialog appears only
        ' when a date is missing.
        If UseReportDateUniv = False Then

            Dim Sk_RsU1 As New ADODB.Recordset
            Dim Sk_YearFrom As String
            Sk_Str = "SELECT yearfrom, yearto,prefix From company"
            Sk_RsU1.Open(Sk_Str, Sk_Con1, ADODB.CursorTypeEnum.adOpenStatic)

            ' A time-only literal converts to midnight on the minimum date, which is also a Date's
            ' default value, so this test catches dates that were never set.
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                cdt1 = Sk_RsU1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Sk_RsU1.Fields("yearto").Value
                cdt1.AddDays(+1)
                Sk_YearFrom = Sk_RsU1.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If

            Sk_RsU1.Close()
            ' A dialog result of 5 is treated as cancellation: the connection is closed and the
            ' function returns Nothing.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Sk_Con1.Close()
                Exit Function
            End If


        Else
            If IsDate(cdt1) = False Or cdt1 = CDate("12:00:00 AM") Or IsDate(cdt2) = False Or cdt2 = CDate("12:00:00 AM") Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Sk_Con1.Close()
                    Exit Function
                End If
            End If
        End If

        ' Month-first strings are built for the report, so 10 March 2024 gives 03/10/2024.
        Sk_StartDate = Format(cdt1, "MM/dd/yyyy")
        Sk_EndDate = Format(cdt2, "MM/dd/yyyy")


        cddt1 = cdt1
        cddt2 = cdt2
        ' Nothing is recorded or run if the shared dates are not usable dates at this point.
        If Not IsDate(cdt1) Then
            Sk_Con1.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            Sk_Con1.Close()
            Exit Function
        End If


        Sk_Str = ""


        ' Sk_Str and Sk_head_4 each list five comma-separated options for the selection dialog,
        ' and Sk_Cri_4 is the district query it is given.
        Sk_Str = "|SL|DISTRIBUTION, TRANSFEROUT, CREDITNOTE-SR, CREDITNOTE-BRK, CREDITNOTE-EXP"
        Sk_Cri_1 = "Select Type"
        Sk_Cri_2 = "2000"
        Sk_Cri_3 = "1"
        Sk_Cri_4 = "Select districtname,districtno From District Order By districtname"
        Sk_Cri_5 = "MSR NAME"
        Sk_Weight_1 = "3000,800"
        Sk_Weight_2 = "1,1"

        Sk_head_4 = "|SL|HEAD QTR  SUBTOTAL, |SL|AMOUNT, QUANTITY, GROSS, |SL|ALL PARTY"
        Sk_Cri_13 = "SELECT:"
        Sk_Weight_5 = "3000,800"
        Sk_Weight_6 = "1,1"
        Sk_Caption = "Select Invoice Type / MSR Wise Report"
        Sk_LoadCusparty(Sk_Str, 1, Sk_Cri_1, Sk_Cri_2, Sk_Cri_3, 1, Sk_Con1, 0, "", "", Sk_Cri_4, 0, Sk_Cri_5, Sk_Weight_1, Sk_Weight_2, 1, Sk_Con1, _
                         Sk_head_4, 1, Sk_Cri_13, Sk_Weight_5, Sk_Weight_6, 1, Sk_Con1, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, Sk_Caption, "", "", False)





        ' The dialog is read only after Sk_LoadCusparty returns; a ticked reject box, or a first
        ' grid holding only its header row, ends the function without touching the display stack.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Sk_Con1.Close()
            Exit Function
        Else
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Sk_Con1.Close()
                Exit Function
            End If
            ' Column 1 of rows 1 to 5 in the first and third grids holds a tick value; each
            ' becomes a 1 or 0 flag, and the ten flags keep this order in the record and the
            ' report call.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                Sk_Head_2 = 1
            Else
                Sk_Head_2 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                Sk_Weight_3 = 1
            Else
                Sk_Weight_3 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                Sk_Weight_4 = 1
            Else
                Sk_Weight_4 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                Sk_Head_3 = 1
            Else
                Sk_Head_3 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                Sk_Cri_6 = 1
            Else
                Sk_Cri_6 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                Sk_Weight = 1
            Else
                Sk_Weight = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                Sk_Cri_7 = 1
            Else
                Sk_Cri_7 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                Sk_Cri_8 = 1
            Else
                Sk_Cri_8 = 0
            End If
            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
                Sk_Cri_9 = 1
            Else
                Sk_Cri_9 = 0
            End If

            If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then
                Sk_Cri_10 = 1
            Else
                Sk_Cri_10 = 0
            End If

            Dim sk_cnt As Double

            sk_cnt = 0

            ' This first pass, starting at row 0, only detects whether any row of the second grid
            ' is ticked; sk_cnt serves purely as that yes/no marker.
            For I = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1)) = 1 Then
                    sk_cnt = 5
                    Exit For
                End If
            Next I

            ' With no ticks every data row is included, otherwise only ticked rows; column 2
            ' values are quoted and comma-joined, so ticked rows holding 12 and 15 give '12','15'.
            For I = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If sk_cnt = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 1)) = 1 Then
                    ' Sk_Cri_11 starts as Nothing, which VB compares equal to an empty string, so
                    ' the first value is added without a leading comma.
                    If Sk_Cri_11 = "" Then
                        Sk_Cri_11 = "'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2) & "'"
                    Else
                        Sk_Cri_11 = Sk_Cri_11 & ",'" & SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(I, 2) & "'"
                    End If
                End If
            Next I


            ' DispStack arrives by value, so the caller sees the incremented index only through
            ' the returned dictionary; columns 0 to 17 of the new row hold the title tag, form,
            ' connection string, dates, flags and value list.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Party Wise Monthly Comparision" & "|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            DispRecord(DispStack, 5) = Sk_StartDate
            DispRecord(DispStack, 6) = Sk_EndDate
            DispRecord(DispStack, 7) = CStr(Sk_Head_2)
            DispRecord(DispStack, 8) = CStr(Sk_Weight_3)
            DispRecord(DispStack, 9) = CStr(Sk_Weight_4)
            DispRecord(DispStack, 10) = CStr(Sk_Head_3)

            DispRecord(DispStack, 11) = CStr(Sk_Cri_6)

            DispRecord(DispStack, 12) = CStr(Sk_Weight)
            DispRecord(DispStack, 13) = CStr(Sk_Cri_7)

            DispRecord(DispStack, 14) = CStr(Sk_Cri_8)
            DispRecord(DispStack, 15) = CStr(Sk_Cri_9)

            DispRecord(DispStack, 16) = CStr(Sk_Cri_10)

            DispRecord(DispStack, 17) = Sk_Cri_11

            Call Sk_MonthlyComparisonPartyWise_240310(myform, constring, cdt1, cdt2, Sk_StartDate, Sk_EndDate, Sk_Head_2, Sk_Weight_3, Sk_Weight_4, Sk_Head_3, Sk_Cri_6, Sk_Weight, Sk_Cri_7, Sk_Cri_8, Sk_Cri_9, Sk_Cri_10, Sk_Cri_11, LoginOperator)

            SK_FrmCusparty.Close()
            Sk_Con1.Close()
            ' Key "1" holds the new stack index and key "2" the same DispRecord array, now
            ' carrying the added row.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11

        End If

    End Function
End Class
