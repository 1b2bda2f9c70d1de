' Supplies the lookups the risk presenter needs while building and editing risk headers: the
' signed-in staff member, the current wait-list criteria, system-parameter titles and BMI
' cut-offs, risk codes and their per-participant-type priorities, and age rules for particular
' risk codes. GatherLoginUserInfo, GatherSystemParameters and GetEffectiveWaitListCriteria fill
' presenter fields that other members read later, so they need to run before those fields are
' used. Several priority lookups read the cached _participantTypeCd, and the others read the
' view's current participant type. GetRiskCausedCert and
' DeriveRiskDetAssignedDuringCertificationValues share _riskAssociatedWithCert to mark each detail
' as assigned during certification or not. NewRiskHeader decides whether a new header is tied to
' the current certification.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Enumerations
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.RiskController.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.WaitListController.Interface.BusinessEntities
Imports TALMEBEX.WaitListController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports System.Windows.Forms


Partial Public Class RiskViewPresenter
    Inherits ClinicServicePresenter(Of IRiskView)

#Region "Member Variables"


#End Region

#Region "Gather and Find"

    ''' <summary>
    ''' Caches the signed-in staff ID and display name in presenter fields, so later code can read
    ''' them without going back to the login service.
    ''' </summary>
    Private Sub GatherLoginUserInfo()
        Dim loginService As ILoginService = Me.WorkItem.Services.Get(Of ILoginService)()
        Me._currentStfpId = loginService.GetStfpID()
        Me._currentStaffName = loginService.GetUserName(_currentStfpId)
    End Sub

    ''' <summary>
    ''' Picks one wait-list criteria record and stores it in _waitListCriteria. The statewide list
    ''' is tried first, and the local agency's list is read only when no statewide record qualifies.
    ''' If neither list yields a record, the field is set to Nothing.
    ''' </summary>
    Private Sub GetEffectiveWaitListCriteria()
        Dim WaitListService As IWaitListService = WorkItem.Services.Get(Of IWaitListService)()
        Dim WaitListCriteriaList As ClientList(Of cWaitListCriteria)
        Dim CheckedWaitListCriteria As cWaitListCriteria = Nothing
        Dim CurrentStartDate As Date? = Nothing

        WaitListCriteriaList = WaitListService.GetStatewideWaitList()
        ' Sorting newest first makes the first entry set CurrentStartDate to the latest effective
        ' date. Only entries whose effective date is at least that value pass the test below, and
        ' the last one that passes overwrites any earlier match.
        WaitListCriteriaList.SortList("EffectiveDt", System.ComponentModel.ListSortDirection.Descending)

        For Each wLCriteria In WaitListCriteriaList
            If CurrentStartDate Is Nothing Then
                CurrentStartDate = wLCriteria.EffectiveDt.DateTime
            End If
            If wLCriteria.EndDt IsNot Nothing Then
                ' Entries whose end date has already passed are skipped. Entries with no end date
                ' are treated as open-ended.
                If wLCriteria.EndDt <= DateTime.Now Then
                    Continue For
                End If
            End If
            ' Example: the entries are effective at T2 and then T1, with T2 later than T1.
            ' CurrentStartDate becomes T2. If the T2 entry has ended, it is skipped, and the T1
            ' entry fails T1 >= T2, so nothing is picked here.
            If wLCriteria.EffectiveDt >= CurrentStartDate Then
                CheckedWaitListCriteria = wLCriteria
                CurrentStartDate = wLCriteria.EffectiveDt.DateTime
            End If
        Next

        If CheckedWaitListCriteria Is Nothing Then
            ' CurrentStartDate is not reset at this point. If the statewide list had any entries,
            ' agency entries must be effective on or after the newest statewide date to be chosen.
            WaitListCriteriaList = WaitListService.GetWaitListByLAID(Me._datamodule.BenefitFamily.LocalAgencyId)
            WaitListCriteriaList.SortList("EffectiveDt", System.ComponentModel.ListSortDirection.Descending)
            For Each wLCriteria In WaitListCriteriaList
                If CurrentStartDate Is Nothing Then
                    CurrentStartDate = wLCriteria.EffectiveDt.DateTime
                End If
                If wLCriteria.EndDt IsNot Nothing Then
                    ' Unlike the statewide pass, this pass converts the end date to local time
                    ' before comparing it with the current time.
                    If wLCriteria.EndDt.Value.ToLocalTime() <= DateTime.Now Then
                        Continue For
                    End If
                End If
                If wLCriteria.EffectiveDt >= CurrentStartDate Then
                    CheckedWaitListCriteria = wLCriteria
                    CurrentStartDate = wLCriteria.EffectiveDt.DateTime
                End If
            Next
        End If

        Me._waitListCriteria = CheckedWaitListCriteria

    End Sub

    ''' <summary>
    ''' Returns False when a risk code does not fit the participant's age. It returns True when the
    ''' participant, the current risk header or the code is missing, and for any code not listed
    ''' below. Pregnancy-based checks use the latest pregnancy as of the header's recorded date and
    ''' the participant's age at that pregnancy's last menstrual period.
    ''' </summary>
    Private Function IsAgeAppropriateRisk(ByVal riskCode As cParticipantRiskCode) As Boolean
        Dim AgeAppropriate As Boolean = True
        Dim BenParticipant As cParticipant = Me.View.CurrentParticipant
        Dim currentRiskHeader As cRiskHeader = Me.View.CurrentRiskHeader
        Dim LatestPregnancy As cPregnancy = If(BenParticipant IsNot Nothing AndAlso currentRiskHeader IsNot Nothing, BenParticipant.GetLatestPregnancy(currentRiskHeader.RecordedDt.Date), Nothing)

        If BenParticipant IsNot Nothing AndAlso currentRiskHeader IsNot Nothing AndAlso riskCode IsNot Nothing AndAlso Not String.IsNullOrEmpty(riskCode.ParticipantRiskCd) Then

            ' Codes are trimmed and upper-cased, so " 141a" matches "141A".
            Select Case riskCode.ParticipantRiskCd.Trim().ToUpper()
                Case "113", "401" ''Poor Birth Spacing, Low Breastfeeding Incidence Rate
                    If BenParticipant.AgeInMonths < 24 Then
                        AgeAppropriate = False
                    End If
                ' These codes are allowed only under 24 months. For example, a 30-month-old gets
                ' False.
                Case "141A", "141B", "151"
                    If BenParticipant.AgeInMonths >= 24 Then
                        AgeAppropriate = False
                    End If
                Case "428" ''Low Immunization Status
                    ' For type "C", the code is allowed only under 24 months. For type "I", it is
                    ' allowed only from 4 through 11 months. Any other participant type keeps the
                    ' default True.
                    Select Case Me._participantTypeCd.Trim.Equals("C", StringComparison.CurrentCultureIgnoreCase)
                        Case True
                            If BenParticipant.AgeInMonths < 24 Then
                            Else
                                AgeAppropriate = False
                            End If
                        Case False
                            If Me._participantTypeCd.Trim.Equals("I", StringComparison.CurrentCultureIgnoreCase) Then
                                If BenParticipant.AgeInMonths >= 4 AndAlso BenParticipant.AgeInMonths < 12 Then
                                Else
                                    AgeAppropriate = False
                                End If
                            End If
                    End Select

                Case "331A"
                    ' Without a recorded last menstrual period, 331A, 331B and 333 are all
                    ' rejected.
                    If LatestPregnancy IsNot Nothing AndAlso LatestPregnancy.LastMenstrualPeriod IsNot Nothing Then
                        ' 331A applies only when the participant was under 16 at the last
                        ' menstrual period. For example, at 17 this returns False, while 331B and
                        ' 333 would both pass.
                        If (BenParticipant.CalculateAgeInYears(CType(BenParticipant.BirthDtDate, Date), CType(LatestPregnancy.LastMenstrualPeriod.GetDateTime(), Date)) < 16) Then
                        Else
                            AgeAppropriate = False
                        End If

                    Else : AgeAppropriate = False
                    End If

                Case "331B"
                    ' 331B is rejected outright for infants and children. Otherwise the age at the
                    ' last menstrual period must be 16 through 20.
                    If (Not BenParticipant.IsInfant AndAlso Not BenParticipant.IsChild) Then
                        If LatestPregnancy IsNot Nothing AndAlso LatestPregnancy.LastMenstrualPeriod IsNot Nothing Then
                            Dim age As Integer = BenParticipant.CalculateAgeInYears(CType(BenParticipant.BirthDtDate, Date), CType(LatestPregnancy.LastMenstrualPeriod.GetDateTime(), Date))
                            If age >= 16 AndAlso age < 21 Then
                            Else
                                AgeAppropriate = False
                            End If
                        Else : AgeAppropriate = False
                        End If
                    Else
                        AgeAppropriate = False
                    End If
                Case "333"
                    If LatestPregnancy IsNot Nothing AndAlso LatestPregnancy.LastMenstrualPeriod IsNot Nothing Then
                        ' 333 applies when the age at the last menstrual period is under 20, so it
                        ' overlaps with both 331A and 331B.
                        If (BenParticipant.CalculateAgeInYears(CType(BenParticipant.BirthDtDate, Date), CType(LatestPregnancy.LastMenstrualPeriod.GetDateTime(), Date)) < 20) Then
                        Else
                            AgeAppropriate = False
                        End If

                    Else : AgeAppropriate = False
                    End If
                Case Else
                    AgeAppropriate = True
            End Select
        End If
        Return AgeAppropriate
    End Function

    ''' <summary>
    ''' Returns True when the current risk header already has a detail with this code. The code is
    ''' used exactly as passed, without the upper-casing that FindParticipantRiskCode(String)
    ''' applies, and a current risk header is required.
    ''' </summary>
    Public Function IsRiskAssigned(ByVal riskCode As String) As Boolean
        Dim riskAssigned As Boolean
        Dim matchingRiskDet As cRiskDet
        Dim parameter As New Hashtable

        parameter.Add("ParticipantRiskCd", riskCode)
        matchingRiskDet = Me.View.CurrentRiskHeader.cRiskDetList.FindFirstInTheList(parameter)

        If matchingRiskDet IsNot Nothing Then
            riskAssigned = True
        End If

        Return riskAssigned
    End Function

    Public Function GetHRResolvedStaffName(ByVal stfpId As Guid) As String
        Dim staffName As String = String.Empty
        Dim loginService As ILoginService = Me.WorkItem.Services.Get(Of ILoginService)()
        staffName = loginService.GetUserName(stfpId)
        Return staffName
    End Function

    ''' <summary>
    ''' Returns the parameter's decimal value, or 0 when the parameter or its decimal value is
    ''' missing. Callers therefore cannot tell a missing setting from one set to zero.
    ''' </summary>
    Private Function GetSystemParameterDecimalValue(ByVal parmName As String) As Decimal
        Dim parmValue As Decimal = Nothing
        Dim SystemParameterService As ISystemParameterService = WorkItem.Services.Get(Of ISystemParameterService)()
        Dim SystemParameter As cSystemParameter = SystemParameterService.GetSystemParameter(parmName)
        If SystemParameter IsNot Nothing AndAlso SystemParameter.DecimalValue IsNot Nothing Then
            parmValue = SystemParameter.DecimalValue
        End If

        Return parmValue

    End Function
    ''' <summary>
    ''' Loads the risk-series titles and the BMI cut-offs into fields. The titles are read straight
    ''' from CharacterValue. The BMI values go through GetSystemParameterDecimalValue, so a missing
    ''' BMI setting becomes 0.
    ''' </summary>
    Private Sub GatherSystemParameters()
        Dim SystemParameterService As ISystemParameterService = WorkItem.Services.Get(Of ISystemParameterService)()
        Me._riskTitle100Series = SystemParameterService.GetSystemParameter("ClinicServices.Risk.Title100Series").CharacterValue
        Me._riskTitle200Series = SystemParameterService.GetSystemParameter("ClinicServices.Risk.Title200Series").CharacterValue
        Me._riskTitle300Series = SystemParameterService.GetSystemParameter("ClinicServices.Risk.Title300Series").CharacterValue
        Me._riskTitle400Series = SystemParameterService.GetSystemParameter("ClinicServices.Risk.Title400Series").CharacterValue
        Me._riskTitleOtherSeries = SystemParameterService.GetSystemParameter("ClinicServices.Risk.TitleOtherSeries").CharacterValue

        ' The cut-offs are grouped as underweight, overweight and obese, each for pregnant,
        ' breastfeeding and non-breastfeeding pre-pregnancy status. Breastfeeding also has current
        ' underweight and overweight values.
        Me._pregnantPrePregUnderweightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Pregnant.PrePregnancyUnderWeightBMI")
        Me._breastfeedingPrePregUnderweightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Breastfeeding.PrePregnancyUnderWeightBMI")
        Me._nonBreastfeedingPrePregUnderweightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.NonBreastfeeding.PrePregnancyUnderWeight")
        Me._breastfeedingUnderweightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Breastfeeding.CurrentUnderWeightBMI")

        Me._pregnantPrePregOverWeightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Pregnant.PrePregnancyOverWeightBMI")
        Me._breastfeedingPrePregOverWeightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Breastfeeding.PrePregnancyOverWeightBMI")
        Me._nonBreastfeedingPrePregOverWeightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.NonBreastfeeding.PrepregnancyOverWeightBMI")
        Me._breastfeedingOverWeightBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Breastfeeding.CurrentOverWeightBMI")

        Me._pregnantPrePregObeseBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Pregnant.PrePregnancyObeseBMI")
        Me._breastfeedingPrePregObeseBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.Breastfeeding.PrePregnancyObeseBMI")
        Me._nonBreastfeedingPrePregObeseBMI = GetSystemParameterDecimalValue("ClinicServices.Risk.NonBreastfeeding.PrepregnancyObeseBMI")
        SystemParameterService = Nothing
    End Sub

    ''' <summary>
    ''' Finds a risk code in _allRisks by its ID.
    ''' </summary>
    Public Function FindParticipantRiskCode(ByVal riskCodeId As Guid) As cParticipantRiskCode
        Dim parameters As New Hashtable
        parameters.Add("Id", riskCodeId)
        Return _allRisks.FindFirstInTheList(parameters)
    End Function

    ''' <summary>
    ''' The code is upper-cased before the lookup. When it is Nothing, no criterion is added and an
    ''' empty table is passed to FindFirstInTheList.
    ''' </summary>
    Public Function FindParticipantRiskCode(ByVal riskCodeCd As String) As cParticipantRiskCode
        Dim parameters As New Hashtable
        If riskCodeCd IsNot Nothing Then
            parameters.Add("ParticipantRiskCd", riskCodeCd.ToUpper)
        End If
        Return _allRisks.FindFirstInTheList(parameters)

    End Function

    ''' <summary>
    ''' Returns the priority number for the given participant type, or Nothing when there is no
    ''' current participant, no risk code or no matching priority row. Unlike GetPriorityStatus, it
    ''' does not filter on Status.
    ''' </summary>
    Public Function GetPriority(ByVal riskCode As cParticipantRiskCode, ByVal participantTypeCd As String) As Short?
        Dim Priority As Short? = Nothing

        If View.CurrentParticipant IsNot Nothing AndAlso riskCode IsNot Nothing Then
            Dim participanttyperiskcodepriority As cParticipantRiskCodePriority
            Dim parameter As Hashtable = New Hashtable()
            parameter.Add("ParticipantTypeCd", participantTypeCd)
            participanttyperiskcodepriority = riskCode.cParticipantRiskCodePriorityList.FindFirstInTheList(parameter)
            If participanttyperiskcodepriority IsNot Nothing Then
                Priority = participanttyperiskcodepriority.RiskPrtyNr
            End If

        End If

        Return Priority
    End Function

    Public Function GetPriority(ByVal riskCode As cParticipantRiskCode) As Short?
        Dim Priority As Short? = Nothing

        If View.CurrentParticipant IsNot Nothing AndAlso riskCode IsNot Nothing Then
            Dim participanttyperiskcodepriority As cParticipantRiskCodePriority
            Dim parameter As Hashtable = New Hashtable()
            ' Uses the current participant's current type, upper-cased, instead of a
            ' caller-supplied code.
            parameter.Add("ParticipantTypeCd", Me.View.CurrentParticipant.CurrentParticipantType.ParticipantTypeCD.ToUpper())
            participanttyperiskcodepriority = riskCode.cParticipantRiskCodePriorityList.FindFirstInTheList(parameter)
            If participanttyperiskcodepriority IsNot Nothing Then
                Priority = participanttyperiskcodepriority.RiskPrtyNr
            End If

        End If

        Return Priority
    End Function

    ''' <summary>
    ''' Looks for a priority row matching the cached _participantTypeCd with Status "A" and returns
    ''' its Status. It returns an empty string when nothing matches or there is no current
    ''' participant.
    ''' </summary>
    Public Function GetPriorityStatus(ByVal riskCode As cParticipantRiskCode) As String
        Dim Status As String = String.Empty

        If View.CurrentParticipant IsNot Nothing AndAlso riskCode IsNot Nothing Then
            Dim participanttyperiskcodepriority As cParticipantRiskCodePriority
            Dim parameter As Hashtable = New Hashtable()
            parameter.Add("ParticipantTypeCd", _participantTypeCd)
            parameter.Add("Status", "A")
            participanttyperiskcodepriority = riskCode.cParticipantRiskCodePriorityList.FindFirstInTheList(parameter)
            If participanttyperiskcodepriority IsNot Nothing Then
                Status = participanttyperiskcodepriority.Status
            End If

        End If

        Return Status
    End Function

    Public Function GetPriorityStatus(ByVal riskCode As cParticipantRiskCode, ByVal participant As cParticipant) As String
        Dim Status As String = String.Empty

        If participant IsNot Nothing AndAlso riskCode IsNot Nothing Then
            Dim participanttyperiskcodepriority As cParticipantRiskCodePriority
            Dim parameter As Hashtable = New Hashtable()
            ' This overload takes the type from the given participant, upper-cased, rather than
            ' from the cached field.
            parameter.Add("ParticipantTypeCd", participant.CurrentParticipantType.ParticipantTypeCD.ToUpper())
            parameter.Add("Status", "A")
            participanttyperiskcodepriority = riskCode.cParticipantRiskCodePriorityList.FindFirstInTheList(parameter)
            If participanttyperiskcodepriority IsNot Nothing Then
                Status = participanttyperiskcodepriority.Status
            End If

        End If

        Return Status
    End Function

    ''' <summary>
    ''' Returns the first priority row with Status "A" for the participant's current type. The
    ''' participant is dereferenced without a null check, so callers must pass one. A missing risk
    ''' code returns Nothing.
    ''' </summary>
    Public Function GetParticipantRiskCodePriority(ByVal riskCode As cParticipantRiskCode, ByVal participant As cParticipant) As cParticipantRiskCodePriority
        Dim participantRiskCodePriority As cParticipantRiskCodePriority = Nothing

        If riskCode IsNot Nothing Then
            Dim parameter As Hashtable = New Hashtable()
            parameter.Add("ParticipantTypeCd", participant.CurrentParticipantType.ParticipantTypeCD.ToUpper())
            parameter.Add("Status", "A")
            participantRiskCodePriority = riskCode.cParticipantRiskCodePriorityList.FindFirstInTheList(parameter)
        End If

        Return participantRiskCodePriority

    End Function

    Public Function GetParticipantRiskCodePriority(ByVal riskCode As cParticipantRiskCode) As cParticipantRiskCodePriority
        Dim participantRiskCodePriority As cParticipantRiskCodePriority = Nothing
        Dim certRiskHeader As cRiskHeader = Me.View.CurrentRiskHeader

        ' Returns Nothing unless a participant and a risk header are both current, even though the
        ' lookup itself uses only the cached _participantTypeCd.
        If Me.View.CurrentParticipant IsNot Nothing AndAlso certRiskHeader IsNot Nothing AndAlso riskCode IsNot Nothing Then
            Dim parameter As Hashtable = New Hashtable()
            parameter.Add("ParticipantTypeCd", _participantTypeCd)
            parameter.Add("Status", "A")
            participantRiskCodePriority = riskCode.cParticipantRiskCodePriorityList.FindFirstInTheList(parameter)
        End If

        Return participantRiskCodePriority

    End Function

#End Region

    ''' <summary>
    ''' Rebuilds _riskAssociatedWithCert from scratch with one header per certification: the
    ''' earliest-recorded risk header carrying that certification's ID. For example, if two headers
    ''' for a certification were recorded at T1 and later at T2, only the T1 header is added. A
    ''' certification with no headers adds nothing, and the list stays empty when there is no
    ''' participant.
    ''' </summary>
    Public Sub GetRiskCausedCert()
        _riskAssociatedWithCert = New ClientList(Of cRiskHeader)
        Dim participant As cParticipant = View.CurrentParticipant
        Dim riskAssociatedWithCert As IEnumerable(Of cRiskHeader) = Nothing

        If participant IsNot Nothing Then

            For Each application As cApplication In View.CurrentParticipant.cApplicationList
                For Each certification As cCertification In application.cCertificationList
                    Dim certificationId As Guid = certification.ID
                    riskAssociatedWithCert = (From risk As cRiskHeader In participant.cRiskHeaderList _
                                             Where risk.Cert_ID = certificationId _
                                             Order By risk.RecordedDt _
                                             Select risk).Take(1)
                    If riskAssociatedWithCert IsNot Nothing Then
                        _riskAssociatedWithCert.AddRange(riskAssociatedWithCert)
                    End If
                Next
            Next
        End If
    End Sub

    Public Sub DeriveRiskDetAssignedDuringCertificationValues()
        Dim currentRiskHeader As cRiskHeader = Me.View.CurrentRiskHeader
        Dim isAssignedDuringCert As Boolean = False
        If Me.View.CurrentParticipant IsNot Nothing AndAlso currentRiskHeader IsNot Nothing Then
            ' The list is rebuilt when it is empty or the header is new, since a list built before
            ' the header existed cannot hold it.
            If _riskAssociatedWithCert Is Nothing OrElse _riskAssociatedWithCert.Count = 0 OrElse currentRiskHeader.isNew Then
                GetRiskCausedCert()
            End If
            ' Headers are matched by ID, not by reference.
            If _riskAssociatedWithCert IsNot Nothing AndAlso _riskAssociatedWithCert.FirstOrDefault(Function(risk) risk.ID = currentRiskHeader.ID) IsNot Nothing Then
                isAssignedDuringCert = True
            End If

            ' Every detail on the header gets the same value, because "Yes" or "No" depends only
            ' on whether the header is the earliest one for some certification.
            For Each riskDet As cRiskDet In currentRiskHeader.cRiskDetList
                If isAssignedDuringCert Then
                    riskDet.AssignedDuringCertification = "Yes"
                Else
                    riskDet.AssignedDuringCertification = "No"
                End If
            Next riskDet
        End If
    End Sub

