''' <summary>
''' Types of MainModule's process-wide globals; nothing fills or reads them yet.
''' </summary>
Public Class EnrollmentDefinitions
End Class

Public Class NornetroUpdateDefinitions
End Class

Public Class TouchSecureUpdateDefinitions
End Class
