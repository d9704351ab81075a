' Builds a state-wise report of sale and/or transfer-out invoices that have no LR number within a
' date range. The date range comes from the caller, the company year or a date dialog, and is held
' in the class-level cdt1 and cdt2. Two picker steps then run through SK_FrmCusparty: the invoice
' type first, then the states found for that type. The chosen state keys are joined into a list,
' recorded as a new entry on the DispStack/DispRecord display stack, and passed to
' SK_StateSaleWithoutLrno for rendering.
Option Strict Off
Option Explicit On

Imports ADODB
Imports VB = Microsoft.VisualBasic

Partial Public Class PmsMGTReportNet4


    ''' <summary>
    ''' Returns a ListDictionary holding the new stack depth under "1" and DispRecord under "2". If
    ''' the user rejects a picker, the dialog returns 5, no states exist or a date is invalid, it
    ''' exits without a Return and so yields Nothing. DispStack is passed ByVal, so the caller sees
    ''' its increment only through this dictionary.
    ''' </summary>
    Public Function SK_StateSaleWithoutLrno_MAIN(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
        ' Any runtime error, including a failed connection open or query, is ignored and execution
        ' moves on to the next statement.
        On Error Resume Next

        Dim ErrObj As New clsPmsErrorLog

        Dim Connection1 As New ADODB.Connection
        Connection1.Open(constring)

        ' Clears the target form's grid and captions before the report writes into it.
        myform.MSHFlexGrid1.Rows = 0
        myform.MSHFlexGrid1.Cols = 0
        myform.Label3.Text = ""
        myform.Text = ""

        ' From here on the method reads the dates from cdt1 and cdt2, not from the parameters.
        cdt1 = cddt1
        cdt2 = cddt2

        Dim myopr As String
        Dim Rs As Recordset
        Dim stf As String
        Dim stf1 As String
        Dim From_Date As String
        Dim To_Date As String
        Dim chk4 As Double
        Dim sql1 As String
        Dim sql2 As String
        Dim sql3 As String
        Dim sql4 As String
        Dim sqlstr As String
        Dim i As Integer
        Dim selectedcustomer As String
        Dim custno As Object


        ' Outside universal-date mode, missing dates default to the company's year range, and the
        ' date dialog is always shown afterwards.
        If UseReportDateUniv = False Then
            Rs = New Recordset
            myopr = "SELECT yearfrom, yearto,prefix From company"
            Rs.Open(myopr, Connection1, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            ' With Option Strict Off, "12:00:00 AM" converts to an unset Date, so a date left at
            ' its default counts as missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                cdt1 = Rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
                cdt2 = Rs.Fields("yearto").Value
                cdt1.AddDays(1)
                Dim dt As New DateTime
                dt = Rs.Fields("yearfrom").Value
                cdt1.AddDays(-1)
            Else
                cdt1 = cddt1
                cdt2 = cddt2
            End If
            Rs.Close()
            ' A dialog result of 5 closes the connection and ends the method.
            If Sk_CallDateDialog(constring, 0) = 5 Then
                Connection1.Close()
                Exit Function
            End If
        Else
            ' In universal-date mode, the dialog appears only when a date is still missing.
            If Not IsDate(cdt1) Or cdt1 = "12:00:00 AM" Or Not IsDate(cdt2) Or cdt2 = "12:00:00 AM" Then
                If Sk_CallDateDialog(constring, 0) = 5 Then
                    Connection1.Close()
                    Exit Function
                End If
            End If

        End If

        ' The MM/dd/yyyy text is placed between # delimiters in the SQL date literals below.
        From_Date = Format(cdt1, "MM/dd/yyyy")
        To_Date = Format(cdt2, "MM/dd/yyyy")

        cddt1 = cdt1
        cddt2 = cdt2

        If Not IsDate(cdt1) Then
            Exit Function
        End If

        If Not IsDate(cdt2) Then
            Exit Function
        End If

        ' The first picker lists the two fixed choices SALE and TRANSFEROUT. Column 1 of each row
        ' reads 1 when that row is ticked.
        myopr = "|SL|SALE,TRANSFEROUT"
        stf = "1"
        stf1 = "3000"
        sqlstr = "SELECT SALE TYPE"
        Call Sk_LoadCusparty(myopr, 1, sqlstr, stf1, stf, 1, Connection1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select Invoice Type Report", "", "", False)

        ' Rejecting the picker only closes the connection and falls through to End Function.
        If SK_FrmCusparty.cbCheckReject.Checked = True Then
            Connection1.Close()
        Else

            ' Ticking both rows or neither gives chk4 = 3, which covers both tables. For example,
            ' row 1 = 1 and row 2 = 0 gives chk4 = 1, sales only.
            If (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1) Or (SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 0 And SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 0) Then
                chk4 = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                chk4 = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                chk4 = 2
            End If

            ' Each branch unions a query for a null Lrno with one for an Lrno that is empty after
            ' trimming, so both forms of a missing LR number qualify. Union also removes states
            ' repeated across the parts, and the final Order By sorts the whole result.
            If chk4 = 1 Then
                sql2 = "Select Distinct State.Statename As State,state.stateno From Party,Sale,State,Area,District Where Sale.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sale.invdate between #" & From_Date & "# And #" & To_Date & "# And Sale.Lrno is Null "
                sql3 = "Select Distinct State.Statename As State,state.stateno From Party,Sale,State,Area,District Where Sale.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sale.invdate between #" & From_Date & "# And #" & To_Date & "# And Len(Ltrim(Rtrim(Sale.Lrno))) = '0'"

                sql1 = sql2 & " Union " & sql3 & " Order By State ASC"
            ElseIf chk4 = 2 Then
                sql2 = "Select Distinct State.Statename As State,state.stateno From Party,Transferout,State,Area,District Where Transferout.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Transferout.invdate between #" & From_Date & "# And #" & To_Date & "# And Transferout.Lrno is Null"
                sql3 = "Select Distinct State.Statename As State,state.stateno From Party,Transferout,State,Area,District Where Transferout.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Transferout.invdate between #" & From_Date & "# And #" & To_Date & "# And Len(Ltrim(Rtrim(Transferout.Lrno))) = '0'"

                sql1 = sql2 & " Union " & sql3 & " Order By State ASC"

            ElseIf chk4 = 3 Then
                sql2 = "Select Distinct State.Statename As State,state.stateno From Party,Sale,State,Area,District Where Sale.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sale.invdate between #" & From_Date & "# And #" & To_Date & "# And Sale.Lrno is Null "
                sql3 = "Select Distinct State.Statename As State,state.stateno From Party,Sale,State,Area,District Where Sale.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Sale.invdate between #" & From_Date & "# And #" & To_Date & "# And Len(Ltrim(Rtrim(Sale.Lrno))) = '0'"
                sql4 = "Select Distinct State.Statename As State,state.stateno From Party,Transferout,State,Area,District Where Transferout.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Transferout.invdate between #" & From_Date & "# And #" & To_Date & "# And Transferout.Lrno is Null"
                Dim sql5 As String
                sql5 = "Select Distinct State.Statename As State,state.stateno From Party,Transferout,State,Area,District Where Transferout.pcode = Party.Pcode And Party.Partydistrict = District.Districtno And District.Areano = Area.Areano And Area.Stateno = State.Stateno And Transferout.invdate between #" & From_Date & "# And #" & To_Date & "# And Len(Ltrim(Rtrim(Transferout.Lrno))) = '0'"

                ' Four parts are needed here: null and blank Lrno for Sale, and the same pair for
                ' Transferout.
                sql1 = sql2 & " Union " & sql3 & " Union " & sql4 & " Union " & sql5 & " Order By State ASC"

            End If


            sqlstr = "STATE,STATE NO"
            stf1 = "3000,1000"
            stf = "1,1"
            ' The second picker lists the states returned by sql1. Column 3 of each row supplies
            ' the value collected below.
            Call Sk_LoadCusparty(sql1, 0, sqlstr, stf1, stf, 1, Connection1, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, "Select State Wise Report", "", "", False)

            If SK_FrmCusparty.cbCheckReject.Checked = True Then
                Connection1.Close()
                Exit Function
            End If
            Dim rowValue As Integer = 0
            ' A grid with only its header row means no state had qualifying invoices.
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then
                Connection1.Close()
                Exit Function
            End If

            ' Joins the column-3 values of the ticked rows with commas. For example, ticked rows
            ' holding 4 and 9 give "4,9".
            For custno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(custno, 1) = 1 Then
                    If selectedcustomer = "" Then : selectedcustomer = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(custno, 3)
                    Else : selectedcustomer = selectedcustomer & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(custno, 3)
                    End If
                    i = i + 1
                    rowValue = rowValue + 1
                End If
            Next
            ' When no row is ticked, every listed state is included.
            If rowValue = 0 Then
                For custno = 1 To SK_FrmCusparty.MSHFlexGrid1.Rows - 1
                    If selectedcustomer = "" Then : selectedcustomer = SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(custno, 3)
                    Else : selectedcustomer = selectedcustomer & "," & SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(custno, 3)
                    End If
                    i = i + 1
                Next
            End If

            Connection1.Close()

            SK_FrmCusparty.Close()

            ' A State of 1 (adStateOpen) triggers a second close, but only if the connection is
            ' still open.
            If Connection1.State = 1 Then
                Connection1.Close()
            End If

            ' Pushes a new display entry. Slots 0–8 hold the title, the form, the connection
            ' string, both formatted dates, both raw dates, chk4 and the state list, matching the
            ' arguments of the render call below.
            DispStack = DispStack + 1

            DispRecord(DispStack, 0) = "State wise / Bill wise Report for Not Having LR No Lr Date|PMS|" & ReportType.Report
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = "" & constring & ""
            DispRecord(DispStack, 3) = "" & From_Date & ""
            DispRecord(DispStack, 4) = "" & To_Date & ""
            DispRecord(DispStack, 5) = "" & cdt1 & ""
            DispRecord(DispStack, 6) = "" & cdt2 & ""
            DispRecord(DispStack, 7) = "" & chk4 & ""
            DispRecord(DispStack, 8) = "" & selectedcustomer & ""
            SK_StateSaleWithoutLrno(myform, constring, From_Date, To_Date, cdt1, cdt2, chk4, selectedcustomer, LoginOperator, RptMenuPath, RptLegend, 0)
            ' retval11 is a class-level field. DispRecord is an array, so its new slots are
            ' already visible to the caller through the shared reference.
            retval11 = New System.Collections.Specialized.ListDictionary
            retval11.Add("1", DispStack)
            retval11.Add("2", DispRecord)
            Return retval11
        End If
    End Function
End Class
