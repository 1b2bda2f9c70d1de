' Works out which risk codes to auto-assign to the risk header shown in the view, as one part of
' the partial RiskViewPresenter. RiskDetermination reads the view's current participant and risk
' header. From them it derives the latest pregnancy and anthropometric record, growth percentiles,
' age in months, certification status, bloodwork and address flags. Most checks pass these values
' to the IRiskDeterminationService taken from the work item, and each code that applies is added
' through AddAutoAssignedRisk or an AssignRisk helper. The order of checks matters: 103B is
' checked before 103A, 121B before 121A and 131 before 133, and each earlier hit suppresses the
' later check. 401 and 428 go in only when nothing has been assigned before them. RemoveRiskCode
' takes a code out of the header's detail list without emptying it, and the interview helpers find
' the selected infant or child interview to compute the parents' BMIs.
#Region " Imports "

Imports TALMEBEX
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Common
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.Commands
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Commands
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface.Events
Imports TALMEBEX.RiskDeterminationController.Interface.Services
Imports TALMEBEX.RiskDeterminationController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Extension
Imports TALMEBEX.ClinicServicesDataModule.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.ClinicServicesReadOnly.Interface.DTOs
Imports TALMEBEX.Infrastructure.Service.Interface
#End Region

Partial Public Class RiskViewPresenter
    Inherits ClinicServicePresenter(Of IRiskView)

#Region " Variables "


#End Region

