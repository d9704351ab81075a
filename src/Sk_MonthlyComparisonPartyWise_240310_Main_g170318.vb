' Prepares and launches a monthly party-wise comparison report. It opens an ADO connection and
' settles the report date range. That range comes either from the caller's dates or from the
' company table's yearfrom and yearto, with the date dialog possibly shown. It then shows a
' selection form and turns its grid ticks into 0/1 flags and a quoted list of names. These are
' handed with the dates to the report-building routine, and the connection is closed before
' returning.
Partial Public Class PmsMGTReportNet4

    Sub Sk_MonthlyComparisonPartyWise_240310_Main_g170318(ByVal Form11 As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String)
        ' With Resume Next, a failing open, query or grid read does not stop the routine, so the
        ' IsDate checks further down are what end it early.
        On Error Resume Next

        Dim Sk_Connect As New ADODB.Connection
        Sk_Connect.Open(constring)
        ' cdt1 and cdt2 are class-level and are read again after Sk_CallDateDialog, so they are
        ' seeded from the caller's dates first.
        cdt1 = cddt1
        cdt2 = cddt2
        ' When UseReportDateUniv is False, the dialog is always shown, after missing dates are
        ' filled from the company's year range. Otherwise it is shown only when a date is missing.
        If UseReportDateUniv = False Then
            Dim rssdate As New ADODB.Recordset
            Dim Sk_Sql As Object
            Sk_Sql = "SELECT yearfrom, yearto,prefix From company"
            rssdate.Open(Sk_Sql, Sk_Connect, ADODB.CursorTypeEnum.adOpenStatic)
            ' A non-date value, or a bare midnight with no day part, counts as an unset date.
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rssdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = rssdate.Fields("yearto").Value
                cdt1.AddDays(1)
                ' h_cdt1 keeps the company's year start apart from the dialog-chosen cdt1.
                h_cdt1 = rssdate.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rssdate.Close()
            Sk_CallDateDialog(constring, 0)
        Else
            If Not (IsDate(cdt1)) Or cdt1 = "12:00:00 AM" Or Not (IsDate(cdt2)) Or cdt2 = "12:00:00 AM" Then
                Sk_CallDateDialog(constring, 0)
            End If
        End If
        Dim cdt1_t As String
        Dim cdt2_t As String
        ' Text copies in MM/dd/yyyy form are passed to the report routine alongside the Date
        ' values.
        cdt1_t = Format(cdt1, "MM/dd/yyyy")
        cdt2_t = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        ' If either date is still invalid after the dialog, the report is abandoned.
        If Not IsDate(cdt1) Then
            Sk_Connect.Close()
            Exit Sub
        End If
        If Not IsDate(cdt2) Then
            Sk_Connect.Close()
            Exit Sub
        End If
        Dim Sk_Chk1, Sk_ChkCap1, Sk_Chk2, Sk_ChkCap2, Sk_Chk3, Sk_ChkCap3, Sk_Chk4, Sk_ChkCap4, Sk_Chk5, Sk_ChkCap5 As String
        Dim Sk_field, Sk_field2 As String
        Dim Select_Type_Flg, Select_District_Flg, Select_Msr_Flg As String
        Sk_field = ""
        ' First option list: the |SL| prefix and five comma-separated captions. Rows 1 to 5 of
        ' MSHFlexGrid1 are later read as five flags.
        Sk_field = "|SL|DISTRIBUTION, TRANSFEROUT, CREDITNOTE-SR, CREDITNOTE-BRK, CREDITNOTE-EXP"

        '****************************
        '       Load Cus Party 
        '****************************
        Sk_Chk1 = "Select Type"
        Sk_ChkCap1 = "2000"
        Select_Type_Flg = "1"

        ' The district query orders by name. The filter list built later takes its text from
        ' column 2 of MSHFlexGrid2.
        Sk_Chk2 = "Select districtname,districtno From District Order By districtname"
        Sk_Chk3 = "SELECT MSR NAME"
        Sk_ChkCap2 = "3000,800"
        Select_District_Flg = "1,1"

        ' Second option list of five captions. Rows 1 to 5 of MSHFlexGrid3 are later read as
        ' flags.
        Sk_field2 = "|SL|HEAD QTR  SUBTOTAL, |SL|AMOUNT, QUANTITY, GROSS, |SL|ALL PARTY"
        Sk_Chk4 = "SELECT:"
        Sk_ChkCap3 = "3000,800"
        Select_Msr_Flg = "1,1"
        ' The form's reject checkbox and its three grids are read right after this call returns.
        Sk_LoadCusparty(Sk_field, 1, Sk_Chk1, Sk_ChkCap1, Select_Type_Flg, 1, Sk_Connect, 0, "", "", Sk_Chk2, 0, Sk_Chk3, Sk_ChkCap2, Select_District_Flg, 1, _
        Sk_Connect, Sk_field2, 1, Sk_Chk4, Sk_ChkCap3, Select_Msr_Flg, 1, Sk_Connect, "", 0, "", "", "", 0, Nothing, _
        "", 0, 0, 0, 0, 0, 0, 0, False, "Select The Range", "", "", False)
        ' A checked reject box runs nothing; only the connection is closed.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
        Else
            ' A single row means the grid holds only its header, so there is nothing to read.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Sk_Connect.Close()
                Exit Sub
            Else
                ' A cell equal to 1 gives flag 1 and anything else gives 0. The Sk_Chk and
                ' Sk_ChkCap variables are reused for these flags, dropping their earlier text.
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                    Sk_Chk1 = 1
                Else
                    Sk_Chk1 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                    Sk_Chk2 = 1
                Else
                    Sk_Chk2 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                    Sk_Chk3 = 1
                Else
                    Sk_Chk3 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                    Sk_Chk4 = 1
                Else
                    Sk_Chk4 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                    Sk_Chk5 = 1
                Else
                    Sk_Chk5 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(1, 1) = 1 Then
                    Sk_ChkCap1 = 1
                Else
                    Sk_ChkCap1 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(2, 1) = 1 Then
                    Sk_ChkCap2 = 1
                Else
                    Sk_ChkCap2 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(3, 1) = 1 Then
                    Sk_ChkCap3 = 1
                Else
                    Sk_ChkCap3 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(4, 1) = 1 Then
                    Sk_ChkCap4 = 1
                Else
                    Sk_ChkCap4 = 0
                End If
                If SK_FrmCusparty.MSHFlexGrid3.get_TextMatrix(5, 1) = 1 Then
                    Sk_ChkCap5 = 1
                Else
                    Sk_ChkCap5 = 0
                End If
                Dim SLJ As Object
                Dim SLI As Object
                Dim Sk_CheckFieldNo As Object
                Dim Sk_Cmdtext As Object
                Sk_CheckFieldNo = 0
                ' If any row is ticked, only ticked rows are listed. If none is ticked,
                ' Sk_CheckFieldNo stays 0 and every row from 1 onward is listed.
                For SLJ = 0 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(SLJ, 1)) = 1 Then
                        Sk_CheckFieldNo = 5
                        Exit For
                    End If
                Next
                For SLI = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                    If Sk_CheckFieldNo = 0 Or Val(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(SLI, 1)) = 1 Then
                        If Sk_Cmdtext = "" Then
                            ' Single quotes are doubled, so names A and O'B give the list
                            ' 'A','O''B'.
                            Sk_Cmdtext = "'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(SLI, 2), "'", "''") & "'"
                        Else
                            Sk_Cmdtext = Sk_Cmdtext & ",'" & Replace(SK_FrmCusparty.MSHFlexGrid2.get_TextMatrix(SLI, 2), "'", "''") & "'"
                        End If
                    End If
                Next
                ' The ten flags and the name list are passed with both date forms to build the
                ' report.
                Sk_MonthlyComparisonPartyWise_240310_g170318(Form11, constring, cdt1, cdt2, cdt1_t, cdt2_t, Sk_Chk1, Sk_Chk2, Sk_Chk3, Sk_Chk4, Sk_Chk5, _
                Sk_ChkCap1, Sk_ChkCap2, Sk_ChkCap3, Sk_ChkCap4, Sk_ChkCap5, Sk_Cmdtext, LoginOperator)
                ' The selection form stays open until the report routine returns.
                SK_FrmCusparty.Close()
            End If
        End If
        Sk_Connect.Close()
    End Sub

End Class
