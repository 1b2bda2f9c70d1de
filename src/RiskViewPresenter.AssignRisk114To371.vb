' Works out which nutrition risk codes (114, 132, 135, 321A/B/C, 332, 333, 334, 335 and 371) apply
' to the participant on the view, and adds each one through AddAutoAssignedRisk. Every routine
' reads View.CurrentParticipant, View.CurrentRiskHeader or View.SelectedInterview and gathers the
' facts it needs from measurements, pregnancies and interviews. Some routines decide the risk
' themselves from weight comparisons. Others pass their inputs to the matching IsAtRiskNNN method
' of the IRiskDeterminationService and add the code only if that method returns True.
Option Explicit On

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cRiskHeader
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports System.ComponentModel
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.RiskDeterminationController.Interface
Imports TALMEBEX.RiskDeterminationController.Interface.Services
Imports TALMEBEX.RiskDeterminationController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services

Partial Public Class RiskViewPresenter
    Inherits TALMEBEX.CSViewModule.ClinicServicePresenter(Of IRiskView)

#Region "Class Level Variables"

#End Region

#Region "Private Methods"

    ' (#114 Post Conditions)
    Private Sub AssignRisk114(ByVal riskService As IRiskDeterminationService, ByVal weightForHeight As Single?, ByVal bmiForAge As Single?, ByVal certificationID As Guid?, ByVal anthro As cAnthro)

        ' Every measurement, age and pregnancy lookup below is taken as of the risk header's
        ' recorded date, not today.
        Dim participant As cParticipant = View.CurrentParticipant
        Dim riskHeader As cRiskHeader = View.CurrentRiskHeader
        ' Each of the parent BMI inputs starts as Nothing and each flag as False; a participant
        ' who is neither infant nor child reaches the service with these defaults unchanged.
        Dim Dad_BMI As Decimal? = Nothing
        Dim Mom_current_BMI As Decimal? = Nothing
        Dim Mom_prepreg_BMI As Decimal? = Nothing
        Dim Mom_Max_BMI As Decimal? = Nothing

        ' Set only when the mother's latest participant type code is "P".
        Dim is114_MomIsPostpartum As Boolean = False
        Dim ischildWithinSixMonthsAfterpregOrBF As Boolean = False
        Dim momPregnancy As cPregnancy = Nothing
        Dim MissingMotherWtHt As Boolean = False
        ' The criteria table is built but not read again inside this routine.
        Dim criteria As New Hashtable
        If Not View.SelectedInterview Is Nothing Then
            criteria.Add("Id", View.SelectedInterview.RecordId)
        Else
            criteria.Add("Id", Guid.Empty)
        End If


        Dim mom As cParticipant = Nothing
        Dim momcriteria As New Hashtable
        ' Age in months at the recorded date; the child branch below uses it to keep its
        ' mother-type rules to ages 12 through 23 months.
        Dim ChildAgeInMonths As Integer = participant.CalculateAgeInMonths(participant.BirthDtDate, riskHeader.RecordedDt.DateTime)
        If (participant.IsInfant OrElse participant.IsChild) Then
            ' Without a mother ID there is no record to read, so control goes to the interview
            ' fallback at the Else branch.
            If (participant.MomPart_ID.HasValue) Then
                momcriteria.Add("ID", participant.MomPart_ID.Value)
                ' The mother is matched by ID among every participant in the benefit family, not
                ' only the active ones.
                mom = _datamodule.BenefitFamily.AllParticipants.FindFirstInTheList(momcriteria)
                If (Not mom Is Nothing) Then
                    ' A mother who is neither pending nor active skips this block and falls
                    ' through to the interview fallback below.
                    If (mom.IsPendingStatus OrElse mom.IsActiveStatus) Then
                        Dim momCurParticipantType As cParticipantType = mom.GetLatestParticipantType(riskHeader.RecordedDt.Date)
                        ' Certified infants take their mother's BMI from the pregnancy that
                        ' produced them; every other child takes it from the child interview
                        ' further down.
                        If participant.GetCertifiedInfant(riskHeader.RecordedDt.DateTime) Then
                            ' The pregnancy is found from the infant's birth date, so BirthDtDate
                            ' must have a value here or .Value throws.
                            momPregnancy = mom.GetPregnancyRelatedToInfantOrChild(participant.BirthDtDate.Value.Date)
                            If Not momPregnancy Is Nothing Then
                                Mom_prepreg_BMI = mom.GetPrePregnancyBMI(momPregnancy)
                                ' When no pre-pregnancy BMI can be derived, the mother's weight
                                ' and height count as missing and the interview is used as the
                                ' source for both parents' BMIs.
                                If Not Mom_prepreg_BMI.HasValue Then
                                    MissingMotherWtHt = True
                                    GetMomAndDadBMIFromInterview(participant, Mom_prepreg_BMI, Dad_BMI)
                                End If
                                'REQ-1203
                                If Not momPregnancy.LastMenstrualPeriod Is Nothing Then
                                    ' The maximum starts at the pre-pregnancy BMI, and any
                                    ' first-trimester measurement with a higher BMI then raises
                                    ' it. Example: pre-pregnancy 24.1 and first-trimester readings
                                    ' of 24.8 and 25.3 give a maximum of 25.3.
                                    Mom_Max_BMI = mom.GetPrePregnancyBMI(momPregnancy)
                                    For Each momAnthro In mom.cAnthroList
                                        ' Measurements without a collected date cannot be
                                        ' placed in the trimester, and those without a BMI
                                        ' cannot raise it; both are skipped.
                                        If momAnthro.CollectedDt.HasValue Then
                                            If momAnthro.CollectedDt.Value.Date >= momPregnancy.LastMenstrualPeriod.Value.Date Then
                                                ' The window runs from the last menstrual period
                                                ' through that date plus the last day of trimester
                                                ' 1, inclusive at both ends.
                                                If momAnthro.CollectedDt.Value.Date <= momPregnancy.LastMenstrualPeriod.Value.DateTime.AddDays(mom.GetEndDayofTrimester(1)) AndAlso momAnthro.BMI.HasValue Then
                                                    Dim tempanthroBmi_firsttri As Decimal = momAnthro.BMI
                                                    If Not Mom_Max_BMI.HasValue OrElse tempanthroBmi_firsttri > Mom_Max_BMI.Value Then
                                                        Mom_Max_BMI = tempanthroBmi_firsttri
                                                    End If

                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                ' The father's BMI comes from the height and weight in the infant
                                ' interview. DirectCast raises InvalidCastException if the
                                ' interview found is not a cInterviewInfant.
                                Dim infantInterview As InterviewEvaluation = GetInterviewAssociatedWithRisk(participant)
                                Dim interviewInfant As cInterviewInfant = Nothing
                                If infantInterview IsNot Nothing Then
                                    interviewInfant = DirectCast(infantInterview, cInterviewInfant)
                                    Dad_BMI = CalculateBMI(interviewInfant.DadHeightInches, interviewInfant.DadWeightLBS)
                                End If
                            Else
                                ' With no pregnancy linked to the infant's birth, both BMIs come
                                ' from the interview and the mother's measurements are flagged as
                                ' missing.
                                MissingMotherWtHt = True
                                GetMomAndDadBMIFromInterview(participant, Mom_prepreg_BMI, Dad_BMI)
                            End If
                        Else
                            'Get Dad Height and Weight & Calculate BMI
                            Dim childInterview As InterviewEvaluation = GetInterviewAssociatedWithRisk(participant)
                            Dim interviewChild As cInterviewChild = Nothing
                            If childInterview IsNot Nothing Then
                                ' The child interview supplies the father's BMI and the mother's
                                ' current BMI; the current BMI is used later only when no
                                ' pre-pregnancy BMI is found.
                                interviewChild = DirectCast(childInterview, cInterviewChild)
                                Dad_BMI = CalculateBMI(interviewChild.DadHeightInches, interviewChild.DadWeightLBS)
                                Mom_current_BMI = CalculateBMI(interviewChild.MomHeightInches, interviewChild.MomCurrentWeightLBS)
                            End If
                            'Get Mom pre-pregnancy BMI
                            Dim childMomPregnancy As Object = mom.GetPregnancyRelatedToInfantOrChild(participant.BirthDtDate.Value.Date)
                            ' The mother-type rules apply only to children aged 12 through 23
                            ' months whose mother has a participant type on the recorded date.
                            If (Not momCurParticipantType Is Nothing) AndAlso (ChildAgeInMonths >= 12 AndAlso ChildAgeInMonths < 24) Then
                                Select Case momCurParticipantType.ParticipantTypeCD.Trim()
                                    Case "P"
                                        If Not childMomPregnancy Is Nothing Then
                                            Mom_prepreg_BMI = CType(childMomPregnancy.PrePregnancyBMI, Decimal?)
                                        End If
                                    ' For codes "B" and "N", the code also checks whether the
                                    ' mother's latest pregnancy ended within six months of the
                                    ' recorded date.
                                    Case "B", "N"
                                        If Not childMomPregnancy Is Nothing Then
                                            Mom_prepreg_BMI = CType(childMomPregnancy.PrePregnancyBMI, Decimal?)
                                        End If
                                        momPregnancy = mom.GetLatestPregnancy(riskHeader.RecordedDt.DateTime)
                                        If (Not momPregnancy Is Nothing AndAlso momPregnancy.ActualDeliveryDt.HasValue) Then
                                            ' True when the recorded date is no more than six
                                            ' months after delivery. Example: a record taken seven
                                            ' months after delivery gives False, which sends the
                                            ' code to the interview fallback.
                                            ischildWithinSixMonthsAfterpregOrBF = momPregnancy.ActualDeliveryDt.Value.Date.AddMonths(6) >= riskHeader.RecordedDt.Date
                                            If Not ischildWithinSixMonthsAfterpregOrBF Then
                                                MissingMotherWtHt = True
                                                GetMomAndDadBMIFromInterview(participant, Mom_prepreg_BMI, Dad_BMI)
                                            End If
                                        End If
                                End Select
                            End If
                            ' The mother's current BMI from the child interview stands in for the
                            ' pre-pregnancy BMI when none was found; this may still leave it as
                            ' Nothing.
                            If Not Mom_prepreg_BMI.HasValue Then
                                Mom_prepreg_BMI = Mom_current_BMI
                            End If
                        End If
                        If Not momCurParticipantType Is Nothing Then
                            is114_MomIsPostpartum = momCurParticipantType.ParticipantTypeCD.Trim.Equals("P")
                        End If
                        ' Jumps past the fallback below, because the BMIs have already been set
                        ' from the mother's own records.
                        GoTo AssignRisk114
                    End If
                End If
                'Mother is not active status
                MissingMotherWtHt = True
                GetMomAndDadBMIFromInterview(participant, Mom_prepreg_BMI, Dad_BMI)
            Else
                MissingMotherWtHt = True
                GetMomAndDadBMIFromInterview(participant, Mom_prepreg_BMI, Dad_BMI)
            End If
        Else
            'Not Infant or children
            GoTo AssignRisk114
        End If
