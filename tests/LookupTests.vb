Imports Xunit

''' <summary>
''' Tests of the desk's lookup lists, each run against rows stamped with R.
''' </summary>
Public Class LookupTests
    Private ReadOnly R As String = Site.Run
    Private ReadOnly Desk As Site = Site.SignedIn()

    ''' <summary>
    ''' D1 is "RAJ R" and D2 is "Anand r menon"; sorted by name, D2 comes before D1. D3 lacks R. ON
    ''' CONFLICT lets several tests add them.
    ''' </summary>
    Private Sub AddDoctors()
        Site.Sql("INSERT INTO DOCTOR VALUES (@p0, @p1), (@p2, @p3), (@p4, 'Other') ON CONFLICT DO NOTHING", R & "D1", "RAJ " & R, R & "D2", "Anand " & R.ToLower() & " menon", R & "D3")
    End Sub

    <Fact>
    Public Sub GetRegionListsRegionsHoldingTheWord()
        Site.Sql("INSERT INTO REGION VALUES (@p0, @p1), (@p2, @p3), (@p4, 'Other')", R & "1", "North " & R, R & "2", "south " & R.ToLower(), R & "3")
        ' A lower-case word finds both "North R" and "south r".
        Assert.Equal({R & "1", R & "2"}, Site.Codes(Desk.Ask("MRD-GetRegion&sWord=" & R.ToLower())))
        Assert.Equal("", Desk.Ask("MRD-GetRegion&sWord=" & R & "none"))
    End Sub

    <Fact>
    Public Sub GetDoctorListListsDoctorsHoldingTheWord()
        AddDoctors()
        ' GetDoctorList takes the word as sWord.
        Assert.Equal({R & "D2", R & "D1"}, Site.Codes(Desk.Ask("MRD-GetDoctorList&sWord=" & R)))
    End Sub

    <Fact>
    Public Sub GetDoctorsListsDoctorsHoldingTheWord()
        AddDoctors()
        ' GetDoctors takes the word as Filter, in lower case.
        Assert.Equal({R & "D2", R & "D1"}, Site.Codes(Desk.Ask("MRD-GetDoctors&Filter=" & R.ToLower())))
    End Sub

    <Fact>
    Public Sub GetICDCodeListMatchesCodeOrDescriptionAndListsAtMostFifty()
        ' Codes R10 to R60 are added, 51 in all, each holding R.
        For i = 10 To 60
            Site.Sql("INSERT INTO ICDCODE VALUES (@p0, 'Some disease')", R & i)
        Next
        ' This code holds R as well, so 52 codes match R. Sorted by code, the Z code is last, and
        ' R10 to R59 fill the 50 places.
        Site.Sql("INSERT INTO ICDCODE VALUES (@p0, @p1)", "Z" & R, "Weil's fever " & R)
        Dim codes = Site.Codes(Desk.Ask("MRD-GetICDCodeList&DoCode=X&Favourite=false&Filter=" & R.ToLower()))
        Assert.Equal(50, codes.Length)
        Assert.Equal(R & "10", codes(0))
        ' "fever R" appears only in the description, so a match on the description alone is
        ' enough.
        Dim fever = Desk.Ask("MRD-GetICDCodeList&DoCode=X&Favourite=false&Filter=fever%20" & R)
        Assert.Equal({"Z" & R}, Site.Codes(fever))
        ' The apostrophe in the description must be escaped as \'.
        Assert.Contains("','Weil\'s fever " & R & "')", fever)
    End Sub

    <Fact>
    Public Sub GetICDListsOnlyTheDoctorsFavouritesWhenAsked()
        ' Both codes share the description "Bell's palsy R".
        Site.Sql("INSERT INTO ICDCODE VALUES (@p0, @p2), (@p1, @p2)", R & "F1", R & "F2", "Bell's palsy " & R)
        ' Doctor R DOC favours F2 and another doctor favours F1, so the favourites list for R DOC
        ' holds F2 alone.
        Site.Sql("INSERT INTO ICDFAVOURITE VALUES (@p0, @p1), (@p2, @p3)", R & "DOC", R & "F2", R & "OTHER", R & "F1")
        Assert.Equal({R & "F2"}, Site.Codes(Desk.Ask("MRD-GetICD&DoCode=" & R & "DOC&Favourite=true&Filter=palsy%20" & R)))
        Dim all = Desk.Ask("MRD-GetICD&DoCode=" & R & "DOC&Favourite=false&Filter=palsy%20" & R)
        Assert.Equal({R & "F1", R & "F2"}, Site.Codes(all))
        Assert.Contains("','Bell\'s palsy " & R & "')", all)
    End Sub

    <Fact>
    Public Sub GetDiscAnalysisTypeListListsTheTypesOfTheDischargeType()
        Site.Sql("INSERT INTO DISCANALYSISTYPE VALUES (@p0, 'Recovered', @p2), (@p1, 'Referred', @p2), (@p3, 'Expired', 'OTHER')", R & "1", R & "2", R & "DS", R & "3")
        ' The third type belongs to another discharge type, so only the two types of R DS appear,
        ' sorted by description.
        Assert.Equal({R & "1", R & "2"}, Site.Codes(Desk.Ask("MRD-GetDiscAnalysisTypeList&DiscTypeCode=" & R & "DS&sWord=re")))
    End Sub

    <Fact>
    Public Sub GetOuletsListsOnlyTheDesksOutletsWhenCalledFromTheDesk()
        ' OU1 is not a desk outlet ('N') and OU2 is ('Y').
        Site.Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, OUC_MRDOUTLET) VALUES (@p0, @p1, 'N'), (@p2, @p3, 'Y')", R & "OU1", "CARDIO " & R, R & "OU2", "RECORDS " & R)
        Assert.Equal({R & "OU1", R & "OU2"}, Site.Codes(Desk.Ask("MRD-GetOulets&Filter=" & R)))
        ' CallFrom=MRD narrows the list to the 'Y' outlet.
        Assert.Equal({R & "OU2"}, Site.Codes(Desk.Ask("MRD-GetOulets&Filter=" & R & "&CallFrom=MRD")))
    End Sub

    <Fact>
    Public Sub OutLetDoctorsListsTheOutletsOwnDoctorsNarrowedByTheWord()
        AddDoctors()
        ' Outlet R OU has D1 and D2; D3 belongs to another outlet.
        Site.Sql("INSERT INTO OUTLETDOCTOR VALUES (@p0, @p1), (@p0, @p2), (@p3, @p4)", R & "OU", R & "D1", R & "D2", R & "OTHER", R & "D3")
        ' With no Filter, all of the outlet's doctors come back, sorted by name.
        Assert.Equal({R & "D2", R & "D1"}, Site.Codes(Desk.Ask("MRD-OutLetDoctors&OutLet=" & R & "OU")))
        ' Only D2's name holds "menon".
        Assert.Equal({R & "D2"}, Site.Codes(Desk.Ask("MRD-OutLetDoctors&OutLet=" & R & "OU&Filter=menon")))
    End Sub

End Class
