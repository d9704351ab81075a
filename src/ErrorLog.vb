''' <summary>Error log objects the reports create; none of their members is called.</summary>
Public Class clsPmsErrorLog
End Class

Public Class clsDorlelioErrorLog
End Class

Public Class SharedClass
End Class
