Namespace Cylaza.Mediware.CAS.Domain

    Public Class MRDSettingsDto
        ' How many of the newest visits the desk lists.
        Public Property MRDBlock As Integer
        Public Property DirectChartIssueOnly As Boolean
    End Class

End Namespace
