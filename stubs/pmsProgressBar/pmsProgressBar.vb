' Stand-in for the maker's pmsProgressBar.exe: a window that shows a report's title and details and sets its own title to "X" when Cancel is pressed.
Imports System.Drawing
Imports System.Windows.Forms

Module pmsProgressBar

    ''' <summary>
    ''' The command line is "&gt;&gt;Title|PMS|Details" (SK_ModGlobal.pmsSetProcess). The window
    ''' runs until the report ends it (pmsCloseProcess) or Cancel is pressed.
    ''' </summary>
    Sub Main()
        Dim line As String = Command()
        Dim parts() As String = Split(Mid(line, InStr(line, ">>") + 2), "|PMS|")
        Dim window As New Form With {.Text = parts(0), .ClientSize = New Size(440, 100), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                     .StartPosition = FormStartPosition.CenterScreen, .TopMost = True, .ControlBox = False}
        Dim message As New Label With {.UseMnemonic = False, .Text = parts(0) & vbCrLf & If(parts.Length > 1, parts(1), ""), .Location = New Point(12, 10), .Size = New Size(416, 48)}
        Dim cancel As New Button With {.Text = "Cancel", .Location = New Point(353, 64), .Size = New Size(75, 26)}
        ' The report polls the main window title; "X" tells it the user cancelled. Mono reports no
        ' window titles (Process.MainWindowTitle is always "null"), so the window also ends itself:
        ' the report's next pmsProcessStatus fails once the report holds no open handle to this
        ' process, and under its On Error Resume Next the If's cancel branch runs.
        AddHandler cancel.Click, Sub()
                                     window.Text = "X"
                                     window.Close()
                                 End Sub
        window.Controls.AddRange(New Control() {message, cancel})
        Application.Run(window)
    End Sub

End Module
