' Runs the sale-type collection report. It settles a date range, then lets the user pick states
' and a report type, offering only states with credited money entries in that range. It then
' passes those choices to SK_SaletypeCollection to draw the report. The same choices are pushed as
' one row onto the caller's display stack so the report can be shown again, and the new stack
' depth is handed back in the returned dictionary. Each early exit (a cancelled date dialog, or a
' rejected or empty selection) returns Nothing.
Imports ADODB
Imports System.Collections.Specialized
Imports VB = Microsoft.VisualBasic
Partial Public Class PmsMGTReportNet4


    Function SK_SaletypeCollection_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)

        ' A failing statement, such as a bad connection string or an empty company table, is
        ' skipped and execution carries on with whatever values remain.
        On Error Resume Next

        Dim rno As Object
        Dim clserror As New clsPmsErrorLog
        Dim soption As String
        Dim mconn As New Connection
        mconn.Open(constring)
        ' The target grid and captions are cleared first, so an early exit leaves no stale output
        ' on the form.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""
        '..........................................................................
        cdt1 = cddt1
        cdt2 = cddt2

        '......

        Dim fnddt1, fnddt2, cstr1, cstr2, cstr3, cstr4, cstr5, cstr6, cstr7, sdt1, sdt2, slabel As String
        Dim nst, xst As Integer
        Dim xtype As String
        Dim dt1 As Date
        Dim rsLed As Recordset

        ' Without the universal date box, a missing date (unparsable, or a bare midnight time)
        ' defaults to the company's year-from and year-to values. The date dialog is then shown
        ' every time, and a return of 5 cancels the report.
        If UseReportDateUniv = False Then
            rsLed = New Recordset
            fnddt2 = "SELECT yearfrom, yearto,prefix From company"
            rsLed.Open(fnddt2, mconn, 3)

            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                cdt1 = CDate(rsLed("yearfrom").Value)
                cdt1.AddDays(-1)
                cdt2 = CDate(rsLed("yearto").Value)
                cdt1.AddDays(+1)
                dt1 = CDate(rsLed("yearfrom").Value)
                cdt1.AddDays(-1)

            Else
                cdt1 = cddt1
                cdt2 = cddt2

            End If
            rsLed.Close()
            rsLed = Nothing
            '......................start new codes 290801

            If SK_CallDateDialog(constring, 0) = 5 Then
                mconn.Close()
                Exit Function
            End If

            '..............end new codes 290801
        Else
            ' '''''Used for universal report datebox.
            If IsDate(cdt1) = False Or cdt1 = "12:00:00 AM" Or IsDate(cdt2) = False Or cdt2 = "12:00:00 AM" Then
                If SK_CallDateDialog(constring, 0) = 5 Then
                    mconn.Close()
                    Exit Function
                End If
            End If
        End If

        ' Together with the # delimiters below, this forms an Access-style date literal, so 2
        ' March 2024 becomes #03/02/2024#.
        sdt1 = Format(cdt1, "MM/dd/yyyy")
        sdt2 = Format(cdt2, "MM/dd/yyyy")
        cddt1 = cdt1
        cddt2 = cdt2
        If IsDate(cdt1) = False Then
            Exit Function
        End If
        If IsDate(cdt2) = False Then
            Exit Function
        End If

        ' Lists each state once whose parties have a money entry with a positive credit amount in
        ' the range. The join runs from the money entry to party, district, area and state.
        fnddt1 = "Select Distinct State.Statename As State,STATE.STATENO From moneydetail ,Party,District,Area,State Where moneydetail.Pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Val(Moneydetail.Cramount) > '0' And moneydetail.mdate Between #" & sdt1 & "# And #" & sdt2 & "# Order By State.Statename ASC"


        cstr1 = "SELECT TYPE"

        cstr2 = "STATE NAME, STATE NO"

        cstr3 = "1"

        cstr4 = "1,1"
        cstr5 = "3000"
        cstr6 = "5000,1000"
        cstr7 = "|SL|SUMMARY,DETAIL"
        slabel = "Select State Wise / Type of Report"
        ' Shows the selection form, with the states in the first grid and the SUMMARY and DETAIL
        ' choices in the second. The user's picks are read back from SK_FrmCusparty afterwards.
        SK_LoadCusparty(fnddt1, 0, cstr2, cstr6, cstr4, 1, mconn, 0, "", "", cstr7, 1, cstr1, cstr5, cstr3, 2, mconn, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, slabel, "", "", False)
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            mconn.Close()
            Exit Function
        Else
            ' A grid holding only its header row means no state matched the range.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                mconn.Close()
                Exit Function
            End If
            ' Joins column 3 of each ticked row (column 1 equal to 1) with commas, so ticking rows
            ' 2 and 5 gives "value2,value5".
            For rno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rno, 1) = 1 Then
                    If soption = "" Then
                        soption = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rno, 3)
                    Else
                        soption = soption & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rno, 3)
                    End If
                    xst = xst + 1
                    nst = nst + 1
                End If
            Next
            ' If nothing was ticked, every listed state is included.
            If nst = 0 Then
                For rno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If soption = "" Then
                        soption = SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rno, 3)
                    Else
                        soption = soption & "," & SK_FrmCusparty.MSHFlexGrid1.TextMatrix(rno, 3)
                    End If
                    xst = xst + 1
                Next
            End If
            ' A tick on row 1 of the second grid gives type 1 and a tick on row 2 gives type 2. If
            ' neither row is ticked, xtype is left unset.
            If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(1, 1) = 1 Then
                xtype = 1
            Else
                If SK_FrmCusparty.MSHFlexGrid2.TextMatrix(2, 1) = 1 Then
                    xtype = 2
                End If
            End If
            If soption = "" Then
                mconn.Close()
                Exit Function
            End If
            mconn.Close()

            SK_FrmCusparty.Close()
            If mconn.State = 1 Then
                mconn.Close()
            End If

            ' Slot 0 holds the report title tag, and slots 1 to 8 hold the same form, connection,
            ' dates and selections passed to SK_SaletypeCollection below.
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Sale Type Collection|PMS|" & 5
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = sdt1
            DispRecord(DispStack, 4) = sdt2
            DispRecord(DispStack, 5) = CStr(cdt1)
            DispRecord(DispStack, 6) = CStr(cdt2)
            DispRecord(DispStack, 7) = soption
            DispRecord(DispStack, 8) = xtype
            SK_SaletypeCollection(myform, constring, sdt1, sdt2, cdt1, cdt2, soption, xtype, LoginOperator, RptMenuPath, RptLegend, 0)

            ' DispStack arrives ByVal, so the caller gets the new depth from key "1" of this
            ' dictionary and the record array from key "2".
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function

End Class
