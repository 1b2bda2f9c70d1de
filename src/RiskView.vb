Option Strict On
Option Explicit On

Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Control.WicBinding
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.RiskController.Interface.BusinessEntities
Imports TALMEBEX.WaitListController.Interface.BusinessEntities
Imports System.ComponentModel
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.ObjectBuilder

    'This is a creator class for the Risk dialog
<SmartPart()> _
Public Class RiskView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form
    Implements IRiskView

    '-------------------------------------------------------------------------------------------------
    '                        Member Variables
    '-------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' This variable holds the Presenter for the Risk. View
    ''' </summary>
    ''' <remarks></remarks>
    Private _presenter As RiskViewPresenter = Nothing

    ''' <summary>
    ''' Status variable for controlling states - is this a binding
    ''' </summary>
    ''' <remarks></remarks>
    Private _binding As Boolean = True

    ''' <summary>
    ''' Status variable for controlling states - Are we in a loading state
    ''' </summary>
    ''' <remarks></remarks>
    Private _loading As Boolean = True

    ''' <summary>
    ''' Status variable for controlling states - Are we moving to a new record
    ''' </summary>
    ''' <remarks></remarks>
    Private _changingPosition As Boolean = False

    ''' <summary>
    ''' Status variable for controlling states - Are we viewing History
    ''' </summary>
    ''' <remarks></remarks>
    Private _viewingAll As Boolean

    ''' <summary>
    ''' The current risk header
    ''' </summary>
    ''' <remarks></remarks>
    Private _currentItem As cRiskHeader

    ''' <summary>
    ''' Holds whether or not the user can resolve highrisk
    ''' </summary>
    ''' <remarks></remarks>
    Private _canResolve As Boolean

    ''' <summary>
    ''' Holds whether or not the validation was ok
    ''' </summary>
    ''' <remarks></remarks>
    Private _validationOK As Boolean = True

    '-------------------------------------------------------------------------------------------------
    '                        "Dependency Injected" Properties
    '-------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Holds the presenter to be "dependency Injected"
    ''' </summary>
    ''' <remarks></remarks>
    <CreateNew()> _
    Public WriteOnly Property Presenter() As RiskViewPresenter
        Set(ByVal value As RiskViewPresenter)
            ' The CreateNew attribute has the presenter injected by ObjectBuilder. The View
            ' back-reference is set here, before OnLoad calls OnViewReady.
            Me._presenter = value
            Me._presenter.View = Me
        End Set
    End Property

    '-------------------------------------------------------------------------------------------------
    '                        Constructor
    '-------------------------------------------------------------------------------------------------
    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.TopLevel = False
        ' This links the header's navigator to the primary navigator.
        Me.bngPrimary.MychildNavigator = Me.baseNavigatorUserControl
    End Sub

    '-------------------------------------------------------------------------------------------------
    '                       "Injected Interface Implementation Properties
    '-------------------------------------------------------------------------------------------------

    ''' <summary> 
    ''' Get the CurrentParticipant</summary>
    ''' <value></value> 
    ''' <remarks></remarks> 
    Private ReadOnly Property CurrentParticipant() As cParticipant Implements IRiskView.CurrentParticipant
        Get
            Return MyBase.CurrentParticipant
        End Get
    End Property

    ''' <summary> 
    ''' Get the first cRiskHeader</summary>
    ''' <value></value> 
    ''' <remarks></remarks> 
    Private ReadOnly Property CurrentRiskHeader() As cRiskHeader Implements IRiskView.CurrentRiskHeader
        Get
            ' Returns Nothing when the list is empty or nothing is current. Every caller is
            ' expected to check for that.
            Dim returnRiskheader As cRiskHeader = Nothing
            If Me.BindingSourceRiskHeader IsNot Nothing Then
                If Me.BindingSourceRiskHeader.Current IsNot Nothing Then
                    returnRiskheader = CType(Me.BindingSourceRiskHeader.Current, cRiskHeader)
                End If
            End If
            Return returnRiskheader
        End Get
    End Property

    '-------------------------------------------------------------------------------------------------
    '                        Public Properties
    '-------------------------------------------------------------------------------------------------

    ''' <summary>
    ''' Get the Interview that has been inserted in the InsertInterview Dialog using the Interview Worksheet.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SelectedInterview() As Interviewevaluation Implements IRiskView.SelectedInterview
        Get
            Return Me._presenter.GetInterview
        End Get
    End Property

    '-------------------------------------------------------------------------------------------------
    '                        Event Routines
    '-------------------------------------------------------------------------------------------------

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' tell the navigator what to display
        ' Must do this in OnLoad or else the designer changes the value
        Me.NavigatorControl.DisplayMember = "RecordDtFormatted"

        ' allow grid to be multi-selectable
        ' can't set this property in the designer
        Me.grdAssignedRisks.MultiSelect = True

        ' The presenter is ready before the controls are locked. _loading is cleared last so
        ' bsParticipant_CurrentChanged ignores events raised during load.
        Me._presenter.OnViewReady()
        MakeReadOnly(True)
        Me._loading = False
    End Sub

    Private Sub BindingSourceRiskHeader_AddingNew(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles BindingSourceRiskHeader.AddingNew
        ' AddNew adds the new header and makes it current, so the CurrentChanged and
        ' PositionChanged handlers run for it.
        e.NewObject = Me._presenter.NewRiskHeader()
        btnDetermineRisk.Focus()

    End Sub

    'BindingSourceRiskDet_AddingNew - add a risk detail
    Private Sub BindingSourceRiskDet_AddingNew(ByVal sender As Object, ByVal e As System.ComponentModel.AddingNewEventArgs) Handles BindingSourceRiskDet.AddingNew

        ' only add existing risks, don't add new priorities that are in the Available Risks list

        ' get the risk code of the selected risk in the available risks tree
        Dim tnSelectedAvailableRisk As TreeNode = Me.trvAvailableRisks.SelectedNode
        Dim selectedRiskID As Guid = Nothing
        If tnSelectedAvailableRisk IsNot Nothing Then
            ' The node Name is the risk ID written by PopulateAvailableRisks. This handler is
            ' reached through btnAddRisk_Click, which has already filtered out category nodes.
            selectedRiskID = New Guid(tnSelectedAvailableRisk.Name)
            Dim riskCode As cParticipantRiskCode = Me._presenter.FindParticipantRiskCode(selectedRiskID)

            ' if we found the risk in the available risks
            ' and the same risk is not already assigned
            If riskCode IsNot Nothing Then
                ' Duplicates are checked by risk code, not by ID, so the same code can never be
                ' assigned twice to one header.
                If Not Me._presenter.IsRiskAssigned(riskCode.ParticipantRiskCd) Then
                    ' add a new risk detail to the category chosen in the available risks tree
                    e.NewObject = Me._presenter.AddRiskDetail(True, riskCode.ParticipantRiskCd, Me.CurrentRiskHeader.ID, True)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' current risk header has changed
    ''' </summary>
    Private Sub BindingSourceRiskHeader_CurrentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BindingSourceRiskHeader.CurrentChanged

        ' Put focus in the focus holder field.
        Me.txtFocus.Focus()

        ' While BindData runs, or when there is no header, the form stays read-only and no
        ' validation or derivation happens for the header.
        If Me._binding OrElse Me.CurrentRiskHeader Is Nothing Then
            MakeReadOnly(True)
            Exit Sub
        End If

        ' Validate the previous Record.
        If Me._enableValidate Then
            ' Navigation is switched off while the record fails validation, so the user cannot
            ' leave a record that has errors.
            MakeReadOnly(False)
            _validationOK = Me._presenter.Validate()
            Me.NavigatorControl.EnableNavigation = _validationOK
            bngPrimary.EnableNavigation = _validationOK
        End If

        ' TFS 7443 - The assigned during certification value is not getting re-derived when the certification
        ' is eased.  Certification end date can change and instead of checking each risk when the
        ' certification end date is changed, this should just happen.
        Me._presenter.DeriveRiskDetAssignedDuringCertificationValues()

        ' same code done in bindData method
        PrepareRiskHeader()

        ' Populate Highest Priority
        PopulateHighestPriority()

        ' Every header change returns the grid to the current view.
        Me.rdoViewCurrent.Checked = True
        Me.rdoViewAll.Checked = False

        EnableEditHRResolvedButton()

    End Sub

    ''' <summary>
    ''' CurrentItemChanged also fires when a property of the current header changes, so the category
    ''' follows edits as well as moves.
    ''' </summary>
    Private Sub BindingSourceRiskHeader_CurrentItemChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BindingSourceRiskHeader.CurrentItemChanged
        ' display the certification category
        DisplayCertificationCategory()
    End Sub

    ''' <summary>
    ''' Moving from one record to previous or next record
    ''' </summary>
    Private Sub BindingSourceRiskHeader_PositionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BindingSourceRiskHeader.PositionChanged

        'Possibly moving to new row on list
        Me._changingPosition = True
        ' Security is evaluated against the header that is now current, using its InsertDt (see
        ' SetSecurity). _changingPosition is True only while that runs.
        Me._currentItem = Me.CurrentRiskHeader
        SetSecurity()
        Me._changingPosition = False

        If Me.CurrentRiskHeader IsNot Nothing Then

            ' clear checkboxes and lists and labels on RiskHeaders
            PrepareRiskHeader()

            ' populate the available risks
            Me.PopulateAvailableRisks()

        End If

    End Sub

    Private Sub baseNavigatorUserControl_positionchange(ByVal sender As Object, ByVal e As System.EventArgs) Handles baseNavigatorUserControl.MoveNextItemClick, baseNavigatorUserControl.MovePreviousItemClick, baseNavigatorUserControl.cboNavigatorSelectedIndexChanged
        Me._changingPosition = True
    End Sub

    ''' <summary>
    ''' Only item changes, adds and deletes trigger revalidation. It is skipped during binding and
    ''' in View All, where the grid is not showing this header's details.
    ''' </summary>
    Private Sub BindingSourceRiskDet_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles BindingSourceRiskDet.ListChanged
        If e.ListChangedType = listchangedtype.ItemChanged OrElse e.ListChangedType = listchangedtype.ItemAdded OrElse e.ListChangedType = listchangedtype.ItemDeleted Then
            If Me._binding = False AndAlso Me._viewingAll = False Then
                If Me._enableValidate Then
                    Me._validationOK = Me._presenter.Validate()
                    Me.NavigatorControl.EnableNavigation = Me._validationOK
                    Me.bngPrimary.EnableNavigation = Me._validationOK
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Changes raised before OnLoad finishes are ignored; OnLoad clears _loading last.
    ''' </summary>
    Private Sub bsParticipant_CurrentChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles bsParticipant.CurrentChanged
        If Me._loading = False Then

            Me._changingPosition = True
            Me.BindData()
            With Me.NavigatorControl
                .EnableNavigation = True
                .NavigatorAddIsEnabled = True
                ' Delete and edit are only offered when the participant has at least one risk
                ' header.
                .NavigatorDeleteIsEnabled = (Me.BindingSourceRiskHeader.Count > 0)
                .NavigatorEditIsEnabled = (Me.BindingSourceRiskHeader.Count > 0)
            End With
            Me.rdoViewCurrent.Checked = True
            Me.rdoViewAll.Checked = False

            ' Hiding the 85 pixel date column lets the risk column widen from 110 to 195 pixels
            ' (110 + 85), keeping the grid width the same. The same pair of values appears in
            ' rdoViewAll_CheckedChanged and BindData.
            grdAssignedRisks.Columns("colRecordedDate").Visible = False
            grdAssignedRisks.Columns("colRisk").Width = 195

            Me.MakeReadOnly(True)
            Me._changingPosition = False

        End If
    End Sub

    ''' <summary>
    ''' Event handler to remove the selected risk row in the grdAssignred datagridview. When the user highlights a row
    ''' (whether or not the descendant TextBox in the row is activated), then presses the element's "RemoveRow"
    ''' child control (in the case of this grdAssignedRisks is the ButtonBase with its Name property = "btnRemoveRisk", 
    ''' then this event routine should fire. But WICDataGridView inherits from DataDridView which doesn't contain RemoveRow
    ''' or AddRow properties; the risks are added and removed from the BindingSource.DataSource = 
    ''' CurrentRiskHeader.cRiskDetList using the RemoveCurrent() and AddNew methods of the bindingsource.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnRemoveRisk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveRisk.Click

        ' you must first build the collection of risks detail entities to remove (arraylist)
        ' (you can't remove entities from the collection while looping through it
        ' because that causes an error)
        ' then loop through the arraylist and remove all the risk detail entities

        ' TFS 4526 - when the row is clicked in the grid, if a child control of the grid
        ' is clicked (the TextBox), the DataSource might not be set for the row that the child control
        ' is in, so can't just use the SelectedRows collection to get the current item; 
        ' risk header bindings are set to OnValidation, so when the grid is clicked into, if exiting the recorddt textbox,
        ' if throws an error even if you could get the current item...so
        ' first have to build the list of entities to remove - can't delete inside foreach, then

        Dim riskDetsToRemove As New ArrayList
        ' The selection is copied first because removing items changes the list being enumerated.
        For Each selectedRow In Me.grdAssignedRisks.SelectedRows
            Dim riskDetToRemove As cRiskDet = CType(CType(selectedRow, DataGridViewRow).DataBoundItem, cRiskDet)

            ' Can only remove those risks that are manually entered.
            If riskDetToRemove.ManuallyEnteredIn = True Then
                riskDetsToRemove.Add(riskDetToRemove)
            End If
        Next

        ' remove risk entities from binding source and add to risk header deleted collection
        For Each riskDet As cRiskDet In riskDetsToRemove
            ' Auto-assigned details are skipped above, so only manually entered risks ever reach
            ' the deleted list.
            Me.BindingSourceRiskDet.Remove(riskDet)
            ' Add the risk to deleted list
            Me.CurrentRiskHeader.cRiskDetDeletedList.Add(riskDet)

            ' Now remove risk detail from main list (AFTER we add it to the delete list so it doesn't get dirty twice and 
            ' changed to a record add.
            Me.CurrentRiskHeader.cRiskDetList.Remove(riskDet)
        Next riskDet

        ' if removing this risk removes the only highrisk designation then un-check the high risk in.
        Dim highrisk As Boolean = False
        ' This scans every detail deleted from this header so far, not just the ones removed by
        ' this click.
        For Each riskdet As cRiskDet In Me.CurrentRiskHeader.cRiskDetDeletedList
            'Get current priority, check for highrisk Value.
            Dim riskcode As cParticipantRiskCode = Me._presenter.FindParticipantRiskCode(riskdet.ParticipantRiskCd)
            If riskcode IsNot Nothing Then
                Dim riskCodePriority As cParticipantRiskCodePriority = Me._presenter.GetParticipantRiskCodePriority(riskcode)
                If riskCodePriority IsNot Nothing Then
                    If riskCodePriority.HighRiskIn Then
                        'Deleted risks have high risk value.
                        highrisk = True
                        Exit For
                    End If
                End If
            End If
        Next
        ' HighRiskIn is cleared only when some deleted risk carried high risk and no remaining
        ' risk does. A header that was never high risk through its risks is left alone.
        If highrisk = True Then
            highrisk = False
            For Each riskdet As cRiskDet In Me.CurrentRiskHeader.cRiskDetList
                'Get current priority, check for highrisk Value.
                Dim riskcode As cParticipantRiskCode = Me._presenter.FindParticipantRiskCode(riskdet.ParticipantRiskCd)
                If riskcode IsNot Nothing Then
                    Dim riskCodePriority As cParticipantRiskCodePriority = Me._presenter.GetParticipantRiskCodePriority(riskcode)
                    If riskCodePriority IsNot Nothing Then
                        If riskCodePriority.HighRiskIn Then
                            'Remaining risks have high risk value.
                            highrisk = True
                            Exit For
                        End If
                    End If
                End If
            Next

            If highrisk = False Then
                'All risks, either in RiskDet or in the DeleteRiskList have no high risk.  The binding worked and the checkbox got unchecked
                'as it should.  So a manual event has to be fired to ensure it stays unchecked
                If Me.CurrentRiskHeader.HighRiskIn = True Then
                    Me.CurrentRiskHeader.HighRiskIn = False
                    ' The checkbox binding never writes back, so the reset is what pushes the
                    ' cleared value onto chkHighRisk.
                    Me.BindingSourceRiskHeader.ResetBindings(False)
                End If
            End If
        End If


        ' the risk headers and risk details collection contains all risk details
        Me.BindingSourceRiskDet.ResetBindings(False)
    End Sub

    Private Sub btnAddRisk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddRisk.Click
        'Get Selected Node in tree.
        Dim tnSelectedAvailableRisk As TreeNode = Me.trvAvailableRisks.SelectedNode
        Dim selectedRiskID As Guid = Nothing
        ' Only leaf nodes with no children are risks. This check keeps category nodes, whose Name
        ' is empty, away from the Guid parse and from AddNew.
        If tnSelectedAvailableRisk IsNot Nothing AndAlso tnSelectedAvailableRisk.Nodes.Count = 0 Then
            'Ensure the selection is a risk and not a priority type
            selectedRiskID = New Guid(tnSelectedAvailableRisk.Name)
            Dim riskCode As cParticipantRiskCode = Me._presenter.FindParticipantRiskCode(selectedRiskID)
            If riskCode IsNot Nothing Then
                If Me._presenter.IsRiskAssigned(riskCode.ParticipantRiskCd) = False Then
                    ' AddNew raises BindingSourceRiskDet_AddingNew, which builds the detail for
                    ' the selected tree node.
                    Me.BindingSourceRiskDet.AddNew()
                    'To ensure that the binding updates properly in BindingManager
                    'and the checkbox gets checked properly, Manually fire a risk header reset binding.
                    If Me.CurrentRiskHeader.HighRiskIn = False Then
                        Me._presenter.SetHighRisk(riskCode)
                        ' The high risk checkbox binding uses DataSourceUpdateMode.Never, so a
                        ' value set in code reaches the checkbox only through a binding reset.
                        Me.BindingSourceRiskHeader.ResetBindings(False)
                    End If
                    Me.BindingSourceRiskDet.ResetBindings(False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' OnEditItemClick
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnEditItemClick()
        MyBase.OnEditItemClick()
        Me._validationOK = Me._presenter.Validate()
        Me.NavigatorControl.EnableNavigation = Me._validationOK
        Me.bngPrimary.EnableNavigation = Me._validationOK
        btnDetermineRisk.Focus()
    End Sub

    ''' <summary>
    ''' Deletes an item from the navigator
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function DeleteItem() As Boolean
        Dim proceed As Boolean = Me._presenter.ConfirmDeletion("Risk record")
        If proceed = True Then
            Me._validationOK = True
            Me.NavigatorControl.EnableNavigation = _validationOK
            bngPrimary.EnableNavigation = _validationOK
            If Me.CurrentRiskHeader IsNot Nothing Then
                ' Validation is turned off before RemoveCurrent, so CurrentChanged for the next
                ' header does not validate.
                Me._enableValidate = False
                'If not a new record, put it in deleted list.
                If Me.CurrentRiskHeader.isNew = False Then
                    Me.CurrentParticipant.cRiskHeaderDeletedList.Add(Me.CurrentRiskHeader)
                End If

                ' Remove the item from the list.
                Me.lblPriority.Text = "Priority:" 'previous currentriskheader priority is not cleared and displays in list
                Me.BindingSourceRiskHeader.RemoveCurrent()

                ' This may be Nothing when the last header was removed.
                Me._currentItem = Me.CurrentRiskHeader

                Me._presenter.ClearSystemMessages()
            End If
        End If
        Return proceed
    End Function

    ''' <summary>
    ''' Calls the base Datagrid delete whose base form delete button calls.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemoveCurrent() Implements IRiskView.RemoveCurrent
        Me.BindingSourceRiskHeader.RemoveCurrent()
    End Sub

    '''<summary>
    'When the Edit Button is clicked, enable the HR Resolved checkbox
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub btnEditHRResolved_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEditHRResolved.Click
        Me.chkHRResolved.Enabled = True
    End Sub

    '''<summary>
    'When the HRResolved checkbox is used by user, update the cRiskheader values
    ' also update the button
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub chkHRResolved_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkHRResolved.CheckedChanged
        If Me.NavigatorControl.CurrentlyEditing OrElse Me.NavigatorControl.CurrentlyAdding OrElse Me.btnEditHRResolved.Enabled Then
            Dim currentrisk As cRiskHeader = Me.CurrentRiskHeader
            ' MakeReadOnly always disables chkHRResolved. Only btnEditHRResolved_Click enables it,
            ' so this branch runs only after that click.
            If Me.chkHRResolved.ReadOnly = False AndAlso Me.chkHRResolved.Enabled AndAlso currentrisk IsNot Nothing Then
                With currentrisk
                    ' Resolving stamps the current time and staff, and disables the edit button so
                    ' the resolution cannot be edited again from it.
                    If Me.chkHRResolved.Checked = True Then
                        Me.btnEditHRResolved.Enabled = False
                        .HRResolvedDt = DateTime.Now
                        .HRResolvedStfpID = Me._presenter.CurrentStfpId
                        .StaffPersonHRResolved = Me._presenter.CurrentStaffName
                    Else
                        ' Unchecking clears the resolution: Nothing for the date, Guid.Empty for
                        ' the staff ID and an empty staff name.
                        Me.chkHRResolved.Enabled = False
                        EnableEditHRResolvedButton()
                        .HRResolvedDt = Nothing
                        .HRResolvedStfpID = Guid.Empty
                        .StaffPersonHRResolved = String.Empty
                    End If
                End With

                ' The labels are bound to the header. ReadValue pulls in the values just set in
                ' code without waiting for a binding reset.
                If Me.lblHRResolvedDate.DataBindings.Count > 0 Then
                    Me.lblHRResolvedDate.DataBindings(0).ReadValue()
                End If
                If Me.lblHRResolvedStaffID.DataBindings.Count > 0 Then
                    Me.lblHRResolvedStaffID.DataBindings(0).ReadValue()
                End If
                Me.UpdateParticipantHeader()
            End If
        End If
    End Sub

    '''<summary>
    'When the HighRisk checkbox is used by user, update the cparticipantheader value
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub chkHighRisk_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkHighRisk.CheckedChanged
        If Me.NavigatorControl.CurrentlyEditing OrElse Me.NavigatorControl.CurrentlyAdding Then
            ' The binding never writes back, so a tick by hand is put on the header here.
            If Me.chkHighRisk.Checked AndAlso Me.CurrentRiskHeader IsNot Nothing Then Me.CurrentRiskHeader.HighRiskIn = True
            If Me.CurrentParticipant IsNot Nothing Then
                Me.UpdateParticipantHeader()
            End If
            ' Once Checked, disable check to remove.
            Me.chkHighRisk.Enabled = Not Me.chkHighRisk.Checked
            Me.chkHighRisk.TabStop = Not Me.chkHighRisk.Checked
            EnableEditHRResolvedButton()
            'When setting -> Me.BindingSourceRiskHeader_CurrentChanged called via reset bindings -> Me.MakeReadOnly(False) which enables chkHighRisk
        End If
    End Sub

    
    ''' <summary>
    ''' This handler fires on both check and uncheck, so the Else branch is the switch back to View
    ''' Current. _binding is held True so the ListChanged revalidation stays quiet while the grid's
    ''' data source is swapped.
    ''' </summary>
    Private Sub rdoViewAll_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoViewAll.CheckedChanged
        ' Controls the Changes between View Current and View All.

        Me._binding = True

        If rdoViewAll.Checked Then
            ' Disable the navigator
            ' and prepare form to show all risks across certification periods

            With Me.NavigatorControl
                .EnableNavigation = False
                .NavigatorAddIsEnabled = False
                .NavigatorDeleteIsEnabled = False
            End With

            Me.MakeReadOnly(True)
            Me.grdAssignedRisks.Enabled = True
            rdoViewAll.Enabled = True
            rdoViewCurrent.Enabled = True
            grpRiskView.Enabled = True

            ' reset label
            lblPriority.Text = "Priority:"

            ' prepare grid to show all risks (so date created is shown)
            Me.grdAssignedRisks.Columns("colRecordedDate").Visible = True
            Me.grdAssignedRisks.Columns("colRisk").Width = 110
            ' In View All the grid is bound straight to AllRisks, bypassing BindingSourceRiskDet.
            ' The add, remove and determine buttons are disabled just above.
            Me.grdAssignedRisks.DataSource = Me._presenter.AllRisks

            ' set viewing all so in BindingSourceRiskDet_ListChanged we don't bother revalidating
            Me._viewingAll = True
            
        Else
            ' Navigation comes back only if the last validation passed.
            Me.NavigatorControl.EnableNavigation = Me._validationOK
            If Me._enableValidate = True Then
                Me.MakeReadOnly(False)
            End If


            ' prepare grid to just show risks for current cert (don't show date created)
            Me.grdAssignedRisks.Columns("colRecordedDate").Visible = False
            Me.grdAssignedRisks.Columns("colRisk").Width = 195
            If Me.CurrentRiskHeader IsNot Nothing Then
                ' Details are sorted by risk code, ascending, before the grid is rebound to them.
                Me.CurrentRiskHeader.cRiskDetList.SortList("ParticipantRiskCd", ComponentModel.ListSortDirection.Ascending)
            End If
            Me.grdAssignedRisks.DataSource = Me.BindingSourceRiskDet
            Me.PopulateHighestPriority()

            ' set viewing all so in BindingSourceRiskDet_ListChanged we can revalidate
            Me._viewingAll = False
        End If
        Me._binding = False

    End Sub

    Private Sub btnDetermineRisk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDetermineRisk.Click

        Me._presenter.DetermineRisk()

        ' Need to rebind WICStatus.  Also, reset menu.
        Me.BindingSourceRiskHeader.ResetBindings(False)
        Me.BindingSourceRiskDet.ResetBindings(False)
        ' The determination can change the status shown in the header, so the status label's first
        ' binding is re-read.
        Me.lblWICStatusData.DataBindings(0).ReadValue()

        ' Edit stays off after a determination.
        Me.NavigatorControl.NavigatorEditIsEnabled = False

    End Sub

    '''<summary>
    'scale the assigned risk since view current/view all shift it
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub RiskView_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' The label stretches to the parent's right edge less 30 pixels. For a parent 800 wide and
        ' Left = 329, the width is 441.
        Me.lblAssignedRisks.Width = Me.lblAssignedRisks.Parent.Width - Me.lblAssignedRisks.Left - 30
    End Sub


    '''<summary>
    ''' Get the security settings for the current object
    '''</summary>
    '''<remarks>
    '''</remarks>
    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        Me._currentItem = Me.CurrentRiskHeader
        SetSecurity()

        ' use the "AS Risk" unit
        Dim access As TALMEBEX.Infrastructure.Interface.IUnitAccess
        ' Resolve rights come from edit access to the "AS Risk" unit, with no date passed.
        ' _canResolve must be set before EnableEditHRResolvedButton reads it.
        access = Me._presenter.GetAccess("AS Risk")
        Me._canResolve = access.CanEdit
        EnableEditHRResolvedButton()
        MyBase.OnShown(e)
        ' Set after the base OnShown call, so this is the value that stands once the form is
        ' shown.
        Me.NavigatorControl.NavigatorAddIsEnabled = Me._presenter.AddEnabledForParticipantHeader()
    End Sub

    '''<summary>
    ''' This method is overridden by child classes to set the _currentItem member to the CURRENTITEM.
    '''</summary>
    '''<remarks>
    '''</remarks>
    Protected Overrides Sub ParticipantHeaderCurrentChanged()
        ' Security is taken from the first header in the list, not from the navigator's current
        ' position.
        If Me.CurrentParticipant IsNot Nothing _
            AndAlso Me.CurrentParticipant.cRiskHeaderList.Count > 0 Then
            Me._currentItem = Me.CurrentParticipant.cRiskHeaderList(0)
            Me.SetSecurity()
            Me._presenter.GetRiskCausedCert()
        Else
            Me._currentItem = Nothing
            Me.SetSecurity()
        End If
    End Sub

    '''<summary>
    ''' Sets Security
    '''</summary>
    '''<remarks>
    '''</remarks>
    Protected Overrides Sub SetSecurity()

        Dim access As IUnitAccess
        If Me._currentItem IsNot Nothing Then

            ' use the "AS Risk" unit
            access = Me._presenter.GetAccess("AS Risk", Me._currentItem.InsertDt.ToLocalTime)
        Else
            access = Me._presenter.GetAccess("AS Risk")
        End If

        ' With no access object, add, edit and delete are all denied.
        If access IsNot Nothing Then
            Me._canAdd = access.CanAdd
            Me._canEdit = access.CanEdit
            Me._canDelete = access.CanDelete
        Else
            Me._canAdd = False
            Me._canEdit = False
            Me._canDelete = False
        End If

        MyBase.SetSecurity()

    End Sub


    ''' <summary>
    ''' Prepares the view so it can be saved
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PrepareToSave() Implements IRiskView.PrepareToSave
        ' The grid is detached so it holds no binding to the details while they are saved.
        Me.grdAssignedRisks.DataSource = Nothing
    End Sub

    '''<summary>
    ''' data bind for participant header info and risk header and risk det
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub BindData() Implements IRiskView.BindData
        ' Control use of events while binding.
        Me._binding = True


        ''TFS 4526 - when the row is clicked in the assigned risks grid, if a child control of the grid
        'is clicked (the TextBox), while still in the midst of loading grid with riskdet items, the grid's datasource was already
        'set to CurrentRiskHeader.cRiskDetList via bindingsource.datasource, which wasn't completely populated.
        'Setting 'datasource to nothing' temporarily to avoid the 'current is invalid', but after the grid has been populated
        'set datasource back to original binding source
        Me.grdAssignedRisks.DataSource = Nothing

        If Me.lblHRResolvedStaffID.DataBindings.Count > 0 Then
            Me.lblHRResolvedStaffID.DataBindings(0).ReadValue()
        End If

        If Me.CurrentParticipant IsNot Nothing Then

            ' TFS 7443 - The assigned during certification value is not getting re-derived when the certification
            ' is eased.  Certification end date can change and instead of checking each risk when the
            ' certification end date is changed, this should just happen.
            Me._presenter.DeriveRiskDetAssignedDuringCertificationValues()

            ' same code done in BindingSourceRiskHeader_CurrentChanged
            PrepareRiskHeader()

            Me.PopulateAvailableRisks()
            Me.PopulateHighestPriority()

            ' Put All the Risks into the binding source.
            Me.BindingSourceRiskDetAll.DataSource = Me._presenter.AllRisks

            ' set the DataSource back to the BindingSourceRiskDet in case the grid data source was set to Nothing temporarily
            Me.grdAssignedRisks.DataSource = Me.BindingSourceRiskDet

            ' now renable the navigators in the special bengine case when the risk detail grid is empty
            Me.NavigatorControl.EnableNavigation = True
            ' Delete and edit are offered only when headers exist.
            Me.NavigatorControl.NavigatorDeleteIsEnabled = (Me.BindingSourceRiskHeader.Count > 0)
            Me.NavigatorControl.NavigatorEditIsEnabled = (Me.BindingSourceRiskHeader.Count > 0)

        Else
            ' With no participant, both navigators are disabled.
            Me.bngPrimary.EnableNavigation = False
            Me.NavigatorControl.EnableNavigation = False
            Me.NavigatorControl.NavigatorDeleteIsEnabled = False
        End If

        ' BindData always leaves the form in View Current.
        rdoViewCurrent.Checked = True
        Me.rdoViewAll.Checked = False

        grdAssignedRisks.Columns("colRecordedDate").Visible = False
        grdAssignedRisks.Columns("colRisk").Width = 195

        ' reset change control flag.
        Me._binding = False
    End Sub

    '''<summary>
    ''' Data Bind the participant header since it now resides on a separate ControlView.
    ''' But this form still needs to populate the participant header ID, HRI, HRResolvedID and HRResolvedDt.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub BindParticipantHeaderData() Implements IRiskView.BindParticipantHeaderData
        BindParticipantData()
    End Sub

    '''<summary>
    '''Populate Highest Priority
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub PopulateHighestPriority()
        ' When no priority is known, the label shows just "Priority:" with no number.
        Dim priority As Nullable(Of Short) = Me.CurrentParticipant.HighestRiskPriority
        If priority.HasValue Then
            Me.lblPriority.Text = "Priority: " & priority.Value.ToString()
        Else
            Me.lblPriority.Text = "Priority:"
        End If
    End Sub

    '''<summary>
    ''' PopulateAvailableRisks
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub PopulateAvailableRisks()
        ' AvailableRisks is read as a flat list in which an entry with an empty ID starts a new
        ' category and the entries after it are that category's risks. The first entry is expected
        ' to be a category. For example, [TypeA, R1, R2, TypeB, R3] gives two branches holding 2
        ' and 1 leaves.
        Dim rootNode As TreeNode = Nothing
        Me.trvAvailableRisks.Nodes.Clear()

        For Each riskType As cParticipantRiskCode In Me._presenter.AvailableRisks
            If riskType.ID = Guid.Empty Then
                ' a risk type - put it as a branch
                If rootNode IsNot Nothing Then
                    Me.trvAvailableRisks.Nodes.Add(rootNode)
                End If
                rootNode = New TreeNode
                rootNode.Text = riskType.Name
            Else
                ' a risk - put it as a leaf node under its risk type
                rootNode.Nodes.Add(riskType.ID.ToString, riskType.ParticipantRiskCd & " - " & riskType.Name)
            End If
        Next riskType

        ' Each category is only added when the next one starts, so the last one is added here
        ' after the loop.
        If rootNode IsNot Nothing Then
            Me.trvAvailableRisks.Nodes.Add(rootNode)
        End If
    End Sub

    '''<summary>
    ''' PopulateModifiedDateAndUser
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub PopulateModifiedDateAndUser()
        Dim intX As Integer = 0
        Dim ModifiedBy As String = String.Empty
        Dim mod_date As Date

        Dim currentriskHeader As cRiskHeader = Me.CurrentRiskHeader
        If currentriskHeader IsNot Nothing Then
            ' Set date set to risk header date.
            mod_date = currentriskHeader.LocalModifiedDt
            ModifiedBy = currentriskHeader.ModifiedUserName

            For intX = 0 To currentriskHeader.cRiskDetList.Count - 1
                Dim currentriskdet As cRiskDet = currentriskHeader.cRiskDetList.Item(intX)
                ' Get highest date from risk header and risk details.
                If currentriskdet.LocalModifiedDt > mod_date Then
                    mod_date = currentriskdet.LocalModifiedDt
                    ModifiedBy = currentriskdet.ModifiedUserName
                End If
            Next

            ' Date.MinValue means no modification date was found, so both labels are left blank.
            If mod_date <> Date.MinValue Then
                Me.lblmodifiedDate.Text = mod_date.ToString("MM/dd/yyyy")
                Me.lblModifiedUser.Text = ModifiedBy
            Else
                Me.lblmodifiedDate.Text = String.Empty
                Me.lblModifiedUser.Text = String.Empty
            End If

        Else
            Me.lblmodifiedDate.Text = String.Empty
            Me.lblModifiedUser.Text = String.Empty
        End If
    End Sub

    '''<summary>
    '''Prepare the Risk Header
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub PrepareRiskHeader()

        ' The RiskHeader cannot use the External Source binding due to complex binding to create the name
        ' If AutoAssign only risk is Teen, set Participant Type Infant
        Me._presenter.SetParticipantType(Me.CurrentRiskHeader)

        ' Set interviews in the interviewcombobox.
        ' If any risks are Auto Assigned, Interviewed by set to interviewer on earliest worksheet.
        Me.PopulateInterviews()

        ' Set highrisk and highest priority as well as Auto Assigned in the riskdet.
        If Me.CurrentRiskHeader IsNot Nothing Then
            Me._presenter.SetRiskDetails(Me.CurrentRiskHeader)
        End If

    End Sub

    '''<summary>
    '''Populate InterviewComboBox
    '\\TFS 4523 - don't automatically change interviewed by
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub PopulateInterviews()
        If Me.CurrentRiskHeader IsNot Nothing Then

            ' Interviews are looked up by the header's recorded date.
            Me._presenter.Interviews(Me.CurrentRiskHeader.RecordedDt.DateTime)

        End If
    End Sub

    '''<summary>
    '''MakeReadOnly
    '''</summary>
    '''<remarks>
    '''</remarks>
    Protected Overrides Sub MakeReadOnly(ByVal value As Boolean) Implements IRiskView.MakeReadOnly
        ' High Risk Status Group
        Me.chkAdditionalAssessment.Enabled = Not value
        Me.chkAdditionalAssessment.TabStop = Not value
        ' chkHRResolved is always disabled here, whatever the value. Only btnEditHRResolved_Click
        ' turns it on.
        Me.chkHRResolved.Enabled = False
        Me.chkHRResolved.TabStop = False
        With Me.chkHighRisk
            If value Then
                .Enabled = Not value
                .TabStop = Not value
            Else
                If Me.CurrentRiskHeader IsNot Nothing Then
                    ' When editable, chkHighRisk stays locked on a header that is already high
                    ' risk, so high risk cannot be unchecked.
                    If Me.CurrentRiskHeader.HighRiskIn = False Then
                        .Enabled = Not value
                        .TabStop = Not value
                    Else
                        .Enabled = False
                        .TabStop = False
                    End If
                Else
                    .Enabled = Not value
                    .TabStop = Not value
                End If
            End If

        End With

        ' Filled In Grid
        Me.btnAddRisk.Enabled = Not value
        Me.btnAddRisk.TabStop = Not value
        Me.btnRemoveRisk.Enabled = Not value
        Me.btnRemoveRisk.TabStop = Not value
        Me.btnDetermineRisk.Enabled = Not value
        Me.btnDetermineRisk.TabStop = Not value

        ' Rolodex
        Me.trvAvailableRisks.ReadOnly = value
        Me.trvAvailableRisks.TabStop = Not value

        ' Datagrid
        MyBase.MakeReadOnly(Me.grdAssignedRisks, value)
        ' The edit button depends on the read-only state, the view and the header, so it is
        ' recomputed last.
        EnableEditHRResolvedButton()
    End Sub

    ''' <summary>
    ''' Enable the H/R Resolved Button
    ''' </summary>
    Private Sub EnableEditHRResolvedButton()
        Dim currentRiskHeader As cRiskHeader = Me.CurrentRiskHeader
        Dim currentParticipant As cParticipant = Me.CurrentParticipant
        Dim enabled As Boolean = False
        ' The button requires View Current, a header that is high risk and not yet resolved, and
        ' resolve rights.
        If Me.rdoViewCurrent.Checked _
            AndAlso currentRiskHeader IsNot Nothing _
            AndAlso currentRiskHeader.HighRiskIn _
            AndAlso currentRiskHeader.HRResolvedIn = False _
            AndAlso Me._canResolve Then

            Dim currentCertification As cCertification = currentParticipant.CurrentCertification
            'Ensure enabled for Active person who has a currentCertification.
            If currentParticipant.IsActiveStatus AndAlso currentCertification IsNot Nothing Then
                ' The header must belong to the current certification of an active participant.
                ' The GoTo skips the future-certification check once that holds.
                If currentRiskHeader.Cert_ID.HasValue _
                    AndAlso currentRiskHeader.Cert_ID.Value = currentCertification.ID Then
                    ' Certification risk is identified in
                    enabled = True
                    GoTo SetButton
                End If
            End If

            ' Need to check if an Active future will exist
            Dim futureCertification As cCertification = currentParticipant.FutureCertification
            If futureCertification IsNot Nothing Then
                If currentRiskHeader.Cert_ID.HasValue _
                    AndAlso currentRiskHeader.Cert_ID.Value = futureCertification.ID Then
                    ' For a future certification, the participant's status on that certification's
                    ' start date must be "A" (trimmed, case ignored).
                    Dim participantStatus As cParticipantStatus = currentParticipant.GetParticipantStatusInCurrentApplication(futureCertification.StartDt.Date)
                    If participantStatus IsNot Nothing _
                        AndAlso participantStatus.WICStatusCd.Trim.Equals("A", StringComparison.CurrentCultureIgnoreCase) Then
                        enabled = True
                    End If
                End If
            End If
        End If
SetButton:
        Me.btnEditHRResolved.Enabled = enabled
        Me.btnEditHRResolved.TabStop = enabled

    End Sub

    Public Sub BindData(ByVal newID As Guid) Implements IRiskView.BindData
        BindData()

        ' If no header matches newID, the position stays wherever BindData left it.
        For index As Integer = 0 To Me.BindingSourceRiskHeader.Count - 1
            ' Find riskHeader that is being edited
            If newID = CType(Me.BindingSourceRiskHeader.Item(index), cRiskHeader).ID Then
                ' Move bindingsource to position of riskHeader that is being edited
                Me.BindingSourceRiskHeader.Position = index
                Exit For
            End If
        Next

    End Sub

    '''<summary>
    'Displays the certification category label and category data that cooresponds to the recorded
    'date of the current risk header.
    '''</summary>
    '''<remarks>
    '''</remarks>
    Private Sub DisplayCertificationCategory()

        'TFS 10159 - attribute for risk cause code changed for infant/child, always display cert cat for infants and children
        If Me.CurrentParticipant IsNot Nothing _
            AndAlso Me.CurrentRiskHeader IsNot Nothing Then
            ' The category is shown only for infants and children. Both labels are blank
            ' otherwise, and also when no category is found for the recorded date.
            If Me.CurrentParticipant.IsInfant _
                OrElse Me.CurrentParticipant.IsChild Then
                Dim certcat As String = Me.CurrentParticipant.DisplayCertificationCategory(Me.CurrentRiskHeader.RecordedDt.DateTime)
                If String.IsNullOrEmpty(certcat) Then
                    Me.lblCertCategory.Text = String.Empty
                    Me.lblCertCategoryData.Text = String.Empty
                Else
                    Me.lblCertCategory.Text = "Certification Category:"
                    Me.lblCertCategoryData.Text = certcat
                End If
            Else
                Me.lblCertCategory.Text = String.Empty
                Me.lblCertCategoryData.Text = String.Empty
            End If

        Else
            Me.lblCertCategory.Text = String.Empty
            Me.lblCertCategoryData.Text = String.Empty
        End If
    End Sub

End Class
