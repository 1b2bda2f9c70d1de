' Rebuilds the current risk header's list of risk details for a participant, and provides helpers
' that convert risk codes and read interview risks. DetermineRisk moves the header's details into
' its deleted list and carries over risks recorded under the same certification, minus 142 and
' 401. AddInterviewRisks then auto-assigns codes taken from the selected interview, and
' RiskDetermination runs. Finally the list is sorted and the view either opens the eligibility
' popup or is made editable, then rebound. Codes move between their string form and their ID
' through the shared _allRisks list, which is searched with Hashtable criteria.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface
Imports TALMEBEX.RiskController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.CSViewModule

Partial Public Class RiskViewPresenter
    Inherits ClinicServicePresenter(Of IRiskView)

#Region "Local Variables"



    '************************************************************************************
    'To track whether B401, B428 or B142 was assigned by user ... resulted in autassigning
    '************************************************************************************

#End Region

#Region "Private"

    ''' <summary>
    ''' Returns the weight gained per month over the latest pregnancy, using the LBS weight fields,
    ''' or Nothing when there is no latest pregnancy record. For example, a prepregnancy weight of
    ''' 130, a recorded gain of 30 and a delivery 281 days after the LMP give 160 - 130 = 30. The
    ''' span is (281 - 1) / 7 = 40 weeks, which is 10 months, so the result is 3.
    ''' </summary>
    Private Function GetPregnancyWeightGainedPerMonth(ByVal participant As cParticipant) As Decimal?
        Dim retVal As Decimal? = Nothing
        Dim currentPregnancy As cPregnancy = participant.LatestPregnancyRecord
        Dim DueDate As Date
        ' Holds the newest anthro record inside the pregnancy window, chosen by the loop below.
        Dim anthroRecentCol As cAnthro = Nothing

        If Not participant Is Nothing AndAlso Not currentPregnancy Is Nothing Then
            'Find the most recent Anthro column collected after or on LMP date 
            'But before delivery date
            For Each anthro As cAnthro In participant.cAnthroList
                If Not anthro.CollectedDt Is Nothing Then
                    ' Records count only when dated on or after the LMP, so with no LMP none
                    ' qualify and only the pregnancy record is used below.
                    If Not currentPregnancy.LastMenstrualPeriod Is Nothing AndAlso anthro.CollectedDt.Value.Date >= currentPregnancy.LastMenstrualPeriod.Value.Date Then
                        ' Records on or after the actual delivery date are skipped, so the window
                        ' ends the day before delivery.
                        If Not currentPregnancy.ActualDeliveryDt Is Nothing AndAlso anthro.CollectedDt.Value.Date >= currentPregnancy.ActualDeliveryDt.Value.Date Then
                            Continue For
                        End If
                        If Not anthroRecentCol Is Nothing Then
                            ' The strict comparison keeps the first-listed record when two share
                            ' the same date.
                            If anthroRecentCol.CollectedDt.Value.Date < anthro.CollectedDt.Value.Date Then
                                anthroRecentCol = anthro
                            End If
                        Else
                            anthroRecentCol = anthro
                        End If
                    End If
                End If
            Next

            'retrieving current wt. of the Pregnant woman
            'PersonalFactorValue = Historical Pregnant Mom Wt + Clinic Visit's Pregnant Mom Wt gained until current date
            Dim personalFactorValue As Decimal = 0
            ' This block sets personalFactorValue to the end weight and DueDate to the end of the
            ' span. With delivery, gain and prepregnancy weight all known, it uses prepregnancy
            ' weight plus gain at the delivery date; otherwise it uses the newest anthro weight at
            ' its collection date.
            If Not anthroRecentCol Is Nothing AndAlso Not anthroRecentCol.CollectedDt Is Nothing AndAlso Not anthroRecentCol.WeightLBS Is Nothing Then
                If Not currentPregnancy.ActualDeliveryDt Is Nothing AndAlso Not currentPregnancy.WeightGain Is Nothing AndAlso Not currentPregnancy.PrepregnancyWtLB Is Nothing Then
                    'Compare CollectedDt against ActualDeliveryDt
                    If anthroRecentCol.CollectedDt.Value.Date < currentPregnancy.ActualDeliveryDt.Value.Date Then
                        personalFactorValue = currentPregnancy.WeightGain.Value + currentPregnancy.PrepregnancyWtLB.Value
                        DueDate = currentPregnancy.ActualDeliveryDt.Value.Date
                    Else
                        'Deliver happened before Collected Date
                        personalFactorValue = anthroRecentCol.WeightLBS.Value
                        DueDate = anthroRecentCol.CollectedDt.Value.Date
                    End If
                Else
                    'No Delivery date was recorded ... assume to have occured before Collected dt
                    personalFactorValue = anthroRecentCol.WeightLBS.Value
                    DueDate = anthroRecentCol.CollectedDt.Value.Date
                End If

            Else
                'No anthro column was collected for the Pregnant woman ... just use info from Pregnancy record
                'Use the Prepregnancy wt ... Due Date
                If Not currentPregnancy.ActualDeliveryDt Is Nothing AndAlso Not currentPregnancy.WeightGain Is Nothing AndAlso Not currentPregnancy.PrepregnancyWtLB Is Nothing Then
                    personalFactorValue = currentPregnancy.WeightGain.Value + currentPregnancy.PrepregnancyWtLB.Value
                    DueDate = currentPregnancy.ActualDeliveryDt.Value.Date
                End If
            End If

            'retrieve the Prepregnancy Wt of the Pregnant woman
            Dim referenceValue As Decimal = Nothing
            If Not currentPregnancy.PrepregnancyWtLB Is Nothing Then
                referenceValue = currentPregnancy.PrepregnancyWtLB.Value
            Else
                referenceValue = Nothing
            End If


            ' A reference of 0 forces a result of 0, whether the weight is missing or recorded as
            ' 0, and an end weight of 0 does the same in the Else branch.
            If referenceValue = 0 Then
                retVal = 0
            'calculate the Gain in WT from Prepregnancy to Delivery or Current date
            ElseIf personalFactorValue <> 0 Then
                ' The gain is negative when the end weight is below the prepregnancy weight.
                Dim preDeliveryWtGain As Decimal = personalFactorValue - referenceValue
                retVal = preDeliveryWtGain
            Else
                retVal = 0
            End If

            'calculate the total Pregnancy span
            Dim preDeliveryWks As Decimal = 0
            If preDeliveryWks <= 0 Then

                'pregnancy begins at Last menstrual period
                If Not currentPregnancy.LastMenstrualPeriod Is Nothing Then
                    ' Counts the days from the LMP to DueDate, minus one, then divides by 7.
                    ' Because the value is a Decimal, fractional weeks are kept.
                    Dim spanDays As Decimal = DateDiff(DateInterval.Day, currentPregnancy.LastMenstrualPeriod.Value.Date, DueDate.Date) - 1
                    preDeliveryWks = spanDays / 7

                End If
            End If

            'calculate the Gain in Wt per month
            If preDeliveryWks <> 0 AndAlso retVal IsNot Nothing Then

                ' A month is taken as exactly 4 weeks, so 40 weeks gives 10 months.
                Dim inMonths As Decimal = preDeliveryWks / 4  'approximate months per Weeks
                retVal = retVal / inMonths
            End If

        End If
        Return retVal
    End Function



    ''' <summary>
    ''' Reports whether the selected interview lists the given risk code. It returns False when
    ''' there is no selected interview or no current risk header, or when the code is not in
    ''' _allRisks.
    ''' </summary>
    Private Function InterviewRiskExists(ByVal riskCode As String) As Boolean
        Dim participant As cParticipant = MyBase.View.CurrentParticipant
        Dim riskHeader As cRiskHeader = MyBase.View.CurrentRiskHeader
        Dim crit As New Hashtable
        crit.Add("ParticipantRiskCd", riskCode)
        Dim participantRiskCode As cParticipantRiskCode = _allRisks.FindFirstInTheList(crit)

        If Not MyBase.View.SelectedInterview Is Nothing AndAlso Not participantRiskCode Is Nothing AndAlso Not riskHeader Is Nothing Then
            ' Select Case True runs the first branch whose condition holds. Being a certified
            ' infant at the risk header's recorded date wins over child, child over pregnant, and
            ' pregnant over breastfeeding or not breastfeeding. The selected interview is cast to
            ' the matching type, so it must be of that type.
            Select Case True
                Case participant.GetCertifiedInfant(riskHeader.RecordedDt.DateTime)
                    Dim interviewRiskCrit As New Hashtable
                    ' Interview risk rows refer to a code by PRC_ID, which is the ID of the code's
                    ' entry in _allRisks.
                    interviewRiskCrit.Add("PRC_ID", participantRiskCode.ID)
                    Return Not DirectCast(MyBase.View.SelectedInterview, cInterviewInfant).cInfantInterviewRiskList.FindFirstInTheList(interviewRiskCrit) Is Nothing
                Case participant.GetCertifiedChild(riskHeader.RecordedDt.DateTime)
                    Dim interviewRiskCrit As New Hashtable
                    interviewRiskCrit.Add("PRC_ID", participantRiskCode.ID)
                    Return Not DirectCast(MyBase.View.SelectedInterview, cInterviewChild).cChildInterviewRiskList.FindFirstInTheList(interviewRiskCrit) Is Nothing
                Case participant.IsPregnant
                    Dim interviewRiskCrit As New Hashtable
                    interviewRiskCrit.Add("PRC_ID", participantRiskCode.ID)
                    Return Not DirectCast(MyBase.View.SelectedInterview, cInterviewPregnant).cPregnantInterviewRiskList.FindFirstInTheList(interviewRiskCrit) Is Nothing
                Case participant.IsBreastfeeding, participant.IsNotBreastfeeding
                    Dim interviewRiskCrit As New Hashtable
                    interviewRiskCrit.Add("PRC_ID", participantRiskCode.ID)
                    Return Not DirectCast(MyBase.View.SelectedInterview, cInterviewPPBF).cPPBFInterviewRiskList.FindFirstInTheList(interviewRiskCrit) Is Nothing
                ' A participant in none of these categories has no matching interview list.
                Case Else
                    Return False
            End Select
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Reverses the lookup in InterviewRiskExists, mapping a risk code ID to its ParticipantRiskCd
    ''' string through _allRisks. It returns Nothing for an unknown ID.
    ''' </summary>
    Private Function GetRiskCode(ByVal participantRiskCodeID As Guid) As String
        Dim returnValue As String = Nothing
        Dim crit As New Hashtable
        crit.Add("ID", participantRiskCodeID)
        Dim participantRiskCode As cParticipantRiskCode = _allRisks.FindFirstInTheList(crit)
        If Not participantRiskCode Is Nothing Then
            returnValue = participantRiskCode.ParticipantRiskCd
        End If
        Return returnValue
    End Function


    ''' <summary>
    ''' Adds the code to the current header as an auto-assigned detail. This happens only when the
    ''' code is found, both its status and its priority status are "A", and it is not already
    ''' assigned. SetHighRisk is applied to the code before the detail is built.
    ''' </summary>
    Private Sub AddAutoAssignedRisk(ByVal riskCodeCd As String)
        Dim participantRiskCode As cParticipantRiskCode = FindParticipantRiskCode(riskCodeCd)

        If Not participantRiskCode Is Nothing Then

            If participantRiskCode.Status.Trim.Equals("A") AndAlso _
               GetPriorityStatus(participantRiskCode).Trim.Equals("A") AndAlso _
               Not Me.IsRiskAssigned(participantRiskCode.ParticipantRiskCd) Then

                Me.SetHighRisk(participantRiskCode)
                Dim riskDet As cRiskDet = AddRiskDetail(True, participantRiskCode, _
                                                        MyBase.View.CurrentRiskHeader.ID, False)
                ' The detail is appended only when AddRiskDetail returns one.
                If Not riskDet Is Nothing Then
                    MyBase.View.CurrentRiskHeader.cRiskDetList.Add(riskDet)
                End If
            End If
        End If
    End Sub


