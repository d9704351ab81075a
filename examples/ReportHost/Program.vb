Imports System.Reflection

''' <summary>
''' Example host: ReportHost &lt;database file&gt; &lt;report entry&gt; opens the report window and
''' calls the named entry of the report library with the host's arguments.
''' </summary>
Public Module Program
    Public Function ConnectionString(ByVal dbFile As String) As String
        Return "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & IO.Path.GetFullPath(dbFile).Replace("/", "\")
    End Function

    Public Function FindEntry(ByVal name As String) As MethodInfo
        For Each t As Type In New Type() {GetType(PmsMGTReportNet4.PmsMGTReportNet4), GetType(CallaZa.CallaZa)}
            For Each m As MethodInfo In t.GetMethods()
                ' A body may share its entry's name (CheckListMgt); the entry takes the dates fourth.
                If String.Equals(m.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso m.DeclaringType Is t AndAlso
                   m.GetParameters().Length > 4 AndAlso m.GetParameters()(3).ParameterType Is GetType(Date) Then Return m
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Calls the entry as the host does and keeps the stack it hands back.</summary>
    Public Function RunEntry(ByVal entry As MethodInfo, ByVal window As ReportWindow, ByVal constring As String) As Object
        Dim host() As Object = {window, constring, False, Nothing, Nothing, PmsMGTReportNet4.SK_ModGlobal.DispStack, PmsMGTReportNet4.SK_ModGlobal.DispRecord, "ADMIN"}
        Dim pars() As ParameterInfo = entry.GetParameters()
        Dim args(pars.Length - 1) As Object
        For i As Integer = 0 To pars.Length - 1
            If i < host.Length Then
                args(i) = host(i)
            Else
                args(i) = Type.Missing
            End If
        Next
        Dim result As Object = entry.Invoke(Activator.CreateInstance(entry.DeclaringType), args)
        If TypeOf result Is Collections.Specialized.ListDictionary Then
            PmsMGTReportNet4.SK_ModGlobal.DispStack = CType(result, Collections.Specialized.ListDictionary)("1")
        Else
            ' An entry that returns no stack takes the depth by reference, as a variable passed to it.
            PmsMGTReportNet4.SK_ModGlobal.DispStack = args(5)
        End If
        Return result
    End Function

    ''' <summary>Combo1 lists the MSRs as "name number", the first chosen, for the reports that read it.</summary>
    Public Sub FillMsrs(ByVal window As ReportWindow, ByVal constring As String)
        Dim rs As New ADODB.Recordset
        rs.Open("SELECT msrname, msrno FROM msr ORDER BY msrname", constring, ADODB.CursorTypeEnum.adOpenStatic)
        Do While Not rs.EOF
            window.Combo1.Items.Add(rs.Fields("msrname").Value & " " & rs.Fields("msrno").Value)
            rs.MoveNext()
        Loop
        If window.Combo1.Items.Count > 0 Then window.Combo1.SelectedIndex = 0
    End Sub

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: ReportHost <database file> <report entry>")
            Return 2
        End If
        Dim entry As MethodInfo = FindEntry(args(1))
        If entry Is Nothing Then
            Console.Error.WriteLine("There is no report entry named " & args(1) & ".")
            Return 1
        End If
        Application.EnableVisualStyles()
        Dim window As New ReportWindow
        Dim constring As String = ConnectionString(args(0))
        FillMsrs(window, constring)
        AddHandler window.Shown, Sub() RunEntry(entry, window, constring)
        Application.Run(window)
        Return 0
    End Function
End Module
