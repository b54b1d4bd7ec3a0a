Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>
    ''' Patient lookups; a typed number is normalised before it is used as PT_NO.
    ''' </summary>
    Public Class PatientBLL

        ' Turns what was typed into the stored patient number.
        Public Function PatientNumberConvert(ByVal sPatientNo As String) As String
            ' Only leading and trailing spaces are removed, so " T1P1 " becomes "T1P1".
            Return Trim(sPatientNo)
        End Function

        Public Function GetPatientById(ByVal PtNo As String, ByVal IpNo As String, ByVal VisitSlno As String, ByVal DoCode As String, ByVal HoCode As String) As DataTable
            ' Selects by PT_NO alone. The photo file name comes back as PatientPhoto.
            Return DataAccess.GetDataTable("SELECT PT_NO, PTC_PTNAME, PTC_SEX, PTD_DOB, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, PTC_MOBILE, PTC_PHOTO AS PatientPhoto FROM PATIENT WHERE PT_NO = @p0", PtNo)
        End Function

    End Class

End Namespace
