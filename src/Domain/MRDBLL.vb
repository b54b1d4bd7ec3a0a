Imports Cylaza.Mediware.CAS.Core

Namespace Cylaza.Mediware.CAS.Domain

    Public Class MRDBLL

        Public Function GetSpeciality(ByVal sWord As String) As DataTable
            ' upper() on both sides with strpos > 0 gives a case-insensitive substring match, so
            ' "card" finds "Card X" and "xcardy"; an empty word matches every row, while Nothing
            ' becomes SQL NULL and matches none.
            Return DataAccess.GetDataTable("SELECT SP_CODE, SPC_DESC FROM SPECIALITY WHERE strpos(upper(SPC_DESC), upper(@p0)) > 0 ORDER BY SPC_DESC", sWord)
        End Function

        Public Function GetRegion(ByVal sWord As String) As DataTable
            ' Same case-insensitive substring match as GetSpeciality, sorted by description.
            Return DataAccess.GetDataTable("SELECT RG_CODE, RGC_DESC FROM REGION WHERE strpos(upper(RGC_DESC), upper(@p0)) > 0 ORDER BY RGC_DESC", sWord)
        End Function

        Public Function GetDoctor(ByVal sWord As String) As DataTable
            ' Same substring match on the doctor's name; rows come back sorted by name.
            Return DataAccess.GetDataTable("SELECT DO_CODE, DOC_NAME FROM DOCTOR WHERE strpos(upper(DOC_NAME), upper(@p0)) > 0 ORDER BY DOC_NAME", sWord)
        End Function

        Public Function GetDiscAnalysisTypeList(ByVal DsCode As String) As DataTable
            ' Exact match on the discharge type code, sorted by description.
            Return DataAccess.GetDataTable("SELECT DT_CODE, DTC_DESC FROM DISCANALYSISTYPE WHERE DS_CODE = @p0 ORDER BY DTC_DESC", DsCode)
        End Function

        ' Codes whose code or description holds sFilter, at most iCount; with bFavourite, only DoCode's favourites.
        Public Function GetICDCodes(ByVal DoCode As String, ByVal bFavourite As Boolean, ByVal sIcdGroup As String, ByVal sFilter As String, ByVal iCount As Integer, ByVal sOrderBy As String) As DataTable
            ' DoCode is passed first, so it is @p0 although the SQL uses it last. When @p2 is
            ' false, NOT @p2 is true and the favourites check is skipped. LIMIT applies after
            ' ORDER BY IC_CODE, so with 52 matches and a limit of 50, the two highest codes are
            ' dropped.
            Return DataAccess.GetDataTable("SELECT IC_CODE, ICC_DESC FROM ICDCODE I " &
                "WHERE (strpos(upper(IC_CODE), upper(@p1)) > 0 OR strpos(upper(ICC_DESC), upper(@p1)) > 0) " &
                "AND (NOT @p2 OR EXISTS (SELECT 1 FROM ICDFAVOURITE F WHERE F.IC_CODE = I.IC_CODE AND F.DO_CODE = @p0)) " &
                "ORDER BY IC_CODE LIMIT @p3", DoCode, sFilter, bFavourite, iCount)
        End Function

        ' The patient's out-patient visits in HoCode, newest first, at most Block of them.
        Public Function GetPatientOPVisitDetails(ByVal PtNo As String, ByVal HoCode As String, ByVal Block As Integer) As DataTable
            ' The inner join drops visits whose doctor has no DOCTOR row. Visits on the same date
            ' are ordered by serial, highest first. Block is used as the LIMIT as given, so 0
            ' returns no rows.
            Return DataAccess.GetDataTable("SELECT V.PT_NO, V.VSD_DATE, V.VSC_SLNO, V.DO_CODE, D.DOC_NAME FROM OPVISIT V JOIN DOCTOR D ON D.DO_CODE = V.DO_CODE " &
                "WHERE V.PT_NO = @p0 AND V.HO_CODE = @p1 ORDER BY V.VSD_DATE DESC, V.VSC_SLNO DESC LIMIT @p2", PtNo, HoCode, Block)
        End Function

        Public Function GetOPDiagnosis(ByVal PtNo As String, ByVal VisitSlno As String, ByVal DoCode As String, ByVal HoCode As String) As DataTable
            ' Filters on patient and hospital alone; the VSC_SLNO and DO_CODE columns let a caller
            ' pair each diagnosis with a visit.
            Return DataAccess.GetDataTable("SELECT VSC_SLNO, DO_CODE, IC_CODE FROM OPDIAGNOSIS WHERE PT_NO = @p0 AND HO_CODE = @p1", PtNo, HoCode)
        End Function

        ' The patient's admissions in HoCode, newest first; at most Block of them when Block is above 0.
        Public Function GetPatientIpAdmissDetails(ByVal PtNo As String, ByVal HoCode As String, ByVal Block As Integer) As DataTable
            ' The CASE yields NULL when Block is 0 or below, and LIMIT NULL sets no limit in
            ' PostgreSQL. So a Block of 2 returns the two newest admissions, and a Block of 0
            ' returns all of them.
            Return DataAccess.GetDataTable("SELECT A.PT_NO, A.IP_NO, A.IPD_DATE, A.DO_CODE, D.DOC_NAME FROM IPADMISSION A JOIN DOCTOR D ON D.DO_CODE = A.DO_CODE " &
                "WHERE A.PT_NO = @p0 AND A.HO_CODE = @p1 ORDER BY A.IPD_DATE DESC LIMIT CASE WHEN @p2 > 0 THEN @p2 END", PtNo, HoCode, Block)
        End Function

        Public Function GetPatientIpDischargeDiagnosis(ByVal IpNo As String, ByVal PtNo As String, ByVal DoCode As String, ByVal HoCode As String) As DataTable
            ' All four keys must match exactly, so a diagnosis from another doctor or hospital on
            ' the same admission is not returned.
            Return DataAccess.GetDataTable("SELECT IC_CODE FROM IPDISCHARGEDIAGNOSIS WHERE IP_NO = @p0 AND PT_NO = @p1 AND DO_CODE = @p2 AND HO_CODE = @p3", IpNo, PtNo, DoCode, HoCode)
        End Function

    End Class

End Namespace
