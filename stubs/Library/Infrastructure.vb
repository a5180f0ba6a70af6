' Stand-in for the TALMEBEX smart-client infrastructure (TALMEBEX.Infrastructure.Interface and
' TALMEBEX.Infrastructure.Library): the presenter and controller base classes, the client list,
' the extensions and the entity translator service that the module uses.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface.Services

Namespace TALMEBEX.Infrastructure.Interface
    Public Class EventArgs(Of T)
        Inherits EventArgs
        Public Sub New(data As T)
            Me.Data = data
        End Sub
        Public Property Data As T
    End Class

    Public Interface IUnitAccess
        ReadOnly Property CanAccess As Boolean
    End Interface

    Public Enum Level
        None
        Local
        Statewide
    End Enum

    Public Module Extensions
        <Extension>
        Public Function EqualsMe(value As String, other As String) As Boolean
            Return String.Equals(value, other, StringComparison.OrdinalIgnoreCase)
        End Function

        Private ReadOnly _serializers As New Dictionary(Of Type, XmlSerializer)

        Friend Function SerializerFor(entityType As Type) As XmlSerializer
            SyncLock _serializers
                If Not _serializers.ContainsKey(entityType) Then _serializers.Add(entityType, New XmlSerializer(entityType))
                Return _serializers(entityType)
            End SyncLock
        End Function

        ''' <summary>The entity written as XML: its data members, without the references it only points to.</summary>
        Public Function ToXml(entity As Object) As String
            Using writer As New StringWriter()
                SerializerFor(entity.GetType()).Serialize(writer, entity)
                Return writer.ToString()
            End Using
        End Function

        Public Function FromXml(Of T)(xml As String) As T
            Using reader As New StringReader(xml)
                Return CType(SerializerFor(GetType(T)).Deserialize(reader), T)
            End Using
        End Function

        ''' <summary>A deep copy of the same type.</summary>
        <Extension>
        Public Function CloneMe(Of T)(entity As T) As T
            Using reader As New StringReader(ToXml(entity))
                Return CType(SerializerFor(entity.GetType()).Deserialize(reader), T)
            End Using
        End Function
    End Module

    Public MustInherit Class WorkItemController
        <ServiceDependency()>
        Public Property WorkItem As WorkItem

        Public Overridable Sub Run()
        End Sub

        Protected Function ShowViewInWorkspace(Of TView)(workspaceName As String) As TView
            Dim view As TView = WorkItem.SmartParts.AddNew(Of TView)()
            WorkItem.Workspaces(workspaceName).Show(view)
            Return view
        End Function
    End Class

    Public Class ControlledWorkItem(Of TController)
        Inherits WorkItem

        Public ReadOnly Property Controller As TController

        Protected Friend Overrides Sub OnBuiltUp(parent As WorkItem)
            MyBase.OnBuiltUp(parent)
            _Controller = Items.AddNew(Of TController)()
        End Sub
    End Class

    Public MustInherit Class Presenter(Of TView)
        Implements IDisposable

        Private _saveButton As ToolStripButton

        <ServiceDependency()>
        Public Property WorkItem As WorkItem
        Public Property View As TView

        Public Overridable Sub OnViewReady()
        End Sub

        Protected Overridable Function Save() As Boolean
            Return True
        End Function

        Public Sub CloseView()
            For Each workspace In WorkItem.Workspaces.Values
                workspace.Close(View)
            Next
        End Sub

        ''' <summary>Adds a Save button to the main toolbar that calls Save.</summary>
        Protected Sub AddSaveTask(name As String, text As String)
            _saveButton = New ToolStripButton(text) With {.Name = name}
            AddHandler _saveButton.Click, Sub() Save()
            WorkItem.UIExtensionSites("MainToolbar").Add(_saveButton)
        End Sub

        Protected Sub RemoveSaveTask()
            WorkItem.UIExtensionSites("MainToolbar").Remove(_saveButton)
        End Sub

        Protected Sub RemoveSystemMessage()
            WorkItem.EventTopics("RemoveMessageBoard").Fire(Me, EventArgs.Empty, WorkItem, EventBroker.PublicationScope.Global)
        End Sub

        Protected Sub LockMouse()
            Cursor.Current = Cursors.WaitCursor
        End Sub

        Protected Sub UnLockMouse()
            Cursor.Current = Cursors.Default
        End Sub

        ''' <summary>Drops the presenter from its work item, and with it its event subscriptions.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            WorkItem.Items.Remove(Me)
        End Sub
    End Class
End Namespace

