Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface
Imports Microsoft.Practices.ObjectBuilder


Public Class ModuleController
    Inherits WorkItemController

    Public Overrides Sub Run()

    End Sub

    ''' <summary>
    ''' Runs on the UI thread because it creates and shows a control.
    ''' </summary>
    <EventSubscription("Merge Utility", Thread:=Microsoft.Practices.CompositeUI.EventBroker.ThreadOption.UserInterface)>
    Public Sub OnShowMergeUtility(sender As Object, e As EventArgs)
        Dim view As MergeUtilityView = ShowViewInWorkspace(Of MergeUtilityView)("MainWorkspace")
        ' Once shown, the view is no longer held in this work item's SmartParts.
        WorkItem.SmartParts.Remove(view)
    End Sub
End Class

Public Class ModuleInitializer
    Inherits ModuleInit
    Private _rootWorkItem As WorkItem

    <InjectionConstructor>
    Public Sub New(<ServiceDependency()>
                   rootWorkItem As WorkItem)
        _rootWorkItem = rootWorkItem
    End Sub

    Public Overrides Sub Load()
        MyBase.Load()


        ' Each Load call adds another controlled work item under the root.
        Dim controller As ControlledWorkItem(Of ModuleController) = _rootWorkItem.WorkItems.AddNew(Of ControlledWorkItem(Of ModuleController))()
        controller.Controller.Run()
    End Sub
End Class
