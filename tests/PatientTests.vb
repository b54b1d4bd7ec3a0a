Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Tests of patient loading, the patient card, and the visit and admission lists with their
''' diagnosis marks.
''' </summary>
Public Class PatientTests
    Private ReadOnly R As String = Site.Run
    ''' <summary>
    ''' Signs in with HoCode R, so rows stamped with hospital R belong to this desk and rows stamped
    ''' 'ELSEWHERE' do not.
    ''' </summary>
    Private ReadOnly Desk As Site = Site.SignedIn(Site.Run)

    ''' <summary>
    ''' The salutation is added once per run. If() turns a Nothing birth date or photo into
    ''' DBNull.Value, because Site.Sql passes each value unchanged.
    ''' </summary>
    Private Sub AddPatient(no As String, sex As String, dob As Object, years As Integer, months As Integer, days As Integer, photo As Object)
        Site.Sql("INSERT INTO SALUTATION VALUES (@p0, 'Mr.') ON CONFLICT DO NOTHING", R)
        Site.Sql("INSERT INTO PATIENT (PT_NO, SA_CODE, PTC_PTNAME, PTC_SEX, PTD_DOB, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, PTC_LOADD1, PTC_MOBILE, PTC_PHOTO) " &
                 "VALUES (@p0, @p1, 'JOHN SMITH', @p2, @p3, @p4, @p5, @p6, '12 Rose St', '98000', @p7)", R & no, R, sex, If(dob, DBNull.Value), years, months, days, If(photo, DBNull.Value))
    End Sub

    ' Each listed visit or admission as its serial or IP number, followed by " DM" when it is marked.
    Private Shared Function Rows(answer As String) As String()
        ' Captures the data-vscslno or data-ipno value, then lazily skips, across newlines, to the
        ' next "<td><div" and notes whether it has class='DM'; "data-vscslno='1' ... <td><div
        ' class='DM'>" gives "1 DM".
        Return Regex.Matches(answer, "data-(?:vscslno|ipno)='([^']*)'[\s\S]*?<td><div( class='DM')?>").Select(Function(m) m.Groups(1).Value & If(m.Groups(2).Success, " DM", "")).ToArray()
    End Function

    Private Sub SetBlock(block As Integer)
        ' MSN_BLOCK is shared by every test, so each list test sets it before asking.
        Site.Sql("UPDATE MRDSETTINGS SET MSN_BLOCK = @p0", block)
    End Sub

    <Fact>
    Public Sub LoadPatientAnswersTheTypedPatientAsXml()
        AddPatient("P1", "M", Nothing, 42, 3, 0, Nothing)
        ' The number is sent padded with spaces, which the page must trim before lookup.
        Dim row = XDocument.Parse(Desk.Ask("LoadPatient&PatientNo=%20" & R & "P1%20")).Root.Element("Table1")
        Assert.Equal(R & "P1", row.Element("PatientNo").Value)
        ' The salutation and the name are joined with two spaces.
        Assert.Equal("Mr.  JOHN SMITH", row.Element("PatName").Value)
        Assert.Equal("12 Rose St", row.Element("Add1").Value)
        Assert.Equal("42", row.Element("YearAge").Value)
        ' A patient with no message gets no Blocked element at all.
        Assert.Null(row.Element("Blocked"))
        ' An unknown patient gets an empty answer, not an empty XML document.
        Assert.Equal("", Desk.Ask("LoadPatient&PatientNo=" & R & "NONE"))
    End Sub

    <Fact>
    Public Sub OnlyABlockingMessageBlocksThePatient()
        AddPatient("B1", "M", Nothing, 1, 0, 0, Nothing)
        AddPatient("B2", "M", Nothing, 1, 0, 0, Nothing)
        ' B1's message blocks ('Y') and B2's does not ('N').
        Site.Sql("INSERT INTO PATIENTMESSAGE VALUES (@p0, 'Outstanding bill', 'Y'), (@p1, 'Prefers mornings', 'N')", R & "B1", R & "B2")
        Dim blocked = XDocument.Parse(Desk.Ask("LoadPatient&PatientNo=" & R & "B1")).Root.Element("Table1")
        Assert.Equal("Y", blocked.Element("Blocked").Value)
        Assert.Equal("Outstanding bill", blocked.Element("BlockedMsg").Value)
        Assert.Null(XDocument.Parse(Desk.Ask("LoadPatient&PatientNo=" & R & "B2")).Root.Element("Table1").Element("Blocked"))
    End Sub

    <Fact>
    Public Sub LoadPatientInfoAnswersThePatientCard()
        Site.Sql("UPDATE HOSPITALSETTINGS SET HSC_WEBIMAGEPATH = @p0", "http://img/" & R)
        AddPatient("C1", "M", New DateTime(1984, 9, 1), 42, 3, 0, "c1.jpg")
        AddPatient("C2", "F", Nothing, 0, 5, 12, Nothing)
        ' The visit number and visit date given in the request must come back in hidden fields.
        Dim card = Desk.Ask("MRD-LoadPatientInfo&pt_no=" & R & "C1&VisitSlno=7&VisitDate=05/11/2026")
        Assert.Contains(">" & R & "C1</div>", card)
        Assert.Contains("John Smith", card)
        ' The DOB line joins the sex and the day-first birth date.
        Assert.Contains("<div id='lblPatDOB'>Male, 01/09/1984</div>", card)
        ' With 0 days, the age shows only years and months.
        Assert.Contains("<div id='lblPatAge'>Male, 42 Years, 3 Months</div>", card)
        ' The photo URL is the settings path, then \PatientPhoto\, then the file name.
        Assert.Contains("src='http://img/" & R & "\PatientPhoto\c1.jpg'", card)
        Assert.Contains("id='hdnVisitNo' value='7'", card)
        Assert.Contains("id='hdnVisitDate' value='05/11/2026'", card)
        card = Desk.Ask("MRD-LoadPatientInfo&pt_no=" & R & "C2")
        Assert.Contains("<div id='lblPatDOB'>Female</div>", card)
        ' With no birth date, only the sex shows; with 0 years, the age shows months and days.
        Assert.Contains("<div id='lblPatAge'>Female, 5 Months, 12 Days</div>", card)
        ' A patient without a photo gets the default image.
        Assert.Contains("src='../Img/nophoto.png'", card)
        Site.Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES (@p0, 'BABY <TWIN A>', 'F')", R & "C3")
        ' The name is title-cased and its markup is escaped.
        Assert.Contains("<span class='ClsPatName'>Baby &lt;Twin A&gt; </span>", Desk.Ask("MRD-LoadPatientInfo&pt_no=" & R & "C3"))
    End Sub

    <Fact>
    Public Sub OPConsultDateListListsTheHospitalsVisitsNewestFirstMarkingDiagnosed()
        ' A Block of 0 sets no limit on the list.
        SetBlock(0)
        Site.Sql("INSERT INTO DOCTOR VALUES (@p0, 'RAJ KUMAR')", R & "D")
        ' Visits 1 and 2 are at hospital R and visit 3 is elsewhere. All three share doctor D.
        Site.Sql("INSERT INTO OPVISIT VALUES (@p0, '1', '2026-01-01', @p1, @p2), (@p0, '2', '2026-02-01', @p1, @p2), (@p0, '3', '2026-03-01', @p1, 'ELSEWHERE')", R & "V1", R & "D", R)
        Site.Sql("INSERT INTO OPDIAGNOSIS VALUES (@p0, '1', @p1, 'I10', @p2)", R & "V1", R & "D", R)
        Dim list = Desk.Ask("OPConsultDateList&pt_no=" & R & "V1")
        ' Visit 3 is left out, visit 2 comes first as the newest, and visit 1 carries the
        ' diagnosis mark.
        Assert.Equal({"2", "1 DM"}, Rows(list))
        Assert.Contains("Dr. Raj Kumar", list)
        ' A patient with no visits gets a "No data found" answer.
        Assert.Contains("No data found", Desk.Ask("OPConsultDateList&pt_no=" & R & "NONE"))
    End Sub

    <Fact>
    Public Sub IPAdmitDateListListsAdmissionsNewestFirstMarkingDiagnosed()
        SetBlock(0)
        Site.Sql("INSERT INTO DOCTOR VALUES (@p0, 'MEERA NAIR')", R & "E")
        ' IP1 is the older admission and IP2 the newer; both are at hospital R.
        Site.Sql("INSERT INTO IPADMISSION VALUES (@p0, @p3, '2026-01-02 10:30', @p1, @p2), (@p4, @p3, '2026-06-03 18:00', @p1, @p2)", R & "IP1", R & "E", R, R & "A1", R & "IP2")
        Site.Sql("INSERT INTO IPDISCHARGEDIAGNOSIS VALUES (@p0, @p1, @p2, 'J18', @p3)", R & "IP1", R & "A1", R & "E", R)
        Dim list = Desk.Ask("IPAdmitDateList&pt_no=" & R & "A1")
        Assert.Equal({R & "IP2", R & "IP1 DM"}, Rows(list))
        ' The admit date carries its time, written in 12-hour form with AM or PM.
        Assert.Contains("data-AdmitDate='02/01/2026 10:30:00 AM'", list)
    End Sub

    <Fact>
    Public Sub ADiagnosisMarksOnlyItsOwnVisitDoctorAndHospital()
        SetBlock(0)
        Site.Sql("INSERT INTO DOCTOR VALUES (@p0, 'A'), (@p1, 'B')", R & "M1", R & "M2")
        Site.Sql("INSERT INTO OPVISIT VALUES (@p0, '1', '2026-01-01', @p1, @p2)", R & "M", R & "M1", R)
        Site.Sql("INSERT INTO IPADMISSION VALUES (@p0, @p1, '2026-01-01', @p2, @p3)", R & "MIP", R & "M", R & "M1", R)
        ' The visit's doctor is M1 at hospital R, but one diagnosis is under doctor M2 at R and
        ' the other under M1 elsewhere.
        Site.Sql("INSERT INTO OPDIAGNOSIS VALUES (@p0, '1', @p1, 'I10', @p2), (@p0, '1', @p3, 'I10', 'ELSEWHERE')", R & "M", R & "M2", R, R & "M1")
        ' The discharge diagnoses mismatch in the same two ways, on doctor or on hospital.
        Site.Sql("INSERT INTO IPDISCHARGEDIAGNOSIS VALUES (@p0, @p1, @p2, 'J18', @p3), (@p0, @p1, @p4, 'J18', 'ELSEWHERE')", R & "MIP", R & "M", R & "M2", R, R & "M1")
        ' Because no diagnosis matches the visit's doctor and hospital, neither row carries a
        ' mark.
        Assert.Equal({"1"}, Rows(Desk.Ask("OPConsultDateList&pt_no=" & R & "M")))
        Assert.Equal({R & "MIP"}, Rows(Desk.Ask("IPAdmitDateList&pt_no=" & R & "M")))
    End Sub

    <Fact>
    Public Sub MRDBlockLimitsBothListsToTheNewestVisits()
        Site.Sql("INSERT INTO DOCTOR VALUES (@p0, 'A')", R & "L")
        For i = 1 To 3
            ' Three visits and three admissions fall in consecutive months, numbered 1 to 3.
            Site.Sql("INSERT INTO OPVISIT VALUES (@p0, @p1, @p2, @p3, @p4)", R & "L", i.ToString(), New DateTime(2026, i, 1), R & "L", R)
            Site.Sql("INSERT INTO IPADMISSION VALUES (@p0, @p1, @p2, @p3, @p4)", R & "LIP" & i, R & "L", New DateTime(2026, i, 1), R & "L", R)
        Next
        SetBlock(2)
        ' A Block of 2 keeps the two newest in each list.
        Assert.Equal({"3", "2"}, Rows(Desk.Ask("OPConsultDateList&pt_no=" & R & "L")))
        Assert.Equal({R & "LIP3", R & "LIP2"}, Rows(Desk.Ask("IPAdmitDateList&pt_no=" & R & "L")))
        SetBlock(0)
        ' A Block of 0 lists all three in both lists.
        Assert.Equal(3, Rows(Desk.Ask("OPConsultDateList&pt_no=" & R & "L")).Length)
        Assert.Equal(3, Rows(Desk.Ask("IPAdmitDateList&pt_no=" & R & "L")).Length)
    End Sub

End Class
