Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ' Both members run a WHERE fragment that the page builds.
    Public Class MRDChartIssueBLL

        ''' <summary>
        ''' The flag picks which description column is returned second. sWhere is appended after
        ''' WHERE verbatim, so it must be a complete condition with its own quoting.
        ''' </summary>
        Public Function GetOutlet(ByVal sWhere As String, ByVal bDirectChartIssueOnly As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE, " & If(bDirectChartIssueOnly, "OUC_DIRECTCHARTISSUEDesc", "OUC_DESC") & " FROM OUTLET WHERE " & sWhere)
        End Function

        Public Function GetMRDStaff(ByVal sWhere As String) As DataTable
            ' sWhere sits between WHERE and ORDER BY as given, so an empty one leaves the SQL
            ' without a condition.
            Return DataAccess.GetDataTable("SELECT USC_REALNAME FROM USERS WHERE " & sWhere & " ORDER BY USC_REALNAME")
        End Function

    End Class

End Namespace
