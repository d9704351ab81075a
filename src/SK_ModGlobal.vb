' Shared helpers for WinForms data-entry screens that work against .accdb database files through
' ADODB recordsets and OleDb commands. The helpers cover keystroke filters that blank out
' disallowed characters, Enter and Up-arrow focus moves, masked-box date and time checks, and a
' date-range dialog that fills the shared cdt1 and cdt2 from the Company table. They also launch
' and poll an external progress-bar process, insert user-log rows and compute an account balance
' from many transaction tables. The date-range, validation and older log helpers read the
' module-wide G_con, so it must be open when they run; Sk_CallDateDialog opens it itself and
' closes it again before returning. Most methods run under On Error Resume Next, so a failing
' statement is skipped and whatever has been computed so far is returned.
Imports ADODB
Imports ADODB.CursorTypeEnum
Imports ADODB.LockTypeEnum
Imports OleDb

Public Module SK_ModGlobal
    ''' <summary>
    ''' The dialog methods replace this shared instance with a new form before each ShowDialog and
    ''' dispose it afterwards, so its boxes are only read between those two points.
    ''' </summary>
    Public SK_FrmDateDialog As New SK_FrmDateDialog
    Public DataDate As Date
    ''' <summary>
    ''' VB upper bounds are inclusive, so this grid has indexes 0 to 100 by 0 to 20.
    ''' </summary>
    Public DispRecord(100, 20) As Object
    Public DispStack As Integer
    Public dclick(20) As Short
    Public newclick(40) As Short
    ''' <summary>
    ''' ReturnDate's ByRef parameters of the same names shadow these fields, so ReturnDate never
    ''' writes them.
    ''' </summary>
    Dim startmth, endmth As Date

    ' Files that import an enum's members would get Enum.Format; within the library, Format is
    ' Visual Basic's.
    Friend Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
        Return Strings.Format(Expression, Style)
    End Function

    ''' <summary>
    ''' Meant for a KeyPress handler. Any character outside the digits, the period, Backspace and
    ''' Enter is replaced with vbNullChar so the keystroke adds nothing to the text.
    ''' </summary>
    Public Function KeyValidate(ByVal Intkeyvalue As System.Windows.Forms.KeyPressEventArgs) As Integer
        On Error Resume Next
        Dim validate As String
        validate = "0123456789." + vbBack + vbCr
        ' InStr gives 0 only when the typed character is absent from the allowed set. For example,
        ' "a" gives 0 and is blanked, while "5" gives 6 and passes.
        If InStr(validate, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = vbNullChar
        End If
    End Function

    Public Function KeyValidateOtherAdj(ByVal Intkeyvalue As System.Windows.Forms.KeyPressEventArgs) As Integer
        On Error Resume Next
        Dim validate As String
        ' Same filter as KeyValidate, but it also allows the signs "-" and "+" and the lowercase
        ' letter "q".
        validate = "0123456789.-+" + vbBack + vbCr + "q"
        If InStr(validate, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = vbNullChar
        End If
    End Function

    Public Function KeyValidateCreteria(ByVal Intkeyvalue As System.Windows.Forms.KeyPressEventArgs) As Integer
        On Error Resume Next
        Dim validate As String
        ' Allows uppercase letters, digits, the period, colon and slash, plus Backspace and Enter.
        validate = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789." & ":/" + vbBack + vbCr
        If InStr(validate, Intkeyvalue.KeyChar) = 0 Then
            Intkeyvalue.KeyChar = vbNullChar
        End If
    End Function

    Public Function KeyValidateSpecialChar(ByVal Intkeyvalue As System.Windows.Forms.KeyPressEventArgs) As Integer
        On Error Resume Next
        Dim validate As String
        validate = "'"
        ' The test is inverted here: only the single quote is blanked and every other key passes
        ' through.
        If InStr(validate, Intkeyvalue.KeyChar) > 0 Then
            Intkeyvalue.KeyChar = vbNullChar
        End If
    End Function

    Public Function KeyF(ByVal K As System.Windows.Forms.KeyPressEventArgs) As Integer
        On Error Resume Next
        ' Character code 13 is Enter. Sending a Tab moves focus to the next control in tab order.
        If Asc(K.KeyChar) = 13 Then
            System.Windows.Forms.SendKeys.Send("{TAB}")
        End If
    End Function

    Public Function Keyb(ByVal K As System.Windows.Forms.KeyEventArgs) As Integer
        On Error Resume Next
        ' Takes KeyEventArgs, so it belongs in a KeyDown or KeyUp handler. Shift+Tab moves focus
        ' to the previous control.
        If K.KeyCode = Keys.Up Then
            System.Windows.Forms.SendKeys.Send("+{TAB}")
        End If
    End Function

    ''' <summary>
    ''' Completes a partly typed dd/MM/yyyy mask by taking blank or zero day, month or year parts
    ''' from today and rebuilding the text. For example, "15/  /    " becomes the 15th of the
    ''' current month and year. An empty mask is left untouched.
    ''' </summary>
    Public Function Sk_Fulldate(ByVal P_Dbox As MaskedTextBox) As Integer
        On Error Resume Next
        If Sk_IsNullMskDate(P_Dbox, 0) = False Then
            Dim sd, sm, sy As Long
            Dim odate As Date
            ' The fixed offsets 1-2, 4-5 and 7-10 follow the ##/##/#### layout. A blank part
            ' cannot convert to Long; under On Error Resume Next the assignment is skipped and the
            ' part stays 0, which the checks below then fill from today.
            sd = LTrim(RTrim(Mid(P_Dbox.Text, 1, 2)))
            sm = LTrim(RTrim(Mid(P_Dbox.Text, 4, 2)))
            sy = LTrim(RTrim(Mid(P_Dbox.Text, 7, 4)))
            ' The Mid offsets applied to CStr(ddate) line up only when the current culture writes
            ' short dates day first with two-digit day and month.
            Dim ddate As Date = Format(Date.Now, "dd/MM/yyyy")
            If Val(sd) = 0 Then
                sd = Mid(CStr(ddate), 1, 2)
            End If
            If Val(sm) = 0 Then
                sm = Mid(CStr(ddate), 4, 2)
            End If
            If Val(sy) = 0 Then
                sy = Mid(CStr(ddate), 7, 4)
            End If

            ' DateSerial rolls out-of-range parts forward. Day 31 with month 4 yields the 1st of
            ' May rather than an error.
            odate = DateSerial(sy, sm, sd)
            P_Dbox.Text = Format(odate, "dd/MM/yyyy")
        End If


    End Function

    ''' <summary>
    ''' Seeds P_MasterStr with the control's text, centres P_Frm over P_MFrm's size and shows it
    ''' modally. After the form closes, any non-blank trimmed P_MasterStr is written back into
    ''' P_Ctrl. P_MasterStr is cleared afterwards so the next call starts empty.
    ''' </summary>
    Public Function SK_MasterForm(ByVal P_Ctrl As Control, ByVal P_Frm As Form, ByVal P_MFrm As Form) As Integer
        On Error Resume Next
        P_MasterStr = P_Ctrl.Text
        If P_MFrm.Height > P_Frm.Height Then
            ' The offset uses sizes only, not P_MFrm.Top. A master 800 high and a form 300 high
            ' give Top 250. If the form is taller than the master, it aligns to the master's top
            ' instead.
            P_Frm.Top = (P_MFrm.Height - P_Frm.Height) / 2
        Else
            P_Frm.Top = P_MFrm.Top
        End If
        If P_MFrm.Width > P_Frm.Width Then
            P_Frm.Left = (P_MFrm.Width - P_Frm.Width) / 2
        Else
            P_Frm.Left = P_MFrm.Left
        End If
        ' Blocks until the form closes, so the write-back below sees whatever P_MasterStr the form
        ' left behind.
        P_Frm.ShowDialog()
        If LTrim(RTrim(P_MasterStr)) <> "" Then
            P_Ctrl.Text = LTrim(RTrim(P_MasterStr))
        End If
        P_MasterStr = ""
        P_Ctrl.Focus()

    End Function

    ''' <summary>
    ''' Returns the text after the last space by scanning from the end. "AB CD EF" gives "EF". Text
    ''' with no space gives "" because the loop never assigns a result.
    ''' </summary>
    Public Function RCutting(ByVal P_Tx As String) As String
        On Error Resume Next
        RCutting = ""
        Dim slen, i As Integer
        Dim P_Str, Mchar As String
        P_Str = P_Tx
        slen = Len(P_Str)
        For i = slen To 1 Step -1
            Mchar = Mid(P_Str, i, 1)
            If Mchar = " " Then
                ' With slen 8 and the last space at i = 6, Right takes 8 - 6 = 2 characters.
                RCutting = Right(P_Str, slen - i)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the text before the last space. "AB CD EF" gives "AB CD", and "AB " gives "AB". Text
    ''' with no space gives "".
    ''' </summary>
    Public Function LCutting(ByVal P_Tx As String) As String
        On Error Resume Next
        LCutting = ""
        Dim slen, i As Integer
        Dim P_Str, Mchar As String
        P_Str = P_Tx
        slen = Len(P_Str)
        For i = slen To 1 Step -1
            Mchar = Mid(P_Str, i, 1)
            If Mchar = " " Then
                LCutting = Left(P_Str, i - 1)
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Reports whether the mask holds nothing but prompts and literals. It captures what an empty
    ''' mask looks like and compares that with the saved text, which it first puts back. P_Type 1
    ''' uses the time mask and any other value uses the date mask. Either way, the control keeps
    ''' that mask afterwards, replacing whatever mask it had.
    ''' </summary>
    Public Function Sk_IsNullMskDate(ByVal P_Msk As MaskedTextBox, Optional ByVal P_Type As Long = 0) As Boolean
        On Error Resume Next
        Dim strtext, mstype As Object
        Sk_IsNullMskDate = False
        If P_Type = 1 Then
            strtext = P_Msk.Text
            ' Clearing the mask first lets the empty text go in unmasked. Re-applying the mask
            ' then yields the blank pattern's text for the comparison.
            P_Msk.Mask = ""
            P_Msk.Text = ""
            P_Msk.Mask = "##:## >??"
            mstype = P_Msk.Text
            P_Msk.Text = strtext
            If strtext = mstype Then
                Sk_IsNullMskDate = True
            End If
        Else
            strtext = P_Msk.Text
            P_Msk.Mask = ""
            P_Msk.Text = ""
            P_Msk.Mask = "##/##/####"
            mstype = P_Msk.Text
            P_Msk.Text = strtext
            If strtext = mstype Then
                Sk_IsNullMskDate = True
            End If
        End If
    End Function

    ''' <summary>
    ''' A blank mask counts as valid. A non-blank one must pass IsDate. With P_Type 1 the date must
    ''' also lie between the Company YearFrom and Yearto, and this check overwrites the shared cdt1
    ''' and cdt2 with those bounds.
    ''' </summary>
    Public Function Sk_MskDateValidate(ByVal P_Msk As MaskedTextBox, Optional ByVal P_Type As Long = 0) As Boolean
        On Error Resume Next
        Sk_MskDateValidate = True
        If Sk_IsNullMskDate(P_Msk) = False Then
            If IsDate(P_Msk.Text) = False Then
                MsgBox("Not A Valid Date ???", vbInformation)
                Sk_MskDateValidate = False
            Else
                If P_Type = 1 Then
                    Dim newrs As New Recordset
                    ' Uses the shared G_con, which must already be open. Only the first Company
                    ' row is read.
                    newrs.Open("Select * From Company", G_con, adOpenStatic)
                    Dim nresult
                    nresult = newrs.RecordCount
                    If nresult > 0 Then
                        cdt1 = Format(newrs.Fields!YearFrom.Value, "dd/MM/yyyy")
                        cdt2 = Format(newrs.Fields!Yearto.Value, "dd/MM/yyyy")
                        If CDate(P_Msk.Text) < cdt1 Or CDate(P_Msk.Text) > cdt2 Then
                            MsgBox("                  PLEASE !!!" & Chr(13) & "Date In Range of Financial Year.", vbOKOnly)
                            Sk_MskDateValidate = False
                        End If
                    End If
                    newrs.Close()
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same blank-or-IsDate rule as the date check, but it uses the ##:## &gt;?? time mask. It has
    ''' no range test.
    ''' </summary>
    Public Function Sk_MskTimeValidate(ByVal P_Msk As MaskedTextBox) As Boolean
        On Error Resume Next
        Sk_MskTimeValidate = True
        If Sk_IsNullMskDate(P_Msk, 1) = False Then
            If IsDate(P_Msk.Text) = False Then
                MsgBox("Not A Valid Time ???", vbInformation)
                Sk_MskTimeValidate = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Shows a fresh date dialog on the already-open G_con. cdt1 and cdt2 are set from the two
    ''' boxes with time of day stripped, and a box that is not a date falls back to the Company year
    ''' bounds. The form is disposed at the end.
    ''' </summary>
    Public Sub Sk_CallDateDialog_g28042018()
        On Error Resume Next
        SK_FrmDateDialog = New SK_FrmDateDialog
        Call SK_FrmDateDialog.ShowDialog()
        Dim rs As New Recordset
        rs.Open("Select * From Company", G_con, adOpenDynamic)
        If IsDate(SK_FrmDateDialog.MaskedTextBox1.Text) Then
            If SK_FrmDateDialog.MaskedTextBox1.Text.Trim = "/  /" Then
                cdt1 = Format(rs.Fields!YearFrom.Value, "dd/MM/yyyy")
            Else
                cdt1 = CDate(SK_FrmDateDialog.MaskedTextBox1.Text).Date
            End If
        Else
            ' A blank or unparsable box takes the financial year start from the first Company row.
            cdt1 = Format(rs.Fields!YearFrom.Value, "dd/MM/yyyy")
        End If
        If IsDate(SK_FrmDateDialog.MaskedTextBox2.Text) Then
            If SK_FrmDateDialog.MaskedTextBox2.Text.Trim = "/  /" Then
                cdt2 = Format(rs.Fields!YearTo.Value, "dd/MM/yyyy")
            Else
                cdt2 = CDate(SK_FrmDateDialog.MaskedTextBox2.Text).Date
            End If
        Else
            cdt2 = Format(rs.Fields!YearTo.Value, "dd/MM/yyyy")
        End If
        rs.Close()
        SK_FrmDateDialog.Dispose()
    End Sub


    ''' <summary>
    ''' Reopens G_con on constr, passes CheckFinYear to the dialog and fills cdt1 and cdt2 from its
    ''' boxes, falling back to the Company year bounds. G_con is closed before returning, so later
    ''' users of G_con must reopen it. It returns 5 when the dialog's AccessibleDescription is "1",
    ''' otherwise Nothing.
    ''' </summary>
    Public Function Sk_CallDateDialog(ByVal constr As String, ByVal Optional CheckFinYear As Integer = 0)

        ' State 1 is the ADO open state. Closing first keeps an earlier connection from staying
        ' open once the variable is replaced. This method has no error trap, so a failed Open
        ' reaches the caller.
        If G_con IsNot Nothing AndAlso G_con.State = 1 Then
            G_con.Close()
        End If
        G_con = New Connection
        G_con.ConnectionString = constr
        G_con.Open()

        SK_FrmDateDialog = New SK_FrmDateDialog
        SK_FrmDateDialog.CheckFinYearjk = CheckFinYear
        Call SK_FrmDateDialog.ShowDialog()
        Dim rs As New Recordset
        ' Only the first row's yearfrom and yearto serve as fallbacks.
        rs.Open("Select yearfrom, yearto From Company", G_con, adOpenStatic)
        If IsDate(SK_FrmDateDialog.MaskedTextBox1.Text) Then
            If SK_FrmDateDialog.MaskedTextBox1.Text.Trim = "/  /" Then
                cdt1 = Format(rs.Fields!YearFrom.Value, "dd/MM/yyyy")
            Else
                cdt1 = CDate(SK_FrmDateDialog.MaskedTextBox1.Text)
            End If
        Else
            cdt1 = Format(rs.Fields!YearFrom.Value, "dd/MM/yyyy")
        End If
        If IsDate(SK_FrmDateDialog.MaskedTextBox2.Text) Then
            If SK_FrmDateDialog.MaskedTextBox2.Text.Trim = "/  /" Then
                cdt2 = Format(rs.Fields!YearTo.Value, "dd/MM/yyyy")
            Else
                cdt2 = CDate(SK_FrmDateDialog.MaskedTextBox2.Text)
            End If
        Else
            cdt2 = Format(rs.Fields!YearTo.Value, "dd/MM/yyyy")
        End If
        rs.Close()
        G_con.Close()

        ' Both exits dispose the form, and the early one does so before returning 5.
        If Not SK_FrmDateDialog.AccessibleDescription Is Nothing Then
            If SK_FrmDateDialog.AccessibleDescription = "1" Then
                SK_FrmDateDialog.Dispose()
                Return 5
            End If
        End If

        SK_FrmDateDialog.Dispose()
    End Function
    Public asCloseProgressBar As Boolean = False
    ''' <summary>
    ''' Starts pmsProgressBar.exe from the application folder with a hidden window style. The
    ''' command line is built from Title and Details around the "|PMS|" separator. Shell with Wait
    ''' False returns at once with the new process ID, which callers pass to pmsProcessStatus and
    ''' pmsCloseProcess.
    ''' </summary>
    Function pmsSetProcess(ByVal Title As String, ByVal Details As String) As Integer
        Dim pkid As String = ""
        pkid = Application.StartupPath + "\pmsProgressBar.exe" & " >>" & Title & "|PMS|" & Details
        Dim ppidd As Integer = Shell(pkid, AppWinStyle.Hide, False)

        Return ppidd
    End Function

    Sub pmsCloseProcess(ByVal procId As Integer)
        Dim ps As New Process()
        ' GetProcessById throws ArgumentException when no process has that ID, and nothing here
        ' catches it.
        ps = Process.GetProcessById(procId)
        ps.Kill()
    End Sub

    Function pmsProcessStatus(ByVal procId As Integer, ByVal Optional Details As String = "") As Boolean
        Dim ps As New Process()
        ' Looking up an ID whose process is no longer running throws ArgumentException, which
        ' propagates to the caller.
        ps = Process.GetProcessById(procId)
        ' A progress window the user has closed counts as cancelled.
        If ps.HasExited Then Return True
        ' Ends the helper and returns True when its main window title is "X". Any other title
        ' leaves it running.
        If ps.MainWindowTitle = "X" Then
            ps.Kill()
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' Appends one USERLOG row to a separate database whose path is derived from constr. It returns
    ''' the affected row count, normally 1, or 0 on any exception. A blank LoginOperator is stored
    ''' as "NA".
    ''' </summary>
    Public Function WriteUserlog(ByVal StrRectype As Object, ByVal StrRecno As Object, Optional ByVal constr As String = "", ByVal Optional LoginOperator As String = "")
        Dim conn As New OleDbConnection, comm As New OleDbCommand
        Try
            Dim rtnVal As Integer
            Dim cname As String = My.Computer.Name
            Dim stQuery As String
            ' The whole string is lowercased so that the ".accdb" split and the Replace below
            ' match whatever case the caller used.
            Dim strCon As String = constr.ToLower
            Dim rblt() As String = Split(strCon, ".accdb")
            ' Takes the file name between the last backslash and ".accdb". For example,
            ' "...\pmsabc.accdb" gives "pmsabc". With no backslash, LastIndexOf returns -1, the
            ' whole prefix is taken, and the Replace below then finds nothing, leaving strCon
            ' unchanged.
            Dim abnn As String = rblt(0).Substring(rblt(0).LastIndexOf("\") + 1)
            ' Every "pms" in the name is removed, not just a leading one, so "pmsabc" becomes
            ' "pmsurabc.accdb".
            Dim compname As String = "pmsur" & abnn.Replace("pms", "").ToString & ".accdb"
            strCon = strCon.Replace("\" & abnn & ".accdb", "\" & compname)
            conn.ConnectionString = strCon
            conn.Open()

            Dim valuetext As String = ""
            If LoginOperator.Trim = "" Then LoginOperator = "NA"
            ' The date and time are written into the SQL as #-delimited literals in month-first
            ' order. The other five values go in as ? placeholders.
            stQuery = "INSERT INTO USERLOG(Username , Udate , Utime , Rtype , Recno, Cname,ValueText)VALUES(" & "?" _
            & ",#" & Format(Date.Now, "MM/dd/yyyy") & _
            "#,#" & Format(Date.Now, "hh:mm:ss tt") & _
            "#,?,?,?,?)"
            rtnVal = 0
            comm = New OleDbCommand(stQuery, conn)
            ' OleDb binds ? placeholders by position and ignores these names, so the order of
            ' these five additions must match the column order in the INSERT.
            comm.Parameters.AddWithValue("@Username", LoginOperator)
            comm.Parameters.AddWithValue("@Rtype", Convert.ToString(StrRectype))
            comm.Parameters.AddWithValue("@Recno", Convert.ToString(StrRecno))
            comm.Parameters.AddWithValue("@Cname", cname)
            comm.Parameters.AddWithValue("@ValueText", valuetext)
            rtnVal = comm.ExecuteNonQuery()
            comm.Dispose()
            conn.Close()
            Return rtnVal
        Catch ex As Exception
            ' The command is always disposed, but the connection is closed only if Open had
            ' succeeded.
            comm.Dispose()
            If conn.State = ConnectionState.Open Then conn.Close()
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Appends a row through an ADO recordset on the shared G_con, using the global LoginOperator.
    ''' The date is stored as dd/MM/yyyy text. Every error is skipped, so a failure simply writes
    ''' nothing.
    ''' </summary>
    Public Function WriteUserlog_g18092019(ByVal StrRectype, ByVal StrRecno)
        On Error Resume Next
        Dim ars As New Recordset
        ars.Open("Select Username , Udate , Utime , Rtype , Recno From Userlog", G_con, adOpenStatic, adLockPessimistic)
        ars.AddNew()
        ars.Fields(0).Value = LoginOperator
        ars.Fields(1).Value = Format(Now, "dd/MM/yyyy")
        ars.Fields(2).Value = Format(Now, "hh:mm:ss tt")
        ars.Fields(3).Value = StrRectype
        ars.Fields(4).Value = StrRecno
        ars.Update()
        ars.Close()
    End Function

    Public Function DecimalUpto24Num(ByVal obj As Double) As String
        ' Keeps at least two and at most seven decimals: 3.5 gives "3.50", 0.1 gives "0.10" and
        ' 1.123456789 gives "1.1234568".
        Return Format(obj, "#######0.00#####")
    End Function

    ''' <summary>
    ''' Writes the first and last day of mth's month into the ByRef startmth and endmth. Nothing is
    ''' returned. Month() is always 1 to 12, so one case always sets todmonth.
    ''' </summary>
    Public Function ReturnDate(mth As DateTime, Optional ByRef startmth As Date = #12:00:00 AM#, Optional ByRef endmth As Date = #12:00:00 AM#)
        On Error Resume Next
        Dim fodmonth, todmonth, ryear
        fodmonth = Month(mth)
        ryear = Year(mth)
        Select Case fodmonth
            Case 1
                todmonth = 31
            Case 2
                ' Leap rule: divisible by 4 but not by 100, or divisible by 400. So 1900 gives 28
                ' days and 2000 gives 29.
                If (((ryear Mod 100) <> 0) And ((ryear Mod 4) = 0)) Or ((ryear Mod 400) = 0) Then
                    todmonth = 29
                Else
                    todmonth = 28
                End If
            Case 3
                todmonth = 31
            Case 4
                todmonth = 30
            Case 5
                todmonth = 31
            Case 6
                todmonth = 30
            Case 7
                todmonth = 31
            Case 8
                todmonth = 31
            Case 9
                todmonth = 30
            Case 10
                todmonth = 31
            Case 11
                todmonth = 30
            Case 12
                todmonth = 31
        End Select
        startmth = New Date(CInt(ryear), CInt(fodmonth), 1)
        endmth = New Date(CInt(ryear), CInt(fodmonth), CInt(todmonth))
    End Function
    ''' <summary>
    ''' Returns a party's balance as of the day before cdtt. It starts from the opening debit minus
    ''' credit and adds in-period debits, then subtracts in-period credits, over the range from the
    ''' Company yearfrom to cdtt minus one day. Every query runs on Con1, which must be open. An
    ''' unknown pcode returns 0.0.
    ''' </summary>
    Public Function ReturnBalance(acc As Int32, cdtt As Date, Optional Con1 As Connection = Nothing, Optional ByVal constring As String = "")

        ' A query that fails leaves its total at zero and execution continues, so the result still
        ' comes back with that part missing.
        On Error Resume Next
        Dim e = 0.0
        Dim g, h As Object
        g = 0
        h = 0
        Dim ss1, ss2, sc1, sc2 As Object
        sc1 = 0.0
        sc2 = 0.0
        Dim purtot, adjamt, st1, st2 As Double
        Dim rstotal As New Recordset
        ' acc is an Int32, so only a number is concatenated into the SQL.
        Dim st As String = "select * from party where pcode =" & acc & ""
        rstotal.Open(st, Con1, adOpenStatic)
        If rstotal.RecordCount = 0 Then
            rstotal.Close()
            Return e
        End If
        Dim actp As Object = rstotal.Fields("accounttype").Value
        ' BETWEEN is inclusive, so ending at cdtt minus one day excludes cdtt itself. A cdtt on
        ' the 10th sums through the 9th.
        Dim cdt11 As Date = DateAdd("d", -1, cdtt)
        Dim rsyr As New Recordset
        st = "SELECT yearfrom, yearto,prefix From company"
        rsyr.Open(st, Con1, adOpenStatic)
        ' Only the first Company row's yearfrom is used as the period start.
        Dim cdt22 As Date = rsyr.Fields("yearfrom").Value
        rsyr.Close()
        Dim opbal As Double = rstotal.Fields("dropening").Value - rstotal.Fields("cropening").Value
        ' Dates are formatted month first for the #-delimited literals in the queries below.
        Dim stcdt As String = Format(cdt22, "MM/dd/yyyy")
        Dim endcdt As String = Format(cdt11, "MM/dd/yyyy")

        If acc = 4 Then 'Fixed Assets
            Dim rsfaopen As New Recordset
            ' The opening stock value is sum((quantity + free quantity) × purchase rate) over all
            ' prodstockopening rows, rounded to two decimals, and it is added to the opening
            ' balance.
            st = "select sum((quantity+quantityfree) *purchaserate) as ss2 from prodstockopening "
            rsfaopen.Open(st, Con1, adOpenStatic)
            If IsNumeric(rsfaopen.Fields("ss2").Value) Then
                opbal += Format(rsfaopen.Fields("ss2").Value, "#########0.00")
            End If
            rsfaopen.Close()
        End If

        ' When the year starts on or after cdtt, no dates can fall in the period, so only the
        ' opening balance is returned.
        If cdt22 >= cdtt Then
            sc1 = opbal
            rstotal.Close()
            Return sc1
        End If

        If (rstotal.Fields("accounttype").Value = 1 Or rstotal.Fields("accounttype").Value = 2) Then 'customer/Supplier

            Dim rsy2, rsy3 As String
            ' UNION ALL returns one sum per table. Plain UNION would merge equal totals: two
            ' tables each summing 500 would count only once.
            st = "select sum(sale.gross) as billtot from sale where invdate between # " & stcdt & "# and # " & endcdt & "#  and pcode = " & LTrim(Str(acc))
            rsy2 = "select sum(transferout.gross) as billtot from transferout where invdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
            rsy3 = "select sum(debit.gross) as billtot from debit where creditdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
            st = st & " UNION all " & rsy2 & " UNION all " & rsy3

            Dim rsy As New Recordset
            rsy.Open(st, Con1, adOpenStatic)
            If rsy.RecordCount > 0 Then rsy.MoveFirst()
            While Not rsy.EOF
                ' SUM over no matching rows yields Null, which is treated as 0.
                If IsDBNull(rsy.Fields("billtot").Value) = True Then
                    sc2 += 0
                Else
                    sc2 += Format(rsy.Fields("billtot").Value, "#########0.00")
                End If
                rsy.MoveNext()
            End While
            rsy.Close()

            Dim rsp1 As Recordset
            Dim rsp2, rsp3 As String
            ' Purchases, transfers in and posted credits for this party are summed into purtot,
            ' which the final formula subtracts.
            st = "select sum(purchase.invamt) as purtot from purchase where sdate between # " & stcdt & "# and # " & endcdt & "# and pcode = " & LTrim(Str(acc))
            rsp2 = "select sum(transferin.invamt) as purtot from transferin where sdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true and pcode = " & LTrim(Str(acc))
            rsp3 = "select sum(credit.gross) as purtot from credit where creditdate between # " & stcdt & "# and # " & endcdt & "# and pcode = " & LTrim(Str(acc)) & " and postinginaccount = true"
            st = st & " UNION all " & rsp2 & " UNION all " & rsp3
            rsp1 = New Recordset
            rsp1.Open(st, Con1, adOpenStatic)
            If rsp1.RecordCount > 0 Then rsp1.MoveFirst()
            While Not rsp1.EOF
                If IsDBNull(rsp1.Fields("purtot").Value) = True Then
                    purtot += 0
                Else
                    purtot += Format(rsp1.Fields("purtot").Value, "#########0.00")
                End If
                rsp1.MoveNext()
            End While
            rsp1.Close()
        End If
        'duty & taxes
        Dim pt2, sal As Object
        sal = 0.0
        ss1 = 0.0
        ss2 = 0.0


        ' These account-code branches have no pcode filter, so they total the whole period across
        ' all parties.
        If acc = 2 Then 'duty & taxes
            Dim prppu As New Recordset
            st = "select sum(purchase.total+purchase.exciseamt+purchase.kotamt-purchase.proddis) as puractot from purchase where sdate between # " & stcdt & "# and # " & endcdt & "#"
            prppu.Open(st, Con1, adOpenStatic)
            If IsDBNull(prppu.Fields("puractot").Value) Then
            Else
                ss1 = Format(prppu.Fields("puractot").Value, "#########0.00")
            End If
            prppu.Close()
            Dim rsptre1 As New Recordset
            st = "select sum(transferin.total+transferin.exciseamt+transferin.kotamt-transferin.proddis) as puractot from transferin where sdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true "
            rsptre1.Open(st, Con1, adOpenStatic)
            If IsDBNull(rsptre1.Fields("puractot").Value) = True Then
            Else
                ss2 = Format(rsptre1.Fields("puractot").Value, "#########0.00")
            End If
            rsptre1.Close()
        Else
            ' Net posted debits plus the size of the period's purchase otheradj sum go into
            ' adjamt, which is subtracted at the end.
            If acc = 6 Then
                Dim rsfct1 As New Recordset
                st = "select sum(debit.amount-debit.lessdiscount) as puractot from debit where creditdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true "
                rsfct1.Open(st, Con1, adOpenStatic)
                If IsDBNull(rsfct1.Fields("puractot").Value) Then
                Else
                    adjamt = Format(rsfct1.Fields("puractot").Value, "#########0.00")
                End If
                rsfct1.Close()
                rsfct1 = Nothing
                Dim fsct As New Recordset
                st = "select sum(purchase.otheradj) as puractot from purchase where sdate between # " & stcdt & "# and # " & endcdt & "# "
                fsct.Open(st, Con1, adOpenStatic)
                If IsDBNull(fsct.Fields("puractot").Value) = True Then
                Else
                    ' A negative total is flipped, so -40 adds 40. Either sign ends up increasing
                    ' adjamt.
                    If fsct.Fields("puractot").Value > 0 Then
                        adjamt += Format(fsct.Fields("puractot").Value, "#########0.00")
                    Else
                        adjamt += Format(fsct.Fields("puractot").Value * -1, "#########0.00")
                    End If
                End If
                fsct.Close()
            Else
                ' Net posted credits go into st2, which the final formula adds.
                If acc = 7 Then
                    Dim rssac1 As New Recordset
                    st = "select sum(credit.amount - credit.lessdiscount) as saleactot from credit where creditdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true"
                    rssac1.Open(st, Con1, adOpenStatic)
                    If IsDBNull(rssac1.Fields("saleactot").Value) Then
                    Else
                        st2 = Format(rssac1.Fields("saleactot").Value, "#########0.00")
                    End If
                    rssac1.Close()
                Else
                    ' Net sales go into sal and net posted transfers out go into st1, and both are
                    ' subtracted.
                    If acc = 3 Then
                        Dim rssalac As New Recordset
                        st = "select sum(sale.total-sale.prodwisediscount) as saleactot from sale where invdate between # " & stcdt & "# and # " & endcdt & "#"
                        rssalac.Open(st, Con1, adOpenStatic)
                        If IsDBNull(rssalac.Fields("saleactot").Value) Then
                        Else
                            sal = Format(rssalac.Fields("saleactot").Value, "#########0.00")
                        End If
                        rssalac.Close()
                        Dim rstra As New Recordset
                        st = "select sum(transferout.total-prodwisediscount) as saleactot from transferout where invdate between # " & stcdt & "# and # " & endcdt & "# and postinginaccount = true "
                        rstra.Open(st, Con1, adOpenStatic)
                        If IsDBNull(rstra.Fields("saleactot").Value) = True Then
                        Else
                            st1 = Format(rstra.Fields("saleactot").Value, "#########0.00")
                        End If
                        rstra.Close()
                    End If
                End If
            End If
        End If
        'Receipt/Payment

        st = "select sum(moneydetail.cramount) as mf1 from moneydetail left join [money] on moneydetail.mno = [money].mno where ([money].mdate between # " & stcdt & "# and # " & endcdt & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        ' Credit amounts from the five ledger detail tables are combined with UNION ALL and summed
        ' into h, which is subtracted. footerdetail carries its own mdate, so it needs no join.
        Dim rsvocd As String = "select sum(voucherdetail.cramount) as mf1 from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between # " & stcdt & "# and # " & endcdt & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        Dim rsjod As String = "select sum(journaldetail.cramount) as mf1 from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between # " & stcdt & "# and # " & endcdt & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        Dim rsfootc As String = "select sum(footerdetail.cramount) as mf1 from footerdetail where (mdate between # " & stcdt & "# and # " & endcdt & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        Dim rsjosd As String = "select sum(mjournaldetail.cramount) as mf1 from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between # " & stcdt & "# and # " & endcdt & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        st = st & " UNION all " & rsvocd & " UNION all " & rsjod & " UNION all " & rsfootc & " UNION all " & rsjosd
        Dim rscrd As New Recordset
        rscrd.Open(st, Con1, adOpenStatic)
        If rscrd.RecordCount > 0 Then rscrd.MoveFirst()
        While Not rscrd.EOF
            If IsDBNull(rscrd.Fields("mf1").Value) = True Then
                h += 0
            Else
                h += Format(rscrd.Fields("mf1").Value, "#########0.00")
            End If
            rscrd.MoveNext()
        End While
        rscrd.Close()
        ' The matching debit amounts are summed into g, which is added.
        st = "select sum(moneydetail.dramount) as mt from moneydetail left join [money] on moneydetail.mno = [money].mno  where ([money].mdate between # " & stcdt & "# and # " & endcdt & "#) and moneydetail.pcode = " & LTrim(Str(acc))
        rsvocd = "select sum(voucherdetail.dramount) as mt from voucherdetail left join voucher on voucherdetail.mno = voucher.mno where (voucher.mdate between # " & stcdt & "# and # " & endcdt & "#) and voucherdetail.pcode = " & LTrim(Str(acc))
        rsjod = "select sum(journaldetail.dramount) as mt from journaldetail left join journal on journaldetail.mno = journal.mno where (journal.mdate between # " & stcdt & "# and # " & endcdt & "#) and journaldetail.pcode = " & LTrim(Str(acc))
        rsfootc = "select sum(footerdetail.dramount) as mt from footerdetail where (mdate between # " & stcdt & "# and # " & endcdt & "#) and footerdetail.pcode = " & LTrim(Str(acc))
        rsjosd = "select sum(mjournaldetail.dramount) as mt from mjournaldetail left join mjournal on mjournaldetail.mno = mjournal.mno where (mjournal.mdate between # " & stcdt & "# and # " & endcdt & "#) and mjournaldetail.pcode = " & LTrim(Str(acc))
        st = st & " UNION all " & rsvocd & " UNION all " & rsjod & " UNION all " & rsfootc & " UNION all " & rsjosd
        Dim rsdrs As New Recordset
        rsdrs.Open(st, Con1, adOpenStatic)
        If rsdrs.RecordCount > 0 Then rsdrs.MoveFirst()
        While Not rsdrs.EOF
            If IsDBNull(rsdrs.Fields("mt").Value) = True Then
                g += 0
            Else
                g += Format(rsdrs.Fields("mt").Value, "##########0.00")
            End If
            rsdrs.MoveNext()
        End While
        rsdrs.Close()

        ' Debit-side totals plus the opening balance, minus credit-side totals. Val turns each
        ' formatted string or Nothing into a number, with Nothing giving 0. For example, an
        ' opening of 1000, party sales of 500 and ledger credits of 300 give 1200.
        sc1 = Val(g) + Val(sc2) + Val(ss1) + Val(ss2) + Val(st2) + Val(opbal) _
       - (Val(h) + Val(purtot) + Val(st1) + Val(sal) + Val(pt2) + Val(adjamt))
        rstotal.Close()

        Return sc1

    End Function
End Module
