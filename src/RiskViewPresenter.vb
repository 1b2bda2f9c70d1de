' Presenter logic for a view of participant risk records. When the view is ready it loads risk
' codes from IRiskService, then gives every risk header in the benefit family a resolving staff
' name and gives each risk detail a display name, all before the view binds. AvailableRisks groups
' selectable codes into titled series by leading digit, and AllRisks flattens recorded details by
' record date with the newest first. SetParticipantType must run before Interviews, because
' Interviews reads the stored participant type to choose between infant and child interviews.
' Before saving or closing, new or user-changed risk headers are stamped with the current UTC time
' and the staff ID held in _currentStfpId.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface.Services
Imports TALMEBEX.WaitListController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.RiskDeterminationController.Interface.BusinessEntities
Partial Public Class RiskViewPresenter
    Inherits ClinicServicePresenter(Of IRiskView)

    Private _datamodule As IClinicServicesDataModuleService
    ''' <summary>
    ''' Heading text for each series group in AvailableRisks. Each becomes the Name of an otherwise
    ''' blank risk code inserted as the first row of its group.
    ''' </summary>
    Private _riskTitle100Series As String
    Private _riskTitle200Series As String
    Private _riskTitle300Series As String
    Private _riskTitle400Series As String
    Private _riskTitleOtherSeries As String
    Private _pregnantPrePregUnderweightBMI As Decimal
    Private _pregnantPrePregObeseBMI As Decimal
    Private _breastfeedingPrePregUnderweightBMI As Decimal
    Private _nonBreastfeedingPrePregUnderweightBMI As Decimal
    Private _nonBreastfeedingPrePregObeseBMI As Decimal
    Private _breastfeedingUnderweightBMI As Decimal
    Private _pregnantPrePregOverWeightBMI As Decimal
    Private _breastfeedingPrePregOverWeightBMI As Decimal
    Private _breastfeedingPrePregObeseBMI As Decimal
    Private _nonBreastfeedingPrePregOverWeightBMI As Decimal
    Private _breastfeedingOverWeightBMI As Decimal

    ''' <summary>
    ''' AvailableRisks filters _allRisks. Both lists start empty and are replaced by GatherRiskData
    ''' when the view is ready.
    ''' </summary>
    Private _allRisks As New ClientList(Of cParticipantRiskCode)
    Private _allActiveRisks As New ClientList(Of cParticipantRiskCode)
    ''' <summary>
    ''' Written onto risk headers as UpdateStfpID by AssignUpdateDTandUser.
    ''' </summary>
    Private _currentStfpId As Guid
    Private _currentStaffName As String
    Private _waitListCriteria As cWaitListCriteria

    ''' <summary>
    ''' Set only by Interviews and read through GetInterview. It is Nothing until Interviews runs,
    ''' and stays Nothing when no participant case matches.
    ''' </summary>
    Private _interview As InterviewEvaluation
    Private _b401NotAssigned As Boolean
    Private _b428NotAssigned As Boolean
    Private _b142NotAssigned As Boolean
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so the Equals call in Interviews works even
    ''' before SetParticipantType has run.
    ''' </summary>
    Private _participantTypeCd As String = String.Empty
    Private _riskAssociatedWithCert As ClientList(Of cRiskHeader)

    <ServiceDependency()> _
    Public Property ClinicServiceDataModule() As IClinicServicesDataModuleService
        Get
            Return _datamodule
        End Get
        Set(value As IClinicServicesDataModuleService)
            _datamodule = value
        End Set
    End Property

    Public ReadOnly Property Data() As ClientList(Of cRiskHeader)
        Get
            Return View.CurrentParticipant.cRiskHeaderList
        End Get
    End Property

    Public ReadOnly Property CurrentStfpId() As Guid
        Get
            Return _currentStfpId
        End Get
    End Property

    Public ReadOnly Property CurrentStaffName() As String
        Get
            Return _currentStaffName
        End Get
    End Property

    Public ReadOnly Property GetInterview() As InterviewEvaluation
        Get
            Return _interview
        End Get
    End Property

    Public ReadOnly Property ParticipantType() As String
        Get
            Return _participantTypeCd
        End Get
    End Property

    ''' <summary>
    ''' Builds the label "code - name" and adds " (HR)" when the code's priority record has
    ''' HighRiskIn set. For example, code 101 named Name gives "101 - Name (HR)". A Nothing code
    ''' gives an empty string.
    ''' </summary>
    Private Function SetRiskDetailName(riskCode As cParticipantRiskCode) As String
        Dim result As String = String.Empty
        If riskCode IsNot Nothing Then
            result = riskCode.ParticipantRiskCd & " - " & riskCode.Name
            Dim riskCodePriority As cParticipantRiskCodePriority = GetParticipantRiskCodePriority(riskCode)
            If riskCodePriority IsNot Nothing Then
                If riskCodePriority.HighRiskIn = True Then
                    result &= " " & "(HR)"
                End If
            End If
        End If
        Return result
    End Function

    Public Sub SetRiskDetails(riskHeader As cRiskHeader)
        If riskHeader IsNot Nothing Then
            ' Overwrites the Name of every detail under the header from the matching risk code. A
            ' Nothing header is ignored.
            For Each riskDet As cRiskDet In riskHeader.cRiskDetList
                Dim currentRiskcode As cParticipantRiskCode = FindParticipantRiskCode(riskDet.ParticipantRiskCd)
                riskDet.Name = SetRiskDetailName(currentRiskcode)
            Next
        End If
    End Sub

    Public Sub SetParticipantType(riskHeader As cRiskHeader)
        _participantTypeCd = GetParticipantType(riskHeader)
    End Sub

    Private Function GetParticipantType(riskHeader As cRiskHeader) As String
        Dim result As String = String.Empty
        If View.CurrentParticipant IsNot Nothing AndAlso View.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
            Dim partType As String = View.CurrentParticipant.CurrentParticipantType.ParticipantTypeCD.Trim().ToUpper()
            If partType = "I" OrElse partType = "C" Then
                ' The first true case wins. If a header is given but the participant was certified
                ' as neither infant nor child at its date, the result stays empty.
                Select Case True
                    Case riskHeader Is Nothing
                        result = View.CurrentParticipant.CurrentParticipantType.ParticipantTypeCD.ToUpper()
                    Case View.CurrentParticipant.GetCertifiedInfant(riskHeader.RecordedDt.DateTime)
                        result = "I"
                    Case View.CurrentParticipant.GetCertifiedChild(riskHeader.RecordedDt.DateTime)
                        result = "C"
                End Select
            Else
                result = View.CurrentParticipant.CurrentParticipantType.ParticipantTypeCD.ToUpper()
            End If
        End If
        ' Trimming here also covers the untrimmed codes assigned in the branches above.
        Return result.Trim()
    End Function

    Public ReadOnly Property AvailableRisks() As ClientList(Of cParticipantRiskCode)
        Get
            Dim results As New ClientList(Of cParticipantRiskCode)
            Dim currentRiskHeader As cRiskHeader = View.CurrentRiskHeader

            ' Without a current participant type the property returns an empty list, so the view
            ' shows no selectable risks.
            If View.CurrentParticipant.CurrentParticipantType IsNot Nothing Then
                Dim risk100SeriesList As New ClientList(Of cParticipantRiskCode)
                For Each risk As cParticipantRiskCode In _allRisks
                    ' A code is listed only if its status is "A", a priority record exists for it,
                    ' and it is age appropriate. The same test is repeated for each series.
                    If risk.Status.Trim().ToUpper = "A" AndAlso risk.ParticipantRiskCd.StartsWith("1") AndAlso GetParticipantRiskCodePriority(risk) IsNot Nothing AndAlso IsAgeAppropriateRisk(risk) Then
                        risk100SeriesList.Add(risk)
                    End If
                Next
                risk100SeriesList.SortList("ParticipantRiskCd", ListSortDirection.Ascending)
                Dim titleRisk100Series As New cParticipantRiskCode
                titleRisk100Series.Name = _riskTitle100Series
                ' The title row is inserted after sorting so it stays at the top of its group.
                risk100SeriesList.Insert(0, titleRisk100Series)

                Dim risk200SeriesList As New ClientList(Of cParticipantRiskCode)

                For Each risk As cParticipantRiskCode In _allRisks
                    If risk.Status.Trim().ToUpper = "A" AndAlso risk.ParticipantRiskCd.StartsWith("2") AndAlso GetParticipantRiskCodePriority(risk) IsNot Nothing AndAlso IsAgeAppropriateRisk(risk) Then
                        risk200SeriesList.Add(risk)
                    End If
                Next

                risk200SeriesList.SortList("ParticipantRiskCd", ListSortDirection.Ascending)
                Dim titleRisk200Series As New cParticipantRiskCode
                titleRisk200Series.Name = _riskTitle200Series
                risk200SeriesList.Insert(0, titleRisk200Series)

                Dim risk300SeriesList As New ClientList(Of cParticipantRiskCode)

                For Each risk As cParticipantRiskCode In _allRisks
                    If risk.Status.Trim().ToUpper = "A" AndAlso risk.ParticipantRiskCd.StartsWith("3") AndAlso GetParticipantRiskCodePriority(risk) IsNot Nothing AndAlso IsAgeAppropriateRisk(risk) Then
                        risk300SeriesList.Add(risk)
                    End If
                Next

                risk300SeriesList.SortList("ParticipantRiskCd", ListSortDirection.Ascending)
                Dim titleRisk300Series As New cParticipantRiskCode
                titleRisk300Series.Name = _riskTitle300Series
                risk300SeriesList.Insert(0, titleRisk300Series)

                Dim risk400SeriesList As New ClientList(Of cParticipantRiskCode)

                For Each risk As cParticipantRiskCode In _allRisks
                    If risk.Status.Trim().ToUpper = "A" AndAlso risk.ParticipantRiskCd.StartsWith("4") AndAlso GetParticipantRiskCodePriority(risk) IsNot Nothing AndAlso IsAgeAppropriateRisk(risk) Then
                        risk400SeriesList.Add(risk)
                    End If
                Next

                risk400SeriesList.SortList("ParticipantRiskCd", ListSortDirection.Ascending)
                Dim titleRisk400Series As New cParticipantRiskCode
                titleRisk400Series.Name = _riskTitle400Series
                risk400SeriesList.Insert(0, titleRisk400Series)

                Dim riskOthersSeriesList As New ClientList(Of cParticipantRiskCode)

                For Each risk As cParticipantRiskCode In _allRisks
                    ' The last group catches every active code whose first character is not 1
                    ' through 4, such as codes starting with another digit or a letter.
                    If risk.Status.Trim().ToUpper = "A" AndAlso
                            Not risk.ParticipantRiskCd.StartsWith("1") AndAlso
                            Not risk.ParticipantRiskCd.StartsWith("2") AndAlso
                            Not risk.ParticipantRiskCd.StartsWith("3") AndAlso
                            Not risk.ParticipantRiskCd.StartsWith("4") AndAlso GetParticipantRiskCodePriority(risk) IsNot Nothing AndAlso IsAgeAppropriateRisk(risk) Then
                        riskOthersSeriesList.Add(risk)
                    End If
                Next

                riskOthersSeriesList.SortList("ParticipantRiskCd", ListSortDirection.Ascending)
                Dim titleRiskOthersSeries As New cParticipantRiskCode
                titleRiskOthersSeries.Name = _riskTitleOtherSeries
                riskOthersSeriesList.Insert(0, titleRiskOthersSeries)

                ' Each list already holds its title row, so Count > 1 means at least one real
                ' code. For example, with active codes 101 and 103 and nothing starting with 2,
                ' the result is title100, 101, 103, and the 200 title is left out.
                With results
                    If risk100SeriesList.Count > 1 Then .AddRange(risk100SeriesList)
                    If risk200SeriesList.Count > 1 Then .AddRange(risk200SeriesList)
                    If risk300SeriesList.Count > 1 Then .AddRange(risk300SeriesList)
                    If risk400SeriesList.Count > 1 Then .AddRange(risk400SeriesList)
                    If riskOthersSeriesList.Count > 1 Then .AddRange(riskOthersSeriesList)

                End With
            End If
            Return results
        End Get
    End Property


    Public ReadOnly Property AllRisks() As ClientList(Of cRiskDet)
        Get
            ' Groups details by the record date formatted as MM/dd/yyyy, so the time of day is
            ' ignored when grouping.
            Dim results As New Dictionary(Of String, ClientList(Of cRiskDet))
            Dim sortedRiskHeaders As ClientList(Of cRiskHeader) = New ClientList(Of cRiskHeader)
            sortedRiskHeaders.AddRange(View.CurrentParticipant.cRiskHeaderList)
            ' Sorting a copy leaves the order of the participant's own header list unchanged.
            sortedRiskHeaders.SortList("RecordedDt", System.ComponentModel.ListSortDirection.Descending)
            Dim riskDetList As ClientList(Of cRiskDet) = New ClientList(Of cRiskDet)
            If sortedRiskHeaders.Count > 0 Then
                For Each riskHeader As cRiskHeader In sortedRiskHeaders
                    Dim dateValue As DateTimeOffset = riskHeader.RecordedDt
                    Dim riskHeaderRecordDate As String = dateValue.ToString("MM/dd/yyyy")
                    Dim riskListPerHeaderRecordDate As ClientList(Of cRiskDet) = New ClientList(Of cRiskDet)
                    For Each riskDetail As cRiskDet In riskHeader.cRiskDetList
                        ' Each detail object is also stamped with its header's date string, which
                        ' is a side effect on the shared details.
                        riskDetail.RiskHeaderRecordDt = riskHeaderRecordDate
                        riskListPerHeaderRecordDate.Add(riskDetail)
                    Next
                    ' Two headers recorded on the same day, such as one in the morning and one in
                    ' the afternoon, merge into one group under a single key.
                    If Not results.ContainsKey(riskHeaderRecordDate) Then
                        results.Add(riskHeaderRecordDate, riskListPerHeaderRecordDate)
                    Else
                        results(riskHeaderRecordDate).AddRange(riskListPerHeaderRecordDate)

                    End If
                    ' The group is re-sorted after each merge so merged details end up in code
                    ' order within their date.
                    results(riskHeaderRecordDate).SortList("ParticipantRiskCd", System.ComponentModel.ListSortDirection.Ascending)
                Next
                ' Keys are first added in descending date order. This loop appends each group's
                ' details in the order the dictionary yields its keys.
                For Each headerDate As String In results.Keys
                    riskDetList.AddRange(results(headerDate))
                Next
            End If

            Return riskDetList
        End Get
    End Property

    ''' <summary>
    ''' Picks the latest interview up to recordDate from the list that matches the participant's
    ''' state.
    ''' </summary>
    Public Sub Interviews(recordDate As Date)
        Dim currentParticipant As cParticipant = View.CurrentParticipant
        _interview = Nothing
        ' Cases are tested in order, so a participant flagged as pregnant uses the pregnant list
        ' even if other flags are also set.
        Select Case True
            Case currentParticipant.IsPregnant
                _interview = currentParticipant.GetLatestAmongInterviewsWithDate(recordDate, currentParticipant.cInterviewPregnantList)
            Case currentParticipant.IsInfant OrElse currentParticipant.IsChild
                ' Relies on _participantTypeCd from SetParticipantType to choose between the
                ' infant and child lists.
                If _participantTypeCd.Equals("I") Then
                    _interview = currentParticipant.GetLatestAmongInterviewsWithDate(recordDate, currentParticipant.cInterviewInfantList, False)
                Else
                    _interview = currentParticipant.GetLatestAmongInterviewsWithDate(recordDate, currentParticipant.cInterviewChildList, False)
                End If

            Case currentParticipant.IsBreastfeeding
                _interview = currentParticipant.GetLatestAmongInterviewsWithDate(recordDate, currentParticipant.cInterviewPPBFList)
            Case currentParticipant.IsNotBreastfeeding
                _interview = currentParticipant.GetLatestAmongInterviewsWithDate(recordDate, currentParticipant.cInterviewPPBFList)
        End Select
    End Sub

    'raise the event pop up for Check Eligibility Functionality
    <EventPublication("CheckIncomeEligibilityPopup")> _
    Public Event OnPopupCheckEligibility As EventHandler(Of EventArgs)

    <EventSubscription("ShowOverAgeAndDeceased", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnShowingOverAgeAndDeceased(sender As Object, e As System.EventArgs)
        ' Rebinds only the participant header area, on the UI thread, when the broker raises
        ' ShowOverAgeAndDeceased.
        View.BindParticipantHeaderData()
    End Sub

    <EventSubscription("ChangingCSUIArea", Thread:=ThreadOption.UserInterface)> _
    Public Overrides Sub OnChangingCSUIArea(sender As Object, e As Infrastructure.Interface.EventArgs(Of String, Boolean))
        ' The prompt appears only when the current risk header exists and has no risk details.
        ' Answering No skips the popup.
        If View.CurrentParticipant IsNot Nothing AndAlso View.CurrentParticipant.CurrentRiskHeader IsNot Nothing AndAlso View.CurrentParticipant.CurrentRiskHeader.cRiskDetList.Count <= 0 Then
            If MessageBox.Show("Do you want to Check Eligibility?", "Check Eligibility", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                PopupCheckEligibility()
            End If
        End If
        ' The base handler runs on every path, whether or not the prompt was shown.
        MyBase.OnChangingCSUIArea(sender, e)
    End Sub

    Public Overrides Sub OnViewReady()
        MyBase.OnViewReady()

        ' Risk codes and the other gathered data load before AssignStaffPersonForHRResolved sorts
        ' and names every risk detail.
        GatherRiskData()
        GatherLoginUserInfo()
        GetEffectiveWaitListCriteria()
        GatherSystemParameters()
        AssignStaffPersonForHRResolved()


        ' Binding comes last, so the view sees headers that already carry staff names and detail
        ' names.
        View.BindData()


    End Sub

    Protected Overrides Sub PrepareToSave()
        ' Stamping comes first so the base and view save steps work with updated UpdateDt and
        ' UpdateStfpID values.
        AssignUpdateDTandUser()

        MyBase.PrepareToSave()
        View.PrepareToSave()
    End Sub

    Protected Overrides Sub PrepareToClose()

        ' Headers are stamped on close as well as on save, before the base close logic runs.
        AssignUpdateDTandUser()
        MyBase.PrepareToClose()
    End Sub

    Private Sub AssignUpdateDTandUser()
        ' When there is no benefit family or participant list, nothing is stamped.
        If _datamodule.BenefitFamily IsNot Nothing AndAlso _datamodule.BenefitFamily.AllParticipants IsNot Nothing Then
            For Each part As cParticipant In _datamodule.BenefitFamily.AllParticipants
                For Each riskHeader As cRiskHeader In part.cRiskHeaderList
                    ' AndAlso binds tighter than OrElse, so this reads as isNew OrElse (isChanged
                    ' AndAlso IsChangedByUser()). A new header is always stamped, and a changed
                    ' one only when the user changed it.
                    If (riskHeader.isNew OrElse riskHeader.isChanged AndAlso riskHeader.IsChangedByUser()) Then
                        ' UTC is used here, not local time.
                        riskHeader.UpdateDt = DateTime.UtcNow
                        riskHeader.UpdateStfpID = _currentStfpId
                    End If

                Next
            Next
        End If
    End Sub

    ' this assign the staff person name to HR resolved if this passes a staff person id
    Private Sub AssignStaffPersonForHRResolved()
        ' Unlike AssignUpdateDTandUser, this expects BenefitFamily and its AllParticipants to be
        ' set.
        For Each part As cParticipant In _datamodule.BenefitFamily.AllParticipants
            For Each riskHeader As cRiskHeader In part.cRiskHeaderList
                ' A missing ID and Guid.Empty both leave StaffPersonHRResolved as an empty string.
                If (riskHeader.HRResolvedStfpID.HasValue) Then
                    ' A staff name is looked up for every non-empty ID.
                    If (Not riskHeader.HRResolvedStfpID.Value.Equals(Guid.Empty)) Then
                        riskHeader.StaffPersonHRResolved = GetHRResolvedStaffName(riskHeader.HRResolvedStfpID.Value)
                    Else
                        riskHeader.StaffPersonHRResolved = String.Empty
                    End If
                Else
                    riskHeader.StaffPersonHRResolved = String.Empty
                End If
                ' Details are sorted by code before naming, so the view lists them in ascending
                ' code order.
                riskHeader.cRiskDetList.SortList("ParticipantRiskCd", System.ComponentModel.ListSortDirection.Ascending)
                SetRiskDetails(riskHeader)


            Next
        Next


    End Sub

    Private Sub GatherRiskData()
        ' The risk service is fetched from the work item's services each time this runs.
        Dim riskService As IRiskService = WorkItem.Services.Get(Of IRiskService)()
        ' Both calls replace the lists. AvailableRisks still checks for status "A" itself when
        ' filtering _allRisks.
        _allRisks = riskService.GetRisks(False)
        _allActiveRisks = riskService.GetRisks(True)
    End Sub

End Class
