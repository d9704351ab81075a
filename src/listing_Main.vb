' Builds management listing reports into a form's grid. listing_Main either asks the user which
' list to show through the Sk_LoadCusparty selection dialog, or takes the choice from arptname,
' and then calls the matching list routine. For choices 2 to 5 it first pushes an entry onto the
' DispRecord stack. DSMList, the routine for choice 1, fills the grid from the dsm table, adds a
' total row, logs the view and shows or hides the form. Both routines run under On Error Resume
' Next, so a failing statement is skipped and the next one runs.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized
Partial Public Class PmsMGTReportNet4
    ''' <summary>
    ''' Returns a ListDictionary holding the updated stack depth under "1" and the DispRecord array
    ''' under "2", or Nothing when the user cancels the selection dialog.
    ''' </summary>
    Function listing_Main(ByVal myform As Object, ByVal constring As String, ByVal UseReportDateUniv As Object, ByVal cddt1 As Date, ByVal cddt2 As Date, ByVal DispStack As Object, ByVal DispRecord(,) As Object, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0, Optional ByVal arptname As Integer = 0)
On Error Resume Next
        Dim myerror As New clsPmsErrorLog
        Dim localcon As New ADODB.Connection
        localcon.Open(constring)
        ' The grid, label and title are cleared before the choice is made, so a cancelled or empty
        ' choice leaves a blank form.
        myform.mshflexgrid1.rows = 0
        myform.mshflexgrid1.set_cols(0)
        myform.Label3.Text = ""
        myform.Text = ""
        Dim parameter1, parameter2, sqlstr, myheading, myselection As String
        Dim localrec As New ADODB.Recordset
        Dim voption As Integer
        voption = 0
        If arptname = 0 Then
            parameter1 = "|SL|DSM,RSM,ASM,MSR,HIERARCHY"
            parameter2 = "1"
            sqlstr = "3000"
            myheading = "SELECT REPORT "
            myselection = "Select Management List"
            Call Sk_LoadCusparty(parameter1, 1, myheading, sqlstr, parameter2, 2, localcon, 0, "", "", "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, "", "", "", 0, Nothing, "", 0, 0, 0, 0, 0, 0, 0, False, myselection, "", "", False)
            ' Both early exits leave the return value unset, so the caller gets Nothing and the
            ' stack is not touched.
            If SK_FrmCusparty.cbCheckReject.Checked Then localcon.Close() : Exit Function
            If SK_FrmCusparty.MSHFlexGrid1.Rows = 1 Then localcon.Close() : Exit Function
            ' Rows 1 to 5 are tested in order, and the first row whose column 1 holds 1 wins. If
            ' none does, voption stays 0 and no list is built.
            If SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(1, 1) = 1 Then
                voption = 1
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(2, 1) = 1 Then
                voption = 2
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(3, 1) = 1 Then
                voption = 3
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(4, 1) = 1 Then
                voption = 4
            ElseIf SK_FrmCusparty.MSHFlexGrid1.get_TextMatrix(5, 1) = 1 Then
                voption = 5
            End If
        Else
            ' A nonzero arptname skips the dialog and uses the same codes, 1 to 5.
            voption = arptname
        End If

        ' The DSM branch calls its list without pushing a stack entry.
        If voption = 1 Then
            DSMList(myform, constring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ElseIf voption = 2 Then
            ' DispStack is passed ByVal, so the increment reaches the caller only through the
            ' returned dictionary. DispRecord is an array, so the row written here is already
            ' visible to the caller.
            DispStack = DispStack + 1
            ' The entry holds the title with a "|PMS|3" suffix, the form, the connection string,
            ' and cdt1 and cdt2 as strings in columns 3 and 4.
            DispRecord(DispStack, 0) = "List Of The RSM|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            localcon.Close()
            RSMList(myform, constring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ElseIf voption = 3 Then
            localcon.Close()
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "List Of The ASM|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            ASMList(myform, constring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ElseIf voption = 4 Then
            localcon.Close()
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "List Of The MSR|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            MSRList(myform, constring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        ElseIf voption = 5 Then
            localcon.Close()
            DispStack = DispStack + 1
            DispRecord(DispStack, 0) = "Management Hierarchy Detail|PMS|" & 3
            DispRecord(DispStack, 1) = myform
            DispRecord(DispStack, 2) = constring
            DispRecord(DispStack, 3) = CStr(cdt1)
            DispRecord(DispStack, 4) = CStr(cdt2)
            MarketingHierarchy(myform, constring, LoginOperator, RptMenuPath, RptLegend, letterformat)
        End If
        ' Only the DSM branch and the no-choice path reach this point with the connection still
        ' open.
        If localcon.State <> ADODB.ObjectStateEnum.adStateClosed Then localcon.Close()
        retval11.Clear()
        ' A fresh dictionary is built each call so that only keys "1" and "2" are returned.
        retval11 = New System.Collections.Specialized.ListDictionary
        retval11.Add("1", DispStack)
        retval11.Add("2", DispRecord)
        listing_Main = retval11
    End Function
    ''' <summary>
    ''' Fills a two-column grid with the number and name of every DSM, sorted by number, followed by
    ''' a yellow total row.
    ''' </summary>
    Public Sub DSMList(ByVal myform As Object, ByVal constring As String, ByVal LoginOperator As String, Optional ByVal RptMenuPath As String = "", Optional ByVal RptLegend As String = "", Optional ByVal letterformat As Integer = 0)
On Error Resume Next
        Dim myselection
        Dim myerror As New clsPmsErrorLog
        Dim localcon As New ADODB.Connection
        localcon.Open(constring)
        Dim FixedHeader(20) As String
        Dim prjColCount
        Dim myrec, mysql
        Dim localrec, localrec1 As New ADODB.Recordset
        Dim i As Integer
        Dim Label1 As String
        Dim totalrecords, currentrecord As Long
        prjColCount = 1
        FixedHeader(prjColCount) = "NO" : prjColCount = prjColCount + 1
        FixedHeader(prjColCount) = "DSM NAME"
        mysql = "select * from dsm"
        ' This count sizes the grid as the header, the data rows, a blank row and the total row,
        ' so 5 DSMs give 8 rows.
        localrec1.Open(mysql, localcon, ADODB.CursorTypeEnum.adOpenStatic)
        myform.MSHFlexGrid1.Rows = localrec1.RecordCount + 3
        localrec1.Close()
        myform.MSHFlexGrid1.set_Cols(prjColCount)
        myform.MSHFlexGrid1.Fixedrows = 1
        ' FixedHeader is filled from index 1, so header i goes into grid column i - 1.
        For i = 1 To prjColCount
            myform.MSHFlexGrid1.Col = i - 1
            myform.MSHFlexGrid1.Row = 0
            myform.MSHFlexGrid1.Text = FixedHeader(i)
        Next i
        myform.MSHFlexGrid1.set_ColWidth(0, 1000)
        myform.MSHFlexGrid1.set_ColWidth(1, 2500)
        myform.MSHFlexGrid1.set_ColAlignment(0, 1)
        myform.MSHFlexGrid1.set_ColAlignment(1, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(0, 1)
        myform.MSHFlexGrid1.set_ColAlignmentfixed(1, 1)
        myform.Label3.Font = New Font(myform.Label3.Font.name.ToString, myform.Label3.Font.size, FontStyle.Bold)

        myform.Text = "List Of The DSM"
        myform.Label3.Text = "List Of The DSM"
        mysql = "select dsm.* from dsm order by dsmno"
        localrec.Open(mysql, localcon, ADODB.CursorTypeEnum.adOpenStatic)
        i = 1
        ' MoveFirst is only called when there are records, so an empty table skips it and the loop
        ' ends at once.
        If localrec.RecordCount > 0 Then localrec.MoveFirst()
        Dim completedpercentage
        totalrecords = localrec.RecordCount
        Do While Not localrec.EOF
            If letterformat = 0 Then
                ' AbsolutePosition is 1 on the first record, which opens the progress window.
                ' Every later record polls it for cancellation.
                completedpercentage = localrec.AbsolutePosition
                currentrecord = completedpercentage
                myrec = "List Of The DSM"
                If Val(currentrecord) = 1 Then
                    myselection = pmsSetProcess("Please Wait !!! Preparing Report.....", myrec)
                Else
                    ' A true status means the user cancelled, so the sub exits without drawing the
                    ' total, logging or showing the form.
                    If pmsProcessStatus(myselection, "") Then
                        localrec.Close()
                        localcon.Close()
                        Exit Sub
                    End If
                End If
                Label1 = "Gathering Information....."
            End If
            myform.MSHFlexGrid1.set_TextMatrix(i, 0, localrec.Fields("dsmno").Value)
            myform.MSHFlexGrid1.set_TextMatrix(i, 1, localrec.Fields("dsmname").Value)
            i = i + 1
            localrec.MoveNext()
        Loop
        ' This step skips one blank row. With 5 DSMs, i is 6 after the loop, the total goes in row
        ' 7, and i - 2 gives 5. With no DSMs, the total goes in row 2 and shows 0.
        i = i + 1
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 0
        myform.MSHFlexGrid1.cellBackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 0, "TOTAL : ")
        myform.MSHFlexGrid1.row = i
        myform.MSHFlexGrid1.col = 1
        myform.MSHFlexGrid1.cellBackcolor = Color.Yellow
        myform.MSHFlexGrid1.set_TextMatrix(i, 1, i - 2)
        ' One extra empty row is added below the total.
        myform.MSHFlexGrid1.rows = myform.MSHFlexGrid1.rows + 1
        i = i + 1
        ' The view is logged with the form title and at most the first 200 characters of the
        ' label.
        WriteUserlog(myform.Text, Mid(myform.Label3.Text, 1, 200), constring, LoginOperator)
        ' A nonzero letterformat suppresses the progress window and builds the grid on a hidden
        ' form.
        If letterformat = 0 Then
            myform.Show()
        Else
            myform.Hide()
        End If
        ' When letterformat is nonzero, myselection was never set by pmsSetProcess.
        Call pmsCloseProcess(myselection) ' Close Process Progress Bar
        localrec.Close()
        localcon.Close()
    End Sub
End Class