Namespace TALMEBEX.Infrastructure.Interface.Constants
    Public Class CommandNames
    End Class

    Public Class EventTopicNames
    End Class

    Public Class UIExtensionSiteNames
    End Class

    Public Class WorkspaceNames
    End Class
End Namespace

Namespace TALMEBEX.Infrastructure.Interface.BusinessEntities
    Public Class ClientList(Of T)
        Inherits List(Of T)

        Public Sub New()
        End Sub

        Public Sub New(items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        ''' <summary>Sorts in place, stably, by the value of the named property.</summary>
        Public Sub SortList(propertyName As String, direction As ListSortDirection)
            Dim prop = GetType(T).GetProperty(propertyName)
            Dim sorted = If(direction = ListSortDirection.Ascending, Me.OrderBy(Function(i) prop.GetValue(i)), Me.OrderByDescending(Function(i) prop.GetValue(i))).ToList()
            Clear()
            AddRange(sorted)
        End Sub

        ''' <summary>The first item whose named properties equal the given values, or Nothing.</summary>
        Public Function FindFirstInTheList(criteria As Hashtable) As T
            Return Me.FirstOrDefault(Function(i) criteria.Keys.Cast(Of String)().All(Function(k) Equals(GetType(T).GetProperty(k).GetValue(i), criteria(k))))
        End Function
    End Class
End Namespace

Namespace TALMEBEX.Infrastructure.Interface.Services
    Public Interface IEntityTranslator
        Function CanTranslate(targetType As Type, sourceType As Type) As Boolean
        Function Translate(service As IEntityTranslatorService, targetType As Type, source As Object) As Object
    End Interface

    Public Interface IEntityTranslatorService
        Function Translate(Of T)(source As Object) As T
        Sub RegisterEntityTranslator(translator As IEntityTranslator)
        Sub RemoveEntityTranslator(translator As IEntityTranslator)
    End Interface
End Namespace

Namespace TALMEBEX.Infrastructure.Library.EntityTranslators
    Public MustInherit Class EntityMapperTranslator(Of TBusiness, TService)
        Implements IEntityTranslator

        Public Function CanTranslate(targetType As Type, sourceType As Type) As Boolean Implements IEntityTranslator.CanTranslate
            Return (targetType Is GetType(TBusiness) AndAlso sourceType Is GetType(TService)) OrElse (targetType Is GetType(TService) AndAlso sourceType Is GetType(TBusiness))
        End Function

        Public Function Translate(service As IEntityTranslatorService, targetType As Type, source As Object) As Object Implements IEntityTranslator.Translate
            If targetType Is GetType(TBusiness) Then Return ServiceToBusiness(service, CType(source, TService))
            Return BusinessToService(service, CType(source, TBusiness))
        End Function

        Protected MustOverride Function BusinessToService(service As IEntityTranslatorService, value As TBusiness) As TService
        Protected MustOverride Function ServiceToBusiness(service As IEntityTranslatorService, value As TService) As TBusiness
    End Class

    ''' <summary>Translates through the registered translators; arrays element by element.</summary>
    Public Class EntityTranslatorService
        Implements IEntityTranslatorService

        Private ReadOnly _translators As New List(Of IEntityTranslator)

        Public Sub RegisterEntityTranslator(translator As IEntityTranslator) Implements IEntityTranslatorService.RegisterEntityTranslator
            _translators.Add(translator)
        End Sub

        Public Sub RemoveEntityTranslator(translator As IEntityTranslator) Implements IEntityTranslatorService.RemoveEntityTranslator
            _translators.Remove(translator)
        End Sub

        Public Function Translate(Of T)(source As Object) As T Implements IEntityTranslatorService.Translate
            Return CType(Translate(GetType(T), source), T)
        End Function

        Private Function Translate(targetType As Type, source As Object) As Object
            If source Is Nothing Then Return Nothing
            If targetType.IsArray Then
                Dim items = DirectCast(source, Array)
                Dim result = Array.CreateInstance(targetType.GetElementType(), items.Length)
                For i = 0 To items.Length - 1
                    result.SetValue(Translate(targetType.GetElementType(), items.GetValue(i)), i)
                Next
                Return result
            End If
            Dim translator = _translators.LastOrDefault(Function(t) t.CanTranslate(targetType, source.GetType()))
            If translator Is Nothing Then Throw New InvalidOperationException("No translator from " & source.GetType().Name & " to " & targetType.Name & ".")
            Return translator.Translate(Me, targetType, source)
        End Function
    End Class
End Namespace
