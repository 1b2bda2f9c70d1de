' Decides which risk codes are added automatically to the view's current participant by passing
' answers from the selected interview to an IRiskDeterminationService, and builds cRiskDet rows
' that show each code with its priority and a high-risk marker. All methods read shared state from
' the view: CurrentParticipant, SelectedInterview and CurrentRiskHeader, whose recorded date sets
' the moment at which infant or child certification is judged. AssignRisk601Or702 also reads the
' benefit family from _datamodule and edits the risk detail lists of a mother and her infants so
' that their linked codes carry the same priority letter. The wait-list helpers test the
' participant's highest risk priority, category and, for children, age against _waitListCriteria.
Imports System.Collections.Generic
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface
Imports TALMEBEX.RiskController.Interface.BusinessEntities
Imports TALMEBEX.RiskDeterminationController.Interface.Services
Imports TALMEBEX.WaitListController.Interface.BusinessEntities

Partial Public Class RiskViewPresenter
    Inherits ClinicServicePresenter(Of IRiskView)

#Region "Risk Determination Functionality"


    ''' <summary>
    ''' Adds 372A to a pregnant, breastfeeding or not-breastfeeding participant when the risk
    ''' service judges the selected interview's drinking answers to meet the risk, and does nothing
    ''' when no interview is selected. The interview is cast to the class that matches the
    ''' participant's category, so it must be a cInterviewPregnant for a pregnant participant and a
    ''' cInterviewPPBF for the other two, or CType raises an InvalidCastException.
    ''' </summary>
    Private Sub AssignRisk372A(ByVal riskService As IRiskDeterminationService)
        If (MyBase.View.SelectedInterview IsNot Nothing) Then
            Dim currentParticipant As cParticipant = MyBase.View.CurrentParticipant

            ' Select Case True runs only the first Case whose expression is True, so a participant
            ' flagged both pregnant and breastfeeding is handled as pregnant, and a participant in
            ' none of the three categories gets no check.
            Select Case True
                Case currentParticipant.IsPregnant
                    ' A pregnant interview supplies only the weekly drink count, so the shorter
                    ' IsAtRisk372A overload is used, and a Nothing answer is passed on unchanged
                    ' for the service to judge.
                    Dim isInterviewDrinkGtStdCnt As Nullable(Of Byte) = CType(MyBase.View.SelectedInterview, cInterviewPregnant).DrinksPerWeekNowNr
                    If (riskService.IsAtRisk372A(currentParticipant.IsPregnant, currentParticipant.IsBreastfeeding, currentParticipant.IsNotBreastfeeding, isInterviewDrinkGtStdCnt)) Then
                        AddAutoAssignedRisk("372A")
                    End If

                Case currentParticipant.IsBreastfeeding, currentParticipant.IsNotBreastfeeding
                    ' The postpartum interview also supplies a daily drink count and a
                    ' binge-drinking flag, which go to the six-argument overload together with the
                    ' same three category flags.
                    Dim isInterviewDrinkGtStdCnt As Nullable(Of Byte) = CType(MyBase.View.SelectedInterview, cInterviewPPBF).DrinksPerWeekNowNr
                    Dim isInterviewDrinkSgnfAmt As Nullable(Of Byte) = CType(MyBase.View.SelectedInterview, cInterviewPPBF).DrinksPerDayNowNr
                    Dim isInterviewBingeDrink As Nullable(Of Boolean) = CType(MyBase.View.SelectedInterview, cInterviewPPBF).BingeDrinkingIn
                    If (riskService.IsAtRisk372A(currentParticipant.IsPregnant, currentParticipant.IsBreastfeeding, currentParticipant.IsNotBreastfeeding, isInterviewDrinkGtStdCnt, isInterviewDrinkSgnfAmt, isInterviewBingeDrink)) Then
                        AddAutoAssignedRisk("372A")
                    End If

            End Select


        End If
    End Sub

    ''' <summary>
    ''' Adds 904 when the risk service reports risk from the selected interview's household smoke
    ''' answer; each category reads the same HouseholdSmokeIn field, but from a different interview
    ''' class. Both an interview and a current risk header are required, because infant and child
    ''' certification is tested as of the header's recorded date.
    ''' </summary>
    Private Sub AssignRisk904(ByVal riskService As IRiskDeterminationService)

        Dim currentRiskHeader As cRiskHeader = MyBase.View.CurrentRiskHeader

        If (MyBase.View.SelectedInterview IsNot Nothing) AndAlso (currentRiskHeader IsNot Nothing) Then

            Dim currentParticipant As cParticipant = MyBase.View.CurrentParticipant

            ' Case order matters: certified infant is tested before certified child, then
            ' pregnant, then the two postpartum categories, and only the first True case runs, so
            ' an infant is never checked as a child. The interview cast in the chosen case must
            ' match that category, or CType throws.
            Select Case True
                Case currentParticipant.GetCertifiedInfant(currentRiskHeader.RecordedDt.DateTime)
                    Dim isInterviewHouseholdSmokeIn As Nullable(Of Boolean) = CType(MyBase.View.SelectedInterview, cInterviewInfant).HouseholdSmokeIn
                    If (riskService.IsAtRisk904(isInterviewHouseholdSmokeIn)) Then
                        AddAutoAssignedRisk("904")
                    End If

                Case currentParticipant.GetCertifiedChild(currentRiskHeader.RecordedDt.DateTime)
                    Dim isInterviewHouseholdSmokeIn As Nullable(Of Boolean) = CType(MyBase.View.SelectedInterview, cInterviewChild).HouseholdSmokeIn
                    If (riskService.IsAtRisk904(isInterviewHouseholdSmokeIn)) Then
                        AddAutoAssignedRisk("904")
                    End If

                Case currentParticipant.IsPregnant
                    Dim isInterviewHouseholdSmokeIn As Nullable(Of Boolean) = CType(MyBase.View.SelectedInterview, cInterviewPregnant).HouseholdSmokeIn
                    If (riskService.IsAtRisk904(isInterviewHouseholdSmokeIn)) Then
                        AddAutoAssignedRisk("904")
                    End If

                Case currentParticipant.IsBreastfeeding, currentParticipant.IsNotBreastfeeding
                    Dim isInterviewHouseholdSmokeIn As Nullable(Of Boolean) = CType(MyBase.View.SelectedInterview, cInterviewPPBF).HouseholdSmokeIn
                    If (riskService.IsAtRisk904(isInterviewHouseholdSmokeIn)) Then
                        AddAutoAssignedRisk("904")
                    End If

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Adds 701 from five inputs: infant certification at the risk header's recorded date, age in
    ''' months, whether the mother is on WIC, whether the interview already holds 701, and the
    ''' current application type code. The current risk header must be set, because its recorded
    ''' date is read for the certification test.
    ''' </summary>
    Private Sub AssignRisk701(ByVal riskService As IRiskDeterminationService)

        Dim currentParticipant As cParticipant = MyBase.View.CurrentParticipant
        Dim currentRiskHeader As cRiskHeader = MyBase.View.CurrentRiskHeader

        ' When the participant has no current application, the service receives String.Empty
        ' rather than Nothing.
        Dim isCurrApplTypeCd As String = String.Empty
        If (currentParticipant.CurrentApplication IsNot Nothing) Then
            isCurrApplTypeCd = currentParticipant.CurrentApplication.ApplicationTypeCd
        End If

        ' We now have the level of risk validation passing in the State of the Risk Business object and the higher level
        ' object would make the decision of calling IsParticipantAtRisk or IsInterviewAtRisk based upon the State.
        '
        ' 1. This function is only called if the participant is certified as "infant" after the validation of the Risk
        ' based upon the State of the Risk. Therefore, the service call will always provide the GetCertifiedInfant TRUE.
        ' 2. The same is true for the age of the participant. Since this risk (701) is only for infant, the service call 
        ' will always provide the age in months as less than or equal to 12 months.
        '
        ' In different words, if the function is called the above 2 parameters are always passed as TRUE and ">=0 and <=12", 
        ' respectively.

        Dim isMomOnWIC As Boolean = False
        ' MomOnWICIn is read only from an infant interview; any other interview type, no
        ' interview, or an unanswered flag all leave isMomOnWIC False.
        If TypeOf (MyBase.View.SelectedInterview) Is cInterviewInfant Then
            Dim isInterviewMomOnWICIn As Boolean? = CType(MyBase.View.SelectedInterview, cInterviewInfant).MomOnWICIn
            If isInterviewMomOnWICIn.HasValue Then
                isMomOnWIC = isInterviewMomOnWICIn.Value
            End If
        End If

        ' AddAutoAssignedRisk is reached only when the service returns True;
        ' InterviewRiskExists("701") lets the service take into account that the interview already
        ' carries this code.
        If (riskService.IsAtRisk701(currentParticipant.GetCertifiedInfant(currentRiskHeader.RecordedDt.DateTime), currentParticipant.AgeInMonths, isMomOnWIC, InterviewRiskExists("701"), isCurrApplTypeCd)) Then
            AddAutoAssignedRisk("701")
        End If

    End Sub


    ''' <summary>
    ''' First of three chained overloads: it turns the code string into its cParticipantRiskCode and
    ''' delegates. It returns Nothing when FindParticipantRiskCode finds no match, so callers must
    ''' handle a missing detail.
    ''' </summary>
    Public Function AddRiskDetail(ByVal isNew As Boolean,
                                              ByVal riskCd As String,
                                              ByVal riskHeaderId As Guid,
                                              ByVal manuallyEntered As Boolean) As cRiskDet

        Dim returnCd As cRiskDet = Nothing

        Dim riskCode As cParticipantRiskCode = FindParticipantRiskCode(riskCd)

        If riskCode IsNot Nothing Then
            returnCd = AddRiskDetail(isNew, riskCode, riskHeaderId, manuallyEntered)
        End If

        Return returnCd
    End Function

    ''' <summary>
    ''' Second overload: it looks up the priority record for the code and passes it to the third. It
    ''' returns Nothing when no priority record is found, so through this path a code without a
    ''' priority never yields a detail, although the third overload itself would accept one.
    ''' </summary>
    Public Function AddRiskDetail(ByVal isNew As Boolean,
                                         ByVal riskCode As cParticipantRiskCode,
                                         ByVal riskHeaderId As Guid,
                                         ByVal manuallyEntered As Boolean) As cRiskDet

        Dim returnCd As cRiskDet = Nothing

        ' Find the risk priority object.
        Dim thisRiskPriority As cParticipantRiskCodePriority = GetParticipantRiskCodePriority(riskCode)

        If thisRiskPriority IsNot Nothing Then
            returnCd = AddRiskDetail(isNew, riskCode, thisRiskPriority, riskHeaderId, manuallyEntered)
        End If

        Return returnCd
    End Function

    ''' <summary>
    ''' Builds the display row. The name is the code, " - " and the code's Name, with " (HR)"
    ''' appended when the priority record flags high risk; for example, code 701 named X with
    ''' HighRiskIn True and RiskPrtyNr 2 gives "701 - X (HR)" with priority 2. A Nothing priority
    ''' record gives a row with no priority and no suffix, and a Nothing risk code returns Nothing.
    ''' </summary>
    Public Function AddRiskDetail(ByVal isNew As Boolean,
                             ByVal riskCode As cParticipantRiskCode,
                             ByVal riskCodePriority As cParticipantRiskCodePriority,
                             ByVal riskHeaderId As Guid,
                             ByVal manuallyEntered As Boolean) As cRiskDet

        Dim returnCd As cRiskDet = Nothing

        If riskCode IsNot Nothing Then
            Dim riskNm As String = riskCode.ParticipantRiskCd & " - " & riskCode.Name

            ' Starts as an empty Nullable, so a row built without a priority record stores no
            ' priority rather than zero.
            Dim isPriority As Nullable(Of Short) = New Nullable(Of Short)()
            If riskCodePriority IsNot Nothing Then
                If riskCodePriority.HighRiskIn Then
                    riskNm &= " (HR)"
                End If
                isPriority = riskCodePriority.RiskPrtyNr
            End If

            ' The row is only returned and is not added to any list; the caller decides where it
            ' goes.
            returnCd = New cRiskDet(isNew, riskCode.ParticipantRiskCd, isPriority, riskHeaderId, riskNm, manuallyEntered)
        End If

        Return returnCd
    End Function

    ''' <summary>
    ''' Links risk codes between a mother and her infants in three blocks that run in turn. First,
    ''' for a breastfeeding infant whose interview holds 338, the mother's 601-series rows are
    ''' rewritten. Second, for a breastfeeding mother, she gets a 601 code and her latest-born
    ''' certified infants get matching 702 codes. Third, for a pregnant mother whose interview holds
    ''' 338, she gets a 601 code based on her certified non-foster infants. In each block the letter
    ''' after the digits is the chosen priority mapped through the alphabet, 1 to A and 2 to B, so
    ''' the priority must lie between 1 and 26.
    ''' </summary>
    Private Sub AssignRisk601Or702()
        Dim currentParticipant As cParticipant = MyBase.View.CurrentParticipant

        ' create the list if parent risk code.
        Dim riskIdList As New List(Of String)
        Dim subRiskIdList As New List(Of String)

        ' This method will add a risk code, if the the participant is a child of a breastfeeding OR
        ' pregnant mother.  
        ' .  Priority Grade of the Risk will match of the Mother.  Applicable only if one of the Mother
        '    has multiple pregnancies.  Otherwise the most recent pregnancy will take precedence
        ' Only ONE risk code (say, 601A) will be added, regardless of the number of bf / pregnant children

        ' Child Risk code (Range = A thru Z)
        Dim alphaIndexString As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"


        ' === Child ===
        If currentParticipant.IsBreastfeedingInfant AndAlso InterviewRiskExists("338") Then
            ' The mother is looked up among all benefit family participants by MomPart_ID; with no
            ' mother ID or no match, the infant block does nothing further.
            Dim parentPart As cParticipant = Nothing

            If currentParticipant.MomPart_ID.HasValue Then
                Dim hashParms As New Hashtable
                ' The hashtable holds the single criterion, ID equal to the mother's ID, that
                ' FindFirstInTheList searches with.
                hashParms.Add("ID", currentParticipant.MomPart_ID.Value)

                parentPart = _datamodule.BenefitFamily.AllParticipants.FindFirstInTheList(hashParms)
            End If

            ' Mother and infant both need a current risk header, and the two must be recorded on
            ' the same calendar date; .Date drops the time of day from the comparison.
            If (parentPart IsNot Nothing) AndAlso (parentPart.CurrentRiskHeader IsNot Nothing) AndAlso (currentParticipant.CurrentRiskHeader IsNot Nothing) Then
                If (parentPart.CurrentRiskHeader.RecordedDt.Date = currentParticipant.CurrentRiskHeader.RecordedDt.Date) Then

                    ' Find the Child Priority
                    If (currentParticipant.GetCertifiedInfant(currentParticipant.CurrentRiskHeader.RecordedDt.DateTime)) Then

                        ' ' find the highest priority and apply the risk alphabet to that parent.
                        Dim isChildPriority As Nullable(Of Short) = Nothing
                        ' The smaller of the two highest-risk priority numbers wins, and when only
                        ' one side has a priority, that one is used; for example, infant 3 and
                        ' mother 5 give 3, and a mother-only 4 gives 4. With neither present,
                        ' nothing is changed.
                        If currentParticipant.HighestRiskPriority.HasValue OrElse parentPart.HighestRiskPriority.HasValue Then
                            If currentParticipant.HighestRiskPriority.HasValue AndAlso parentPart.HighestRiskPriority.HasValue Then
                                If currentParticipant.HighestRiskPriority.Value < parentPart.HighestRiskPriority.Value Then
                                    isChildPriority = currentParticipant.HighestRiskPriority.Value
                                ElseIf currentParticipant.HighestRiskPriority.Value > parentPart.HighestRiskPriority.Value Then
                                    isChildPriority = parentPart.HighestRiskPriority.Value
                                ElseIf currentParticipant.HighestRiskPriority.Value = parentPart.HighestRiskPriority.Value Then
                                    isChildPriority = parentPart.HighestRiskPriority.Value
                                End If
                            ElseIf currentParticipant.HighestRiskPriority.HasValue Then
                                isChildPriority = currentParticipant.HighestRiskPriority.Value
                            ElseIf parentPart.HighestRiskPriority.HasValue Then
                                isChildPriority = parentPart.HighestRiskPriority.Value
                            End If

                            If isChildPriority.HasValue Then
                                ' The last 2 characters of the risk code corresponds to the Participant priority
                                ' as employed by Fed.
                                Dim parentRiskCode As New ClientList(Of cRiskDet)

                                ' delete all child parent risk detail
                                For Each riskDet As cRiskDet In parentPart.CurrentRiskHeader.cRiskDetList
                                    ' Remove parent's record id
                                    If (riskDet.ParticipantRiskCd.StartsWith("601")) Then
                                        ' Every 601-prefixed row on the mother's header is
                                        ' collected before any is removed, so cRiskDetList is not
                                        ' changed while the For Each is enumerating it.
                                        parentRiskCode.Add(riskDet)
                                    End If
                                Next
                                ' mark as deleted 
                                parentPart.CurrentRiskHeader.cRiskDetDeletedList.AddRange(parentRiskCode)

                                ' Removed rows are first recorded in cRiskDetDeletedList and then
                                ' dropped from cRiskDetList, so the mother has no 601 row left
                                ' before the new one is considered.
                                For Each riskCd As cRiskDet In parentRiskCode
                                    parentPart.CurrentRiskHeader.cRiskDetList.Remove(riskCd)
                                Next

                                ' A priority of 3 selects index 2 of the alphabet string, giving
                                ' "601C".
                                Dim momRiskCd As String = "601" & alphaIndexString.Substring(isChildPriority.Value - 1, 1)
                                Dim isRiskCodeOb As cParticipantRiskCode = FindParticipantRiskCode(momRiskCd)

                                ' The priority record is resolved for the mother, not the infant,
                                ' so the status and high-risk flag used below are hers.
                                Dim isRiskCodePriority As cParticipantRiskCodePriority = GetParticipantRiskCodePriority(isRiskCodeOb, parentPart)

                                ' The new row is added only when the code and its priority record
                                ' both have status "A" after trimming and IsRiskAssigned reports
                                ' the code as not yet assigned; otherwise the earlier 601 rows
                                ' stay deleted and no row replaces them.
                                If (isRiskCodeOb IsNot Nothing) AndAlso isRiskCodeOb.Status.Trim.Equals("A") AndAlso (isRiskCodePriority IsNot Nothing) _
                                     AndAlso isRiskCodePriority.Status.Trim.Equals("A") AndAlso (Not IsRiskAssigned(isRiskCodeOb.ParticipantRiskCd)) Then

                                    Dim riskNm As String = isRiskCodeOb.ParticipantRiskCd & " - " & isRiskCodeOb.Name

                                    If isRiskCodePriority.HighRiskIn Then
                                        riskNm &= " (HR)"
                                    End If

                                    ' The row is marked new (True) and not manually entered
                                    ' (False), carries the computed priority rather than the
                                    ' record's RiskPrtyNr, and goes straight into the mother's
                                    ' header list rather than through AddAutoAssignedRisk.
                                    parentPart.CurrentRiskHeader.cRiskDetList.Add(New cRiskDet(True, momRiskCd, isChildPriority,
                                                                                               parentPart.CurrentRiskHeader.ID, riskNm, False))
                                End If
                            End If
                        End If

                    End If
                End If
            End If
        End If

        ' === Mom ===
        ' if the Mom is a Bf, her most recent pregnancy with be asisgned to her child if 
        ' the children birthdate is equal to the Mom's most recent pregnancy date
        ' Priority based upon the Child's priority
        If currentParticipant.IsBreastfeeding Then
            Dim mostRecentPregnancy As cPregnancy = currentParticipant.MostRecentPregnancy

            ' have to gather the parent at risk code for child child...
            Dim isPartList As New ClientList(Of cParticipant)
            Dim isPartListToUpdate As New ClientList(Of cParticipant)
            Dim isPartListLowestPriority As cParticipant = Nothing
            Dim isPartListPregnancyDt As Nullable(Of DateTime) = Nothing
            ' Together these track the chosen infants: isPartListPregnancyDt ends as the latest
            ' birth date among qualifying infants, isPartListToUpdate holds every infant born on
            ' that date, and isPartListLowestPriority holds the one among them with the smallest
            ' priority number.
            Dim isChildLowestRiskPriority As Nullable(Of Short) = Nothing

            ' Find the first child that is certified and share the same risk header ID - the latest pregnancy date
            For Each childPart As cParticipant In _datamodule.BenefitFamily.CurrentParticipants
                ' An infant qualifies when its MomPart_ID is this mother, both have current risk
                ' headers recorded on the same date, and it is certified as an infant at the
                ' mother's header date.
                If childPart.MomPart_ID.HasValue Then

                    If childPart.MomPart_ID.Value = currentParticipant.ID Then
                        ' is this a child and is the mother's risk header ID same date child ?
                        If ((childPart.CurrentRiskHeader IsNot Nothing) AndAlso (currentParticipant.CurrentRiskHeader IsNot Nothing)) AndAlso (childPart.CurrentRiskHeader.RecordedDt.Date = currentParticipant.CurrentRiskHeader.RecordedDt.Date) Then
                            If childPart.GetCertifiedInfant(currentParticipant.CurrentRiskHeader.RecordedDt.DateTime) Then
                                If (Not isPartListPregnancyDt.HasValue) Then
                                    ' just pick the first firdst
                                    isPartListPregnancyDt = childPart.BirthDtDate.Value
                                End If
                                ' Keeps the latest birth date: when infants were born on two
                                ' dates, the later date replaces the earlier one, and equal dates
                                ' keep it, so twins both count.
                                If childPart.BirthDtDate.HasValue AndAlso (childPart.BirthDtDate.Value.Date >= isPartListPregnancyDt.Value.Date) Then
                                    isPartListPregnancyDt = childPart.BirthDtDate.Value
                                End If

                                ' Every qualifying infant is collected here, before the latest
                                ' date is final, and the next loop filters them.
                                isPartList.Add(childPart)

                            End If
                        End If
                    End If
                End If
            Next

            ' Find the child that matches the Latest Pregnancy (child's birthdate = Mom's pregnancy date)
            For Each isPart As cParticipant In isPartList
                ' Only infants born on the latest date pass, so older siblings get no 702 update.
                If isPart.BirthDtDate.HasValue AndAlso isPartListPregnancyDt.HasValue _
                    AndAlso (isPart.BirthDtDate.Value.Date = isPartListPregnancyDt.Value.Date) Then

                    If Not isChildLowestRiskPriority.HasValue Then
                        isChildLowestRiskPriority = isPart.HighestRiskPriority
                    End If

                    ' A smaller or equal number replaces the current pick, so among ties the later
                    ' infant in the list wins; infants with no priority are still added to the
                    ' update list.
                    If isPart.HighestRiskPriority.HasValue AndAlso (isPart.HighestRiskPriority.Value <= isChildLowestRiskPriority.Value) Then
                        ' this cannot be blank
                        isPartListLowestPriority = isPart
                        isChildLowestRiskPriority = isPart.HighestRiskPriority.Value
                    End If

                    isPartListToUpdate.Add(isPart)
                End If
            Next


            ' NEED TO APPLY THIS RISK TO ALL BF CHILD THAT SHARE THE PARENT'S LOWEST PREGANACY
            If isPartListLowestPriority IsNot Nothing Then
                Dim isiLowestRiskPrty As Nullable(Of Short) = Nothing

                ' The last 2 characters of the risk code corresponds to the Participant priority
                ' as employed by Fed.

                If currentParticipant.HighestRiskPriority.HasValue OrElse isPartListLowestPriority.HighestRiskPriority.HasValue Then
                    ' Same minimum rule as in the infant block: take the smaller of the mother's
                    ' and the chosen infant's priority numbers, or whichever one exists.
                    If currentParticipant.HighestRiskPriority.HasValue AndAlso isPartListLowestPriority.HighestRiskPriority.HasValue Then
                        If currentParticipant.HighestRiskPriority.Value < isPartListLowestPriority.HighestRiskPriority.Value Then
                            isiLowestRiskPrty = currentParticipant.HighestRiskPriority.Value
                        ElseIf currentParticipant.HighestRiskPriority.Value > isPartListLowestPriority.HighestRiskPriority.Value Then
                            isiLowestRiskPrty = isPartListLowestPriority.HighestRiskPriority.Value
                        ElseIf currentParticipant.HighestRiskPriority.Value = isPartListLowestPriority.HighestRiskPriority.Value Then
                            isiLowestRiskPrty = isPartListLowestPriority.HighestRiskPriority.Value
                        End If
                    ElseIf currentParticipant.HighestRiskPriority.HasValue Then
                        isiLowestRiskPrty = currentParticipant.HighestRiskPriority.Value
                    ElseIf isPartListLowestPriority.HighestRiskPriority.HasValue Then
                        isiLowestRiskPrty = isPartListLowestPriority.HighestRiskPriority.Value
                    End If

                    If isiLowestRiskPrty.HasValue Then
                        ' For example, a priority of 2 yields "601B" for the mother and, below,
                        ' "702B" for each infant.
                        Dim momRiskCd As String = "601" & alphaIndexString.Substring(isiLowestRiskPrty.Value - 1, 1)
                        Dim isRiskCodePrtOb As cParticipantRiskCode = FindParticipantRiskCode(momRiskCd)
                        Dim isiMomPrty As Nullable(Of Short) =
                                GetPriority(isRiskCodePrtOb)

                        ' The mother's code is applied only if the code exists and GetPriority
                        ' returns a value for it; otherwise neither the mother nor the infants are
                        ' changed.
                        If (isRiskCodePrtOb IsNot Nothing) AndAlso isiMomPrty.HasValue Then

                            ' AddAutoAssignedRisk adds the code to the current participant, here
                            ' the mother, and the call is skipped when the code is already
                            ' assigned.
                            If Not IsRiskAssigned(isRiskCodePrtOb.ParticipantRiskCd) Then
                                AddAutoAssignedRisk(momRiskCd)
                            End If

                            ' NOW ADD IT TO ALL THE CHILDREN
                            For Each isPart As cParticipant In isPartListToUpdate
                                ' For each infant, the existing 702-series rows are collected,
                                ' recorded as deleted and removed before the new code is
                                ' considered, using the same two-step pattern as for the mother's
                                ' 601 rows.
                                Dim parentRiskCode As New ClientList(Of cRiskDet)

                                ' delete all child parent risk detail
                                For Each riskDet As cRiskDet In isPart.CurrentRiskHeader.cRiskDetList
                                    ' Remove parent's record id
                                    If (riskDet.ParticipantRiskCd.StartsWith("702")) Then
                                        parentRiskCode.Add(riskDet)
                                    End If
                                Next
                                ' mark as deleted 
                                isPart.CurrentRiskHeader.cRiskDetDeletedList.AddRange(parentRiskCode)

                                For Each riskCd As cRiskDet In parentRiskCode
                                    isPart.CurrentRiskHeader.cRiskDetList.Remove(riskCd)
                                Next

                                Dim childRiskCd As String = "702" & alphaIndexString.Substring(isiLowestRiskPrty.Value - 1, 1)
                                Dim isRiskCodeOb As cParticipantRiskCode = FindParticipantRiskCode(childRiskCd)
                                ' The status and high-risk flag come from the priority record
                                ' resolved for this infant.
                                Dim isRiskCodePriority As cParticipantRiskCodePriority = GetParticipantRiskCodePriority(isRiskCodeOb, isPart)

                                ' The replacement row is added only when the code and its priority
                                ' record are both active ("A") and IsRiskAssigned is False for the
                                ' code.
                                If (isRiskCodeOb IsNot Nothing) AndAlso isRiskCodeOb.Status.Trim.Equals("A") AndAlso (isRiskCodePriority IsNot Nothing) _
                                         AndAlso isRiskCodePriority.Status.Trim.Equals("A") AndAlso (Not IsRiskAssigned(isRiskCodeOb.ParticipantRiskCd)) Then

                                    Dim riskNm As String = isRiskCodeOb.ParticipantRiskCd & " - " & isRiskCodeOb.Name

                                    If isRiskCodePriority.HighRiskIn Then
                                        riskNm &= " (HR)"
                                    End If

                                    ' The row carries the shared computed priority and this
                                    ' infant's own header ID.
                                    isPart.CurrentRiskHeader.cRiskDetList.Add(New cRiskDet(True, childRiskCd, isiLowestRiskPrty,
                                                                                           isPart.CurrentRiskHeader.ID, riskNm, False))
                                End If
                            Next

                        End If

                    End If
                End If
            End If


        End If


        ' - Pregnant Participant's assigned HIGHER LEVEL Risk Code (601 + [alphabet])
        If currentParticipant.IsPregnant AndAlso InterviewRiskExists("338") Then
            Dim mostRecentPregnancy As cPregnancy = currentParticipant.MostRecentPregnancy

            ' have to gather the parent at risk code for child child...
            Dim isiPmtList As New ClientList(Of cParticipant)
            Dim isiPmtListToUpdate As New ClientList(Of cParticipant)
            Dim isiLowestPmt As cParticipant = Nothing
            Dim isiPmtLowestPrty As Nullable(Of Short) = Nothing

            ' Find the first child that is certified and share the same risk header ID - the latest pregnancy date
            For Each childPart As cParticipant In _datamodule.BenefitFamily.CurrentParticipants
                ' Unlike the breastfeeding block, this one does not compare the infant's risk
                ' header date with the mother's, it excludes foster children, and it does not
                ' narrow the infants to the latest birth date.
                If childPart.MomPart_ID.HasValue AndAlso (childPart.MomPart_ID.Value = currentParticipant.ID) Then
                    ' is this a child and is the mother's risk header ID same date child ?
                    If ((childPart.CurrentRiskHeader IsNot Nothing) AndAlso (currentParticipant.CurrentRiskHeader IsNot Nothing)) _
                        AndAlso childPart.GetCertifiedInfant(currentParticipant.CurrentRiskHeader.RecordedDt.DateTime) _
                        AndAlso (Not childPart.IsFosterChild) Then

                        isiPmtList.Add(childPart)

                        If (Not isiPmtLowestPrty.HasValue) Then
                            isiPmtLowestPrty = childPart.HighestRiskPriority
                        End If

                        ' The infant with the smallest priority number is kept, with later ties
                        ' winning; the first qualifying infant seeds the comparison, even when its
                        ' priority is Nothing.
                        If childPart.HighestRiskPriority.HasValue AndAlso (childPart.HighestRiskPriority.Value <= isiPmtLowestPrty.Value) Then
                            isiLowestPmt = childPart
                            isiPmtLowestPrty = childPart.HighestRiskPriority.Value
                        End If
                    End If
                End If
            Next


            ' The mother's code is based only on the chosen infant's priority, not on her own, and
            ' no 702 rows are written in this block.
            If (isiPmtList.Count > 0) AndAlso isiPmtLowestPrty.HasValue Then

                ' For example, an infant priority of 1 gives "601A".
                Dim momRiskCd As String = "601" & alphaIndexString.Substring(isiLowestPmt.HighestRiskPriority.Value - 1, 1)
                Dim isRiskCodePrtOb As cParticipantRiskCode = FindParticipantRiskCode(momRiskCd)
                Dim isiPmtPrty As Nullable(Of Short) = GetPriority(isRiskCodePrtOb)

                ' The code is added through AddAutoAssignedRisk only if it exists, GetPriority
                ' yields a value for it, and it is not already assigned.
                If (isRiskCodePrtOb IsNot Nothing) AndAlso isiPmtPrty.HasValue AndAlso (Not IsRiskAssigned(isRiskCodePrtOb.ParticipantRiskCd)) Then
                    AddAutoAssignedRisk(momRiskCd)
                End If
            End If


        End If

    End Sub

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Maps a wait-list child age code to a minimum age in months: OV45 to 54, OVR4 to 48, OVR3 to
    ''' 36 and OVR2 to 24, ignoring case and surrounding spaces. Nothing or an unknown code returns
    ''' False. For example, "ovr3" with 40 months gives True, and with 30 months gives False.
    ''' </summary>
    Private Function IsChildAgeWithinWaitListCriteria(ByVal ageCd As String, ByVal ageinMonths As Integer) As Boolean
        Dim withinWaitListCriteria As Boolean = False

        If (ageCd IsNot Nothing) Then
            Select Case ageCd.Trim.ToUpper
                Case "OV45".Trim.ToUpper
                    withinWaitListCriteria = (ageinMonths >= 54)

                Case "OVR4".Trim.ToUpper
                    withinWaitListCriteria = (ageinMonths >= 48)

                Case "OVR3".Trim.ToUpper
                    withinWaitListCriteria = (ageinMonths >= 36)

                Case "OVR2".Trim.ToUpper
                    withinWaitListCriteria = (ageinMonths >= 24)

            End Select

        End If

        Return withinWaitListCriteria
    End Function


    ''' <summary>
    ''' Returns True only when the participant's highest risk priority, from 1 to 7, is enabled in
    ''' _waitListCriteria and the criteria serve the participant's category. Children must also meet
    ''' the age code, with age counted from birth date to the risk header's recorded date. Missing
    ''' criteria, participant, header or priority, or a priority outside 1 to 7, returns False.
    ''' </summary>
    Private Function IsPriorityPartOfWaitingListCriteria() As Boolean
        ' A Boolean starts as False, which is the result on every path that sets nothing.
        Dim result As Boolean
        Dim currentParticipant As cParticipant = MyBase.View.CurrentParticipant
        Dim currentRiskHeader As cRiskHeader = MyBase.View.CurrentRiskHeader

        If (_waitListCriteria IsNot Nothing) AndAlso (currentParticipant IsNot Nothing) AndAlso (currentRiskHeader IsNot Nothing) Then

            If currentParticipant.HighestRiskPriority.HasValue Then
                Select Case currentParticipant.HighestRiskPriority.Value
                    Case 1
                        ' Priority 1 reads Priority1In; each later case repeats the pattern with
                        ' its own flag.
                        result = _waitListCriteria.Priority1In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If

                    Case 2
                        result = _waitListCriteria.Priority2In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If

                    Case 3
                        result = _waitListCriteria.Priority3In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If

                    Case 4
                        result = _waitListCriteria.Priority4In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If

                    Case 5
                        result = _waitListCriteria.Priority5In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If

                    Case 6
                        result = _waitListCriteria.Priority6In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If

                    Case 7
                        result = _waitListCriteria.Priority7In AndAlso IsWaitListCriteriaServingParticipantType()
                        If currentParticipant.IsChild Then
                            result = result AndAlso IsChildAgeWithinWaitListCriteria(_waitListCriteria.ChildAgeCd, currentParticipant.CalculateAgeInMonths(currentParticipant.BirthDtDate, currentRiskHeader.RecordedDt.DateTime))
                        End If
                End Select
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Maps the participant's category to the matching flag in _waitListCriteria. The tests run
    ''' breastfeeding, pregnant, not breastfeeding, infant, then child, and the first True one
    ''' decides, so a participant flagged both breastfeeding and pregnant is judged only by
    ''' BreastfeedingIn. With no criteria or no matching category, it returns False.
    ''' </summary>
    Private Function IsWaitListCriteriaServingParticipantType() As Boolean
        Dim result As Boolean
        Dim currentParticipant As cParticipant = MyBase.View.CurrentParticipant

        If _waitListCriteria IsNot Nothing Then
            Select Case True
                Case currentParticipant.IsBreastfeeding
                    result = _waitListCriteria.BreastfeedingIn

                Case currentParticipant.IsPregnant
                    result = _waitListCriteria.PregnantIn

                Case currentParticipant.IsNotBreastfeeding
                    result = _waitListCriteria.NotBreastfeedingIn

                Case currentParticipant.IsInfant
                    result = _waitListCriteria.InfantIn

                Case currentParticipant.IsChild
                    result = _waitListCriteria.ChildIn

            End Select
        End If

        Return result
    End Function

#End Region

End Class
