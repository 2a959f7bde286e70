''' <summary>
''' The SOAP proxy against the report service stand-in that tests/run.sh starts, at the URL
''' that App.config sets, as the program's config file does.
''' </summary>
Public Class ServiceTests

    ''' <summary>The stand-in's store, as it writes it to its data folder.</summary>
    Private Shared Function StoredData() As String
        Return File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("REPORT_SERVICE_DATA"), "store.json"))
    End Function

    <Fact>
    Public Sub AuthenticateAcceptsOnlyTheRightPassword()
        Dim proxy = New Service()

        Assert.True(proxy.Authenticate("demo", "demo123", "1.0.0.0"))
        Assert.False(proxy.Authenticate("demo", "wrong", "1.0.0.0"))
    End Sub

    <Fact>
    Public Sub UserByEmailFindsThePhysicianOrNothing()
        Dim proxy = New Service()

        Dim physician = proxy.UserByEmail("SMITH@north.example.org")

        Assert.Equal(New Object() {2, True, "Sam", "Smith", "555-0102", "smith@north.example.org", "Albany", "1497758544"},
                     New Object() {physician.IdUser, physician.IsRegisteredUser, physician.NameFirst, physician.NameLast, physician.Phone, physician.Email, physician.City, physician.NPI})
        Assert.Null(proxy.UserByEmail("nobody@example.org"))
    End Sub

    <Fact>
    Public Sub ReportExceptionAndResetAreRecorded()
        Dim proxy = New Service()
        Dim marker = Guid.NewGuid().ToString()

        proxy.ReportException("trace " & marker, "demo", Date.Now, "desk-1", "not detected")
        proxy.Reset()

        Dim store = StoredData()
        Assert.Contains("""stackTrace"": ""trace " & marker & """", store)
        Assert.Contains("""soapreset""", store)
    End Sub

    <Fact>
    Public Sub GetNPIBySearchNameFindsPhysiciansByNameAndState()
        Dim result = New Service().GetNPIBySearchName("s", Nothing, "ny", Nothing, 10)

        Assert.Equal(1, result.TotalCount)
        Assert.Equal({"1497758544", "Smith", "NY"}, {result.ReturnedList(0).NPI, result.ReturnedList(0).ProviderLastName, result.ReturnedList(0).ProviderPracticeState})
    End Sub

    <Fact>
    Public Sub AFaultRaisesSoapException()
        Assert.Throws(Of SoapException)(Function() New Service().UserByEmail(Nothing))
    End Sub
End Class
