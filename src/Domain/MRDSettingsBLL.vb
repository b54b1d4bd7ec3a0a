Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MRDSettingsBLL

        Public Function GetMRDSettngs() As MRDSettingsDto
            ' Only the first settings row is read; an empty MRDSETTINGS table makes Rows(0) throw.
            Dim dr As DataRow = DataAccess.GetDataTable("SELECT MSN_BLOCK, MSC_DIRECTCHARTISSUEONLY FROM MRDSETTINGS").Rows(0)
            ' MSN_BLOCK is converted to Integer on assignment. DirectChartIssueOnly is true only
            ' when the column is exactly "Y".
            Return New MRDSettingsDto With {.MRDBlock = dr("MSN_BLOCK"), .DirectChartIssueOnly = (dr("MSC_DIRECTCHARTISSUEONLY") = "Y")}
        End Function

        ' The doctors marked for the outlet, narrowed to names holding sWord when one is given.
        Public Function GetOutletMarkedDoctors(ByVal OuCode As String, ByVal sWord As String) As DataTable
            ' Appending "" turns a Nothing word into an empty string, which strpos matches in
            ' every name, so the outlet's full doctor list comes back.
            Return DataAccess.GetDataTable("SELECT D.DO_CODE, D.DOC_NAME FROM OUTLETDOCTOR O JOIN DOCTOR D ON D.DO_CODE = O.DO_CODE " &
                "WHERE O.OU_CODE = @p0 AND strpos(upper(D.DOC_NAME), upper(@p1)) > 0 ORDER BY D.DOC_NAME", OuCode, sWord & "")
        End Function

    End Class

End Namespace
