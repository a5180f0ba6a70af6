Imports System.Reflection
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.MergeUtility

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the shell as a user does: its composition and menu, the family numbers, the trees, the
''' toolbar, and the message boxes, which a timer answers in turn and records.
''' </summary>
Friend Class Session
    Implements IDisposable

    ''' <summary>
    ''' Each Session composes its own shell and reads SampleData.xml and Shell.settings again, so
    ''' one test's changes to the server do not reach the next.
    ''' </summary>
    Public ReadOnly Shell As Global.Shell.ShellForm = Global.Shell.ShellForm.Compose()
    ''' <summary>
    ''' Shown collects the text of every message box the timer closes, in the order the boxes
    ''' appeared, for the whole session.
    ''' </summary>
    Public ReadOnly Shown As New List(Of String)
    Private ReadOnly _answers As New Queue(Of DialogResult)
    ''' <summary>
    ''' This is a Windows Forms timer, so Tick runs on the UI thread. It keeps firing inside a
    ''' message box's modal loop, which lets a blocked Press or Close return.
    ''' </summary>
    Private ReadOnly _timer As New Timer With {.Interval = 20}

    Public Sub New()
        Shell.Show()
        AddHandler _timer.Tick, AddressOf AnswerMessageBoxes
        _timer.Start()
        ' Firing the same topic as the shell's Screens menu opens the Merge Utility screen.
        Fire("Merge Utility", EventArgs.Empty)
    End Sub

    Public Sub Fire(topic As String, e As EventArgs)
        Shell.RootWorkItem.EventTopics(topic).Fire(Shell, e, Shell.RootWorkItem, PublicationScope.Global)
    End Sub

    Public ReadOnly Property View As MergeUtilityView
        Get
            ' SingleOrDefault gives Nothing once the view has been closed, and ShellTests relies
            ' on that.
            Return Shell.MainWorkspace.Controls.OfType(Of MergeUtilityView)().SingleOrDefault()
        End Get
    End Property

    Public ReadOnly Property Board As List(Of String)
        Get
            ' The cast assumes the board holds only strings.
            Return Shell.MessageBoard.Items.Cast(Of String)().ToList()
        End Get
    End Property

    Public Function Find(Of T As Control)(name As String) As T
        ' The search includes nested controls, and Single throws when the name matches no control
        ' or more than one.
        Return DirectCast(View.Controls.Find(name, True).Single(), T)
    End Function

    Public Sub Retrieve(fromFamily As String, toFamily As String)
        Find(Of TextBox)("txtFromFamily").Text = fromFamily
        Find(Of TextBox)("txtToFamily").Text = toFamily
        Find(Of Button)("btnRetrieve").PerformClick()
    End Sub

    ''' <summary>The node of "From" or "To" at the path of texts under the family node.</summary>
    Public Function Node(tree As String, ParamArray path() As String) As TreeNode
        ' The walk starts at the tree's first root node, the family. An empty path returns that
        ' node, and First throws when a label is not found.
        Dim found = Find(Of TreeView)("tv" & tree).Nodes(0)
        For Each label In path
            found = found.Nodes.Cast(Of TreeNode)().First(Function(n) n.Text = label)
        Next
        Return found
    End Function

    Public Function Texts(tree As String, ParamArray path() As String) As List(Of String)
        ' Only the direct children of the node found are listed.
        Return Node(tree, path).Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToList()
    End Function

    Public Sub Check(ParamArray path() As String)
        ' Check always acts on the From tree.
        Node("From", path).Checked = True
    End Sub

    Public Sub [Select](tree As String, ParamArray path() As String)
        ' Setting SelectedNode raises the tree's selection events just as a click does, so the
        ' view reacts.
        Find(Of TreeView)("tv" & tree).SelectedNode = Node(tree, path)
    End Sub

    ''' <summary>Merges a comment and an anthro of Maria Lopez from family 1001 into family 1002.</summary>
    Public Sub MergeMariasComment()
        ' Leaves exactly two pending changes, "Comment: 1" and "Anthro: 1", which the Save and
        ' Refresh tests build on.
        Retrieve("1001", "1002")
        Check("Maria Lopez", "Comments", "Moved from the county office")
        Node("From", "Maria Lopez", "Anthros").Nodes(0).Checked = True
        [Select]("From", "Maria Lopez")
        [Select]("To", "Maria Lopez")
        Press("Merge")
    End Sub

    ''' <summary>Message boxes that the next steps show get these answers, in turn.</summary>
    Public Sub Answer(ParamArray answers() As DialogResult)
        ' Answers must be queued before the step that raises the boxes, because that step blocks
        ' until they close.
        Array.ForEach(answers, AddressOf _answers.Enqueue)
    End Sub

    Public Function Button(toolTip As String) As ToolStripItem
        ' Save is matched by its text "&Save", and the other buttons by their tooltips. When
        ' nothing matches, the result is Nothing and Press throws.
        Return Shell.MainToolbar.Items.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.ToolTipText = toolTip OrElse i.Text = toolTip)
    End Function

    Public Sub Press(toolTip As String)
        Button(toolTip).PerformClick()
    End Sub

    ''' <summary>The presenter's pending merge changes, as "table: record count" in order.</summary>
    Public Function Pending() As List(Of String)
        ' The presenter is found by searching the root's child work items, and Single throws
        ' unless exactly one exists.
        Dim presenter = Shell.RootWorkItem.WorkItems.OfType(Of Object)().SelectMany(Function(w) DirectCast(w, Microsoft.Practices.CompositeUI.WorkItem).Items.OfType(Of MergeUtilityViewPresenter)()).Single()
        ' The private field is read by reflection, so renaming _mergeDataEntity breaks Pending.
        Dim entity = DirectCast(GetType(MergeUtilityViewPresenter).GetField("_mergeDataEntity", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(presenter), [Interface].BusinessEntities.cMergeUtilityEntity)
        Return entity.cMergeUtilityDataChangeList.Select(Function(c) c.TableName & ": " & c.RecordId.Count).ToList()
    End Function

    ''' <summary>The family's dataset as the clinic server now holds it, or Nothing.</summary>
    Public Function Stored(number As Integer) As cBenefitFamilyDatasetEntity
        ' A family the server does not hold gives a Nothing dataset, and Stored then returns
        ' Nothing.
        Dim dataset = Shell.RootWorkItem.Services.Get(Of IClinicProxyService)().GetBenefitFamilyByFFFamilyId(number, True, True, True)
        Return If(dataset Is Nothing, Nothing, FromXml(Of cBenefitFamilyDatasetEntity)(dataset.Xml))
    End Function

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        ' Open forms are matched by a runtime type name. The list is copied first because setting
        ' DialogResult closes a modal box, and that changes OpenForms during enumeration.
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            ' Setting DialogResult closes the modal box with the queued answer, or with OK when
            ' the queue is empty.
            box.DialogResult = If(_answers.Count > 0, _answers.Dequeue(), DialogResult.OK)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is stopped before the shell is disposed so that no tick runs against disposed
        ' forms.
        _timer.Stop()
        Shell.Dispose()
    End Sub
End Class
