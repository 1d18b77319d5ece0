Partial Friend NotInheritable Class ScanHistoryForm
    Inherits Form

End Class
