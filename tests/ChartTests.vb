Imports Xunit

''' <summary>
''' Tests of the chart outlet search, the staff search and the chart line print; every row they add
''' carries R, so earlier runs' rows cannot match.
''' </summary>
Public Class ChartTests
    Private ReadOnly R As String = Site.Run
    ''' <summary>
    ''' A session signed in for the default hospital.
    ''' </summary>
    Private ReadOnly Desk As Site = Site.SignedIn()

    Private Sub AddOutlets()
        ' The outlets are numbered @p0=R1, @p1=R2, @p2=R and @p3=R3. R3 shares "CARDIO OPD" but
        ' sits under another MhCode, so a search by MhCode R must leave it out. ON CONFLICT lets
        ' both tests add the same outlets.
        Site.Sql("INSERT INTO OUTLET (OU_CODE, OUC_DESC, OUC_MHCODE, OUC_DIRECTCHARTISSUEDesc) VALUES (@p0, 'CARDIO OPD', @p2, 'CHART DESK A'), " &
                 "(@p1, 'CARDIO WARD', @p2, 'CHART DESK B'), (@p3, 'CARDIO OPD', 'OTHER', 'CHART DESK C') ON CONFLICT DO NOTHING", R & "1", R & "2", R, R & "3")
    End Sub

    Private Sub SetDirectChartIssueOnly(flag As String)
        ' Updates every MRDSETTINGS row, which all tests share.
        Site.Sql("UPDATE MRDSETTINGS SET MSC_DIRECTCHARTISSUEONLY = @p0", flag)
    End Sub

    <Fact>
    Public Sub ChartOutletSearchesTheOutletDescriptions()
        AddOutlets()
        SetDirectChartIssueOnly("N")
        ' With the flag at "N", the search runs on OUC_DESC, so "cardio" finds both outlets and
        ' "chart" finds nothing.
        Assert.Equal({"CARDIO OPD", "CARDIO WARD"}, Site.Codes(Desk.Ask("MRD_ChartOutlet&MhCode=" & R & "&searchval=cardio")))
        Assert.Equal("", Desk.Ask("MRD_ChartOutlet&MhCode=" & R & "&searchval=chart"))
    End Sub

    <Fact>
    Public Sub ChartOutletSearchesTheDirectChartIssueDescriptionsWhenSetSo()
        AddOutlets()
        SetDirectChartIssueOnly("Y")
        Try
            ' With the flag at "Y", the search runs on the direct chart issue descriptions
            ' instead, so the two words swap results.
            Assert.Equal({"CHART DESK A", "CHART DESK B"}, Site.Codes(Desk.Ask("MRD_ChartOutlet&MhCode=" & R & "&searchval=chart")))
            Assert.Equal("", Desk.Ask("MRD_ChartOutlet&MhCode=" & R & "&searchval=cardio"))
        Finally
            ' Restores "N" even when an assertion fails, so later tests see the default.
            SetDirectChartIssueOnly("N")
        End Try
    End Sub

    <Fact>
    Public Sub GetStaffListFindsRealOrUserNamesEvenWithAnApostrophe()
        ' The search must match either the real name ("Pat O'Brien" + R) or the user code ("anna"
        ' + R, whose real name lacks R).
        Site.Sql("INSERT INTO USERS VALUES (@p0, @p1), (@p2, 'Anna Thomas')", R & "ob", "Pat O'Brien" & R, "anna" & R)
        ' The apostrophe must come back escaped as \' inside the script call.
        Assert.Contains("InsertMRDStaff('Pat O\'Brien" & R & "')", Desk.Ask("MRD_GetStaffList&searchval=o'brien" & R.ToLower()))
        Assert.Equal({"Anna Thomas"}, Site.Codes(Desk.Ask("MRD_GetStaffList&searchval=ANNA" & R)))
    End Sub

    <Fact>
    Public Sub ChartLinePrintListsTheRequestsOldestFirst()
        Site.Sql("INSERT INTO PATIENT (PT_NO, PTC_PTNAME, PTC_SEX) VALUES (@p0, 'JOHN SMITH', 'M')", R)
        ' The newer request is inserted first, so the order in the answer comes from sorting, not
        ' from insertion.
        Site.Sql("INSERT INTO MRDCHARTREQUEST VALUES (@p0, '2026-12-10 09:00', 'Ward 3 <ICU>', 'Morning', @p1), (@p0, '2026-12-01 14:00', 'Cardio OPD', 'Evening', @p2)", R, "NEW" & R, "OLD" & R)
        Dim print = Desk.Ask("MRD-ChartLinePrint")
        ' The request date is printed day first, inside quotes.
        Assert.Contains("<td>'01/12/2026'", print)
        ' Markup in the requester's text must be escaped.
        Assert.Contains("<td>Ward 3 &lt;ICU&gt; ", print)
        ' IndexOf > 0 also proves that the older row is present at all.
        Assert.True(print.IndexOf("OLD" & R) < print.IndexOf("NEW" & R) AndAlso print.IndexOf("OLD" & R) > 0)
    End Sub

End Class
