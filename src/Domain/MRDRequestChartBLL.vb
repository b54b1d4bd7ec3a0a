Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MRDRequestChartBLL

        Public Function GetDoctors(ByVal sWord As String, ByVal DoCode As String) As DataTable
            Return New MRDBLL().GetDoctor(sWord)
        End Function

        ' Outlets whose description holds sWord; with bMRDOnly, only the outlets marked as the medical records desk's.
        Public Function GetOutlet(ByVal sWord As String, ByVal OuCode As String, ByVal bMRDOnly As Boolean) As DataTable
            Return DataAccess.GetDataTable("SELECT OU_CODE, OUC_DESC FROM OUTLET WHERE strpos(upper(OUC_DESC), upper(@p0)) > 0 AND (NOT @p1 OR OUC_MRDOUTLET = 'Y') ORDER BY OUC_DESC", sWord, bMRDOnly)
        End Function

        ' The chart requests for the line print, oldest first.
        Public Function MRDChartLinePrint() As DataTable
            Return DataAccess.GetDataTable("SELECT to_char(R.CRD_REQDATE, 'DD/MM/YYYY') AS REQDATE, R.PT_NO AS PTNO, P.PTC_PTNAME AS PTNAME, R.CRC_REQBY AS REQBY, R.CRC_SESSION AS SESION, R.CRC_RACK AS RACK " &
                "FROM MRDCHARTREQUEST R JOIN PATIENT P ON P.PT_NO = R.PT_NO ORDER BY R.CRD_REQDATE")
        End Function

    End Class

End Namespace
