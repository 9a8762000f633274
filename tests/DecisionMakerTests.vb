Imports DecisionLibrary.Welsanex.DecisionLibrary

Public Class DecisionMakerTests

    Private Shared Function BuildRules(xml As String) As DecisionMaker
        ' Build loads rules from a file path, so the XML is written to a temporary file first.
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, xml)
        Dim maker = DecisionMakerBuilder.Build(file)
        ' Build leaves ConnectionString unset, and Clone copies whatever is set here.
        maker.ConnectionString = ConnectionString
        Return maker
    End Function

    Private Shared Function Fixed(name As String, priority As Integer, valid As Boolean) As String
        ' A node without a storedProcedure attribute gives this fixed result. actionToTake and
        ' summaryInfo both hold the name, so a test can tell which node won.
        Return $"<ResultNode name=""{name}"" priority=""{priority}"" validPayment=""{valid}"" actionToTake=""{name}"" summaryInfo=""{name}"" />"
    End Function

    Private Shared ReadOnly FixedRules As String =
        "<DecisionRules><RegistrationFields><Field response=""@nvPlateNumber"" request=""@nvReg"" /></RegistrationFields>" &
        "<Request>" & Fixed("Contravention", 10, False) & "</Request><Permits>" & Fixed("Permit", 50, True) & "</Permits>" &
        "<PVTs>" & Fixed("PVT", 30, False) & "</PVTs><Payments>" & Fixed("Payment", 40, True) & "</Payments></DecisionRules>"

    Private Shared Function Param(name As String, type As SqlDbType, value As Object) As SqlParameter
        Return New SqlParameter(name, type) With {.Value = value}
    End Function

    ''' <summary>
    ''' Every call evaluates a fresh Clone, so no result or request from an earlier call carries
    ''' over.
    ''' </summary>
    Private Shared Function Evaluate(maker As DecisionMaker, reg As String, permits As Integer, pvts As Integer, ParamArray paymentPlates As String()) As DecisionResult
        Dim decision = maker.Clone()
        decision.HhRequest = New List(Of SqlParameter) From {
            Param("@nvReg", SqlDbType.NVarChar, reg), Param("@intContraventionCode", SqlDbType.Int, 1),
            Param("@nvLocationName", SqlDbType.NVarChar, "High Street"), Param("@nvLocale", SqlDbType.NVarChar, "en"), Param("@dtHHDateTime", SqlDbType.DateTime, New DateTime(2026, 12, 16, 9, 30, 0))}
        ' Enumerable.Range(1, 0) is empty, so a count of 0 adds no rows of that kind.
        decision.WsPermits = Enumerable.Range(1, permits).Select(Function(i) New List(Of SqlParameter) From {Param("@nvPermitNumber", SqlDbType.NVarChar, "P" & i)}).ToList()
        decision.WsPVTs = Enumerable.Range(1, pvts).Select(Function(i) New List(Of SqlParameter) From {Param("@nvPvtNumber", SqlDbType.NVarChar, "V" & i)}).ToList()
        ' Only payment rows carry @nvPlateNumber, so these are the rows whose plate the RegChecker
        ' compares with the request's registration.
        decision.WsPayments = paymentPlates.Select(Function(p) New List(Of SqlParameter) From {
            Param("@nvPlateNumber", SqlDbType.NVarChar, p), Param("@nvZoneName", SqlDbType.VarChar, "Zone A"),
            Param("@nvExpiryTime", SqlDbType.DateTime, New DateTime(2026, 12, 16, 18, 0, 0))}).ToList()
        Return decision.Evaluate()
    End Function

    <Fact>
    Public Sub TheHighestPriorityWinsOverRowsOfEveryKind()
        Dim maker = BuildRules(FixedRules)

        ' Permit at 50 beats Payment at 40, PVT at 30 and the request's Contravention at 10.
        Assert.Equal("Permit", Evaluate(maker, "AB12", 1, 1, "AB12").actionToTake)
        ' Without a permit, Payment at 40 outranks PVT at 30.
        Assert.Equal("Payment", Evaluate(maker, "AB12", 0, 1, "AB12").actionToTake)
        ' With no payment plates, PVT at 30 is the highest saved result.
        Assert.Equal("PVT", Evaluate(maker, "AB12", 0, 1).actionToTake)
        ' Only the request node runs, so its Contravention at 10 is returned.
        Assert.Equal("Contravention", Evaluate(maker, "AB12", 0, 0).actionToTake)
    End Sub

    <Fact>
    Public Sub APaymentForAnotherPlateIsDroppedAndClonesKeepTheirOwnRegistration()
        Dim maker = BuildRules(FixedRules)

        ' The XY99 payment fails the plate check for AB12, so its node never runs and
        ' Contravention remains.
        Assert.Equal("Contravention", Evaluate(maker, "AB12", 0, 0, "XY99").actionToTake)
        ' The leading space and lower case in " xy99" still match XY99, so the payment is
        ' accepted.
        Assert.True(Evaluate(maker, "XY99", 0, 0, " xy99").validPayment)
        ' A later clone with AB12 matches its own plate, which shows that evaluating a clone for
        ' XY99 left nothing behind on the maker.
        Assert.True(Evaluate(maker, "AB12", 0, 0, "AB12").validPayment)
    End Sub

    <Fact>
    Public Sub StoredProcedureNodesMapColumnsAndFillDetailedInfo()
        ' This node reads its result from the named procedure, so the expected values below come
        ' from the test database.
        Dim maker = BuildRules("<DecisionRules><Request><ResultNode name=""Contravention"" storedProcedure=""GTKT_SP_GetContravention"" operation=""Contravention"" /></Request></DecisionRules>")

        Dim result = Evaluate(maker, "AB12", 0, 0)

        Assert.Equal(1, result.contraventionCode)
        Assert.Equal(10, result.priority)
        Assert.Equal(5, result.observedMinutes)
        Assert.False(result.validPayment)
        Assert.Equal("Issue PVT", result.actionToTake)
        ' The detailed text includes the request's plate and location, which shows the procedure
        ' received the handheld's parameters.
        Assert.Equal("Vehicle AB12 at High Street: no permit or payment found." & vbCrLf & "Observe for 5 minutes.", result.detailedInfo)

        ' Each evaluation gives its connection back, so with a pool of one the next still gets it.
        maker.ConnectionString &= ";Max Pool Size=1;Connect Timeout=5"
        ' If this first evaluation kept its connection, the next one would wait out the 5-second
        ' timeout for the only pooled connection and fail.
        Evaluate(maker, "AB12", 0, 0)
        Assert.Equal(1, Evaluate(maker, "AB12", 0, 0).contraventionCode)
    End Sub

    <Fact>
    Public Sub DetailedInfoIsFormattedInArabicForALocaleOtherThanEnglish()
        ' There is no RegistrationFields element, so no RegChecker is made and every payment row
        ' is evaluated.
        Dim maker = BuildRules("<DecisionRules><Payments><ResultNode name=""Payment"" storedProcedure=""GTKT_SP_GetDecision"" operation=""Payment"" /></Payments></DecisionRules>")
        Dim decision = maker.Clone()
        ' This request has locale "ar" and no @nvReg. The expected text below is formatted with
        ' the ar-AE culture.
        decision.HhRequest = New List(Of SqlParameter) From {Param("@nvLocale", SqlDbType.NVarChar, "ar"), Param("@dtHHDateTime", SqlDbType.DateTime, New DateTime(2026, 12, 16, 9, 30, 0))}
        decision.WsPayments = New List(Of List(Of SqlParameter)) From {New List(Of SqlParameter) From {
            Param("@nvZoneName", SqlDbType.NVarChar, "Zone A"), Param("@nvExpiryTime", SqlDbType.DateTime, New DateTime(2026, 12, 16, 18, 0, 0))}}

        Dim arabic = decision.Evaluate().detailedInfo

        Assert.Equal("Paid in Zone A until " & New DateTime(2026, 12, 16, 18, 0, 0).ToString("dddd HH:mm", New Globalization.CultureInfo("ar-AE")), arabic)
        ' The helper's request has locale "en", so the same payment is described with an English
        ' day name.
        Assert.Equal("Paid in Zone A until Wednesday 18:00", Evaluate(maker, "AB12", 0, 0, "AB12").detailedInfo)
    End Sub

    <Fact>
    Public Sub AProcedureWithoutARowGivesTheNoContraventionFallbackOnlyWhenNothingElseDecides()
        ' The procedure returns no row for this operation, which triggers the fallback result.
        Dim missing = "<ResultNode name=""Missing"" storedProcedure=""GTKT_SP_GetDecision"" operation=""NoSuchOperation"" />"

        Dim result = Evaluate(BuildRules("<DecisionRules><Request>" & missing & "</Request></DecisionRules>"), "AB12", 0, 0)

        ' When nothing else decides, the fallback says not to issue a ticket and flags the missing
        ' contravention in summaryInfo.
        Assert.Equal("Don't Issue PVT", result.actionToTake)
        Assert.Equal("ERROR: No contravention returned by SP", result.summaryInfo)
        ' With a fixed Contravention node beside the missing one, the fixed result wins, so the
        ' fallback yields to any result another node saved.
        Assert.Equal("Contravention", Evaluate(BuildRules("<DecisionRules><Request>" & Fixed("Contravention", 10, False) & missing & "</Request></DecisionRules>"), "AB12", 0, 0).actionToTake)
    End Sub

End Class
