Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.RiskController

''' <summary>Small benefit families for the tests, written to a file by Panel.</summary>
Friend Module Families

    Private ReadOnly Catalogue As New RiskService()

    ''' <summary>The catalogue ID of a risk code (interview risks name it).</summary>
    Public Function RiskId(code As String) As Guid
        Return Catalogue.GetRisks(False).First(Function(r) r.ParticipantRiskCd = code).ID
    End Function

    Public Function Family(ParamArray participants As cParticipant()) As cBenefitFamily
        Dim result As New cBenefitFamily With {.ID = Guid.NewGuid(), .LocalAgencyId = 1}
        result.AllParticipants.AddRange(participants)
        Return result
    End Function

    ''' <summary>
    ''' An active participant of the type (I, C, P, B, N) born that many months ago, with an
    ''' application started 30 days ago and a certification covering today that ends in
    ''' certDaysLeft days (infants and children certified in their category).
    ''' </summary>
    Public Function Person(typeCd As String, ageInMonths As Integer, Optional certDaysLeft As Integer = 150, Optional name As String = Nothing) As cParticipant
        Dim started As DateTimeOffset = DateTimeOffset.Now.AddDays(-30)
        Dim p As New cParticipant With {.ID = Guid.NewGuid(), .Name = If(name, typeCd & " " & ageInMonths), .BirthDtDate = Date.Today.AddMonths(-ageInMonths).AddDays(-3)}
        p.cParticipantTypeList.Add(New cParticipantType With {.ParticipantTypeCD = typeCd, .EffectiveDt = started})
        Dim application As New cApplication With {.ID = Guid.NewGuid(), .ApplicationTypeCd = "NEW", .ApplicationDt = started}
        application.cParticipantStatusList.Add(New cParticipantStatus With {.WICStatusCd = "A", .EffectiveDt = started})
        application.cCertificationList.Add(New cCertification With {.ID = Guid.NewGuid(), .StartDt = started,
            .CertificationEndDt = DateTimeOffset.Now.AddDays(certDaysLeft), .CertificationCategoryCd = If(typeCd = "I" OrElse typeCd = "C", typeCd, Nothing)})
        p.cApplicationList.Add(application)
        Return p
    End Function

    ''' <summary>A saved risk record of the participant, daysAgo days ago, with those risk codes.</summary>
    Public Function Record(p As cParticipant, daysAgo As Integer, ParamArray codes As String()) As cRiskHeader
        Dim header As New cRiskHeader With {.ID = Guid.NewGuid(), .Participant_ID = p.ID, .RecordedDt = DateTimeOffset.Now.AddDays(-daysAgo),
            .Cert_ID = p.cApplicationList(0).cCertificationList(0).ID, .InsertDt = DateTimeOffset.Now.AddDays(-daysAgo)}
        For Each code As String In codes
            Dim priority As Short = Catalogue.GetRisks(False).First(Function(r) r.ParticipantRiskCd = code).cParticipantRiskCodePriorityList.Min(Function(r) r.RiskPrtyNr)
            header.cRiskDetList.Add(New cRiskDet With {.ID = Guid.NewGuid(), .ParticipantRiskCd = code, .ParticipantRiskPrtyNr = priority,
                .RiskHeader_ID = header.ID, .ManuallyEnteredIn = True, .InsertDt = header.InsertDt})
        Next
        p.cRiskHeaderList.Add(header)
        Return header
    End Function

    ''' <summary>A measurement collected daysAgo days ago with its growth percentiles.</summary>
    Public Function Measure(p As cParticipant, daysAgo As Integer, Optional weightForLength As Single? = Nothing, Optional bmiForAge As Single? = Nothing,
                            Optional heightForAge As Single? = Nothing) As cAnthro
        Dim anthro As New cAnthro With {.ID = Guid.NewGuid(), .CollectedDt = DateTimeOffset.Now.AddDays(-daysAgo), .RecordedDt = DateTimeOffset.Now.AddDays(-daysAgo)}
        p.cAnthroList.Add(anthro)
        p.WeightHeights.Add(New Custom.WeightHeight With {.AnthroID = anthro.ID, .UnadjustedPercentile = weightForLength})
        p.BMIAges.Add(New Custom.BMIAge With {.AnthroID = anthro.ID, .UnadjustedPercentile = bmiForAge})
        p.HeightAges.Add(New Custom.HeightAge With {.AnthroID = anthro.ID, .UnadjustedPercentile = heightForAge})
        Return anthro
    End Function

End Module
