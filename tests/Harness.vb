Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs report entries as the example host does: a database made from the schema, the host's
''' report window, and the dialogs answered in turn while the entry waits on them.
''' </summary>
Public Module Harness
    ''' <summary>The text of every other modal window (message boxes) the last run showed.</summary>
    Public Messages As New List(Of String)
    ''' <summary>What the last entry returned: the stack, or Nothing.</summary>
    Public LastResult As Object
    Private lastWindow As ReportWindow

    ''' <summary>A new company database (schema.sql) with its user-log database beside it.</summary>
    Public Function NewDb() As String
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "pmstest" & Guid.NewGuid().ToString("N").Substring(0, 8))
        IO.Directory.CreateDirectory(dir)
        Script(IO.Path.Combine(dir, "pmsdemo.accdb"), "schema.sql")
        Script(IO.Path.Combine(dir, "pmsurdemo.accdb"), "userlog.sql")
        Return Program.ConnectionString(IO.Path.Combine(dir, "pmsdemo.accdb"))
    End Function

    Private Sub Script(ByVal file As String, ByVal sqlFile As String)
        Using con As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & file)
            con.Open()
            Using cmd As New Mono.Data.Sqlite.SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sqlFile)), con)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Runs Access SQL on the database, as the user log is written.</summary>
    Public Sub Exec(ByVal constring As String, ByVal ParamArray sql() As String)
        Dim con As New OleDb.OleDbConnection
        con.ConnectionString = constring
        con.Open()
        For Each s As String In sql
            Dim cmd As New OleDb.OleDbCommand(s, con)
            cmd.ExecuteNonQuery()
        Next
        con.Close()
    End Sub

    ''' <summary>The date dialog's answer: the two dates typed, then OK.</summary>
    Public Function Dates(ByVal fromDate As String, ByVal toDate As String) As Action(Of Form)
        Return Sub(f As Form)
                   Dim d As Object = f
                   d.MaskedTextBox1.Text = fromDate
                   d.MaskedTextBox2.Text = toDate
                   d.cmdOk.PerformClick()
               End Sub
    End Function

    ''' <summary>
    ''' The selection dialog's answer: each pick "g:text" ticks the rows of grid g that show text
    ''' in some column ("g:*" ticks them all); "text=…" types into Text1, "check1" ticks Check1.
    ''' Then OK.
    ''' </summary>
    Public Function Pick(ByVal ParamArray picks() As String) As Action(Of Form)
        Return Sub(f As Form)
                   Dim d As Object = f
                   For Each p As String In picks
                       If p.StartsWith("text=") Then
                           d.Text1.Text = p.Substring(5)
                       ElseIf p = "check1" Then
                           d.Check1.Checked = True
                       Else
                           Dim g As Object = CallByName(d, "MSHFlexGrid" & p.Substring(0, 1), CallType.Get)
                           Dim want As String = p.Substring(2)
                           For r As Integer = 1 To g.Rows - 1
                               For c As Integer = 2 To g.Cols - 1
                                   If want = "*" OrElse String.Equals(Trim(g.TextMatrix(r, c)), want, StringComparison.OrdinalIgnoreCase) Then
                                       g.TextMatrix(r, 1) = "1"
                                       Exit For
                                   End If
                               Next
                           Next
                       End If
                   Next
                   d.cmdOk.PerformClick()
               End Sub
    End Function

    ''' <summary>Cancel in either dialog.</summary>
    Public Function Cancel() As Action(Of Form)
        Return Sub(f As Form) CObj(f).cmdCancel.PerformClick()
    End Function

    ''' <summary>
    ''' Opens the host's report window and calls the entry as the host does, answering its
    ''' dialogs in order.
    ''' </summary>
    Public Function Run(ByVal entryName As String, ByVal constring As String, ByVal ParamArray answers() As Action(Of Form)) As ReportWindow
        Dim entry As MethodInfo = Program.FindEntry(entryName)
        Assert.NotNull(entry)
        If lastWindow IsNot Nothing Then lastWindow.Dispose()
        Dim window As New ReportWindow
        lastWindow = window
        Program.FillMsrs(window, constring)
        window.Show()
        ' Each run is a host just started: its back-navigation stack is empty.
        PmsMGTReportNet4.SK_ModGlobal.DispStack = 0
        Answering(Sub() LastResult = Program.RunEntry(entry, window, constring), answers)
        Return window
    End Function

    ''' <summary>
    ''' Does the work while answering the project's dialogs and InputBoxes it shows, in order; any other modal
    ''' window (a message box) is noted in Messages and closed.
    ''' </summary>
    Public Sub Answering(ByVal work As Action, ByVal ParamArray answers() As Action(Of Form))
        Messages.Clear()
        Dim seen As New HashSet(Of Form)
        Dim hidden As EventHandler = Sub(sender, e) If Not CType(sender, Form).Visible Then seen.Remove(CType(sender, Form))
        Dim nextAnswer As Integer = 0
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                    If Not f.Modal OrElse Not f.Visible OrElse seen.Contains(f) Then Continue For
                    ' A dialog shown again (the same form) is a new question once it has been hidden.
                    seen.Add(f)
                    RemoveHandler f.VisibleChanged, hidden
                    AddHandler f.VisibleChanged, hidden
                    Try
                        If nextAnswer < answers.Length AndAlso (f.GetType().Name.StartsWith("SK_Frm", StringComparison.OrdinalIgnoreCase) OrElse f.GetType() Is GetType(Form)) Then
                            nextAnswer += 1
                            answers(nextAnswer - 1)(f)
                            Continue For
                        End If
                    Catch ex As Exception
                        Messages.Add("answer failed: " & ex.Message)
                    End Try
                    Messages.Add(f.Text & " " & String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text)))
                    f.Close()
                Next
            End Sub
        timer.Start()
        Try
            work()
        Finally
            timer.Stop()
        End Try
    End Sub

    ''' <summary>The grid's text, a line a row and cells split by "|", for assertions and messages.</summary>
    Public Function GridText(ByVal window As ReportWindow) As String
        Dim g As Object = window.MSHFlexGrid1
        Dim sb As New Text.StringBuilder
        For r As Integer = 0 To g.Rows - 1
            For c As Integer = 0 To g.Cols - 1
                sb.Append(Trim(g.TextMatrix(r, c))).Append("|")
            Next
            sb.AppendLine()
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The cells of the first grid row that shows text in some column.</summary>
    Public Function RowOf(ByVal window As ReportWindow, ByVal text As String) As String()
        Dim g As Object = window.MSHFlexGrid1
        For r As Integer = 0 To g.Rows - 1
            Dim cells(g.Cols - 1) As String
            For c As Integer = 0 To g.Cols - 1
                cells(c) = Trim(g.TextMatrix(r, c))
            Next
            If cells.Contains(text) Then Return cells
        Next
        Throw New Xunit.Sdk.XunitException("no row shows " & text & vbLf & GridText(window))
    End Function
End Module
