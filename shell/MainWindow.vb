Imports System.ComponentModel
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Risk

''' <summary>
''' The main window: the Risk panel, the commands that reach it through the event broker and
''' the system messages the panel's presenter writes.
''' </summary>
Public Class MainWindow
    Inherits Form

    Private ReadOnly _workItem As WorkItem
    Private ReadOnly _showOverAgeAndDeceased As New ToolStripButton("Show over-age and deceased") With {.CheckOnClick = True}

    <EventPublication("Save")>
    Public Event SaveRequested As EventHandler

    <EventPublication("RefreshFamily")>
    Public Event RefreshFamilyRequested As EventHandler

    <EventPublication("ShowOverAgeAndDeceased")>
    Public Event ShowOverAgeAndDeceasedChanged As EventHandler

    <EventPublication("ChangingCSUIArea")>
    Public Event ChangingCSUIArea As EventHandler(Of EventArgs(Of String, Boolean))

    Public Sub New(workItem As WorkItem)
        _workItem = workItem
        Text = "WIC Clinic Services - Risk"
        ' Liberation Sans (fonts-liberation) stands for Arial with its metrics, near the designer's Microsoft Sans Serif.
        Font = New Drawing.Font("Arial", 8.25F)
        ClientSize = New Drawing.Size(820, 720)
        Dim messages As New ListBox With {.Dock = DockStyle.Bottom, .Height = 90, .DataSource = DataModuleMessages()}
        Dim tools As New ToolStrip()
        tools.Items.Add("Save", Nothing, Sub() RaiseEvent SaveRequested(Me, EventArgs.Empty))
        tools.Items.Add("Refresh family", Nothing, AddressOf OnRefreshFamily)
        tools.Items.Add(_showOverAgeAndDeceased)
        tools.Items.Add("Close", Nothing, AddressOf OnCloseClicked)
        AddHandler _showOverAgeAndDeceased.CheckedChanged, AddressOf OnShowOverAgeAndDeceased
        workItem.Build(Me)
        View = workItem.BuildNew(Of RiskView)()
        View.Dock = DockStyle.Fill
        View.FormBorderStyle = FormBorderStyle.None
        Controls.Add(View)
        Controls.Add(messages)
        Controls.Add(tools)
    End Sub

    ''' <summary>The panel is shown once the window is: it loads before it is shown, as a form does.</summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        View.Show()
    End Sub

    ''' <summary>The Risk panel shown in the window.</summary>
    Public ReadOnly Property View As RiskView

    Private ReadOnly Property DataModule As IClinicServicesDataModuleService
        Get
            Return _workItem.Services.Get(Of IClinicServicesDataModuleService)()
        End Get
    End Property

    Private Function DataModuleMessages() As BindingList(Of String)
        Return _workItem.Services.Get(Of BindingList(Of String))()
    End Function

    Private Sub OnRefreshFamily(sender As Object, e As EventArgs)
        DataModule.Reload()
        RaiseEvent RefreshFamilyRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub OnShowOverAgeAndDeceased(sender As Object, e As EventArgs)
        DataModule.ShowOverAgeAndDeceased = _showOverAgeAndDeceased.Checked
        RaiseEvent ShowOverAgeAndDeceasedChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub OnCloseClicked(sender As Object, e As EventArgs)
        RaiseEvent ChangingCSUIArea(Me, New EventArgs(Of String, Boolean)("Risk", True))
        Close()
    End Sub

    ''' <summary>Asks whether the participant is income eligible and records the answer.</summary>
    <EventSubscription("CheckIncomeEligibilityPopup")>
    Public Sub OnCheckIncomeEligibilityPopup(sender As Object, e As EventArgs)
        Select Case MessageBox.Show("Is the participant income eligible?", "Income Eligibility", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            Case DialogResult.Yes
                DataModule.EligibilityCheckIsEligible = True
            Case DialogResult.No
                DataModule.EligibilityCheckIsEligible = False
                DataModule.EligibilityCheckActionTaken = True
        End Select
    End Sub

End Class
