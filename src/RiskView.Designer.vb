Option Strict On
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RiskView
    Inherits TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle21 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle22 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle23 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle24 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.extBase = New TALMEBEX.Infrastructure.Control.WICExtender()
        Me.lblHRResolvedStaffID = New System.Windows.Forms.Label()
        Me.BindingSourceRiskHeader = New System.Windows.Forms.BindingSource(Me.components)
        Me.lblHRResolvedDate = New System.Windows.Forms.Label()
        Me.lblPriority = New System.Windows.Forms.Label()
        Me.lblPriorityData = New System.Windows.Forms.Label()
        Me.lblAvailableRisks = New System.Windows.Forms.Label()
        Me.lblAssignedRisks = New System.Windows.Forms.Label()
        Me.rdoViewAll = New System.Windows.Forms.RadioButton()
        Me.rdoViewCurrent = New System.Windows.Forms.RadioButton()
        Me.btnEditHRResolved = New System.Windows.Forms.Button()
        Me.grpHighRiskStatus = New System.Windows.Forms.GroupBox()
        Me.chkHRResolved = New TALMEBEX.Infrastructure.Control.ToggleCheckBox()
        Me.chkHighRisk = New TALMEBEX.Infrastructure.Control.ToggleCheckBox()
        Me.chkAdditionalAssessment = New System.Windows.Forms.CheckBox()
        Me.grpRiskView = New System.Windows.Forms.GroupBox()
        Me.btnAddRisk = New System.Windows.Forms.Button()
        Me.btnRemoveRisk = New System.Windows.Forms.Button()
        Me.grdAssignedRisks = New TALMEBEX.Infrastructure.Control.WICDataGridView()
        Me.colRecordedDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRisk = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPriority = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colAutoAssigned = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCertification = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BindingSourceRiskDet = New System.Windows.Forms.BindingSource(Me.components)
        Me.BindingSourceInterviews = New System.Windows.Forms.BindingSource(Me.components)
        Me.hpHelp = New System.Windows.Forms.HelpProvider()
        Me.trvAvailableRisks = New TALMEBEX.Infrastructure.Control.WICTreeView()
        Me.btnDetermineRisk = New System.Windows.Forms.Button()
        Me.BindingSourceRiskDetAll = New System.Windows.Forms.BindingSource(Me.components)
        Me.lblCertCategoryData = New System.Windows.Forms.Label()
        Me.lblCertCategory = New System.Windows.Forms.Label()
        CType(Me.bsParticipant, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlHeader.SuspendLayout()
        CType(Me.BindingSourceRiskHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpHighRiskStatus.SuspendLayout()
        Me.grpRiskView.SuspendLayout()
        CType(Me.grdAssignedRisks, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSourceRiskDet, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSourceInterviews, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.BindingSourceRiskDetAll, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'extBase
        '
        Me.extBase.SetNeverResize(Me.lblCategory, False)
        Me.extBase.SetRequired(Me.lblCategory, False)
        Me.extBase.SetNeverResize(Me.lblCategoryData, False)
        Me.extBase.SetRequired(Me.lblCategoryData, False)
        Me.extBase.SetNeverResize(Me.lblBFDescriptionData, False)
        Me.extBase.SetRequired(Me.lblBFDescriptionData, False)
        Me.extBase.SetNeverResize(Me.lblFMInd, False)
        Me.extBase.SetRequired(Me.lblFMInd, False)
        Me.ttpLabels.SetToolTip(Me.lblFMInd, "Farmers' Market Eligible")
        Me.extBase.SetNeverResize(Me.lblFosterInd, False)
        Me.extBase.SetRequired(Me.lblFosterInd, False)
        Me.ttpLabels.SetToolTip(Me.lblFosterInd, "Foster Child")
        Me.extBase.SetNeverResize(Me.lblHighRiskInd, False)
        Me.extBase.SetRequired(Me.lblHighRiskInd, False)
        Me.ttpLabels.SetToolTip(Me.lblHighRiskInd, "High Risk")
        Me.extBase.SetNeverResize(Me.lblSpecialNeedsInd, False)
        Me.extBase.SetRequired(Me.lblSpecialNeedsInd, False)
        Me.ttpLabels.SetToolTip(Me.lblSpecialNeedsInd, "Special Needs")
        Me.extBase.SetNeverResize(Me.lblInterpreterInd, False)
        Me.extBase.SetRequired(Me.lblInterpreterInd, False)
        Me.ttpLabels.SetToolTip(Me.lblInterpreterInd, "Interpreter Needed")
        Me.extBase.SetNeverResize(Me.lblBreastPumpInd, False)
        Me.extBase.SetRequired(Me.lblBreastPumpInd, False)
        Me.extBase.SetNeverResize(Me.lblBloodWorkInd, False)
        Me.extBase.SetRequired(Me.lblBloodWorkInd, False)
        Me.extBase.SetNeverResize(Me.lblMiscarriageInd, False)
        Me.extBase.SetRequired(Me.lblMiscarriageInd, False)
        Me.ttpLabels.SetToolTip(Me.lblMiscarriageInd, "Miscarriage")
        Me.extBase.SetNeverResize(Me.lblDOB, False)
        Me.extBase.SetRequired(Me.lblDOB, False)
        Me.extBase.SetNeverResize(Me.lblDOBData, False)
        Me.extBase.SetRequired(Me.lblDOBData, False)
        Me.extBase.SetNeverResize(Me.lblGAA, False)
        Me.extBase.SetRequired(Me.lblGAA, False)
        Me.extBase.SetNeverResize(Me.lblGAAData, False)
        Me.extBase.SetRequired(Me.lblGAAData, False)
        Me.extBase.SetNeverResize(Me.lblWeeksGest, False)
        Me.extBase.SetRequired(Me.lblWeeksGest, False)
        Me.extBase.SetNeverResize(Me.lblWeeksGestData, False)
        Me.extBase.SetRequired(Me.lblWeeksGestData, False)
        Me.extBase.SetNeverResize(Me.lblWICStatus, False)
        Me.extBase.SetRequired(Me.lblWICStatus, False)
        Me.extBase.SetNeverResize(Me.lblWICStatusData, False)
        Me.extBase.SetRequired(Me.lblWICStatusData, False)
        Me.extBase.SetNeverResize(Me.lblCertEnd, False)
        Me.extBase.SetRequired(Me.lblCertEnd, False)
        Me.extBase.SetNeverResize(Me.lblCertEndData, False)
        Me.extBase.SetRequired(Me.lblCertEndData, False)
        Me.extBase.SetNeverResize(Me.lblLastFB, False)
        Me.extBase.SetRequired(Me.lblLastFB, False)
        Me.extBase.SetNeverResize(Me.lblLastFBData, False)
        Me.extBase.SetRequired(Me.lblLastFBData, False)
        Me.extBase.SetNeverResize(Me.lblEDD, False)
        Me.extBase.SetRequired(Me.lblEDD, False)
        Me.extBase.SetNeverResize(Me.lblAgeData, False)
        Me.extBase.SetRequired(Me.lblAgeData, False)
        Me.extBase.SetNeverResize(Me.lblEDDData, False)
        Me.extBase.SetRequired(Me.lblEDDData, False)
        '
        'baseNavigatorUserControl
        '
        Me.baseNavigatorUserControl.BindingSource = Me.BindingSourceRiskHeader
        Me.baseNavigatorUserControl.DisplayMember = "RecordDtFormatted"
        Me.baseNavigatorUserControl.NavigatorAddIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorAddIsUsed = True
        Me.baseNavigatorUserControl.NavigatorDeleteIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorDeleteIsUsed = True
        Me.baseNavigatorUserControl.NavigatorEditIsEnabled = False
        Me.baseNavigatorUserControl.NavigatorEditIsUsed = True
        Me.baseNavigatorUserControl.NavigatorLabelText = "Record Date"
        '
        'lblmodifiedDate
        '
        Me.lblmodifiedDate.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Text", Me.BindingSourceRiskHeader, "MyModifiedDate", True))
        Me.extBase.SetNeverResize(Me.lblmodifiedDate, False)
        Me.extBase.SetRequired(Me.lblmodifiedDate, False)
        '
        'lblModifiedUser
        '
        Me.lblModifiedUser.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Text", Me.BindingSourceRiskHeader, "MyModifiedUser", True))
        Me.extBase.SetNeverResize(Me.lblModifiedUser, False)
        Me.extBase.SetRequired(Me.lblModifiedUser, False)
        '
        'txtFocus
        '
        Me.extBase.SetCanBeNegative(Me.txtFocus, False)
        Me.extBase.SetIntegerLength(Me.txtFocus, CType(0, Byte))
        Me.extBase.SetValueType(Me.txtFocus, TALMEBEX.Infrastructure.Control.AcceptedType.None)
        '
        'lblHRResolvedStaffID
        '
        Me.lblHRResolvedStaffID.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Text", Me.BindingSourceRiskHeader, "StaffPersonHRResolved", True))
        Me.lblHRResolvedStaffID.Location = New System.Drawing.Point(169, 45)
        Me.lblHRResolvedStaffID.Name = "lblHRResolvedStaffID"
        Me.extBase.SetNeverResize(Me.lblHRResolvedStaffID, False)
        Me.extBase.SetRequired(Me.lblHRResolvedStaffID, False)
        Me.lblHRResolvedStaffID.Size = New System.Drawing.Size(122, 13)
        Me.lblHRResolvedStaffID.TabIndex = 3
        Me.lblHRResolvedStaffID.UseMnemonic = False
        '
        'BindingSourceRiskHeader
        '
        Me.BindingSourceRiskHeader.AllowNew = False
        Me.BindingSourceRiskHeader.DataMember = "cRiskHeaderList"
        Me.BindingSourceRiskHeader.DataSource = Me.bsParticipant
        '
        'lblHRResolvedDate
        '
        Me.lblHRResolvedDate.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Text", Me.BindingSourceRiskHeader, "HRResolvedDtFormatted", True))
        Me.lblHRResolvedDate.Location = New System.Drawing.Point(91, 45)
        Me.lblHRResolvedDate.Name = "lblHRResolvedDate"
        Me.extBase.SetNeverResize(Me.lblHRResolvedDate, False)
        Me.extBase.SetRequired(Me.lblHRResolvedDate, False)
        Me.lblHRResolvedDate.Size = New System.Drawing.Size(68, 13)
        Me.lblHRResolvedDate.TabIndex = 2
        Me.lblHRResolvedDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblHRResolvedDate.UseMnemonic = False
        '
        'lblPriority
        '
        Me.lblPriority.AutoSize = True
        Me.lblPriority.Location = New System.Drawing.Point(531, 240)
        Me.lblPriority.Name = "lblPriority"
        Me.extBase.SetNeverResize(Me.lblPriority, False)
        Me.extBase.SetRequired(Me.lblPriority, False)
        Me.lblPriority.Size = New System.Drawing.Size(45, 13)
        Me.lblPriority.TabIndex = 8
        Me.lblPriority.Text = "Priority:"
        Me.lblPriority.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblPriority.UseMnemonic = False
        '
        'lblPriorityData
        '
        Me.lblPriorityData.Location = New System.Drawing.Point(592, 240)
        Me.lblPriorityData.Name = "lblPriorityData"
        Me.extBase.SetNeverResize(Me.lblPriorityData, False)
        Me.extBase.SetRequired(Me.lblPriorityData, False)
        Me.lblPriorityData.Size = New System.Drawing.Size(39, 13)
        Me.lblPriorityData.TabIndex = 9
        Me.lblPriorityData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblPriorityData.UseMnemonic = False
        '
        'lblAvailableRisks
        '
        Me.lblAvailableRisks.BackColor = System.Drawing.Color.LightSteelBlue
        Me.lblAvailableRisks.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAvailableRisks.ForeColor = System.Drawing.Color.Black
        Me.lblAvailableRisks.Location = New System.Drawing.Point(15, 271)
        Me.lblAvailableRisks.Name = "lblAvailableRisks"
        Me.extBase.SetNeverResize(Me.lblAvailableRisks, False)
        Me.extBase.SetRequired(Me.lblAvailableRisks, False)
        Me.lblAvailableRisks.Size = New System.Drawing.Size(249, 13)
        Me.lblAvailableRisks.TabIndex = 19
        Me.lblAvailableRisks.Text = "Available Risks"
        Me.lblAvailableRisks.UseMnemonic = False
        '
        'lblAssignedRisks
        '
        Me.lblAssignedRisks.BackColor = System.Drawing.Color.LightSteelBlue
        Me.lblAssignedRisks.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAssignedRisks.ForeColor = System.Drawing.Color.Black
        Me.lblAssignedRisks.Location = New System.Drawing.Point(329, 271)
        Me.lblAssignedRisks.Name = "lblAssignedRisks"
        Me.extBase.SetNeverResize(Me.lblAssignedRisks, False)
        Me.extBase.SetRequired(Me.lblAssignedRisks, False)
        Me.lblAssignedRisks.Size = New System.Drawing.Size(443, 13)
        Me.lblAssignedRisks.TabIndex = 20
        Me.lblAssignedRisks.Text = "Assigned Risks"
        Me.lblAssignedRisks.UseMnemonic = False
        '
        'rdoViewAll
        '
        Me.rdoViewAll.AutoSize = True
        Me.rdoViewAll.Location = New System.Drawing.Point(113, 14)
        Me.rdoViewAll.Name = "rdoViewAll"
        Me.rdoViewAll.Size = New System.Drawing.Size(61, 17)
        Me.rdoViewAll.TabIndex = 1
        Me.rdoViewAll.TabStop = True
        Me.rdoViewAll.Text = "View All"
        Me.extBase.SetToggle(Me.rdoViewAll, False)
        Me.rdoViewAll.UseVisualStyleBackColor = True
        '
        'rdoViewCurrent
        '
        Me.rdoViewCurrent.AutoSize = True
        Me.rdoViewCurrent.Location = New System.Drawing.Point(13, 14)
        Me.rdoViewCurrent.Name = "rdoViewCurrent"
        Me.rdoViewCurrent.Size = New System.Drawing.Size(87, 17)
        Me.rdoViewCurrent.TabIndex = 0
        Me.rdoViewCurrent.TabStop = True
        Me.rdoViewCurrent.Text = "View Current"
        Me.extBase.SetToggle(Me.rdoViewCurrent, False)
        Me.rdoViewCurrent.UseVisualStyleBackColor = True
        '
        'btnEditHRResolved
        '
        Me.btnEditHRResolved.Location = New System.Drawing.Point(10, 189)
        Me.btnEditHRResolved.Name = "btnEditHRResolved"
        Me.btnEditHRResolved.Size = New System.Drawing.Size(104, 23)
        Me.btnEditHRResolved.TabIndex = 4
        Me.btnEditHRResolved.Text = "Ed&it HR Resolved"
        Me.btnEditHRResolved.UseVisualStyleBackColor = True
        '
        'grpHighRiskStatus
        '
        Me.grpHighRiskStatus.Controls.Add(Me.lblHRResolvedStaffID)
        Me.grpHighRiskStatus.Controls.Add(Me.lblHRResolvedDate)
        Me.grpHighRiskStatus.Controls.Add(Me.chkHRResolved)
        Me.grpHighRiskStatus.Controls.Add(Me.chkHighRisk)
        Me.grpHighRiskStatus.Location = New System.Drawing.Point(477, 131)
        Me.grpHighRiskStatus.Name = "grpHighRiskStatus"
        Me.grpHighRiskStatus.Size = New System.Drawing.Size(301, 70)
        Me.grpHighRiskStatus.TabIndex = 5
        Me.grpHighRiskStatus.TabStop = False
        Me.grpHighRiskStatus.Text = "High Risk Status"
        '
        'chkHRResolved
        '
        Me.chkHRResolved.ActiveControl = False
        Me.chkHRResolved.AllowNull = True
        Me.chkHRResolved.AutoSize = True
        Me.chkHRResolved.ChildControl = Nothing
        Me.chkHRResolved.ControlName = Nothing
        Me.chkHRResolved.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Checked", Me.BindingSourceRiskHeader, "HRResolvedIn", True, System.Windows.Forms.DataSourceUpdateMode.Never))
        Me.chkHRResolved.IsReadOnly = False
        Me.chkHRResolved.Location = New System.Drawing.Point(7, 43)
        Me.chkHRResolved.Name = "chkHRResolved"
        Me.chkHRResolved.ReadOnly = False
        Me.chkHRResolved.Reverse = False
        Me.chkHRResolved.Size = New System.Drawing.Size(87, 17)
        Me.chkHRResolved.TabIndex = 1
        Me.chkHRResolved.Text = "HR Resolved"
        Me.chkHRResolved.UseVisualStyleBackColor = True
        '
        'chkHighRisk
        '
        Me.chkHighRisk.ActiveControl = False
        Me.chkHighRisk.AllowNull = True
        Me.chkHighRisk.AutoSize = True
        Me.chkHighRisk.ChildControl = Nothing
        Me.chkHighRisk.ControlName = Nothing
        Me.chkHighRisk.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Checked", Me.BindingSourceRiskHeader, "HighRiskIn", True, System.Windows.Forms.DataSourceUpdateMode.Never))
        Me.chkHighRisk.IsReadOnly = False
        Me.chkHighRisk.Location = New System.Drawing.Point(7, 19)
        Me.chkHighRisk.Name = "chkHighRisk"
        Me.chkHighRisk.ReadOnly = False
        Me.chkHighRisk.Reverse = False
        Me.chkHighRisk.Size = New System.Drawing.Size(69, 17)
        Me.chkHighRisk.TabIndex = 0
        Me.chkHighRisk.Text = "High Risk"
        Me.chkHighRisk.UseVisualStyleBackColor = True
        '
        'chkAdditionalAssessment
        '
        Me.chkAdditionalAssessment.AutoSize = True
        Me.chkAdditionalAssessment.DataBindings.Add(New TALMEBEX.Infrastructure.Control.WicBinding("Checked", Me.BindingSourceRiskHeader, "MoreAssessmentIn", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkAdditionalAssessment.Location = New System.Drawing.Point(484, 209)
        Me.chkAdditionalAssessment.Name = "chkAdditionalAssessment"
        Me.chkAdditionalAssessment.Size = New System.Drawing.Size(173, 17)
        Me.chkAdditionalAssessment.TabIndex = 6
        Me.chkAdditionalAssessment.Text = "Additional Assessment Needed"
        Me.chkAdditionalAssessment.UseVisualStyleBackColor = True
        '
        'grpRiskView
        '
        Me.grpRiskView.Controls.Add(Me.rdoViewAll)
        Me.grpRiskView.Controls.Add(Me.rdoViewCurrent)
        Me.grpRiskView.Location = New System.Drawing.Point(333, 225)
        Me.grpRiskView.Name = "grpRiskView"
        Me.grpRiskView.Size = New System.Drawing.Size(192, 37)
        Me.grpRiskView.TabIndex = 7
        Me.grpRiskView.TabStop = False
        '
        'btnAddRisk
        '
        Me.btnAddRisk.Location = New System.Drawing.Point(270, 353)
        Me.btnAddRisk.Name = "btnAddRisk"
        Me.btnAddRisk.Size = New System.Drawing.Size(53, 23)
        Me.btnAddRisk.TabIndex = 22
        Me.btnAddRisk.Text = ">>"
        Me.btnAddRisk.UseVisualStyleBackColor = True
        '
        'btnRemoveRisk
        '
        Me.btnRemoveRisk.Location = New System.Drawing.Point(270, 382)
        Me.btnRemoveRisk.Name = "btnRemoveRisk"
        Me.btnRemoveRisk.Size = New System.Drawing.Size(53, 23)
        Me.btnRemoveRisk.TabIndex = 23
        Me.btnRemoveRisk.Text = "<<"
        Me.btnRemoveRisk.UseVisualStyleBackColor = True
        '
        'grdAssignedRisks
        '
        Me.grdAssignedRisks.AddRowButton = Nothing
        Me.grdAssignedRisks.AllowUserToAddRows = False
        Me.grdAssignedRisks.AllowUserToDeleteRows = False
        Me.grdAssignedRisks.AllowUserToResizeRows = False
        DataGridViewCellStyle19.BackColor = System.Drawing.SystemColors.ControlLight
        DataGridViewCellStyle19.ForeColor = System.Drawing.SystemColors.WindowText
        Me.grdAssignedRisks.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle19
        Me.grdAssignedRisks.AutoGenerateColumns = False
        Me.grdAssignedRisks.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdAssignedRisks.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle20.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle20.BackColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle20.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle20.ForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle20.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdAssignedRisks.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle20
        Me.grdAssignedRisks.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdAssignedRisks.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colRecordedDate, Me.colRisk, Me.colID, Me.colPriority, Me.colAutoAssigned, Me.colCertification})
        Me.grdAssignedRisks.DataSource = Me.BindingSourceRiskDet
        DataGridViewCellStyle21.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle21.BackColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle21.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle21.ForeColor = System.Drawing.Color.MidnightBlue
        DataGridViewCellStyle21.SelectionBackColor = System.Drawing.Color.CadetBlue
        DataGridViewCellStyle21.SelectionForeColor = System.Drawing.Color.WhiteSmoke
        DataGridViewCellStyle21.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.grdAssignedRisks.DefaultCellStyle = DataGridViewCellStyle21
        Me.grdAssignedRisks.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.grdAssignedRisks.EnableHeadersVisualStyles = False
        Me.grdAssignedRisks.GridColor = System.Drawing.SystemColors.Control
        Me.grdAssignedRisks.Location = New System.Drawing.Point(329, 284)
        Me.grdAssignedRisks.MultiSelect = False
        Me.grdAssignedRisks.Name = "grdAssignedRisks"
        Me.grdAssignedRisks.ReadOnly = True
        Me.grdAssignedRisks.RemoveRowButton = Nothing
        Me.grdAssignedRisks.RowEditing = -1
        Me.grdAssignedRisks.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle22.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle22.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle22.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdAssignedRisks.RowHeadersDefaultCellStyle = DataGridViewCellStyle22
        Me.grdAssignedRisks.RowHeadersWidth = 21
        Me.grdAssignedRisks.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle23.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle23.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle23.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle23.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle23.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        Me.grdAssignedRisks.RowsDefaultCellStyle = DataGridViewCellStyle23
        Me.grdAssignedRisks.RowValid = True
        Me.grdAssignedRisks.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdAssignedRisks.Size = New System.Drawing.Size(443, 171)
        Me.grdAssignedRisks.TabIndex = 24
        '
        'colRecordedDate
        '
        Me.colRecordedDate.DataPropertyName = "RiskHeaderRecordDt"
        Me.colRecordedDate.Frozen = True
        Me.colRecordedDate.HeaderText = "Recorded Date"
        Me.colRecordedDate.Name = "colRecordedDate"
        Me.colRecordedDate.ReadOnly = True
        Me.colRecordedDate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colRecordedDate.Width = 85
        '
        'colRisk
        '
        Me.colRisk.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None
        Me.colRisk.DataPropertyName = "Name"
        Me.colRisk.Frozen = True
        Me.colRisk.HeaderText = "Risk"
        Me.colRisk.Name = "colRisk"
        Me.colRisk.ReadOnly = True
        Me.colRisk.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colRisk.Width = 110
        '
        'colID
        '
        Me.colID.DataPropertyName = "ID"
        Me.colID.HeaderText = "ID"
        Me.colID.Name = "colID"
        Me.colID.ReadOnly = True
        Me.colID.Visible = False
        '
        'colPriority
        '
        Me.colPriority.DataPropertyName = "ParticipantRiskPrtyNr"
        DataGridViewCellStyle24.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colPriority.DefaultCellStyle = DataGridViewCellStyle24
        Me.colPriority.HeaderText = "Priority"
        Me.colPriority.Name = "colPriority"
        Me.colPriority.ReadOnly = True
        Me.colPriority.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colPriority.Width = 50
        '
        'colAutoAssigned
        '
        Me.colAutoAssigned.DataPropertyName = "AutoAssigned"
        Me.colAutoAssigned.HeaderText = "Auto Assigned"
        Me.colAutoAssigned.Name = "colAutoAssigned"
        Me.colAutoAssigned.ReadOnly = True
        Me.colAutoAssigned.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.colAutoAssigned.Width = 80
        '
        'colCertification
        '
        Me.colCertification.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colCertification.DataPropertyName = "AssignedDuringCertification"
        Me.colCertification.HeaderText = "Certification"
        Me.colCertification.Name = "colCertification"
        Me.colCertification.ReadOnly = True
        Me.colCertification.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'BindingSourceRiskDet
        '
        Me.BindingSourceRiskDet.DataSource = Me.BindingSourceRiskHeader
        Me.BindingSourceRiskDet.DataMember = "cRiskDetList"
        '
        'BindingSourceInterviews
        '
        Me.BindingSourceInterviews.DataSource = GetType(TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.InterviewEvaluation)
        '
        'hpHelp
        '
        Me.hpHelp.HelpNamespace = "TALMEBEX_Help.chm"
        '
        'trvAvailableRisks
        '
        Me.trvAvailableRisks.DataMember = ""
        Me.trvAvailableRisks.DataSource = Nothing
        Me.trvAvailableRisks.DisplayMember = ""
        Me.trvAvailableRisks.Location = New System.Drawing.Point(15, 284)
        Me.trvAvailableRisks.Name = "trvAvailableRisks"
        Me.trvAvailableRisks.ReadOnly = False
        Me.trvAvailableRisks.Size = New System.Drawing.Size(249, 171)
        Me.trvAvailableRisks.TabIndex = 405
        Me.trvAvailableRisks.ValueMember = ""
        '
        'btnDetermineRisk
        '
        Me.btnDetermineRisk.Location = New System.Drawing.Point(10, 150)
        Me.btnDetermineRisk.Name = "btnDetermineRisk"
        Me.btnDetermineRisk.Size = New System.Drawing.Size(104, 23)
        Me.btnDetermineRisk.TabIndex = 3
        Me.btnDetermineRisk.Text = "Deter&mine Risk"
        Me.btnDetermineRisk.UseVisualStyleBackColor = True
        '
        'lblCertCategoryData
        '
        Me.lblCertCategoryData.Location = New System.Drawing.Point(129, 242)
        Me.lblCertCategoryData.Name = "lblCertCategoryData"
        Me.extBase.SetNeverResize(Me.lblCertCategoryData, False)
        Me.extBase.SetRequired(Me.lblCertCategoryData, False)
        Me.lblCertCategoryData.Size = New System.Drawing.Size(103, 14)
        Me.lblCertCategoryData.TabIndex = 420
        Me.lblCertCategoryData.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblCertCategoryData.UseMnemonic = False
        '
        'lblCertCategory
        '
        Me.lblCertCategory.AutoSize = True
        Me.lblCertCategory.Location = New System.Drawing.Point(15, 243)
        Me.lblCertCategory.Name = "lblCertCategory"
        Me.extBase.SetNeverResize(Me.lblCertCategory, False)
        Me.extBase.SetRequired(Me.lblCertCategory, False)
        Me.lblCertCategory.Size = New System.Drawing.Size(117, 13)
        Me.lblCertCategory.TabIndex = 419
        Me.lblCertCategory.Text = "Certification Category:"
        Me.lblCertCategory.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblCertCategory.UseMnemonic = False
        '
        'RiskView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(800, 500)
        Me.Controls.Add(Me.lblCertCategoryData)
        Me.Controls.Add(Me.lblCertCategory)
        Me.Controls.Add(Me.trvAvailableRisks)
        Me.Controls.Add(Me.grdAssignedRisks)
        Me.Controls.Add(Me.btnRemoveRisk)
        Me.Controls.Add(Me.btnAddRisk)
        Me.Controls.Add(Me.lblAssignedRisks)
        Me.Controls.Add(Me.btnDetermineRisk)
        Me.Controls.Add(Me.lblAvailableRisks)
        Me.Controls.Add(Me.lblPriorityData)
        Me.Controls.Add(Me.grpRiskView)
        Me.Controls.Add(Me.grpHighRiskStatus)
        Me.Controls.Add(Me.lblPriority)
        Me.Controls.Add(Me.btnEditHRResolved)
        Me.Controls.Add(Me.chkAdditionalAssessment)
        Me.HeaderText = "Risk"
        Me.hpHelp.SetHelpKeyword(Me, "/Clinic_Services_Panels/Assessment_Panels/Risk_Panel.htm")
        Me.hpHelp.SetHelpNavigator(Me, System.Windows.Forms.HelpNavigator.Topic)
        Me.Name = "RiskView"
        Me.hpHelp.SetShowHelp(Me, True)
        Me.Controls.SetChildIndex(Me.chkAdditionalAssessment, 0)
        Me.Controls.SetChildIndex(Me.btnEditHRResolved, 0)
        Me.Controls.SetChildIndex(Me.lblPriority, 0)
        Me.Controls.SetChildIndex(Me.grpHighRiskStatus, 0)
        Me.Controls.SetChildIndex(Me.grpRiskView, 0)
        Me.Controls.SetChildIndex(Me.lblPriorityData, 0)
        Me.Controls.SetChildIndex(Me.lblAvailableRisks, 0)
        Me.Controls.SetChildIndex(Me.btnDetermineRisk, 0)
        Me.Controls.SetChildIndex(Me.lblAssignedRisks, 0)
        Me.Controls.SetChildIndex(Me.btnAddRisk, 0)
        Me.Controls.SetChildIndex(Me.btnRemoveRisk, 0)
        Me.Controls.SetChildIndex(Me.grdAssignedRisks, 0)
        Me.Controls.SetChildIndex(Me.trvAvailableRisks, 0)
        Me.Controls.SetChildIndex(Me.pnlHeader, 0)
        Me.Controls.SetChildIndex(Me.txtFocus, 0)
        Me.Controls.SetChildIndex(Me.baseNavigatorUserControl, 0)
        Me.Controls.SetChildIndex(Me.lblmodifiedDate, 0)
        Me.Controls.SetChildIndex(Me.lblModifiedUser, 0)
        Me.Controls.SetChildIndex(Me.lblCertCategory, 0)
        Me.Controls.SetChildIndex(Me.lblCertCategoryData, 0)
        CType(Me.bsParticipant, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlHeader.ResumeLayout(False)
        CType(Me.BindingSourceRiskHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpHighRiskStatus.ResumeLayout(False)
        Me.grpHighRiskStatus.PerformLayout()
        Me.grpRiskView.ResumeLayout(False)
        Me.grpRiskView.PerformLayout()
        CType(Me.grdAssignedRisks, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSourceRiskDet, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSourceInterviews, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.BindingSourceRiskDetAll, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnEditHRResolved As System.Windows.Forms.Button
    Friend WithEvents grpHighRiskStatus As System.Windows.Forms.GroupBox
    Friend WithEvents chkHighRisk As TALMEBEX.Infrastructure.Control.ToggleCheckBox
    Friend WithEvents chkHRResolved As TALMEBEX.Infrastructure.Control.ToggleCheckBox
    Friend WithEvents lblHRResolvedDate As System.Windows.Forms.Label
    Friend WithEvents lblHRResolvedStaffID As System.Windows.Forms.Label
    Friend WithEvents chkAdditionalAssessment As System.Windows.Forms.CheckBox
    Friend WithEvents grpRiskView As System.Windows.Forms.GroupBox
    Friend WithEvents rdoViewAll As System.Windows.Forms.RadioButton
    Friend WithEvents rdoViewCurrent As System.Windows.Forms.RadioButton
    Friend WithEvents lblPriority As System.Windows.Forms.Label
    Friend WithEvents lblPriorityData As System.Windows.Forms.Label
    Friend WithEvents lblAvailableRisks As System.Windows.Forms.Label
    Friend WithEvents lblAssignedRisks As System.Windows.Forms.Label
    Friend WithEvents btnAddRisk As System.Windows.Forms.Button
    Friend WithEvents btnRemoveRisk As System.Windows.Forms.Button
    Friend WithEvents grdAssignedRisks As TALMEBEX.Infrastructure.Control.WICDataGridView
    Friend WithEvents extBase As TALMEBEX.Infrastructure.Control.WICExtender
    Friend WithEvents BindingSourceRiskHeader As System.Windows.Forms.BindingSource
    Friend WithEvents BindingSourceRiskDet As System.Windows.Forms.BindingSource
    Friend WithEvents BindingSourceInterviews As System.Windows.Forms.BindingSource
    Friend WithEvents hpHelp As System.Windows.Forms.HelpProvider
    Friend WithEvents trvAvailableRisks As TALMEBEX.Infrastructure.Control.WICTreeView
    Friend WithEvents btnDetermineRisk As System.Windows.Forms.Button
    Friend WithEvents colRecordedDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRisk As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPriority As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colAutoAssigned As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCertification As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BindingSourceRiskDetAll As System.Windows.Forms.BindingSource
    Friend WithEvents lblCertCategoryData As System.Windows.Forms.Label
    Friend WithEvents lblCertCategory As System.Windows.Forms.Label
End Class