' Every path meets here with whatever BMIs and flags it gathered, and the service makes the
' decision.
AssignRisk114:
        ' Certification status and age are worked out again at the recorded date.
        ' MissingMotherWtHt tells the service that the mother's BMI came from the interview, or is
        ' absent.
        If riskService.IsAtRisk114(participant.GetCertifiedChild(riskHeader.RecordedDt.DateTime),
                                   participant.GetCertifiedInfant(riskHeader.RecordedDt.DateTime),
                                   participant.CalculateAgeInMonths(participant.BirthDtDate, riskHeader.RecordedDt.DateTime),
                                   weightForHeight, bmiForAge, is114_MomIsPostpartum, ischildWithinSixMonthsAfterpregOrBF,
                                   Dad_BMI, MissingMotherWtHt, Mom_prepreg_BMI, Mom_Max_BMI, certificationID, False) Then
            AddAutoAssignedRisk("114")
        End If
    End Sub

    ''' <summary>
    ''' Adds risk 132 for a pregnant participant whose weight has dropped. It checks the latest
    ''' weight against the pre-pregnancy weight first, then falls back to comparing weights taken
    ''' after the first trimester.
    ''' </summary>
    Private Sub AssignRisk132(ByVal riskService As IRiskDeterminationService)
        Dim RiskHeader As cRiskHeader = View.CurrentRiskHeader
        Dim participant As cParticipant = View.CurrentParticipant
        Dim RiskPregnancy As cPregnancy = participant.GetLatestPregnancy(RiskHeader.RecordedDt.Date)

        Dim lstAnthroList As New ClientList(Of cAnthro)
        'NEJA-1899
        Dim Weight As Decimal? = Nothing
        ' The latest measurement by collected date, as of the recorded date.
        Dim LatestAnthro As cAnthro = participant.GetLatestAnthroUsingCollectedDate(RiskHeader.RecordedDt.Date)

        ' Nothing is assessed unless the participant is pregnant and has a pregnancy as of the
        ' recorded date.
        If (participant.IsPregnant AndAlso Not RiskPregnancy Is Nothing) Then
            Dim isRisk132 As Boolean = False
            If Not LatestAnthro Is Nothing Then
                If LatestAnthro.WeightLBS.HasValue Then
                    If LatestAnthro.CollectedDt.HasValue Then
                        ' Only a weight collected on or after the pregnancy's effective date
                        ' counts. Any weight below the recorded pre-pregnancy weight adds the risk
                        ' straight away.
                        If LatestAnthro.CollectedDt.Value.Date >= RiskPregnancy.EffectiveDt.Date Then
                            Weight = LatestAnthro.WeightLBS.Value
                            If RiskPregnancy.PrepregnancyWtLB.HasValue AndAlso Weight.HasValue Then
                                If Weight.Value < RiskPregnancy.PrepregnancyWtLB.Value Then
                                    AddAutoAssignedRisk("132")
                                    isRisk132 = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            If Not isRisk132 Then
                ' Builds the list of measurements dated after trimester 1 ends and no later than
                ' the recorded date. Each one is dated by its collected date, or by its recorded
                ' date if it has none.
                For Each anthro As cAnthro In CType(participant.cAnthroList, List(Of cAnthro))
                    Dim AnthroDt As Date
                    If anthro.CollectedDt.HasValue Then
                        AnthroDt = anthro.CollectedDt.Value.Date
                    Else
                        AnthroDt = anthro.RecordedDt.Date
                    End If
                    ' Measurements before the last day of trimester 1 (LMP plus
                    ' GetEndDayofTrimester(1) days) are left out, and with no LMP at all, every
                    ' measurement is left out.
                    If Not RiskPregnancy.LastMenstrualPeriod Is Nothing AndAlso AnthroDt.Date >= (RiskPregnancy.LastMenstrualPeriod.Value.Date.AddDays(participant.GetEndDayofTrimester(1))).Date Then
                        If AnthroDt.Date <= RiskHeader.RecordedDt.Date Then
                            If Not RiskPregnancy.ActualDeliveryDt Is Nothing Then
                                ' Measurements on or after the delivery date belong to the
                                ' postpartum period and are skipped.
                                If AnthroDt.Date >= RiskPregnancy.ActualDeliveryDt.Value.Date Then
                                    Continue For
                                End If
                            End If
                            lstAnthroList.Add(anthro)
                        End If
                    End If
                Next
                Select Case lstAnthroList.Count()
                    ' With no qualifying measurement, there is nothing to compare and the risk is
                    ' not set.
                    Case 0
                    Case 1
                        If Not RiskPregnancy.PrepregnancyWtLB Is Nothing Then
                            If Not lstAnthroList.Item(0).WeightLBS Is Nothing Then
                                ' A single measurement is compared with the pre-pregnancy weight,
                                ' and the risk needs a loss of at least 2 lb. Example: a
                                ' pre-pregnancy weight of 150 and a measurement of 148 gives 148
                                ' <= 148, so the risk applies.
                                If lstAnthroList.Item(0).WeightLBS.Value <= RiskPregnancy.PrepregnancyWtLB.Value - CDec(2) Then
                                    isRisk132 = True
                                End If
                            End If
                        End If
                    Case Else
                        'Sorting the anhtro with descending order  if there are more than one anthro after the current pregnancy
                        ' by the date each was kept by: collected, else recorded.
                        lstAnthroList = New ClientList(Of cAnthro)(lstAnthroList.OrderByDescending(Function(anthro) If(anthro.CollectedDt, anthro.RecordedDt)))
                        If Not lstAnthroList.Item(0).WeightLBS Is Nothing Then
                            If Not lstAnthroList.Item(1).WeightLBS Is Nothing Then
                                ' The newest weight must be at least 2 lb below the previous one.
                                ' Example: 160 then 157.5 gives 157.5 <= 158, so the risk applies.
                                If lstAnthroList.Item(0).WeightLBS.Value <= lstAnthroList.Item(1).WeightLBS.Value - CDec(2) Then
                                    isRisk132 = True
                                End If
                            End If
                        End If
                End Select

            End If
            If isRisk132 Then
                AddAutoAssignedRisk("132")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets two weight-loss flags for a certified infant and lets the service decide on risk 135.
    ''' If is135InAnthro is already True, the measurement scan is skipped and the service gets that
    ''' flag directly.
    ''' </summary>
    Private Sub AssignRisk135(ByVal riskService As IRiskDeterminationService, ByVal is135InAnthro As Boolean)
        Dim participant As cParticipant = View.CurrentParticipant
        Dim riskHeader As cRiskHeader = View.CurrentRiskHeader
        Dim currentChildWeightPostinfant As Boolean = False
        Dim anthroFetched18to56DayWtCalculated As Boolean = False
        ' Age is read from the participant's own AgeInMonths and AgeInDays, not worked out at the
        ' recorded date as in the other routines.
        Dim ChildAgeInMonths As Integer = participant.AgeInMonths
        Dim ChildAgeInDays As Integer = participant.AgeInDays
        Dim anthroDate As Date
        Dim anthro4to8WksWtLBS As Decimal
        Dim lstAnthroList As New ClientList(Of cAnthro)

        If (participant.GetCertifiedInfant(riskHeader.RecordedDt.DateTime) AndAlso Not is135InAnthro) Then
            ' A birth date and a birth weight are both needed, since every loss is measured from
            ' the birth weight or from earlier weights.
            If (participant.BirthDtDate.HasValue AndAlso participant.BirthWeightLBS IsNot Nothing) Then
                Dim ChildBirthWt As Decimal? = participant.BirthWeightLBS
                Dim ChildBirthWeight As Decimal? = participant.BirthWeightLBS
                'Post Conditions - 135
                If participant.AgeInDays < 14 Then
                    ' Under 14 days old, a flag is raised by any non-birth measurement, collected
                    ' on or before the recorded date, that lies at least 7% below birth weight.
                    ' Example: a birth weight of 8.0 and a weight of 7.4 give a loss of 0.6, and
                    ' 0.6 >= 0.56 sets the flag.
                    For Each anthro In CType(participant.cAnthroList, List(Of cAnthro))
                        ChildBirthWt = anthro.WeightLBS
                        If ChildBirthWt IsNot Nothing Then
                            If Not anthro.BirthMeasureIn Then
                                If anthro.CollectedDt IsNot Nothing Then
                                    If anthro.CollectedDt.Value.Date <= riskHeader.RecordedDt.Date Then
                                        ' ChildBirthWt is set back to the birth weight, so the
                                        ' loss below is always measured from birth and not from
                                        ' the measurement just read.
                                        ChildBirthWt = ChildBirthWeight
                                        Dim ChildBirthWtLoss As Decimal = CDec(ChildBirthWt - anthro.WeightLBS)
                                        Dim blnAnthroLowerThanBirthWt As Boolean? = anthro.WeightLBS < ChildBirthWeight

                                        If blnAnthroLowerThanBirthWt Is Nothing OrElse blnAnthroLowerThanBirthWt.Value Then
                                            Dim blnChildBirthWtLoss As Boolean? = ChildBirthWtLoss >= (CDec(0.07) * ChildBirthWeight)
                                            If blnChildBirthWtLoss Then
                                                If blnAnthroLowerThanBirthWt IsNot Nothing Then
                                                    currentChildWeightPostinfant = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next
                ElseIf (participant.AgeInDays >= 14 AndAlso ChildAgeInMonths <= 6) Then
                    ' From 14 days to 6 months, only measurements with a collected date are kept,
                    ' then sorted from oldest to newest.
                    For Each anthro In CType(participant.cAnthroList, List(Of cAnthro))
                        If Not anthro.CollectedDt Is Nothing Then
                            lstAnthroList.Add(anthro)
                        End If
                    Next
                    lstAnthroList.SortList("CollectedDt", ListSortDirection.Ascending)
                    For Each anthro In CType(lstAnthroList, List(Of cAnthro))
                        If Not anthro.BirthMeasureIn Then
                            ' anthroDate and anthro4to8WksWtLBS hold the previous weighed
                            ' measurement. They start at Date's default and at 0, so the first
                            ' measurement cannot set the flag unless its weight is negative.
                            Dim DateDifference As Long = DateDiff(DateInterval.Day, anthroDate, anthro.CollectedDt.Value.Date)
                            ' The flag needs a measurement at least 56 days after the previous
                            ' weighed one, and lighter than it. Example: 10.2 lb, then 10.0 lb
                            ' sixty days later, sets the flag.
                            If DateDifference >= 56 AndAlso anthro.WeightLBS IsNot Nothing Then
                                If anthro4to8WksWtLBS > anthro.WeightLBS Then
                                    anthroFetched18to56DayWtCalculated = True
                                    Exit For
                                End If
                            End If
                        End If
                        ' Every measurement with a weight becomes the new reference, including
                        ' birth measurements, which are never tested themselves.
                        If Not anthro.WeightLBS Is Nothing Then
                            anthroDate = anthro.CollectedDt.Value.Date
                            anthro4to8WksWtLBS = anthro.WeightLBS.Value
                        End If
                    Next
                End If
            End If
        End If
        ' The service call runs even when the scans above were skipped, with both flags left
        ' False.
        If riskService.IsAtRisk135(participant.GetCertifiedInfant(riskHeader.RecordedDt.DateTime),
                                   participant.GetCertifiedChild(riskHeader.RecordedDt.DateTime),
                                   ChildAgeInMonths, ChildAgeInDays, is135InAnthro,
                                   currentChildWeightPostinfant, anthroFetched18to56DayWtCalculated) Then
            AddAutoAssignedRisk("135")
        End If
    End Sub

    ''' <summary>
    ''' Adds 321A or 321B when the selected interview lists that code among its risks. It adds 321C
    ''' when the participant is not breastfeeding and the given pregnancy is marked as having no
    ''' live birth.
    ''' </summary>
    Private Sub AssignRisk321(currentPregnancy As cPregnancy, ByVal riskService As IRiskDeterminationService)
        Dim participant As cParticipant = View.CurrentParticipant

        If Not View.SelectedInterview Is Nothing Then
            ' Pregnant participants are checked only against a pregnant interview, and
            ' breastfeeding ones only against a postpartum/breastfeeding interview. If the
            ' interview is of another type, nothing is added.
            Select Case participant.IsPregnant
                Case True
                    If TypeOf View.SelectedInterview Is cInterviewPregnant Then

                        Dim objInterview As cInterviewPregnant = DirectCast(View.SelectedInterview, cInterviewPregnant)
                        For Each risk As cPregnantInterviewRisk In objInterview.cPregnantInterviewRiskList

                            ' Each interview risk's PRC_ID is turned into a code, and the
                            ' comparison ignores case. If a code appears on more than one entry,
                            ' it is added once for each entry.
                            Dim riskCode As String = GetRiskCode(risk.PRC_ID)
                            If Not String.IsNullOrEmpty(riskCode) AndAlso riskCode.Equals("321A", StringComparison.CurrentCultureIgnoreCase) Then
                                AddAutoAssignedRisk("321A")
                            End If
                        Next
                    End If

                Case Else
                    If (participant.IsBreastfeeding) Then
                        If TypeOf View.SelectedInterview Is cInterviewPPBF Then

                            Dim objInterview As cInterviewPPBF = DirectCast(View.SelectedInterview, cInterviewPPBF)
                            For Each risk As cPPBFInterviewRisk In objInterview.cPPBFInterviewRiskList

                                Dim riskCode As String = GetRiskCode(risk.PRC_ID)
                                If Not String.IsNullOrEmpty(riskCode) AndAlso riskCode.Equals("321B", StringComparison.CurrentCultureIgnoreCase) Then
                                    AddAutoAssignedRisk("321B")
                                End If

                            Next

                        End If
                    End If
            End Select
        End If

        ' This check does not depend on an interview being selected.
        If (participant.IsNotBreastfeeding AndAlso Not currentPregnancy Is Nothing) Then
            If (Not currentPregnancy.NoLiveBirthIn Is Nothing AndAlso currentPregnancy.NoLiveBirthIn.Value) Then
                AddAutoAssignedRisk("321C")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a Risk332Request from the current pregnancy, the pregnancy before it and the pregnant
    ''' interview's last-pregnancy end date. The service then decides risk 332.
    ''' </summary>
    Private Sub AssignRisk332(isPregnant As Boolean, isBreastfeeding As Boolean, isNotBreastfeeding As Boolean, participant As cParticipant, currentPregnancy As cPregnancy, riskService As IRiskDeterminationService)
        Dim Risk332PrevPregnancyEndDate As Date? = Nothing
        Dim Risk332PrevPregnancyOutcomeNoLiveBorn As Boolean? = Nothing

        Dim PregnancyResultDate As Date? = Nothing

        ' The last-pregnancy end date is read only from a pregnant interview, and stays Nothing
        ' otherwise.
        If isPregnant AndAlso TypeOf View.SelectedInterview Is cInterviewPregnant Then
            PregnancyResultDate = DirectCast(View.SelectedInterview, cInterviewPregnant).LastPregnancyEndDt.GetDateTime
        End If

        Dim priorPregnancy As cPregnancy = Nothing
        If (Not currentPregnancy Is Nothing) Then
            ' The earlier pregnancy is searched for up to the day before this one began (its LMP)
            ' when the participant is pregnant, or up to the day before delivery otherwise. The
            ' second argument also differs between these two cases.
            If isPregnant Then
                If currentPregnancy.LastMenstrualPeriod IsNot Nothing Then
                    priorPregnancy = participant.GetPreviousPregnancy(currentPregnancy.LastMenstrualPeriod.Value.DateTime.AddDays(-1), True)
                End If
            Else
                If currentPregnancy.ActualDeliveryDt IsNot Nothing Then
                    priorPregnancy = participant.GetPreviousPregnancy(currentPregnancy.ActualDeliveryDt.Value.DateTime.AddDays(-1), False)
                End If
            End If

            ' With no earlier pregnancy, the end date and the no-live-birth flag stay Nothing.
            If Not priorPregnancy Is Nothing Then
                Risk332PrevPregnancyEndDate = priorPregnancy.ActualDeliveryDt.GetDateTime
                Risk332PrevPregnancyOutcomeNoLiveBorn = priorPregnancy.NoLiveBirthIn
            End If

            ' No request is built and the service is not called when there is no current
            ' pregnancy.
            Dim riskrequest As New Risk332Request
            riskrequest.IsPregnant = isPregnant
            riskrequest.IsBreastfeeding = isBreastfeeding
            riskrequest.IsNotBreastfeeding = isNotBreastfeeding
            riskrequest.LastMenstrualPeriod = currentPregnancy.LastMenstrualPeriod.GetDateTime
            riskrequest.PregnancyEndDate = Risk332PrevPregnancyEndDate
            riskrequest.LastPregnancyResultDate = PregnancyResultDate
            riskrequest.PrevPregnancyNoLiveBirthIn = Risk332PrevPregnancyOutcomeNoLiveBorn

            If (riskService.IsAtRisk332(riskrequest)) Then
                AddAutoAssignedRisk("332")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks the service about risk 333 using the participant's age in years at the current
    ''' pregnancy's LMP and the interview's Pregnancy20WeekNr.
    ''' </summary>
    Private Sub AssignRisk333(ByVal riskService As IRiskDeterminationService, ByVal currentPregnancy As cPregnancy)
        'REQ-1324
        If (Not View.SelectedInterview Is Nothing) Then

            Dim participant As cParticipant = View.CurrentParticipant
            Dim riskCheckDate As DateTime = DateTime.MinValue
            Dim Pregnancy20WeekNr As Integer
            ' Select Case True runs the first branch whose status is True. The DirectCast calls
            ' assume the selected interview's type matches that status and throw
            ' InvalidCastException if it does not.
            Select Case True
                Case participant.IsPregnant
                    Dim objInterview As cInterviewPregnant = DirectCast(View.SelectedInterview, cInterviewPregnant)
                    If objInterview.Pregnancy20WeekNr.HasValue Then
                        ' When the interview has no value, Pregnancy20WeekNr stays 0.
                        Pregnancy20WeekNr = objInterview.Pregnancy20WeekNr.Value
                    End If
                Case participant.IsBreastfeeding, participant.IsNotBreastfeeding
                    Dim objInterview As cInterviewPPBF = DirectCast(View.SelectedInterview, cInterviewPPBF)
                    If objInterview.Pregnancy20WeekNr.HasValue Then
                        Pregnancy20WeekNr = objInterview.Pregnancy20WeekNr.Value
                    End If
            End Select
            If (Not currentPregnancy Is Nothing) Then
                If currentPregnancy.LastMenstrualPeriod.HasValue Then
                    ' DateTime.MinValue marks the case where no LMP is known, and then the service
                    ' is not asked.
                    riskCheckDate = currentPregnancy.LastMenstrualPeriod.Value.DateTime
                End If
            End If
            If Not riskCheckDate.Equals(DateTime.MinValue) Then
                ' Age is measured at the LMP, not at the recorded date, and BirthDtDate must have
                ' a value.
                If riskService.IsAtRisk333(participant.IsPregnant, participant.IsBreastfeeding, participant.IsNotBreastfeeding, participant.CalculateAgeInYears(participant.BirthDtDate.Value, riskCheckDate), Pregnancy20WeekNr) Then
                    AddAutoAssignedRisk("333")
                End If
            End If
        End If
        'REQ-1324

    End Sub

    ''' <summary>
    ''' Asks the service about risk 334 using the pregnant interview's prenatal-care answers and the
    ''' weeks of gestation.
    ''' </summary>
    Private Sub AssignRisk334(ByVal riskService As IRiskDeterminationService, ByVal currentPregnancy As cPregnancy)
        Dim participant As cParticipant = View.CurrentParticipant
        Dim IsPregnant As Boolean = participant.IsPregnant

        Dim WeeksGestation As Decimal = 0.0

        Dim CareAfter13WeekIn As Boolean? = Nothing
        Dim PrenatalCareBeganIn As Boolean?

        Dim interview As cInterviewPregnant = Nothing

        ' The interview is read only for a pregnant participant. For anyone else both care answers
        ' stay Nothing.
        If (Not View.SelectedInterview Is Nothing AndAlso IsPregnant) Then
            interview = DirectCast(View.SelectedInterview, cInterviewPregnant)
        End If

        If (Not interview Is Nothing) Then
            CareAfter13WeekIn = interview.CareAfter13WeekIn
            PrenatalCareBeganIn = interview.PrenatalCareBeganIn
        End If

        ' Weeks of gestation are passed only when the participant is active or pending and the
        ' current pregnancy is the most recent one; every other path sends 0.
        If Not currentPregnancy Is Nothing AndAlso Not participant Is Nothing AndAlso Not participant.MostRecentPregnancy Is Nothing Then
            If (participant.IsActiveStatus OrElse participant.IsPendingStatus) Then
                If (currentPregnancy.Equals(participant.MostRecentPregnancy)) Then
                    WeeksGestation = participant.WeeksGestation
                Else
                    WeeksGestation = 0
                End If
            Else
                WeeksGestation = 0
            End If
        Else
            WeeksGestation = 0
        End If

        If riskService.IsAtRisk334(participant.IsPregnant, CareAfter13WeekIn, PrenatalCareBeganIn, WeeksGestation) Then
            AddAutoAssignedRisk("334")
        End If
    End Sub
    ''' <summary>
    ''' Asks the service about risk 335 using the multifetal flag of the pregnancy that matches the
    ''' participant's status.
    ''' </summary>
    Private Sub AssignRisk335(ByVal riskService As IRiskDeterminationService)
        Dim participant As cParticipant = View.CurrentParticipant
        Dim riskMultifetalIn As Boolean

        Dim currentpregnancy As cPregnancy = participant.CurrentPregnancy


        ' Pregnant participants use the current pregnancy, breastfeeding and non-breastfeeding
        ' ones use the most recent pregnancy, and the flag defaults to False when neither is
        ' found.
        If participant.IsPregnant AndAlso Not currentpregnancy Is Nothing Then
            riskMultifetalIn = currentpregnancy.MultifetalIn

        ElseIf participant.IsBreastfeeding OrElse participant.IsNotBreastfeeding Then

            If (Not participant.MostRecentPregnancy Is Nothing) Then
                riskMultifetalIn = participant.MostRecentPregnancy.MultifetalIn
            End If
        End If

        If (riskService.IsAtRisk335(participant.IsPregnant, participant.IsBreastfeeding, participant.IsNotBreastfeeding, riskMultifetalIn)) Then
            AddAutoAssignedRisk("335")
        End If
    End Sub

    ''' <summary>
    ''' Asks the service about risk 371 using the tobacco-use answer from the selected interview.
    ''' </summary>
    Private Sub AssignRisk371(riskService As IRiskDeterminationService)
        If Not View.SelectedInterview Is Nothing Then
            Dim participant As cParticipant = View.CurrentParticipant
            ' The branch taken sets the interview type used. A pregnant participant needs a
            ' cInterviewPregnant, others a cInterviewPPBF, and DirectCast throws if the types
            ' differ.
            Select Case True
                Case participant.IsPregnant
                    If riskService.IsAtRisk371(participant.IsPregnant, participant.IsBreastfeeding, participant.IsNotBreastfeeding, DirectCast(View.SelectedInterview, cInterviewPregnant).TobaccoUseIn) Then
                        AddAutoAssignedRisk("371")
                    End If
                Case participant.IsBreastfeeding, participant.IsNotBreastfeeding
                    If riskService.IsAtRisk371(participant.IsPregnant, participant.IsBreastfeeding, participant.IsNotBreastfeeding, DirectCast(View.SelectedInterview, cInterviewPPBF).TobaccoUseIn) Then
                        AddAutoAssignedRisk("371")
                    End If
            End Select
        End If
    End Sub

#End Region

End Class
