Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Two lookups keyed by patient number.
    ''' </summary>
    Public Class MRDPatientLinkingBLL

        Public Function GetPatientDetails(ByVal PtNo As String) As DataTable
            ' The LEFT JOIN keeps a patient who has no salutation, with SAC_ALIAS as NULL.
            ' PTN_YEARAGE comes back twice, as age and as YearAge.
            Return DataAccess.GetDataTable("SELECT P.PTC_PTNAME, S.SAC_ALIAS, P.PTC_SEX AS Gender, P.PTN_YEARAGE AS age, P.PTC_LOADD1, P.PTC_LOADD2, P.PTC_LOADD3, P.PTC_LOADD4, P.PTC_MOBILE, " &
                "P.PTN_DAYAGE AS DayAge, P.PTN_MONTHAGE AS MonthAge, P.PTN_YEARAGE AS YearAge FROM PATIENT P LEFT JOIN SALUTATION S ON S.SA_CODE = P.SA_CODE WHERE P.PT_NO = @p0", PtNo)
        End Function

        ' A row with descr when the patient carries a blocking message.
        Public Function CheckPatientMessage(ByVal PtNo As String) As DataTable
            ' A message with PMC_BLOCK other than 'Y' yields an empty table, so it does not block
            ' the patient.
            Return DataAccess.GetDataTable("SELECT PMC_DESC AS descr FROM PATIENTMESSAGE WHERE PT_NO = @p0 AND PMC_BLOCK = 'Y'", PtNo)
        End Function

    End Class

End Namespace
