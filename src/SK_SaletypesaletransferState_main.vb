' Gathers a date range and report choices from the user, then runs the state-wise sale and
' transfer-out report and records how it was run. It opens an ADODB connection and settles the
' dates, taking them from the company year or a date dialog. It then shows the SK_FrmCusparty
' picker and turns its ticked grid rows into grseltype, grhqty and grSelBreakRpt. Finally it
' pushes these onto the DispStack/DispRecord pair, calls SK_SaletypesaletransferState and returns
' both in a ListDictionary. Each early exit returns Nothing.
Imports System.Data.SqlClient
Imports System.IO.FileStream
Partial Public Class PmsMGTReportNet4
    'Declaration part
    '----------*****----------
    Public Function SK_SaletypesaletransferState_main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' With Resume Next, a failing statement is skipped, so the state and grid checks below are
        ' what stop a bad run.
        On Error Resume Next
        Dim h As Object
        Dim objerror As New clsPmsErrorLog
        Dim mainCnt As New ADODB.Connection
        mainCnt.Open(constring)
        ' A State of 1 is adStateOpen; any other state means the connection did not open.
        If mainCnt.State <> 1 Then
            Exit Function
        End If
        ' Clears the host form's grid and captions before the report fills them again.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        cdt1 = cddt1
        cdt2 = cddt2
        Dim c As String
        Dim sdt1, sdt2 As String
        Dim grseltype As Double
        Dim grSelhq, grnoofhq As Integer
        Dim grhqty As String
        Dim grSelBreakRpt As String
        Dim rs As ADODB.Recordset

        If UseReportDateUniv = False Then
            rs = New ADODB.Recordset
            c = "SELECT yearfrom, yearto,prefix From company"
            rs.Open(c, mainCnt, ADODB.CursorTypeEnum.adOpenStatic)
            ' A date equal to "12:00:00 AM" is the default Date value, so it is treated the same
            ' as no date.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = rs("yearfrom").Value : cdt1.AddDays(-1)
                cdt2 = rs("yearto").Value : cdt1.AddDays(1)
                Dim cdt3 As Date = rs("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            rs.Close()


            ' A dialog result of 5 ends the run.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                mainCnt.Close()
                Exit Function
            End If
        Else
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    mainCnt.Close()
                    Exit Function
                End If
            End If
        End If

        ' The escaped slashes keep "/" as the separator on any culture, so 5 April 2024 becomes
        ' "04/05/2024", the form the #...# literals in the picker query use.
        sdt1 = Format(cdt1, "MM\/dd\/yyyy")
        sdt2 = Format(cdt2, "MM\/dd\/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then
            mainCnt.Close()
            Exit Function
        End If
        If Not IsDate(cdt2) Then
            mainCnt.Close()
            Exit Function
        End If
        ' The picker has three grids: invoice type (SALE, TRANSEROUT), the states with a sale or
        ' transfer-out in the range, and summary or detail. The second grid's rows come from a
        ' union of two queries that join Party to District, Area and State.
        Call Sk_LoadCusparty("|SL|SALE, TRANSEROUT", 1, "SELECT TYPE", "3000", "1", 1, mainCnt, 0, "", "", "Select Distinct State.Statename As State,state.stateno From Sale ,Party,District,Area,State Where Sale.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sale.Invdate Between #" & sdt1 & "# And #" & sdt2 & "# Union Select Distinct State.Statename As State,state.stateno From Transferout ,Party,District,Area,State Where Transferout.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Transferout.Invdate Between #" & sdt1 & "# And #" & sdt2 & "# Order By State ASC", 0, "HQtr NAME, HQtr NO", "5000,1000", "1,1", 1, mainCnt, "|SL|SUMMARY,DETAIL", 1, "SELECT TYPE", "3000", "1", 2, mainCnt, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type / HQtr Wise Report ", "", "", False)

        ' Ticking the reject box on the picker stops the report.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mainCnt.Close()
            Exit Function
        End If
        ' Column 1 holds 1 or 0 for ticked. Both types or neither gives 3, only SALE gives 1, only
        ' TRANSEROUT gives 2.
        If (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 0) Then
            grseltype = 3
        Else
            If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(1, 1) = 1 Then
                grseltype = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(2, 1) = 1 Then
                    grseltype = 2
                End If
            End If
        End If
        grSelhq = 0
        If SK_FrmCusparty.MSHFlexGrid2.Rows = 1 Then
            mainCnt.Close()
            Exit Function
        End If
        ' Joins column 3 (stateno) of the ticked rows with commas, so ticked states 4 and 9 give
        ' "4,9"; grnoofhq counts them.
        For h = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 1) = 1 Then
                If grhqty = "" Then
                    grhqty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 3)
                Else
                    grhqty = grhqty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 3)
                End If
                grnoofhq = grnoofhq + 1
                grSelhq = grSelhq + 1
            End If
        Next
        ' Ticking no state means every listed state is used.
        If grSelhq = 0 Then
            For h = 1 To SK_FrmCusparty.MSHFlexGrid2.Rows - 1
                If grhqty = "" Then
                    grhqty = SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 3)
                Else
                    grhqty = grhqty & "," & SK_FrmCusparty.MSHFlexGrid2.TextMatrix(h, 3)
                End If
                grnoofhq = grnoofhq + 1
            Next
        End If
        ' Row 1 means summary (1) and row 2 means detail (2); if neither is ticked, the value
        ' stays empty.
        If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(1, 1) = 1 Then
            grSelBreakRpt = 1
        Else
            If SK_FrmCusparty.MSHFlexGrid3.TextMatrix(2, 1) = 1 Then
                grSelBreakRpt = 2
            End If
        End If

        If grhqty = "" Then
            mainCnt.Close()
            Exit Function
        End If

        mainCnt.Close()
        SK_FrmCusparty.Close()
        If mainCnt.State = 1 Then
            mainCnt.Close()
        End If
        ' Saves this run's title, form, connection string, dates and choices in the next
        ' DispRecord slot. Slot 0 packs the title, "PMS" and 5 with "|".
        DispStack = DispStack + 1
        DispRecord(DispStack, 0) = "State Wise Sale / Transferout" & "|" & "PMS" & "|" & 5
        DispRecord(DispStack, 1) = myform
        DispRecord(DispStack, 2) = constring
        DispRecord(DispStack, 3) = sdt1
        DispRecord(DispStack, 4) = sdt2
        DispRecord(DispStack, 5) = CStr(cdt1)
        DispRecord(DispStack, 6) = CStr(cdt2)
        DispRecord(DispStack, 7) = CStr(grseltype)
        DispRecord(DispStack, 8) = grhqty
        DispRecord(DispStack, 9) = grSelBreakRpt

        Call SK_SaletypesaletransferState(myform, constring, sdt1, sdt2, cdt1, cdt2, grseltype, grhqty, grSelBreakRpt, LoginOperator, RptMenuPath, RptLegend, 0)
        ' DispStack is passed ByVal, so the caller sees the new stack count only through key "1"
        ' of this dictionary.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)

        Return retval11

    End Function
End Class