#Region "Methods"
    ''' <summary>
    ''' Runs every automatic risk check for the view's current participant against the current risk
    ''' header, adding codes to that header's detail list as it goes. It needs a participant, a
    ''' header and a birth date, because BirthDtDate.Value is read unconditionally below. The
    ''' sequence is order-sensitive: flags such as is103b, is121b and is131 carry results forward,
    ''' and 401 and 428 at the end look at how many risks were already added.
    ''' </summary>
    Private Sub RiskDetermination()
        Dim objRiskDeterminationService As IRiskDeterminationService = WorkItem.Services.Get(Of IRiskDeterminationService)()
        Dim participant As cParticipant = View.CurrentParticipant
        Dim header As cRiskHeader = View.CurrentRiskHeader
        ' The header's recorded date is the cut-off for the latest pregnancy, so risks are judged
        ' as of the header and not as of today.
        Dim latestpregnancy As cPregnancy = participant.GetLatestPregnancy(header.RecordedDt.Date)
        Dim latestAnthro As cAnthro

        'Risk 103b variable
        Dim is103b As Boolean

        'Risks 121b & 131 variables
        Dim is121b As Boolean
        Dim is131 As Boolean

        ' When the latest pregnancy has an actual delivery date, that date is passed together with
        ' the header date to choose the anthro record. Otherwise only the header date is passed,
        ' and this also covers the case of no pregnancy.
        If Not latestpregnancy Is Nothing Then
            If latestpregnancy.ActualDeliveryDt IsNot Nothing Then
                latestAnthro = participant.GetLatestAnthroUsingCollectedDate(latestpregnancy.ActualDeliveryDt.Value.Date, header.RecordedDt.Date)
            Else
                latestAnthro = participant.GetLatestAnthroUsingCollectedDate(header.RecordedDt.Date)
            End If
        Else
            latestAnthro = participant.GetLatestAnthroUsingCollectedDate(header.RecordedDt.Date)
        End If

        ' The birth anthro feeds the checks based on birth data (121 prematurity, 141, 142, 152,
        ' 153) and may be Nothing. Each of those checks guards for that.
        Dim anthroForImportedRisks As cAnthro = participant.CurrentBirthAnthro

        'Initialize variables for risks
        Dim postDeliveryDate As Date? = Nothing
        Dim prePregnancyBMI As Decimal? = Nothing
        Dim mostRecentPrePregnancyBMI As Decimal? = Nothing
        Dim currentBMI As Decimal? = Nothing

        Dim heightForAgePercentile As Single?
        Dim adjHeightForAgePercentile As Single?
        Dim weightForHeightPercentile As Single?
        Dim headCircumferencePercentile As Single?
        Dim adjHeadCircumferencePercentile As Single?
        Dim bmiForAgePercentile As Single?
        Dim isCertInfant As Boolean
        Dim isCertChild As Boolean
        Dim isPregnant As Boolean
        Dim isBreastFeeding As Boolean
        Dim isNonBreastFeeding As Boolean
        Dim participantMonthsOld As Integer
        Dim isMultiFetal As Boolean

        weightForHeightPercentile = FindWeightForHeight(participant, latestAnthro)
        heightForAgePercentile = FindHeightForAge(participant, latestAnthro)
        adjHeightForAgePercentile = FindAdjustedHeightForAge(participant, latestAnthro)
        headCircumferencePercentile = FindCircumferenceForAge(participant, latestAnthro)
        adjHeadCircumferencePercentile = FindAdjustedCircumferenceForAge(participant, latestAnthro)
        bmiForAgePercentile = FindBmiForAge(participant, latestAnthro)
        isCertInfant = participant.GetCertifiedInfant(header.RecordedDt.DateTime)
        isCertChild = participant.GetCertifiedChild(header.RecordedDt.DateTime)
        isPregnant = participant.IsPregnant
        isBreastFeeding = participant.IsBreastfeeding
        isNonBreastFeeding = participant.IsNotBreastfeeding
        ' Age in months runs from the birth date to the header's recorded date. It is used below
        ' for the age cut-offs, for example the under-24-months rule for premature infants.
        participantMonthsOld = participant.CalculateAgeInMonths(participant.BirthDtDate.Value.Date, header.RecordedDt.Date)

        'For risk 502 & 503
        Dim certificationCount As Integer = 0
        Dim associatedInfants As ClientList(Of cParticipant) 'Use for risk 312 & risk 321

        ' The associated infants feed risk 312 directly, and their birth anthros, gathered into
        ' anthroList, feed risk 337.
        associatedInfants = FindAssociatedInfants()

        ' Infants without a birth anthro are skipped, so anthroList can be shorter than
        ' associatedInfants or empty.
        Dim anthroList As New ClientList(Of cAnthro)
        For Each participantItem As cParticipant In associatedInfants
            Dim birthAnthro As cAnthro
            birthAnthro = participantItem.CurrentBirthAnthro
            If Not birthAnthro Is Nothing Then
                anthroList.Add(birthAnthro)
            End If

        Next

        ' The multi-fetal flag comes from the latest pregnancy for pregnant, breastfeeding and
        ' non-breastfeeding participants alike. It stays False for any other category or when
        ' there is no pregnancy, and it is used only in the 133 request.
        If isPregnant AndAlso Not latestpregnancy Is Nothing Then
            isMultiFetal = latestpregnancy.MultifetalIn
        ElseIf isBreastFeeding OrElse isNonBreastFeeding Then
            If Not latestpregnancy Is Nothing Then
                isMultiFetal = latestpregnancy.MultifetalIn
            End If
        End If

        Dim headerOnFirstCertOrNoCert As Boolean = False
        If Not participant.CurrentApplication Is Nothing Then
            ' certificationCount stays 0 when there is no current application, and both 502 and
            ' 503 receive it.
            certificationCount = participant.CurrentApplication.cCertificationList.Count


            ' certificationCount is an Integer, so any non-zero certification count counts as True
            ' here. The flag ends True when there are no certifications, or when the header's
            ' Cert_ID matches the first certification's ID. It stays False when there is no
            ' current application, when Cert_ID is null or Guid.Empty, or when Cert_ID names a
            ' later certification.
            If certificationCount Then
                If View.CurrentRiskHeader.Cert_ID IsNot Nothing AndAlso Not View.CurrentRiskHeader.Cert_ID.Value.Equals(Guid.Empty) Then
                    If Not participant.CurrentApplication.FirstCertification Is Nothing AndAlso View.CurrentRiskHeader.Cert_ID.Value.Equals(participant.CurrentApplication.FirstCertification.ID) Then
                        headerOnFirstCertOrNoCert = True
                    End If
                End If
            Else
                headerOnFirstCertOrNoCert = True
            End If

        End If

        'Risk 101 & 111 & 131 & 133
        If Not latestpregnancy Is Nothing Then
            ' macro: =F856=2, =F857=2, =F858=2
            postDeliveryDate = latestpregnancy.ActualDeliveryDt.GetDateTime()
            ' macro: =F854
            prePregnancyBMI = participant.GetPrePregnancyBMI(latestpregnancy)
            'macro: =F855
            mostRecentPrePregnancyBMI = participant.GetPrePregnancyBMI(latestpregnancy)
        End If
        ' currentBMI stays Nothing when no anthro record was found for the header date.
        If Not latestAnthro Is Nothing Then
            ' macro: =F842
            currentBMI = latestAnthro.BMI
        End If

        ' With no anthro records at all, every BMI and percentile is cleared. Risks that depend
        ' on them then see no data, even if a pregnancy BMI was computed above.
        If participant.cAnthroList.Count <= 0 Then 'Ticket #148967
            prePregnancyBMI = Nothing
            mostRecentPrePregnancyBMI = Nothing
            currentBMI = Nothing
            heightForAgePercentile = Nothing
            adjHeightForAgePercentile = Nothing
            weightForHeightPercentile = Nothing
            headCircumferencePercentile = Nothing
            adjHeadCircumferencePercentile = Nothing
            bmiForAgePercentile = Nothing
        End If

        'Risk 101
        If objRiskDeterminationService.IsAtRisk101(_pregnantPrePregUnderweightBMI, _breastfeedingPrePregUnderweightBMI, _nonBreastfeedingPrePregUnderweightBMI, _breastfeedingUnderweightBMI, isPregnant, isBreastFeeding, isNonBreastFeeding, prePregnancyBMI, currentBMI, postDeliveryDate) Then
            AddAutoAssignedRisk("101")
        End If

        'Risk 103
        If objRiskDeterminationService.IsAtRisk103B(isCertInfant, isCertChild, weightForHeightPercentile, bmiForAgePercentile, participantMonthsOld) Then
            ' is103b records the 103B hit so that 103A is skipped. At most one of the two is
            ' assigned.
            AddAutoAssignedRisk("103B")
            is103b = True
        End If

        ' 103A gets the same inputs as 103B and is evaluated only when 103B did not apply.
        If Not is103b AndAlso objRiskDeterminationService.IsAtRisk103A(isCertInfant, isCertChild, weightForHeightPercentile, bmiForAgePercentile, participantMonthsOld) Then
            AddAutoAssignedRisk("103A")
        End If

        'Risk 111
        If objRiskDeterminationService.IsAtRisk111(_pregnantPrePregOverWeightBMI, _breastfeedingPrePregOverWeightBMI, _nonBreastfeedingPrePregOverWeightBMI, _breastfeedingOverWeightBMI, isPregnant, isBreastFeeding, isNonBreastFeeding, prePregnancyBMI, currentBMI, postDeliveryDate) Then
            AddAutoAssignedRisk("111")
        End If

        'Risk 113
        If objRiskDeterminationService.IsAtRisk113(isCertChild, participantMonthsOld, weightForHeightPercentile, bmiForAgePercentile, CType(currentBMI, Single?), False) Then
            AddAutoAssignedRisk("113")
        End If

        'Risk 115
        If objRiskDeterminationService.IsAtRisk115(isCertInfant, isCertChild, weightForHeightPercentile, participantMonthsOld) Then
            AddAutoAssignedRisk("115")
        End If

        'Risk 114
        AssignRisk114(objRiskDeterminationService, weightForHeightPercentile, bmiForAgePercentile, header.Cert_ID, latestAnthro)

        'Risk 121
        If isCertInfant OrElse isCertChild Then
            ' macro: =F856
            Dim bornPremature As Boolean = If(Not anthroForImportedRisks Is Nothing AndAlso anthroForImportedRisks.PrematureIn IsNot Nothing, CBool(anthroForImportedRisks.PrematureIn), False)
            ' A premature participant under 24 months is judged on adjusted height-for-age, and
            ' everyone else on raw height-for-age. For example, a premature 10-month-old uses the
            ' adjusted percentile, and the same child at 30 months uses the raw one.
            If participantMonthsOld < 24 AndAlso bornPremature Then
                If objRiskDeterminationService.IsAtRisk121B(isCertInfant, isCertChild, adjHeightForAgePercentile, participantMonthsOld, bornPremature) Then
                    is121b = True
                    AddAutoAssignedRisk("121B")
                End If
            Else
                If objRiskDeterminationService.IsAtRisk121B(isCertInfant, isCertChild, heightForAgePercentile, participantMonthsOld, bornPremature) Then
                    is121b = True
                    AddAutoAssignedRisk("121B")
                End If
            End If
        End If

        ' 121A repeats the 121B percentile choice and runs only when 121B was not assigned, so the
        ' two never appear together.
        If Not is121b Then
            If isCertInfant OrElse isCertChild Then
                ' macro: =F856
                Dim bornPremature As Boolean = If(Not anthroForImportedRisks Is Nothing AndAlso anthroForImportedRisks.PrematureIn IsNot Nothing, CBool(anthroForImportedRisks.PrematureIn), False)
                If participantMonthsOld < 24 AndAlso bornPremature Then
                    If objRiskDeterminationService.IsAtRisk121A(isCertInfant, isCertChild, adjHeightForAgePercentile, participantMonthsOld, bornPremature) Then
                        AddAutoAssignedRisk("121A")
                    End If
                Else
                    If objRiskDeterminationService.IsAtRisk121A(isCertInfant, isCertChild, heightForAgePercentile, participantMonthsOld, bornPremature) Then
                        AddAutoAssignedRisk("121A")
                    End If
                End If
            End If
        End If

        ' 131 needs a latest anthro record, and a null InadequateWeightGainIn counts as False.
        If latestAnthro IsNot Nothing Then
            'Risk 131
            If objRiskDeterminationService.IsAtRisk131(isPregnant, (latestAnthro.InadequateWeightGainIn IsNot Nothing AndAlso latestAnthro.InadequateWeightGainIn.Value)) Then
                ' is131 is set only when 131 is assigned, and it suppresses the 133 check
                ' below.
                is131 = True
                AddAutoAssignedRisk("131")
            End If
        End If

        'Risk 132
        AssignRisk132(objRiskDeterminationService)

        'Risk 133
        If latestAnthro IsNot Nothing AndAlso Not is131 Then
            ' CInt rounds the Decimal weight gain to the nearest integer, with ties to even. For
            ' example, 12.5 becomes 12, 13.5 becomes 14 and 12.6 becomes 13. A null gain stays
            ' null.
            Dim mrpWG As Decimal? = GetPregnancyWeightGained(participant)
            Dim mostRecentPregnancyWeightGained As Nullable(Of Integer)
            If mrpWG.HasValue Then
                mostRecentPregnancyWeightGained = CInt(mrpWG.Value)
            End If
            ' The 133 request carries the breastfeeding and non-breastfeeding BMI thresholds from
            ' the presenter's fields with the category flags computed above. A null
            ' ExcessiveWeightGainIn on the latest anthro becomes False.
            Dim risk133Request = New Risk133Request With {.BreastfeedingPrePregnancyUnderweightBmiSysParm = Me._breastfeedingPrePregUnderweightBMI,
                                                           .BreastfeedingPrePregnancyOverweightBmiSysParm = Me._breastfeedingPrePregOverWeightBMI,
                                                           .BreastfeedingPrePregnancyObeseBmiSysParm = Me._breastfeedingPrePregObeseBMI,
                                                           .NonBreastfeedingPrePregnancyUnderweightBmiSysParm = Me._nonBreastfeedingPrePregUnderweightBMI,
                                                           .NonBreastfeedingPrePregnancyOverweightBmiSysParm = Me._nonBreastfeedingPrePregOverWeightBMI,
                                                           .NonBreastfeedingPrePregnancyObeseSysParm = Me._nonBreastfeedingPrePregObeseBMI,
                                                           .IsPregnant = isPregnant,
                                                           .IsBreastfeeding = isBreastFeeding,
                                                           .IsNotBreastfeeding = isNonBreastFeeding,
                                                           .PrePregnancyBmi = prePregnancyBMI,
                                                           .MostRecentPregnancyPrePregnancyBmi = mostRecentPrePregnancyBMI,
                                                           .MostRecentPregnancyWeightGained = mostRecentPregnancyWeightGained,
                                                           .Is133InAnthro = If(latestAnthro.ExcessiveWeightGainIn IsNot Nothing AndAlso latestAnthro.ExcessiveWeightGainIn IsNot Nothing, latestAnthro.ExcessiveWeightGainIn.Value, False),
                                                           .IsMultiFetal = isMultiFetal
                                                          }
            If objRiskDeterminationService.IsAtRisk133(risk133Request) Then
                AddAutoAssignedRisk("133")
            End If
        End If

        'Risk 134  
        If participant.IsChild OrElse participant.IsInfant Then
            ' 134 is not passed to the service. It is copied over only when the interview already
            ' recorded it and the participant is a child or an infant.
            If InterviewRiskExists("134") Then
                AddAutoAssignedRisk("134")
            End If
        End If

        'Risk 135
        AssignRisk135(objRiskDeterminationService, If(latestAnthro IsNot Nothing AndAlso latestAnthro.InadequateWeightGainIn IsNot Nothing, latestAnthro.InadequateWeightGainIn.Value, False))

        'Risk 141a
        If Not anthroForImportedRisks Is Nothing AndAlso objRiskDeterminationService.IsAtRisk141A(isCertInfant, isCertChild, anthroForImportedRisks.WeightLBS, participantMonthsOld) Then
            AddAutoAssignedRisk("141A")
        End If

        'Risk 141b
        If Not anthroForImportedRisks Is Nothing AndAlso objRiskDeterminationService.IsAtRisk141B(isCertInfant, isCertChild, anthroForImportedRisks.WeightLBS, participantMonthsOld) Then
            AddAutoAssignedRisk("141B")
        End If

        'Risk 142a
        If Not anthroForImportedRisks Is Nothing Then
            ' macro: =Preg!B$133 > 37 = Preg!C$133
            If Not anthroForImportedRisks.PrematureIn142a.HasValue Then
                ' The 142a flag is derived only when it has not already been set. Diagnosed weeks
                ' take precedence over plain weeks of gestation, and under 37 weeks counts, so 36
                ' gives True and 37 gives False. With neither week count the flag stays null. The
                ' value is written back onto the birth anthro object.
                If anthroForImportedRisks.DiagnosedWeeksGestationNr.HasValue Then
                    anthroForImportedRisks.PrematureIn142a = anthroForImportedRisks.DiagnosedWeeksGestationNr.Value < 37
                ElseIf anthroForImportedRisks.WeeksGestationNr.HasValue Then
                    anthroForImportedRisks.PrematureIn142a = anthroForImportedRisks.WeeksGestationNr.Value < 37
                End If
            End If
            If objRiskDeterminationService.IsAtRisk142a(isCertInfant, isCertChild, anthroForImportedRisks.PrematureIn142a, participantMonthsOld) Then
                AddAutoAssignedRisk("142a")
            End If
        End If

        'Risk 142b
        If Not anthroForImportedRisks Is Nothing Then
            ' macro: =Preg!B$133 > 37 = Preg!C$133
            If Not anthroForImportedRisks.PrematureIn142b.HasValue Then
                ' The 142b flag is derived the same way, but covers 37 up to 38 weeks inclusive.
                ' For example, 36 gives False, 38 gives True and 39 gives False.
                If anthroForImportedRisks.DiagnosedWeeksGestationNr.HasValue Then
                    anthroForImportedRisks.PrematureIn142b = anthroForImportedRisks.DiagnosedWeeksGestationNr.Value >= 37 AndAlso anthroForImportedRisks.DiagnosedWeeksGestationNr.Value < 39
                ElseIf anthroForImportedRisks.WeeksGestationNr.HasValue Then
                    anthroForImportedRisks.PrematureIn142b = anthroForImportedRisks.WeeksGestationNr.Value >= 37 AndAlso anthroForImportedRisks.WeeksGestationNr.Value < 39
                End If
            End If
            If objRiskDeterminationService.IsAtRisk142b(isCertInfant, isCertChild, anthroForImportedRisks.PrematureIn142b, participantMonthsOld) Then
                AddAutoAssignedRisk("142b")
            End If
        End If

        'Risk 152
        ' macro: =F856
        If isCertInfant OrElse isCertChild Then
            ' Unlike 121, head circumference for 152 uses the adjusted percentile for any
            ' premature participant, with no 24-month limit.
            Dim bornPremature As Boolean = If(Not anthroForImportedRisks Is Nothing AndAlso anthroForImportedRisks.PrematureIn IsNot Nothing, CBool(anthroForImportedRisks.PrematureIn), False)
            If bornPremature Then
                If objRiskDeterminationService.IsAtRisk152(isCertInfant, isCertChild, adjHeadCircumferencePercentile, participantMonthsOld, bornPremature) Then
                    AddAutoAssignedRisk("152")
                End If
            Else
                If objRiskDeterminationService.IsAtRisk152(isCertInfant, isCertChild, headCircumferencePercentile, participantMonthsOld, bornPremature) Then
                    AddAutoAssignedRisk("152")
                End If
            End If
        End If

        'Risk 153
        If Not anthroForImportedRisks Is Nothing AndAlso objRiskDeterminationService.IsAtRisk153(anthroForImportedRisks.LGAIn) Then
            AddAutoAssignedRisk("153")
        End If

        'Risk 201
        Dim bloodlatestLabResult As cBloodWork = participant.GetLatestBloodworkUsingCollectedDate(header.RecordedDt.Date) 'latestLabResult
        Dim isHematocritNormal As Boolean?
        Dim isHemoglobinNormal As Boolean?

        isHematocritNormal = participant.IsBloodworkHematocritNormal(bloodlatestLabResult, latestpregnancy)
        isHemoglobinNormal = participant.IsBloodworkHemoglobinNormal(bloodlatestLabResult, latestpregnancy)

        ' Only a result that is known and abnormal triggers 201; a null (unknown) result never
        ' does. isHematocritNormal holds the hematocrit check and isHemoglobinNormal the hemoglobin check.
        If (isHematocritNormal.HasValue AndAlso Not isHematocritNormal.Value) OrElse (isHemoglobinNormal.HasValue AndAlso Not isHemoglobinNormal.Value) Then
            AddAutoAssignedRisk("201")
        End If

        'Risk 211
        Dim isLead As Boolean = False
        Dim leadTestValue As Nullable(Of Decimal)

        ' 211 is evaluated only when the participant has current bloodwork. Both codes are
        ' compared trimmed and upper-cased, so " yes " matches "YES".
        If Not participant.CurrentBloodWork Is Nothing Then
            If Not participant.CurrentBloodWork.LeadTestinLastYearCd Is Nothing AndAlso participant.CurrentBloodWork.LeadTestinLastYearCd.Trim.ToUpper = "YES" Then
                isLead = True
            End If

            If Not participant.CurrentBloodWork.LeadLevelHighCd Is Nothing AndAlso participant.CurrentBloodWork.LeadLevelHighCd.Trim.ToUpper = "YES" Then
                ' leadTestValue stays null unless the high-lead code is YES, and in that case it
                ' is set to 10 before it goes to the service.
                leadTestValue = 10
            End If

            If objRiskDeterminationService.IsAtRisk211(isLead, leadTestValue) Then
                AddAutoAssignedRisk("211")
            End If
        End If

        'Risk 312
        If associatedInfants.Count > 0 Then
            If Not latestpregnancy Is Nothing Then
                'macro: =ROUND(EBDelivery,3)

                Dim ebDeliveryList As List(Of Decimal) = New List(Of Decimal)
                Dim ebDelivery As Decimal

                ' ebDelivery is declared outside the loop, so it keeps the smallest birth weight
                ' seen so far among infants born on the delivery date, with 0 meaning none yet.
                ' Each iteration after the first match appends that running minimum to the list.
                ' For example, matching infants weighing 6.2 and then 5.8 give the list [6.2,
                ' 5.8].
                For Each assignedItem As cParticipant In associatedInfants
                    'macro: =ROUND(EBInfantBirth,3)
                    If latestpregnancy.ActualDeliveryDtDate.HasValue And assignedItem.BirthDtDate IsNot Nothing AndAlso latestpregnancy.ActualDeliveryDtDate.Value.Equals(assignedItem.BirthDtDate.Value) Then
                        If Not assignedItem.BirthWeightLBS Is Nothing Then
                            If ebDelivery = 0 OrElse assignedItem.BirthWeightLBS.Value < ebDelivery Then
                                ebDelivery = assignedItem.BirthWeightLBS.Value
                            End If
                        End If
                    End If

                    If ebDelivery > 0 Then
                        ebDeliveryList.Add(ebDelivery)
                    End If
                Next

                ' With no matching infant, or no birth weight recorded, ebDeliveryList is empty
                ' when it reaches the 312 check.
                If objRiskDeterminationService.IsAtRisk312(isBreastFeeding, isNonBreastFeeding, ebDeliveryList) Then
                    AddAutoAssignedRisk("312")
                End If

            End If

        End If

        'Risk 321A
        AssignRisk321(latestpregnancy, objRiskDeterminationService)

        'Risk 331a
        If Not latestpregnancy Is Nothing Then
            ' 331A passes the nullable birth date, while 331B below passes BirthDtDate.Value. Both
            ' use the latest pregnancy's last menstrual period.
            If objRiskDeterminationService.IsAtRisk331A(isPregnant, isBreastFeeding, isNonBreastFeeding, latestpregnancy.LastMenstrualPeriod.GetDateTime, participant.BirthDtDate) Then
                AddAutoAssignedRisk("331A")
            End If
        End If

        'Risk 331b
        If Not latestpregnancy Is Nothing Then
            If objRiskDeterminationService.IsAtRisk331B(isPregnant, isBreastFeeding, isNonBreastFeeding, latestpregnancy.LastMenstrualPeriod.GetDateTime, participant.BirthDtDate.Value) Then
                AddAutoAssignedRisk("331B")
            End If
        End If

        'Risk 332
        AssignRisk332(isPregnant, isBreastFeeding, isNonBreastFeeding, participant, latestpregnancy, objRiskDeterminationService)

        'Risk 333
        AssignRisk333(objRiskDeterminationService, latestpregnancy)

        'Risk 334
        AssignRisk334(objRiskDeterminationService, latestpregnancy)

        'Risk 335
        AssignRisk335(objRiskDeterminationService)

        'Risk 337
        If anthroList.Count > 0 Then
            ' Only the LGA flags that have a value are collected, so infants with an unknown LGA
            ' status are left out of the 337 check.
            Dim lGAInList As List(Of Boolean) = New List(Of Boolean)

            For Each assignedItem As cAnthro In anthroList
                If Not assignedItem.LGAIn.Equals(Nothing) Then
                    If Not assignedItem.LGAIn Is Nothing Then
                        lGAInList.Add(assignedItem.LGAIn.Value)
                    End If
                End If
            Next

            If objRiskDeterminationService.IsAtRisk337(isBreastFeeding, isNonBreastFeeding, lGAInList) Then
                AddAutoAssignedRisk("337")
            End If
        End If

        'Risk 371
        AssignRisk371(objRiskDeterminationService)

        'Risk 372a 
        AssignRisk372A(objRiskDeterminationService)

        'Risk 372b
        If objRiskDeterminationService.IsAtRisk372B(isPregnant, isBreastFeeding, isNonBreastFeeding, InterviewRiskExists("372B")) Then
            AddAutoAssignedRisk("372B")
        End If

        'Risk 502
        If objRiskDeterminationService.IsAtRisk502(participant.IsVOCApplicationType, certificationCount, headerOnFirstCertOrNoCert) Then
            AddAutoAssignedRisk("502")
        End If

        'Risk 503
        If objRiskDeterminationService.IsAtRisk503(isPregnant, participant.IsPreCertifiedApplicationType, certificationCount, headerOnFirstCertOrNoCert) Then
            AddAutoAssignedRisk("503")
        End If

        'Risk 602f
        If objRiskDeterminationService.IsAtRisk602F(isPregnant, isBreastFeeding, participant.BirthDtDate, InterviewRiskExists("338")) Then
            AddAutoAssignedRisk("602F")
        End If

        'Risk 701
        AssignRisk701(objRiskDeterminationService)

        ' 801 and 802 read the homeless and migrant flags from the family's current physical
        ' address, and both are skipped when there is none.
        If Not _datamodule.BenefitFamily.CurrentPhysicalAddress() Is Nothing Then
            'Risk 801
            If objRiskDeterminationService.IsAtRisk801(_datamodule.BenefitFamily.CurrentPhysicalAddress.HomelessIn) Then
                AddAutoAssignedRisk("801")
            End If

            'Risk 802
            If objRiskDeterminationService.IsAtRisk802(_datamodule.BenefitFamily.CurrentPhysicalAddress.MigrantIn) Then
                AddAutoAssignedRisk("802")
            End If
        End If

        'Risk 903
        If objRiskDeterminationService.IsAtRisk903(participant.FosterChildIn, participant.FosterChildDt.GetDateTime, participant.FosterChildChangeDt.GetDateTime) Then
            AddAutoAssignedRisk("903")
        End If

        'Risk 904
        AssignRisk904(objRiskDeterminationService)

        'Risk 601 & 702
        AssignRisk601Or702()

        'Risk 401 
        If objRiskDeterminationService.IsAtRisk401(isCertChild, isPregnant, isBreastFeeding, isNonBreastFeeding, participantMonthsOld, InterviewRiskExists("401")) Then
            ' Add Auto assigned Risk 401 only if no other risk is assigned.
            If View.CurrentRiskHeader.cRiskDetList.Count <= 0 Then
                AddAutoAssignedRisk("401")
            Else
                _b401NotAssigned = True
            End If
        End If

        'Risk 428 
        If objRiskDeterminationService.IsAtRisk428(isCertInfant, isCertChild, participantMonthsOld, InterviewRiskExists("428")) Then
            ' Add Auto assigned Risk 428 only if no other risk is assigned.
            If View.CurrentRiskHeader.cRiskDetList.Count <= 0 Then
                AddAutoAssignedRisk("428")
            Else
                _b428NotAssigned = True
            End If
        End If

        ' RemoveRiskCode drops a 428 detail only when the list holds more than one entry. A 428
        ' that is the sole risk therefore survives.
        RemoveRiskCode("428")
    End Sub

    ''' <summary>
    ''' Removes the first detail with the given code from the current header, but only when at least
    ''' one other detail remains. For example, [428] stays as it is, while [428, 201] becomes [201].
    ''' With no header, an empty list or no match, it does nothing, and any later duplicates of the
    ''' code are kept.
    ''' </summary>
    Public Sub RemoveRiskCode(ByVal riskCd As String)
        If Not View.CurrentRiskHeader Is Nothing AndAlso View.CurrentRiskHeader.cRiskDetList.Count > 0 Then
            Dim riskdetlist = From riskDet In View.CurrentRiskHeader.cRiskDetList Where riskDet.ParticipantRiskCd = riskCd
            Dim riskDetail As cRiskDet = (From riskdet In riskdetlist Select riskdet).FirstOrDefault()
            If riskDetail IsNot Nothing Then
                If View.CurrentRiskHeader.cRiskDetList.Count > 1 Then
                    View.CurrentRiskHeader.cRiskDetList.Remove(riskDetail)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Finds the interview record whose Id matches the view's selected interview. Category "I"
    ''' searches the infant interview list and "C" the child list, after trimming. Any other
    ''' category, or no selection, returns Nothing.
    ''' </summary>
    Private Function GetInterviewAssociatedWithRisk(ByVal participant As cParticipant) As InterviewEvaluation
        Dim interview As InterviewEvaluation = Nothing
        If View.SelectedInterview IsNot Nothing Then
            Dim fndProperty As New Hashtable
            fndProperty.Add("Id", View.SelectedInterview.RecordId)

            If Not String.IsNullOrEmpty(View.SelectedInterview.Category) Then
                Select Case View.SelectedInterview.Category.Trim
                    Case "I"
                        interview = participant.cInterviewInfantList.FindFirstInTheList(fndProperty)
                    Case "C"
                        interview = participant.cInterviewChildList.FindFirstInTheList(fndProperty)
                End Select
            End If
        End If
        Return interview
    End Function

    ''' <summary>
    ''' Both outputs are reset to Nothing first, so callers get nulls when there is no header or no
    ''' matching interview.
    ''' </summary>
    Private Sub GetMomAndDadBMIFromInterview(ByVal participant As cParticipant, ByRef momsBMI As Decimal?, ByRef dadsBMI As Decimal?)
        momsBMI = Nothing
        dadsBMI = Nothing
        Dim header As cRiskHeader = View.CurrentRiskHeader
        If header IsNot Nothing Then
            ' A certified infant uses the infant interview and the mother's pre-pregnancy weight.
            ' Anyone else uses the child interview and the mother's current weight.
            If participant.GetCertifiedInfant(header.RecordedDt.DateTime) Then
                'Get the most recent infant interview associated with the risk, don't worry about InterviewDate
                Dim relatedInterview As InterviewEvaluation = GetInterviewAssociatedWithRisk(participant)
                Dim interviewInfant As cInterviewInfant = Nothing
                If relatedInterview IsNot Nothing Then
                    ' The cast assumes the selected interview's category matches the participant's
                    ' certification. A child-category record found for a certified infant would
                    ' fail this conversion.
                    interviewInfant = CType(relatedInterview, cInterviewInfant)
                    dadsBMI = CalculateBMI(interviewInfant.DadHeightInches, interviewInfant.DadWeightLBS)
                    momsBMI = CalculateBMI(interviewInfant.MomHeightInches, interviewInfant.MomPrePregWeightLBS)
                End If

            Else
                'Get the most recent child interview associated with the risk, don't worry about InterviewDate
                Dim relatedInterview As InterviewEvaluation = GetInterviewAssociatedWithRisk(participant)
                Dim interviewChild As cInterviewChild = Nothing
                If relatedInterview IsNot Nothing Then
                    ' The child branch relies on the same match between the interview category and
                    ' the participant's certification. The father's BMI uses height and weight the
                    ' same way in both branches.
                    interviewChild = CType(relatedInterview, cInterviewChild)
                    dadsBMI = CalculateBMI(interviewChild.DadHeightInches, interviewChild.DadWeightLBS)
                    momsBMI = CalculateBMI(interviewChild.MomHeightInches, interviewChild.MomCurrentWeightLBS)
                End If
            End If
        End If
    End Sub
#End Region

End Class
