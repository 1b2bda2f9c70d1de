' Validates a participant's risk assignment before saving, saves the benefit family, and supplies
' BMI, growth-percentile, associated-infant and pregnancy weight-gain helpers for the risk view.
' Validate runs the framework validation on the current risk header, then appends custom results
' for disallowed code pairs, age limits, codes that must stand alone and prior-certification
' conditions. It shows those results before adding separate not-assigned notices. Save calls
' SaveBenefitFamily and, only on success, assigns staff and rebinds the view to the same header.
' The lookup helpers all match a participant's measurement record to an anthropometric entry by
' its ID.
#Region "Imports"

Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.CSViewModule
Imports Microsoft.Practices.EnterpriseLibrary.Validation

#End Region

Partial Public Class RiskViewPresenter
    Inherits ClinicServicePresenter(Of IRiskView)

#Region "Member Variables"
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Returns True only when the header-level results collection stays empty; results are
    ''' accumulated in order and displayed together, and the not-assigned notices are reported
    ''' separately so they never change the return value.
    ''' </summary>
    Function Validate() As Boolean
        Dim bIsValid As Boolean
        Dim valResults As ValidationResults
        Dim valResultsNotAssigned As ValidationResults
        Dim part As cParticipant
        Dim currentRisk As cRiskHeader
        Dim warningList As List(Of String)
        Dim riskCodeList As List(Of String)

        Dim riskDet121A As cRiskDet
        Dim riskDet121B As cRiskDet
        Dim riskDet131 As cRiskDet
        Dim riskDet133 As cRiskDet
        Dim riskDet343 As cRiskDet
        Dim riskDet363 As cRiskDet
        Dim riskDet103A As cRiskDet
        Dim riskDet103B As cRiskDet
        Dim riskDet401 As cRiskDet
        Dim riskDet428 As cRiskDet
        Dim riskDet501 As cRiskDet
        Dim riskDet101 As cRiskDet
        Dim riskDet111 As cRiskDet

        'If the disallowed risk codes by age are assigned, do not save.
        'If the disallowed risk codes by WIC Status are assigned, send a warning to the user

        part = Me.View.CurrentParticipant
        currentRisk = Me.View.CurrentRiskHeader

        ' Framework validation goes first so the custom results below land in the same collection
        ' and one IsValid check covers both.
        valResults = Validation.Validate(Of cRiskHeader)(currentRisk)

        'As per TWS items #5612. Begin
        riskDet121A = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "121A"}})
        riskDet121B = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "121B"}})
        riskDet131 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "131"}})
        riskDet133 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "133"}})
        riskDet343 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "343"}})
        riskDet363 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "363"}})
        riskDet103A = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "103A"}})
        riskDet103B = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "103B"}})
        riskDet401 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "401"}})
        riskDet428 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "428"}})
        riskDet501 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "501"}})
        riskDet101 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "101"}})
        riskDet111 = currentRisk.cRiskDetList.FindFirstInTheList(New Hashtable From {{"ParticipantRiskCd", "111"}})

        ' AndAlso binds tighter than OrElse, so the pair is skipped when either detail is flagged
        ' as copied from a previous record; e.g. 121A new and 121B new adds a 10025 result, while
        ' 121A new and 121B copied adds nothing.
        If riskDet121A Is Nothing = False AndAlso riskDet121B Is Nothing = False Then
            If riskDet121A.CopiedFromPreviousIn.HasValue AndAlso riskDet121A.CopiedFromPreviousIn.Value = True OrElse
               riskDet121B.CopiedFromPreviousIn.HasValue AndAlso riskDet121B.CopiedFromPreviousIn.Value = True Then

            Else
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 121A")
                riskCodeList.Add("Risk 121B")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10025", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If
        ' The same copied-from-previous exemption applies to this pair and the three that follow,
        ' each adding its own 10025 result.
        If riskDet103A Is Nothing = False AndAlso riskDet103B Is Nothing = False Then
            If riskDet103A.CopiedFromPreviousIn.HasValue AndAlso riskDet103A.CopiedFromPreviousIn.Value = True OrElse
               riskDet103B.CopiedFromPreviousIn.HasValue AndAlso riskDet103B.CopiedFromPreviousIn.Value = True Then

            Else
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 103A")
                riskCodeList.Add("Risk 103B")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10025", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If

        If riskDet101 Is Nothing = False AndAlso riskDet111 Is Nothing = False Then
            If riskDet101.CopiedFromPreviousIn.HasValue AndAlso riskDet101.CopiedFromPreviousIn.Value = True OrElse
               riskDet111.CopiedFromPreviousIn.HasValue AndAlso riskDet111.CopiedFromPreviousIn.Value = True Then

            Else
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 101")
                riskCodeList.Add("Risk 111")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10025", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If

        If riskDet131 Is Nothing = False AndAlso riskDet133 Is Nothing = False Then
            If riskDet131.CopiedFromPreviousIn.HasValue AndAlso riskDet131.CopiedFromPreviousIn.Value = True OrElse
               riskDet133.CopiedFromPreviousIn.HasValue AndAlso riskDet133.CopiedFromPreviousIn.Value = True Then

            Else
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 131")
                riskCodeList.Add("Risk 133")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10025", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If

        If riskDet343 Is Nothing = False AndAlso riskDet363 Is Nothing = False Then
            If riskDet343.CopiedFromPreviousIn.HasValue AndAlso riskDet343.CopiedFromPreviousIn.Value = True OrElse
               riskDet363.CopiedFromPreviousIn.HasValue AndAlso riskDet363.CopiedFromPreviousIn.Value = True Then

            Else
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 343")
                riskCodeList.Add("Risk 363")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10025", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If


        ' Months 4 through 23 pass; e.g. AgeInMonths 3 or 24 adds a result, 23 does not. Uses Or,
        ' so both comparisons are evaluated.
        If riskDet428 Is Nothing = False AndAlso (part.AgeInMonths < 4 Or part.AgeInMonths >= 24) Then
            riskCodeList = New List(Of String)
            riskCodeList.Add("Risk 428")
            ' The age goes in as the second message argument, so a 3-month-old yields the list
            ' "Risk 428", "3".
            riskCodeList.Add(part.AgeInMonths.ToString)

            valResults.AddResult(New WICValidationResult(riskCodeList, "10042", Me, "Assigned Risks", Nothing, Nothing))
        End If

        'Check if the disallowed codes are present in the added Risk Codes, and if so set the warning
        If currentRisk.cRiskDetList.Count > 1 Then
            ' Reached only when more than one detail exists, so 401, 428 or 501 assigned alone
            ' passes, but any of them alongside another code adds a 10026 result per code; 428 can
            ' therefore collect both 10042 and 10026.
            If riskDet401 Is Nothing = False Then
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 401")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10026", Me, "Assigned Risks", Nothing, Nothing))
            End If
            If riskDet428 Is Nothing = False Then
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 428")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10026", Me, "Assigned Risks", Nothing, Nothing))
            End If
            If riskDet501 Is Nothing = False Then
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 501")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10026", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If

        If riskDet501 Is Nothing = False Then
            Dim certification As cCertification = Nothing
            Dim riskHeader As cRiskHeader
            Dim riskDet As cRiskDet
            Dim bFound As Boolean = False
            Dim application As cApplication
            Dim bEverCertified As Boolean = False

            ' Adds 10027 when the participant's certification count is zero; the checks that
            ' follow still run.
            If part.NoOfCertifications = 0 Then
                riskCodeList = New List(Of String)
                riskCodeList.Add("Risk 501")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10027", Me, "Assigned Risks", Nothing, Nothing))
            End If

            ' A header already tied to a non-empty certification ID is compared against the
            ' previous certification; otherwise the current one is used.
            If currentRisk.Cert_ID.HasValue = True AndAlso currentRisk.Cert_ID.Value.Equals(Guid.Empty) = False Then
                certification = Me.View.CurrentParticipant.PreviousCertification
            Else
                certification = Me.View.CurrentParticipant.CurrentCertification
            End If
            If certification Is Nothing = False Then
                ' Scans every header on the chosen certification for a trimmed "501" code; bFound
                ' stops both loops, so at most one 10028 result is added.
                For Each riskHeader In Me.View.CurrentParticipant.cRiskHeaderList.FindIntheList(New Hashtable From {{"Cert_ID", certification.ID}})
                    For Each riskDet In riskHeader.cRiskDetList
                        If String.IsNullOrEmpty(riskDet.ParticipantRiskCd) = False AndAlso riskDet.ParticipantRiskCd.Trim = "501" Then
                            riskCodeList = New List(Of String)
                            riskCodeList.Add("Risk 501")
                            valResults.AddResult(New WICValidationResult(riskCodeList, "10028", Me, "Assigned Risks", Nothing, Nothing))
                            bFound = True
                            Exit For
                        End If
                    Next
                    If bFound Then
                        Exit For
                    End If
                Next
            End If

            ' bEverCertified is set to True when any application holds at least one certification.
            For Each application In part.cApplicationList
                ' Any application with at least one certification counts, independent of
                ' NoOfCertifications above.
                If application.cCertificationList.Count > 0 Then
                    bEverCertified = True
                    Exit For
                End If
            Next
            ' Pregnancy takes precedence: a pregnant participant gets the pregnancy 10029 result,
            ' and the never-certified 10029 result is added only for non-pregnant participants.
            If part.IsPregnant = True Then
                riskCodeList = New List(Of String)
                riskCodeList.Add("the participant is Pregnant")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10029", Me, "Assigned Risks", Nothing, Nothing))
            ElseIf bEverCertified = False Then
                riskCodeList = New List(Of String)
                riskCodeList.Add("the participant has never been certifed")
                valResults.AddResult(New WICValidationResult(riskCodeList, "10029", Me, "Assigned Risks", Nothing, Nothing))
            End If
        End If

        ' An empty detail list always adds 9002 whatever else happened, so a header with no risks
        ' can never pass.
        If currentRisk.cRiskDetList.Count <= 0 Then
            warningList = New List(Of String)
            warningList.Add("Assigned Risks")
            valResults.AddResult(New WICValidationResult(warningList, "9002", Me, "Assigned Risks", Nothing, Nothing))
        End If

        ' Only the collected header-level results are shown here; the not-assigned notices are
        ' appended afterward.
        Me.DisplayErrorMessages(valResults)
        'As per TWS items #5612. End

        valResultsNotAssigned = New ValidationResults


        'TFS Enhancement 7690 - Not Assigned message
        If _b401NotAssigned Then
            ' The flag is cleared right after it is reported, so each notice appears once per time
            ' the flag is set.
            warningList = New List(Of String)
            warningList.Add("Risk 401")
            valResultsNotAssigned.AddResult(New WICValidationResult(warningList, "10047", Me, "Assigned Risks", Nothing, Nothing))

            _b401NotAssigned = False
        End If

        If _b428NotAssigned Then
            warningList = New List(Of String)
            warningList.Add("Risk 428")
            valResultsNotAssigned.AddResult(New WICValidationResult(warningList, "10047", Me, "Assigned Risks", Nothing, Nothing))
            _b428NotAssigned = False
        End If

        ' These notices go through a separate collection and conversion, so they are displayed
        ' without affecting bIsValid.
        Me.AppendErrorMessages(Me.TransformValidationResultsToErrorList(valResultsNotAssigned))


        ' Enterprise Library's ValidationResults is valid only when it holds no results, so any
        ' result added above, including ones labeled as warnings, blocks the save.
        bIsValid = valResults.IsValid
        Return bIsValid
    End Function
#End Region

#Region "Implemented methods/properties"
    ''' <summary>
    ''' Returns SaveBenefitFamily's outcome; on failure neither staff assignment nor rebinding
    ''' happens and the view keeps its current state.
    ''' </summary>
    Protected Overrides Function Save() As Boolean
        Dim bIsSaveSuccessful As Boolean
        Dim headerID As Guid = Guid.Empty

        ' The header ID is read before saving so the view can reselect that same header afterward;
        ' an empty ID means no header was shown.
        If Not Me.View.CurrentRiskHeader Is Nothing Then
            headerID = Me.View.CurrentRiskHeader.ID
        End If

        bIsSaveSuccessful = SaveBenefitFamily()
        If bIsSaveSuccessful Then
            AssignStaffPersonForHRResolved()
            ' A known header is rebound by ID; otherwise the parameterless BindData is used.
            If headerID <> Guid.Empty Then
                Me.View.BindData(headerID)
            Else
                Me.View.BindData()
            End If

        End If

        Return bIsSaveSuccessful
    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Returns Nothing if either input is missing, 0 when height or weight converts to zero, else
    ''' BMI rounded to two decimals.
    ''' </summary>
    Private Function CalculateBMI(heightInInches As Byte?, weightInPounds As Short?) As Decimal?
        Dim bmi As Decimal?
        bmi = Nothing

        If heightInInches.HasValue AndAlso weightInPounds.HasValue Then
            Dim heightInMeters As Decimal
            Dim weightInKg As Decimal

            ' Converts inches to meters and pounds to kilograms before applying kg / m².
            heightInMeters = heightInInches.Value * 0.0254D
            weightInKg = weightInPounds.Value * 0.45359D


            ' The zero checks return 0 instead of dividing; a zero height would otherwise divide
            ' by zero.
            If heightInMeters = 0 Then
                bmi = 0
            ElseIf weightInKg = 0 Then
                bmi = 0
            Else
                bmi = weightInKg / (heightInMeters * heightInMeters)
                ' Example: 60 in and 120 lb give 1.524 m and 54.4308 kg, BMI about 23.4355; times
                ' 100 is 2343.55, Convert.ToInt32 rounds to 2344, giving 23.44. Convert.ToInt32
                ' rounds exact halves to the even integer.
                bmi = Convert.ToInt32((bmi.Value * 100)) / 100
            End If
        End If

        Return bmi
    End Function

    ''' <summary>
    ''' Sets the header's high-risk flag when the code's priority marks it high risk; it never
    ''' clears the flag, and it expects View.CurrentRiskHeader to be set.
    ''' </summary>
    Public Sub SetHighRisk(riskCode As RiskController.Interface.BusinessEntities.cParticipantRiskCode)

        Dim riskCodePriority As RiskController.Interface.BusinessEntities.cParticipantRiskCodePriority

        riskCodePriority = Me.GetParticipantRiskCodePriority(riskCode)

        If riskCodePriority IsNot Nothing AndAlso riskCodePriority.HighRiskIn Then
            View.CurrentRiskHeader.HighRiskIn = True
        End If
    End Sub

    Public Sub UnsetHighRisk(riskCodeCd As String)

        Dim riskCode As RiskController.Interface.BusinessEntities.cParticipantRiskCode

        riskCode = Me.FindParticipantRiskCode(riskCodeCd)

    End Sub
#End Region

#Region "Methods used in display"
    ''' <summary>
    ''' Returns the unadjusted weight-for-height percentile of the record whose AnthroID matches the
    ''' measurement, or Nothing when either argument is Nothing or no record matches.
    ''' </summary>
    Private Function FindWeightForHeight(participant As cParticipant, anthro As cAnthro) As Nullable(Of Single)
        Dim percentile As Nullable(Of Single)

        percentile = Nothing

        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then
            Dim weightForHeight As WeightHeight
            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            ' The height-age, BMI-age and head-circumference helpers below use this same AnthroID
            ' match on their own lists.
            weightForHeight = participant.WeightHeights.FindFirstInTheList(anthroKey)

            If weightForHeight IsNot Nothing Then
                percentile = weightForHeight.UnadjustedPercentile
            End If
        End If

        Return percentile
    End Function

    Private Function FindHeightForAge(participant As cParticipant, anthro As cAnthro) As Nullable(Of Single)
        Dim percentile As Nullable(Of Single)

        percentile = Nothing

        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then
            Dim heightForAge As HeightAge
            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            heightForAge = participant.HeightAges.FindFirstInTheList(anthroKey)

            If heightForAge IsNot Nothing Then
                percentile = heightForAge.UnadjustedPercentile
            End If
        End If

        Return percentile
    End Function

    Private Function FindAdjustedHeightForAge(participant As cParticipant, anthro As cAnthro) As Nullable(Of Single)
        Dim percentile As Nullable(Of Single)

        percentile = Nothing

        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then
            Dim heightForAge As HeightAge
            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            heightForAge = participant.HeightAges.FindFirstInTheList(anthroKey)

            If heightForAge IsNot Nothing Then
                percentile = heightForAge.AdjustedPercentile
            End If
        End If

        Return percentile
    End Function

    Private Function FindBmiForAge(participant As cParticipant, anthro As cAnthro) As Nullable(Of Single)
        Dim percentile As Nullable(Of Single)

        percentile = Nothing

        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then
            Dim bmiForAge As BMIAge
            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            bmiForAge = participant.BMIAges.FindFirstInTheList(anthroKey)

            If bmiForAge IsNot Nothing Then
                percentile = bmiForAge.UnadjustedPercentile
            End If
        End If


        Return percentile
    End Function

    ''' <summary>
    ''' Unlike its neighbors, returns the whole matched record instead of a percentile, so callers
    ''' can read any of its fields.
    ''' </summary>
    Private Function FindWeightForAge(participant As cParticipant, anthro As cAnthro) As WeightAge
        Dim weightForAge As WeightAge
        weightForAge = Nothing
        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then

            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            weightForAge = participant.WeightAges.FindFirstInTheList(anthroKey)

        End If

        Return weightForAge
    End Function

    Private Function FindCircumferenceForAge(participant As cParticipant, anthro As cAnthro) As Nullable(Of Single)
        Dim percentile As Nullable(Of Single)

        percentile = Nothing

        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then
            Dim circumferenceForAge As Head2PiRAge
            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            circumferenceForAge = participant.Head2PiRAges.FindFirstInTheList(anthroKey)

            If circumferenceForAge IsNot Nothing Then
                percentile = circumferenceForAge.UnadjustedPercentile
            End If
        End If

        ' A zero percentile is returned as Nothing, so callers treat it as absent rather than as
        ' the lowest value; the adjusted variant below does the same.
        If percentile.HasValue AndAlso percentile.Value = 0.0F Then
            percentile = Nothing
        End If

        Return percentile
    End Function

    Private Function FindAdjustedCircumferenceForAge(participant As cParticipant, anthro As cAnthro) As Nullable(Of Single)
        Dim percentile As Nullable(Of Single)

        percentile = Nothing

        If participant IsNot Nothing AndAlso anthro IsNot Nothing Then
            Dim circumferenceForAge As Head2PiRAge
            Dim anthroKey As New Hashtable
            anthroKey.Add("AnthroID", anthro.ID)

            circumferenceForAge = participant.Head2PiRAges.FindFirstInTheList(anthroKey)

            If circumferenceForAge IsNot Nothing Then
                percentile = circumferenceForAge.AdjustedPercentile
            End If
        End If

        If percentile.HasValue AndAlso percentile.Value = 0.0F Then
            percentile = Nothing
        End If

        Return percentile
    End Function

    ''' <summary>
    ''' Always returns a list, never Nothing; it stays empty unless the current participant is
    ''' pregnant, breastfeeding or not breastfeeding.
    ''' </summary>
    Private Function FindAssociatedInfants() As Infrastructure.Interface.BusinessEntities.ClientList(Of cParticipant)
        Dim infantList As Infrastructure.Interface.BusinessEntities.ClientList(Of cParticipant)
        Dim momPart As cParticipant

        infantList = New Infrastructure.Interface.BusinessEntities.ClientList(Of cParticipant)
        momPart = Me.View.CurrentParticipant

        If momPart.IsPregnant OrElse momPart.IsBreastfeeding OrElse momPart.IsNotBreastfeeding Then
            For Each participant As cParticipant In _datamodule.BenefitFamily.AllParticipants
                If participant.IsInfant Then
                    ' Infants without a mother ID are skipped; the others are kept only when that
                    ' ID equals the current participant's ID.
                    If participant.MomPart_ID.HasValue Then
                        If participant.MomPart_ID.Value = momPart.ID Then
                            infantList.Add(participant)
                        End If
                    End If
                End If
            Next
        End If
        Return infantList
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no latest pregnancy record; otherwise returns current weight
    ''' minus prepregnancy weight, or 0 when either weight is missing or zero.
    ''' </summary>
    Private Function GetPregnancyWeightGained(participant As cParticipant) As Nullable(Of Decimal)
        Dim weightGained As Nullable(Of Decimal)
        Dim latestPregnancy As cPregnancy
        Dim anthro As cAnthro
        Dim currentWeight As Decimal
        Dim prepregnancyWeight As Decimal

        weightGained = Nothing
        latestPregnancy = participant.LatestPregnancyRecord
        anthro = Nothing

        If participant IsNot Nothing AndAlso latestPregnancy IsNot Nothing Then
            ' Keeps the latest measurement dated on or after the last menstrual period and, when a
            ' delivery date exists, strictly before it; dates are compared without time of day,
            ' and measurements lacking a date, or any measurement when the last period is unknown,
            ' are skipped.
            For Each measurement As cAnthro In participant.cAnthroList
                If measurement.CollectedDt IsNot Nothing Then
                    If latestPregnancy.LastMenstrualPeriod IsNot Nothing Then
                        If measurement.CollectedDt.Value.Date >= latestPregnancy.LastMenstrualPeriod.Value.Date Then
                            If latestPregnancy.ActualDeliveryDt IsNot Nothing Then
                                If measurement.CollectedDt.Value.Date < latestPregnancy.ActualDeliveryDt.Value.Date Then
                                    ' The later collection date wins; a tie keeps the measurement
                                    ' found first.
                                    If anthro IsNot Nothing Then
                                        If anthro.CollectedDt.Value.Date < measurement.CollectedDt.Value.Date Then
                                            anthro = measurement
                                        End If
                                    Else
                                        anthro = measurement
                                    End If
                                End If
                            Else
                                If anthro IsNot Nothing Then
                                    If anthro.CollectedDt.Value.Date < measurement.CollectedDt.Value.Date Then
                                        anthro = measurement
                                    End If
                                Else
                                    anthro = measurement
                                End If
                            End If
                        End If
                    End If
                End If
            Next

            currentWeight = Nothing
            If anthro IsNot Nothing AndAlso anthro.CollectedDt IsNot Nothing AndAlso anthro.WeightLBS IsNot Nothing Then
                ' When delivery date, recorded gain and prepregnancy weight are all present, the
                ' filter above already guarantees the measurement predates delivery, so the
                ' recorded gain plus prepregnancy weight is used instead of the measured weight.
                If latestPregnancy.ActualDeliveryDt IsNot Nothing _
                    AndAlso latestPregnancy.WeightGain IsNot Nothing _
                    AndAlso latestPregnancy.PrepregnancyWtLB IsNot Nothing Then

                    If anthro.CollectedDt.Value.Date < latestPregnancy.ActualDeliveryDt.Value.Date Then
                        currentWeight = latestPregnancy.WeightGain.Value + latestPregnancy.PrepregnancyWtLB.Value
                        Dim endDate As Date = latestPregnancy.ActualDeliveryDt.Value.Date
                    Else
                        currentWeight = anthro.WeightLBS
                        Dim endDate As Date = anthro.CollectedDt.Value.DateTime
                    End If
                Else
                    currentWeight = anthro.WeightLBS
                    Dim endDate As Date = anthro.CollectedDt.Value.DateTime
                End If
            Else
                ' Without a usable measurement, current weight comes from the recorded gain plus
                ' prepregnancy weight, and stays zero if any of the three values is missing.
                If latestPregnancy.ActualDeliveryDt IsNot Nothing _
                        AndAlso latestPregnancy.WeightGain IsNot Nothing _
                        AndAlso latestPregnancy.PrepregnancyWtLB IsNot Nothing Then

                    currentWeight = latestPregnancy.WeightGain.Value + latestPregnancy.PrepregnancyWtLB.Value
                    Dim endDate As Date = latestPregnancy.ActualDeliveryDt.Value.Date
                End If
            End If

            prepregnancyWeight = Nothing
            If latestPregnancy.PrepregnancyWtLB IsNot Nothing Then
                prepregnancyWeight = latestPregnancy.PrepregnancyWtLB
            Else
                prepregnancyWeight = 0
            End If

            ' Example: prepregnancy 140 lb and a measured 155 lb give 15; a missing prepregnancy
            ' weight becomes 0 and forces the result to 0.
            If CDbl(prepregnancyWeight) = 0 Then
                weightGained = 0
            ElseIf CDbl(currentWeight) <> 0 Then
                weightGained = currentWeight - prepregnancyWeight
            Else
                weightGained = 0
            End If

        End If
        Return weightGained
    End Function
#End Region

End Class
