Imports System.Net
Imports Xunit

''' <summary>
''' Tests of the session check, request validation and the speciality search.
''' </summary>
Public Class DeskTests

    <Fact>
    Public Sub PageWithoutSignInAnswersSessionExpired()
        ' A fresh Site has no signed-in session cookie.
        Assert.Equal("Session Expired.", New Site().Ask("MRD-GetSpeciality&sWord=a"))
    End Sub

    <Fact>
    Public Sub SetOutLetAnswersNothing()
        ' This request type must answer with an empty body.
        Assert.Equal("", Site.SignedIn().Ask("MRD-SetOutLet&Out_Code=" & Site.Run))
    End Sub

    <Fact>
    Public Sub GetSpecialityListsDescriptionsHoldingTheWordInAnyCase()
        Dim w = Site.Run
        ' Code wA has an upper-case description and wB a lower-case one, both holding w; wC holds
        ' neither.
        Site.Sql("INSERT INTO SPECIALITY VALUES (@p0, @p1), (@p2, @p3), (@p4, 'Other')", w & "A", "Card " & w.ToUpper(), w & "B", "x" & w.ToLower() & "y", w & "C")
        Dim desk = Site.SignedIn()
        ' A lower-case word finds both descriptions, in description order.
        Assert.Equal({w & "A", w & "B"}, Site.Codes(desk.Ask("MRD-GetSpeciality&sWord=" & w.ToLower())))
        Assert.Equal("", desk.Ask("MRD-GetSpeciality&sWord=" & w & "none"))
    End Sub

    <Fact>
    Public Sub MarkupInTheQueryIsRefusedByRequestValidation()
        ' %3Cb%3E decodes to "<b>", which request validation refuses before the page writes any
        ' list.
        Dim answer = Site.SignedIn().Call("MRD/MRDAjaxRequest.aspx?ReqType=MRD-GetSpeciality&sWord=%3Cb%3E")
        Dim body = answer.Content.ReadAsStringAsync().Result
        ' The refusal surfaces as a 500 whose body names HttpRequestValidationException.
        Assert.Equal(HttpStatusCode.InternalServerError, answer.StatusCode)
        Assert.Contains("HttpRequestValidationException", body)
        Assert.DoesNotContain("<Ul>", body)
    End Sub

End Class