#End Region

#Region "Protected"

    Public Sub DetermineRisk()
        Dim participant As cParticipant = MyBase.View.CurrentParticipant
        Dim riskHeader As cRiskHeader = MyBase.View.CurrentRiskHeader
        ' The flags are reset on every run so results from an earlier determination do not carry
        ' into this one.
        _b401NotAssigned = False
        _b428NotAssigned = False
        _b142NotAssigned = False

        ' The list is rebuilt only for active or pending participants. For any other status the
        ' existing details stay, but interview risks and RiskDetermination still run below.
        If participant.IsActiveStatus OrElse participant.IsPendingStatus Then
            MyBase.View.PrepareToSave()

            'Mark all risks in list for Delete part of the AssocList
            '(this will enable the Edit record's info to be saved and 
            'new updated record inserted ... any Deleted records are marked for Physical deletion)
            riskHeader.cRiskDetDeletedList.AddRange(riskHeader.cRiskDetList)
            riskHeader.cRiskDetList.Clear()
            ' HighRiskIn is cleared along with the list, so the rebuilt set starts from False.
            riskHeader.HighRiskIn = False

            'Get the risk previously created for the certifying period
            If Not riskHeader.Cert_ID Is Nothing AndAlso Not riskHeader.Cert_ID.Value.Equals(Guid.Empty) Then
                ' Every header in Data with the same Cert_ID contributes its details, and
                ' IsRiskAssigned is checked before each add. Each copy is a new cRiskDet tied to
                ' the current header's ID, keeping the source's priority, name and manual-entry
                ' flag.
                For Each certRisk As cRiskHeader In Data
                    If Not certRisk.Cert_ID Is Nothing AndAlso certRisk.Cert_ID.Value = riskHeader.Cert_ID.Value Then
                        For Each riskDtl As cRiskDet In certRisk.cRiskDetList
                            If Not Me.IsRiskAssigned(riskDtl.ParticipantRiskCd) Then
                                riskHeader.cRiskDetList.Add(New cRiskDet(True, riskDtl.ParticipantRiskCd, riskDtl.ParticipantRiskPrtyNr, riskHeader.ID, riskDtl.Name, riskDtl.ManuallyEnteredIn, True))
                                Me.SetHighRisk(Me.FindParticipantRiskCode(riskDtl.ParticipantRiskCd))
                            End If
                        Next
                    End If
                Next

                'before everything ... remove  401 and 142 Risk dets from the List()
                If riskHeader.cRiskDetList.Count > 0 Then
                    ' The index moves forward only when nothing was removed, because RemoveAt
                    ' shifts the next item into the same slot. For a list of 142, 401, 501, index
                    ' 0 removes 142 and then 401, then keeps 501 and advances to 1.
                    Dim index As Integer = 0
                    While index < riskHeader.cRiskDetList.Count
                        If riskHeader.cRiskDetList.Item(index).ParticipantRiskCd.Trim.Equals("142") Then

                            riskHeader.cRiskDetList.RemoveAt(index)
                            ' Marks that 142 was present under this certification but dropped from
                            ' the carried-over set.
                            _b142NotAssigned = True

                        ElseIf riskHeader.cRiskDetList.Item(index).ParticipantRiskCd.Trim.Equals("401") Then
                            riskHeader.cRiskDetList.RemoveAt(index)
                            ' Marks that 401 was present under this certification but dropped from
                            ' the carried-over set.
                            _b401NotAssigned = True
                        Else
                            index += 1
                        End If
                    End While

                End If
            End If
        End If
        ' Interview risks are added first, then RiskDetermination runs on the combined list.
        AddInterviewRisks()
        RiskDetermination()

        If riskHeader.cRiskDetList.Count > 0 Then
            ' The sort compares the code strings in ascending order.
            riskHeader.cRiskDetList.SortList("ParticipantRiskCd", System.ComponentModel.ListSortDirection.Ascending)
        End If

        ' An empty list, or a priority that is part of the waiting list criteria, leads to the
        ' eligibility popup; otherwise the view is made editable. BindData runs in both cases.
        If riskHeader.cRiskDetList.Count <= 0 OrElse Me.IsPriorityPartOfWaitingListCriteria() Then
            PopupCheckEligibility()
        Else
            MyBase.View.MakeReadOnly(False)
        End If
        MyBase.View.BindData()

    End Sub



    ''' <summary>
    ''' Auto-assigns the risks recorded on the selected interview, which is found by its RecordId in
    ''' the participant's interview list for the ParticipantType category. Each code goes through
    ''' AddAutoAssignedRisk, so its status checks also apply. The codes left out depend on the
    ''' category, as set in each branch.
    ''' </summary>
    Private Sub AddInterviewRisks()
        Dim participant As cParticipant = Me.View.CurrentParticipant
        Dim riskHeader As cRiskHeader = MyBase.View.CurrentRiskHeader
        Dim interviewEvaluation As InterviewEvaluation = MyBase.View.SelectedInterview
        If Not MyBase.View.SelectedInterview Is Nothing Then
            Dim crit As New Hashtable
            crit.Add("Id", interviewEvaluation.RecordId)
            ' ParticipantType is trimmed before matching, and any value other than I, C, P, B or N
            ' adds nothing.
            Select Case ParticipantType.Trim
                Case "I"
                    Dim interviewInfant As cInterviewInfant = participant.cInterviewInfantList.FindFirstInTheList(crit)
                    If Not interviewInfant Is Nothing Then
                        For Each infantRiskRecord As cInfantInterviewRisk In interviewInfant.cInfantInterviewRiskList
                            Dim riskCode As String = GetRiskCode(infantRiskRecord.PRC_ID)
                            If Not Me.IsRiskAssigned(riskCode) Then
                                ' Infant interviews skip 428, 401 and 701.
                                If riskCode.Trim <> "428" AndAlso riskCode.Trim <> "401" AndAlso Not riskCode.Trim.Equals("701") Then
                                    AddAutoAssignedRisk(riskCode)
                                End If
                            End If
                        Next
                    End If

                Case "C"
                    Dim interviewChild As cInterviewChild = participant.cInterviewChildList.FindFirstInTheList(crit)
                    If Not interviewChild Is Nothing Then
                        For Each childRiskRecord As cChildInterviewRisk In interviewChild.cChildInterviewRiskList
                            Dim riskCode As String = GetRiskCode(childRiskRecord.PRC_ID)
                            If Not Me.IsRiskAssigned(riskCode) Then
                                ' Child interviews skip 428 and 401.
                                If riskCode.Trim <> "428" AndAlso riskCode.Trim <> "401" Then
                                    If riskCode.Trim = "151" Then
                                        If Not riskCode.Trim = "151" Then Continue For
                                        ' Code 151 is kept only while the child is under 24 months
                                        ' at the risk header's recorded date: 23 months adds it,
                                        ' 24 skips it.
                                        If participant.CalculateAgeInMonths(participant.BirthDtDate.Value.Date, riskHeader.RecordedDt.Date) >= 24 Then
                                            Continue For
                                        End If
                                    End If
                                    AddAutoAssignedRisk(riskCode)
                                End If
                            End If

                        Next
                    End If

                Case "P"
                    Dim interviewPregnant As cInterviewPregnant = participant.cInterviewPregnantList.FindFirstInTheList(crit)
                    If Not interviewPregnant Is Nothing Then
                        For Each pregnantRiskRecord As cPregnantInterviewRisk In interviewPregnant.cPregnantInterviewRiskList
                            Dim riskCode As String = GetRiskCode(pregnantRiskRecord.PRC_ID)
                            If Not Me.IsRiskAssigned(riskCode) Then
                                ' Pregnant interviews skip 401 and 335.
                                If riskCode.Trim <> "401" AndAlso riskCode.Trim <> "335" Then
                                    AddAutoAssignedRisk(riskCode)
                                End If
                            End If
                        Next
                    End If

                Case "B", "N"
                    Dim interviewPPBF As cInterviewPPBF = participant.cInterviewPPBFList.FindFirstInTheList(crit)
                    If Not interviewPPBF Is Nothing Then
                        For Each ppbfRiskRecord As cPPBFInterviewRisk In interviewPPBF.cPPBFInterviewRiskList
                            Dim riskCode As String = GetRiskCode(ppbfRiskRecord.PRC_ID)
                            If Not Me.IsRiskAssigned(riskCode) Then
                                ' For B and N participants only 401 is skipped.
                                If riskCode.Trim <> "401" Then AddAutoAssignedRisk(riskCode)
                            End If
                        Next
                    End If

            End Select
        End If
    End Sub


#End Region
End Class
