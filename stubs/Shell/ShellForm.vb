' Stand-in for the host smart-client shell: the main window with its menu, the "MainToolbar" UI
' extension site, the "MainWorkspace" workspace, a status bar and a message board, and the host's
' composition that registers the stand-in services and loads the Merge Utility module.
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Public Module Program
    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(ShellForm.Compose())
    End Sub
End Module

Public Class ShellForm
    Inherits Form

    Public ReadOnly MainToolbar As New ToolStrip()
    Public ReadOnly MainWorkspace As New Panel With {.Dock = DockStyle.Fill}
    Public ReadOnly MessageBoard As New ListBox With {.Dock = DockStyle.Bottom, .Height = 100, .Visible = False}
    Public ReadOnly StatusLabel As New ToolStripStatusLabel()

    <ServiceDependency()>
    Public Property RootWorkItem As WorkItem

    Public Sub New()
        Text = "TALMEBEX"
        Size = New Size(1000, 720)
        Dim menu As New MenuStrip()
        Dim screens As New ToolStripMenuItem("&Screens")
        screens.DropDownItems.Add("&Merge Utility", Nothing, Sub() RootWorkItem.EventTopics("Merge Utility").Fire(Me, EventArgs.Empty, RootWorkItem, PublicationScope.Global))
        screens.DropDownItems.Add("&Close View", Nothing, Sub() RootWorkItem.EventTopics("CloseYourView").Fire(Me, New EventArgs(Of Boolean)(True), RootWorkItem, PublicationScope.Global))
        menu.Items.Add(screens)
        Dim status As New StatusStrip()
        status.Items.Add(StatusLabel)
        Controls.AddRange(New Control() {MainWorkspace, MessageBoard, MainToolbar, menu, status})
        MainMenuStrip = menu
    End Sub

    ''' <summary>
    ''' The host's composition: the root work item builds the shell, the stand-in services are
    ''' registered from SampleData.xml and Shell.settings, and the module is loaded.
    ''' </summary>
    Public Shared Function Compose() As ShellForm
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Dim settings = File.ReadAllLines(Path.Combine(folder, "Shell.settings")).Where(Function(l) l.Contains("=") AndAlso Not l.StartsWith("#")).ToDictionary(Function(l) l.Split("="c)(0).Trim(), Function(l) l.Substring(l.IndexOf("="c) + 1).Trim())
        Dim data = SampleData.Load(Path.Combine(folder, "SampleData.xml"))
        Dim root As New WorkItem()
        Dim shell = root.Items.AddNew(Of ShellForm)()
        root.UIExtensionSites.Add("MainToolbar", New UIExtensionSite(shell.MainToolbar))
        root.Workspaces.Add("MainWorkspace", New Workspace(shell.MainWorkspace))

        Dim translator As New TALMEBEX.Infrastructure.Library.EntityTranslators.EntityTranslatorService()
        Dim server As New ClinicServer(data.Families)
        With root.Services
            .Add(Of Services.IEntityTranslatorService)(translator)
            .Add(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)(New TALMEBEX.ClinicServicesDataModule.Interface.Services.ClinicServicesDataModuleService(translator))
            .Add(Of IClinicProxyService)(server)
            .Add(Of TALMEBEX.SystemAdminCSProxyService.ISystemAdminClinicService)(server)
            .Add(Of TALMEBEX.ErrorMessageController.Interface.Services.IErrorMessageService)(New TALMEBEX.ErrorMessageController.Interface.Services.ErrorMessageService(data.ErrorMessages))
            .Add(Of TALMEBEX.SystemParameterController.Interface.Services.ISystemParameterService)(New TALMEBEX.SystemParameterController.Interface.Services.SystemParameterService(settings))
            .Add(Of TALMEBEX.SecurityController.Interface.Services.ISecurityService)(New TALMEBEX.SecurityController.Interface.Services.SecurityService(settings))
            .Add(Of TALMEBEX.LAClinicCountiesController.Interface.Services.ILocalAgencyService)(New TALMEBEX.LAClinicCountiesController.Interface.Services.LocalAgencyService(data.Clinics))
            .Add(Of TALMEBEX.FoodRuleController.Interface.Services.IFoodRuleService)(New TALMEBEX.FoodRuleController.Interface.Services.FoodRuleService(data.FoodCategories))
            .Add(Of TALMEBEX.GrowthDataController.Interface.Services.IGrowthDataService)(New TALMEBEX.GrowthDataController.Interface.Services.GrowthDataService(data.GrowthData))
        End With

        root.Items.AddNew(Of TALMEBEX.MergeUtility.ModuleInitializer)().Load()
        Return shell
    End Function

    ''' <summary>Closing the window asks the open views; one that answers False keeps it open.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        Dim args As New EventArgs(Of Boolean)(True)
        RootWorkItem.EventTopics("Close").Fire(Me, args, RootWorkItem, PublicationScope.Global)
        e.Cancel = Not args.Data
        MyBase.OnFormClosing(e)
    End Sub

    <EventSubscription("StatusUpdate", Thread:=ThreadOption.UserInterface)>
    Public Sub OnStatusUpdate(sender As Object, e As EventArgs(Of String))
        StatusLabel.Text = e.Data
    End Sub

    <EventSubscription("ShowMessages", Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowMessages(sender As Object, e As EventArgs(Of ClientList(Of cErrorMessage)))
        MessageBoard.Items.Clear()
        For Each message In e.Data
            MessageBoard.Items.Add(message.PublicErrorDc)
        Next
    End Sub

    <EventSubscription("LoadMessageBoard", Thread:=ThreadOption.UserInterface)>
    Public Sub OnLoadMessageBoard(sender As Object, e As EventArgs)
        MessageBoard.Visible = True
    End Sub

    <EventSubscription("RemoveMessageBoard", Thread:=ThreadOption.UserInterface)>
    Public Sub OnRemoveMessageBoard(sender As Object, e As EventArgs)
        MessageBoard.Items.Clear()
        MessageBoard.Visible = False
    End Sub
End Class
