Imports System.ComponentModel
Imports Microsoft.Practices.CompositeUI
Imports SignIn
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.RiskController
Imports TALMEBEX.RiskController.Interface.Services
Imports TALMEBEX.RiskDeterminationController
Imports TALMEBEX.RiskDeterminationController.Interface.Services
Imports TALMEBEX.SystemParameterController
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.WaitListController
Imports TALMEBEX.WaitListController.Interface.Services

''' <summary>The start: the Risk panel of the clinic program on one benefit family's file.</summary>
Public Module Program

    ''' <summary>
    ''' Main takes the benefit family file path from its first argument and runs the main window on
    ''' a work item built from it until the window closes.
    ''' </summary>
    <STAThread>
    Public Sub Main(args As String())
        ' With no argument, usage goes to standard error and the process exits with code 2 before
        ' any window or service is created.
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: TALMEBEX.Shell.exe <benefit family JSON file>")
            Environment.Exit(2)
        End If
        Application.EnableVisualStyles()
        Application.Run(New MainWindow(CreateWorkItem(args(0))))
    End Sub

    ''' <summary>The root work item with the services the panels take from it.</summary>
    Public Function CreateWorkItem(familyFile As String) As WorkItem
        Dim workItem As New WorkItem
        ' The one sign-in instance is registered as the login service and also passed to the data
        ' module service, so both work with the same object.
        Dim signIn As New SignInService()
        workItem.Services.Add(Of ILoginService)(signIn)
        workItem.Services.Add(Of IClinicServicesDataModuleService)(New ClinicServicesDataModuleService(familyFile, signIn))
        workItem.Services.Add(Of IRiskService)(New RiskService())
        workItem.Services.Add(Of IWaitListService)(New WaitListService())
        workItem.Services.Add(Of ISystemParameterService)(New SystemParameterService())
        workItem.Services.Add(Of IRiskDeterminationService)(New RiskDeterminationService())
        ' Registered under its own type, BindingList(Of String), since no interface type is given.
        workItem.Services.Add(New BindingList(Of String))
        Return workItem
    End Function

End Module