#Region "Event Handlers/Dispatchers"

#Region "On Screen Events"

#End Region

#End Region

#Region "Menu Events"

    ''' <summary>
    ''' Raise the PopupCheckEligibility event 
    '''</summary>
    Public Sub PopupCheckEligibility()
        ' The check type must be set before the event is raised, so that handlers know a
        ' family-member check was requested.
        _datamodule.CurrentEligibilityCheckType = EligibilityCheckType.FamilyMember

        ' RaiseEvent runs handlers synchronously, so the eligibility results on _datamodule are
        ' already set when the checks below run.
        RaiseEvent OnPopupCheckEligibility(Me, New System.EventArgs)

        ' A header with no details is removed when an eligibility action was taken. In every other
        ' case the view is made editable again.
        If (Me.View.CurrentRiskHeader IsNot Nothing) AndAlso (Me.View.CurrentRiskHeader.cRiskDetList.Count <= 0) Then

            If _datamodule.EligibilityCheckActionTaken IsNot Nothing AndAlso _datamodule.EligibilityCheckActionTaken Then
                Dim currentRiskHeader As cRiskHeader = Me.View.CurrentRiskHeader
                If Not currentRiskHeader.isNew Then
                    ' A header that was already saved is also added to the participant's deleted
                    ' list, so it is tracked as deleted and not just dropped from the view.
                    Me.View.CurrentParticipant.cRiskHeaderDeletedList.Add(currentRiskHeader)
                End If
                Me.View.RemoveCurrent()
                ClearSystemMessages()
            Else
                Me.View.MakeReadOnly(False)
            End If
        Else
            Me.View.MakeReadOnly(False)
        End If

        ' The eligibility results are reset so the next check does not see the values left by this
        ' one.
        _datamodule.EligibilityCheckIsEligible = Nothing
        _datamodule.EligibilityCheckActionTaken = False

    End Sub

#End Region

    Protected Overrides Sub OnRefreshFamily()
        Me.View.BindData()
    End Sub

    ''' <summary>
    ''' Creates a risk header for the current participant and may set Cert_ID to the current
    ''' certification. An 11-month-old infant or child, an inactive participant, a missing
    ''' certification, or a certification that has already ended all leave Cert_ID unset.
    ''' </summary>
    Public Function NewRiskHeader() As cRiskHeader
        Dim currentParticipant As cParticipant = Me.View.CurrentParticipant
        Dim currentCert As cCertification = currentParticipant.CurrentCertification
        Dim riskHeader As New cRiskHeader(currentParticipant.ID, True)
        Dim is11MonthOldCert As Boolean = False

        'Provide default cert id for children and infants
        If currentParticipant.IsInfant OrElse currentParticipant.IsChild Then
            ' Runs for every infant or child. Only the 11-month age then blocks automatic
            ' association below.
            Me.DetermineCertificationFor11MonthOld(System.DateTime.Now, True, Me.IsBreastfeedingPanelActive, currentParticipant)

            If currentParticipant.AgeInMonths = 11 Then
                is11MonthOldCert = True ''This flag temporarily disables the autoassociation of 
            Else
                is11MonthOldCert = False
            End If

        End If

        If (Not is11MonthOldCert) AndAlso currentParticipant.IsActiveStatus AndAlso currentCert IsNot Nothing Then

            ' Counts whole days from now to the certification end date. If the end date is 45 days
            ' away, the header is linked automatically. If it is 10 days away, the user is asked.
            ' If it is 0 or negative, the header is not linked.
            Dim days As Long = DateDiff(DateInterval.Day, System.DateTime.Now, currentCert.CertificationEndDt.Date)
            If days > 30 Then
                riskHeader.Cert_ID = currentCert.ID

            ElseIf days <= 30 AndAlso days > 0 Then
                ' The prompt is shown only in the final 30 days, so the user decides whether to
                ' link a header to a certification that is about to end.
                If MessageBox.Show("Do you want to associate this risk with the certification that ends within 30 days?", "Certification Association", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                    riskHeader.Cert_ID = currentCert.ID
                End If
            End If
        End If

        Return riskHeader
    End Function


End Class
