' Stand-in for the Composite UI Application Block (CAB) and ObjectBuilder: the WorkItem with its
' services, items, smart parts, child work items, event topics, UI extension sites and workspaces,
' the building of objects from their attributes, and the event broker, as far as the module and
' the shell stand-in call them. Every topic is global and fires on the calling (UI) thread.

Namespace Microsoft.Practices.ObjectBuilder
    <AttributeUsage(AttributeTargets.Constructor)>
    Public Class InjectionConstructorAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class CreateNewAttribute
        Inherits Attribute
    End Class
End Namespace

Namespace Microsoft.Practices.CompositeUI.EventBroker
    Public Enum ThreadOption
        UserInterface
    End Enum

    Public Enum PublicationScope
        [Global]
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class EventSubscriptionAttribute
        Inherits Attribute
        Public Sub New(topic As String)
            Me.Topic = topic
        End Sub
        Public ReadOnly Property Topic As String
        Public Property Thread As ThreadOption
    End Class

    <AttributeUsage(AttributeTargets.Event)>
    Public Class EventPublicationAttribute
        Inherits Attribute
        Public Sub New(topic As String, scope As PublicationScope)
            Me.Topic = topic
        End Sub
        Public ReadOnly Property Topic As String
    End Class

    ''' <summary>A named topic: its subscribers are the methods that carry its name.</summary>
    Public Class EventTopic
        Friend ReadOnly Subscribers As New List(Of KeyValuePair(Of Object, MethodInfo))

        ''' <summary>
        ''' The workItem and scope arguments are ignored, so every subscriber gets every firing; in
        ''' CAB they limit delivery to the publishing work item or its descendants when the scope
        ''' asks for that.
        ''' </summary>
        Public Sub Fire(sender As Object, e As EventArgs, workItem As WorkItem, scope As PublicationScope)
            For Each subscriber In Subscribers.ToList()
                Try
                    subscriber.Value.Invoke(subscriber.Key, New Object() {sender, e})
                Catch ex As TargetInvocationException
                    ' The first subscriber that throws stops the loop and its own exception is
                    ' rethrown unwrapped, so later subscribers are not called. CAB instead runs
                    ' all subscribers, collects their exceptions and then throws them together as
                    ' one EventTopicException.
                    System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                End Try
            Next
        End Sub

        ''' <summary>Bound to each event that publishes this topic.</summary>
        Public Sub Publish(sender As Object, e As EventArgs)
            Fire(sender, e, Nothing, PublicationScope.Global)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Practices.CompositeUI.Commands
    ''' <summary>The module's buttons call their handlers directly; the name is only recorded.</summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandHandlerAttribute
        Inherits Attribute
        ''' <summary>
        ''' The command name is not kept, and nothing binds the method to a command. CAB's builder
        ''' wires such a method to the named command.
        ''' </summary>
        Public Sub New(commandName As String)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Practices.CompositeUI
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Parameter)>
    Public Class ServiceDependencyAttribute
        Inherits Attribute
    End Class

    Public Class ModuleInit
        Public Overridable Sub Load()
        End Sub
    End Class

    Public Class ServiceMissingException
        Inherits Exception
        Public Sub New(serviceType As Type)
            MyBase.New("Service " & serviceType.FullName & " is not available.")
        End Sub
    End Class

    ''' <summary>Services of a work item; a child work item falls back to its parent's.</summary>
    Public Class ServiceCollection
        Private ReadOnly _owner As WorkItem
        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        Public Sub Add(Of TService)(service As TService)
            ' A second service of the same type silently replaces the first here, whereas CAB's
            ' Add throws when a service of that type is already registered.
            _services(GetType(TService)) = service
        End Sub

        Public Function [Get](Of TService)(Optional ensureExists As Boolean = False) As TService
            Return CType([Get](GetType(TService), ensureExists), TService)
        End Function

        Public Function [Get](serviceType As Type, ensureExists As Boolean) As Object
            Dim service As Object = Nothing
            If Not _services.TryGetValue(serviceType, service) AndAlso _owner.Parent IsNot Nothing Then
                service = _owner.Parent.Services.Get(serviceType, False)
            End If
            If service Is Nothing AndAlso ensureExists Then Throw New ServiceMissingException(serviceType)
            Return service
        End Function
    End Class

    ''' <summary>Objects that a work item builds and holds; removing one drops its subscriptions.</summary>
    Public Class ManagedObjectCollection
        Inherits List(Of Object)
        Private ReadOnly _owner As WorkItem

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        Public Function AddNew(Of T)() As T
            Return CType(AddNew(GetType(T)), T)
        End Function

        Public Function AddNew(objectType As Type) As Object
            Dim item As Object = Builder.Build(objectType, _owner)
            Add(item)
            Return item
        End Function

        Public Overloads Sub Remove(item As Object)
            MyBase.Remove(item)
            For Each topic In _owner.RootWorkItem.EventTopics.Values
                topic.Subscribers.RemoveAll(Function(s) s.Key Is item)
            Next
        End Sub
    End Class

    Public Class EventTopicCollection
        Inherits Dictionary(Of String, EventBroker.EventTopic)

        Default Public Overloads ReadOnly Property Item(topic As String) As EventBroker.EventTopic
            Get
                If Not ContainsKey(topic) Then Add(topic, New EventBroker.EventTopic())
                Return MyBase.Item(topic)
            End Get
        End Property
    End Class

    ''' <summary>A ToolStrip that the shell registered under a site name.</summary>
    Public Class UIExtensionSite
        Private ReadOnly _toolStrip As ToolStrip

        Public Sub New(toolStrip As ToolStrip)
            _toolStrip = toolStrip
        End Sub

        Public Function Add(item As ToolStripItem) As ToolStripItem
            _toolStrip.Items.Add(item)
            Return item
        End Function

        Public Sub Remove(item As ToolStripItem)
            _toolStrip.Items.Remove(item)
        End Sub
    End Class

    ''' <summary>A panel of the shell that shows one smart part at a time, filling it.</summary>
    Public Class Workspace
        Private ReadOnly _panel As Control

        Public Sub New(panel As Control)
            _panel = panel
        End Sub

        Public Sub Show(smartPart As Object)
            Dim view As Control = DirectCast(smartPart, Control)
            view.Dock = DockStyle.Fill
            _panel.Controls.Add(view)
            view.BringToFront()
        End Sub

        Public Sub Close(smartPart As Object)
            _panel.Controls.Remove(DirectCast(smartPart, Control))
        End Sub
    End Class

    Public Class WorkItem
        Private _parent As WorkItem
        Private ReadOnly _topics As New EventTopicCollection()
        Private ReadOnly _sites As New Dictionary(Of String, UIExtensionSite)
        Private ReadOnly _workspaces As New Dictionary(Of String, Workspace)

        Public Sub New()
            Services = New ServiceCollection(Me)
            Items = New ManagedObjectCollection(Me)
            SmartParts = New ManagedObjectCollection(Me)
            WorkItems = New ManagedObjectCollection(Me)
        End Sub

        Public ReadOnly Property Services As ServiceCollection
        Public ReadOnly Property Items As ManagedObjectCollection
        Public ReadOnly Property SmartParts As ManagedObjectCollection
        Public ReadOnly Property WorkItems As ManagedObjectCollection

        Public ReadOnly Property Parent As WorkItem
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property RootWorkItem As WorkItem
            Get
                Return If(_parent Is Nothing, Me, _parent.RootWorkItem)
            End Get
        End Property

        Public ReadOnly Property EventTopics As EventTopicCollection
            Get
                Return RootWorkItem._topics
            End Get
        End Property

        Public ReadOnly Property UIExtensionSites As Dictionary(Of String, UIExtensionSite)
            Get
                Return RootWorkItem._sites
            End Get
        End Property

        Public ReadOnly Property Workspaces As Dictionary(Of String, Workspace)
            Get
                Return RootWorkItem._workspaces
            End Get
        End Property

        ''' <summary>Called once the builder has set the parent and the work item's own dependencies.</summary>
        Protected Friend Overridable Sub OnBuiltUp(parent As WorkItem)
            _parent = parent
        End Sub
    End Class

    ''' <summary>
    ''' Builds an object for a work item: the injection constructor (or the plain one) with its
    ''' service dependencies, then the service dependency and create-new properties, then the event
    ''' broker's subscriptions and publications.
    ''' </summary>
    Friend Module Builder
        Private Const All As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        Public Function Build(objectType As Type, workItem As WorkItem) As Object
            Dim constructor As ConstructorInfo = If(objectType.GetConstructors().FirstOrDefault(Function(c) c.IsDefined(GetType(ObjectBuilder.InjectionConstructorAttribute), False)), objectType.GetConstructor(Type.EmptyTypes))
            Dim item As Object = constructor.Invoke(constructor.GetParameters().Select(Function(p) Resolve(p.ParameterType, workItem)).ToArray())
            Dim child As WorkItem = TryCast(item, WorkItem)
            Dim context As WorkItem = If(child, workItem)

            For Each prop In objectType.GetProperties(All)
                If prop.IsDefined(GetType(ServiceDependencyAttribute), True) Then
                    prop.SetValue(item, Resolve(prop.PropertyType, context))
                ElseIf prop.IsDefined(GetType(ObjectBuilder.CreateNewAttribute), True) Then
                    prop.SetValue(item, context.Items.AddNew(prop.PropertyType))
                End If
            Next

            For Each method In objectType.GetMethods(All)
                For Each subscription As EventBroker.EventSubscriptionAttribute In method.GetCustomAttributes(GetType(EventBroker.EventSubscriptionAttribute), True)
                    workItem.EventTopics(subscription.Topic).Subscribers.Add(New KeyValuePair(Of Object, MethodInfo)(item, method))
                Next
            Next

            For Each ev In objectType.GetEvents(All)
                For Each publication As EventBroker.EventPublicationAttribute In ev.GetCustomAttributes(GetType(EventBroker.EventPublicationAttribute), True)
                    Dim topic = workItem.EventTopics(publication.Topic)
                    ev.AddEventHandler(item, [Delegate].CreateDelegate(ev.EventHandlerType, topic, GetType(EventBroker.EventTopic).GetMethod("Publish")))
                Next
            Next

            If child IsNot Nothing Then child.OnBuiltUp(workItem)
            Return item
        End Function

        Private Function Resolve(dependencyType As Type, workItem As WorkItem) As Object
            If dependencyType.IsAssignableFrom(GetType(WorkItem)) Then Return workItem
            Return workItem.Services.Get(dependencyType, True)
        End Function
    End Module
End Namespace
