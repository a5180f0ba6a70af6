Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities


''' <summary>
''' Controller for the work item that ModuleInitializer.Load adds under the root. It does nothing
''' when run, so the merge screen appears only when the "Merge Utility" event is handled below.
''' </summary>
Public Class ModuleController
    Inherits WorkItemController

    ''' <summary>
    ''' ModuleInitializer.Load calls this once, right after the controlled work item is created. It
    ''' is left empty, so no view exists until the event arrives.
    ''' </summary>
    Public Overrides Sub Run()

    End Sub

    ''' <summary>
    ''' Runs on the UI thread because it creates and shows a control.
    ''' </summary>
    <EventSubscription("Merge Utility", Thread:=Microsoft.Practices.CompositeUI.EventBroker.ThreadOption.UserInterface)>
    Public Sub OnShowMergeUtility(sender As Object, e As EventArgs)
        ' The returned instance is needed only so that the removal on the next line can name it.
        ' The view is already placed in the workspace named MainWorkspace when this returns.
        Dim view As MergeUtilityView = ShowViewInWorkspace(Of MergeUtilityView)("MainWorkspace")
        ' Once shown, the view is no longer held in this work item's SmartParts.
        WorkItem.SmartParts.Remove(view)
    End Sub
End Class

''' <summary>
''' Module entry point. It gets the root work item by injection and, on Load, hangs this module's
''' controlled work item under it.
''' </summary>
Public Class ModuleInitializer
    Inherits ModuleInit
    ''' <summary>
    ''' Root work item supplied through the constructor. Load adds the module's ControlledWorkItem
    ''' to its WorkItems.
    ''' </summary>
    Private _rootWorkItem As WorkItem

    ''' <summary>
    ''' InjectionConstructor tells ObjectBuilder to use this constructor, and ServiceDependency has
    ''' the container pass in the root WorkItem.
    ''' </summary>
    <InjectionConstructor>
    Public Sub New(<ServiceDependency()>
                   rootWorkItem As WorkItem)
        _rootWorkItem = rootWorkItem
    End Sub

    Public Overrides Sub Load()
        ' The base Load runs before the module's work item is added, keeping the framework's own
        ' loading ahead of this module's setup.
        MyBase.Load()


        ' Each Load call adds another controlled work item under the root.
        Dim controller As ControlledWorkItem(Of ModuleController) = _rootWorkItem.WorkItems.AddNew(Of ControlledWorkItem(Of ModuleController))()
        ' Run is called on the controller of the work item just added. Since Run is empty, this
        ' step changes nothing visible.
        controller.Controller.Run()
    End Sub
End Class

''' <summary>
''' The merge screen: the From and To family numbers, and a tree for each family with its record
''' groups and participants. Records are checked in the From tree.
''' </summary>
Partial Public Class MergeUtilityView
    Implements IMergeUtilityView

    ''' <summary>
    ''' Tag put on each EBT Cards group node in place of a record. EBTNode finds that group by
    ''' comparing node tags with this string.
    ''' </summary>
    Private Const EBTCards As String = "EBT"
    ''' <summary>
    ''' Name given to every Income Determinations group node. It lets CopyIncFamily fetch the group
    ''' by key with Nodes(IncomeGroup).
    ''' </summary>
    Private Const IncomeGroup As String = "Income"

    ''' <summary>
    ''' Presenter injected through the Presenter property. It supplies the families, clinic names,
    ''' feature switches and validation this view uses.
    ''' </summary>
    Private _presenter As MergeUtilityViewPresenter
    ''' <summary>
    ''' Set only while BindData rebuilds and reselects the trees. This makes tvTo_AfterSelect ignore
    ''' selections made by Reselect, so rebinding raises no birth-date warning.
    ''' </summary>
    Private _binding As Boolean

    ''' <summary>
    ''' CreateNew has ObjectBuilder build a fresh presenter for this view. The setter links it back
    ''' to the view so the presenter can read the view's selections.
    ''' </summary>
    <CreateNew()>
    Public WriteOnly Property Presenter() As MergeUtilityViewPresenter
        Set(ByVal value As MergeUtilityViewPresenter)
            _presenter = value
            _presenter.View = Me
        End Set
    End Property

    ''' <summary>
    ''' The presenter is told the view is ready before security is read. With no access record, or
    ''' with CanAccess false, MakeReadOnly(True) locks the family boxes and disables Retrieve.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        _presenter.OnViewReady()
        ' The control's own Name is what Setsecurity is asked about.
        Dim access = _presenter.Setsecurity(Name)
        MakeReadOnly(access Is Nothing OrElse Not access.CanAccess)
    End Sub

    Private Sub btnRetrieve_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRetrieve.Click
        ' FromFamilyID.Value and ToFamilyID.Value are read only after ValidateRetrieval returned
        ' True.
        If _presenter.ValidateRetrieval() Then
            _presenter.Retrieve(FromFamilyID.Value, ToFamilyID.Value)
        End If
    End Sub

    ''' <summary>
    ''' Only a participant node in the To tree raises the warning. Family, group and record nodes do
    ''' not, and neither does a selection made while _binding is set.
    ''' </summary>
    Private Sub tvTo_AfterSelect(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles tvTo.AfterSelect
        If Not _binding AndAlso TypeOf e.Node.Tag Is cParticipant Then
            _presenter.DisplayBirthDtWarning()
        End If
    End Sub

#Region " Tree Methods "

    ''' <summary>
    ''' Rebuilds both trees from the presenter's families. After a retrieval nothing is reselected.
    ''' Otherwise the participants selected before are found again by ID in the new trees. When
    ''' ismerge is set and both trees had a participant selected, their income groups are refilled
    ''' from the presenter's income families.
    ''' </summary>
    Public Sub BindData(ByVal isRetrieval As Boolean, Optional ByVal ismerge As Boolean = False) Implements IMergeUtilityView.BindData
        ' The selected participants are read before Fill, because clearing the nodes drops the
        ' selection. On a retrieval both stay Nothing, so Reselect clears the selection.
        Dim fromPart As cParticipant = If(isRetrieval, Nothing, FromParticipant)
        Dim toPart As cParticipant = If(isRetrieval, Nothing, ToParticipant)
        ' The flag covers both fills and both reselections, since Reselect sets SelectedNode and
        ' that raises AfterSelect on tvTo.
        _binding = True
        Fill(tvFrom, _presenter.FromFamily)
        Fill(tvTo, _presenter.ToFamily)
        Reselect(tvFrom, fromPart)
        Reselect(tvTo, toPart)
        _binding = False

        ' Both participants are needed because CopyIncFamily looks each one up by ID in its own
        ' tree. If either tree had no participant selected, the income groups keep what Fill drew.
        If ismerge AndAlso fromPart IsNot Nothing AndAlso toPart IsNot Nothing Then
            ' CopyIncFamily picks the To tree for "TO"; any other familyType string falls to the
            ' From tree.
            CopyIncFamily(toPart.ID, "TO", _presenter.GetIncFam("TO"))
            CopyIncFamily(fromPart.ID, "FROM", _presenter.GetIncFam("FROM"))
        End If
    End Sub

    ''' <summary>
    ''' Clears the tree and, for a family that is not Nothing, adds one root node tagged with the
    ''' family. The family's groups come first, then one node per participant with that
    ''' participant's groups. A Nothing family leaves the tree empty, which FromFamilyNode then
    ''' reports as Nothing. BeginUpdate and EndUpdate hold off repainting while hundreds of nodes
    ''' may be added.
    ''' </summary>
    Private Sub Fill(ByVal tree As TreeView, ByVal family As cBenefitFamily)
        tree.BeginUpdate()
        tree.Nodes.Clear()
        If family IsNot Nothing Then
            Dim familyNode = tree.Nodes.Add("Family " & family.FFFamilyId)
            familyNode.Tag = family
            ' Groups given a describe function show record details. Groups without one get
            ' numbered labels such as "Residency 1" and "Residency 2" (see AddGroup).
            AddGroup(familyNode, "Addresses", family.cFamilyAddressList, Function(a) a.AddressTypeCd & " " & Period(a.EffectiveDt, a.EndDt))
            AddGroup(familyNode, "Clinics", family.cFamilyClinicList, Function(c) _presenter.GetClinicName(c.Clinic_ID) & " " & Period(c.EffectiveDt, c.EndDt))
            AddGroup(familyNode, "Residency", family.cResidencyList)
            ' The family-level income group uses CurrentEndorserIncomeFamily. When that is
            ' Nothing, AddIncome still adds an empty group.
            AddIncome(familyNode, family.CurrentEndorserIncomeFamily)
            AddGroup(familyNode, "Motor Voter", family.cMotorVoterList)
            AddGroup(familyNode, "Scanned Documents", family.cScannedDocumentList)
            AddGroup(familyNode, "Care Plans", family.cFamilyCarePlanList)
            AddGroup(familyNode, "Customer Services", family.cCustomerServiceList)
            AddGroup(familyNode, "Referrals", family.cFamilyReferralList)
            ' The EBT Cards group is built only when the presenter's IsEBT is true. Without it,
            ' EBTNode finds nothing and the EBT pseudo ID properties return Nothing.
            If _presenter.IsEBT Then AddEBTCards(familyNode, family.CurrentEndorserIncomeFamily)

            For Each participant In family.AllParticipants
                Dim participantNode = familyNode.Nodes.Add(participant.FullNameFirstNameFirst)
                participantNode.Tag = participant
                ' The participant's income family is looked up by full name and then used for both
                ' the income group and the EBT cards.
                Dim incomeFamily = family.GetIncomeFamily(participant.FullNameFirstNameFirst)
                AddIncome(participantNode, incomeFamily)
                AddGroup(participantNode, "Applications", participant.cApplicationList, Function(a) Period(a.ApplicationDt, a.ApplicationEndDt))
                AddGroup(participantNode, "Participant Types", participant.cParticipantTypeList, Function(t) t.ParticipantTypeCd & " " & t.EffectiveDt.ToShortDateString())
                AddGroup(participantNode, "Violations", participant.cParticipantViolationList)
                AddGroup(participantNode, "Referrals", participant.cParticipantReferralList)
                AddGroup(participantNode, "Benefit Restrictions", participant.cParticipantBenefitRestrictionList)
                AddGroup(participantNode, "Sanctions", participant.cParticipantSanctionList)
                AddGroup(participantNode, "Hearings", participant.cParticipantHearingList)
                AddGroup(participantNode, "Comments", participant.cCommentList, Function(c) c.CommentTx)
                AddGroup(participantNode, "Waitlists", participant.cParticipantWaitlistList)
                AddGroup(participantNode, "Identities", participant.cParticipantIdentityList)
                AddGroup(participantNode, "Anthros", participant.cAnthroList, Function(a) a.MeasureDt.ToShortDateString() & " " & a.Weight)
                AddGroup(participantNode, "Bloodworks", participant.cBloodWorkList)
                AddGroup(participantNode, "Nutrition Education", participant.cCompletedNtrEdList)
                AddGroup(participantNode, "Care Plans", participant.cParticipantCarePlanList)
                AddGroup(participantNode, "Pregnancies", participant.cPregnancyList, Function(p) p.EffectiveDt.ToShortDateString())
                AddGroup(participantNode, "Infant Interviews", participant.cInterviewInfantList)
                AddGroup(participantNode, "Child Interviews", participant.cInterviewChildList)
                AddGroup(participantNode, "PPBF Interviews", participant.cInterviewPPBFList)
                AddGroup(participantNode, "Pregnant Interviews", participant.cInterviewPregnantList)
                AddGroup(participantNode, "Returned Formula", participant.cReturnedFormulaList)
                AddGroup(participantNode, "RXs", participant.cParticipantRXList, Function(r) Period(r.EffectiveBegDt, r.EffectiveEndDt))
                AddGroup(participantNode, "Scanned Documents", participant.cParticipantScannedDocumentList)
                ' The FM Checkbooks group exists only when IsFamrersMarket is true. Otherwise
                ' SelectedParticipantFMCheckbooks always comes back empty.
                If _presenter.IsFamrersMarket Then AddGroup(participantNode, "FM Checkbooks", participant.cFMCheckBookList)
                If _presenter.IsEBT Then AddEBTCards(participantNode, incomeFamily)
            Next
            ' Only the family node is expanded. Participant nodes stay collapsed unless Reselect
            ' opens one.
            familyNode.Expand()
        End If
        tree.EndUpdate()
    End Sub

    ''' <summary>A group node with a node for each record, named by the record's ID.</summary>
    Private Shared Function AddGroup(Of T As cEntity)(ByVal parent As TreeNode, ByVal text As String, ByVal records As IEnumerable(Of T), Optional ByVal describe As Func(Of T, String) = Nothing) As TreeNode
        Dim group = parent.Nodes.Add(text)
        ' The default label counts the nodes already in the group when describe runs. AddRecords
        ' calls describe before it adds the node, so the first record gets "text 1" (Count 0 + 1)
        ' and the second gets "text 2".
        AddRecords(group, records, If(describe, Function(r) text & " " & (group.Nodes.Count + 1)))
        Return group
    End Function

    ''' <summary>
    ''' Each record node's Name is the record ID in text form, which HighlightInvalidNodes parses
    ''' back into a Guid. Its Tag is the record object itself, which Checked hands out.
    ''' </summary>
    Private Shared Sub AddRecords(Of T As cEntity)(ByVal group As TreeNode, ByVal records As IEnumerable(Of T), ByVal describe As Func(Of T, String))
        For Each record In records
            group.Nodes.Add(record.ID.ToString(), describe(record)).Tag = record
        Next
    End Sub

    ''' <summary>
    ''' The group is added even when incomeFamily is Nothing, using an empty list. So every family
    ''' and participant node owns a group named IncomeGroup, which CopyIncFamily depends on when it
    ''' indexes Nodes(IncomeGroup).
    ''' </summary>
    Private Shared Sub AddIncome(ByVal parent As TreeNode, ByVal incomeFamily As cIncomeFamily)
        AddGroup(parent, "Income Determinations", If(incomeFamily Is Nothing, New ClientList(Of cIncomeDeterm), incomeFamily.cIncomeDetermList), AddressOf DescribeIncome).Name = IncomeGroup
    End Sub

    ''' <summary>
    ''' Shared by AddIncome and CopyIncFamily, so the labels look the same after a merge refill as
    ''' after a full bind.
    ''' </summary>
    Private Shared Function DescribeIncome(ByVal incomeDeterm As cIncomeDeterm) As String
        Return "Income " & incomeDeterm.DeterminationDt.ToShortDateString()
    End Function

    ''' <summary>The EBT card node carries a pseudo ID of the view's own, since it stands for no record.</summary>
    Private Shared Sub AddEBTCards(ByVal parent As TreeNode, ByVal incomeFamily As cIncomeFamily)
        ' An empty list stands in when there is no income family, so the group, and its check box,
        ' are still drawn.
        Dim node = AddGroup(parent, "EBT Cards", If(incomeFamily Is Nothing, New ClientList(Of cEBTCard), incomeFamily.cEBTCardList), Function(c) c.CardNumber)
        ' The string tag marks the group for EBTNode. Because it is not a record, Collect never
        ' returns the group node itself.
        node.Tag = EBTCards
        ' A new Guid is made on every build, so the pseudo ID changes with each BindData. PseudoID
        ' parses this Name, and HighlightInvalidNodes can match it against the listed IDs.
        node.Name = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' An open-ended period shows the begin date followed by " - " with nothing after it. Both
    ''' dates use the current culture's short date format.
    ''' </summary>
    Private Shared Function Period(ByVal beginDt As Date, ByVal endDt As Date?) As String
        Return beginDt.ToShortDateString() & " - " & If(endDt.HasValue, endDt.Value.ToShortDateString(), "")
    End Function

    ''' <summary>
    ''' Yields the nodes depth-first, each parent before its children, walking the root collections
    ''' in order. Each level adds a nested iterator.
    ''' </summary>
    Private Shared Iterator Function AllNodes(ByVal nodes As TreeNodeCollection) As IEnumerable(Of TreeNode)
        For Each node As TreeNode In nodes
            Yield node
            For Each child In AllNodes(node.Nodes)
                Yield child
            Next
        Next
    End Function

    ''' <summary>
    ''' Searches every level of the tree, family and participants alike. Returns Nothing when no
    ''' node tagged with a participant has a matching ID.
    ''' </summary>
    Private Shared Function ParticipantNode(ByVal tree As TreeView, ByVal participantID As Guid?) As TreeNode
        Return AllNodes(tree.Nodes).FirstOrDefault(Function(n) TypeOf n.Tag Is cParticipant AndAlso DirectCast(n.Tag, cParticipant).ID.Equals(participantID))
    End Function

    ''' <summary>Selects and opens the participant's node again after the tree was built anew.</summary>
    Private Shared Sub Reselect(ByVal tree As TreeView, ByVal participant As cParticipant)
        ' When the participant is not found, or was Nothing after a retrieval, SelectedNode is set
        ' to Nothing and the tree has no selection.
        tree.SelectedNode = ParticipantNode(tree, participant?.ID)
        tree.SelectedNode?.Expand()
    End Sub

    ''' <summary>The participant whose node, or a node under it, is selected.</summary>
    Private Shared Function SelectedParticipantNode(ByVal tree As TreeView) As TreeNode
        Dim node = tree.SelectedNode
        ' Walks up from the selected node to the nearest participant. A selection on the family
        ' node or on a family group climbs past the root and yields Nothing.
        Do While node IsNot Nothing AndAlso Not TypeOf node.Tag Is cParticipant
            node = node.Parent
        Loop
        Return node
    End Function

    ''' <summary>
    ''' Nothing when no participant, and no node below one, is selected.
    ''' </summary>
    Private Shared Function ParticipantOf(ByVal tree As TreeView) As cParticipant
        Dim node = SelectedParticipantNode(tree)
        Return If(node Is Nothing, Nothing, DirectCast(node.Tag, cParticipant))
    End Function

    ''' <summary>
    ''' Fill adds at most one root node, so index 0 is the family node when it exists. Before a
    ''' retrieval, or when the From family is Nothing, this returns Nothing.
    ''' </summary>
    Private ReadOnly Property FromFamilyNode As TreeNode
        Get
            Return If(tvFrom.Nodes.Count > 0, tvFrom.Nodes(0), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' The checked records of one kind, the very objects that the family holds: family kinds from
    ''' the From family's groups, participant kinds from under the From participant.
    ''' </summary>
    Private Function Checked(Of T)(ByVal ofParticipant As Boolean) As ClientList(Of T)
        Dim result As New ClientList(Of T)
        ' Family scope is the whole From family node. Collect skips participant subtrees, so only
        ' family groups are searched there. Participant scope is the selected From participant's
        ' node.
        Dim scope = If(ofParticipant, SelectedParticipantNode(tvFrom), FromFamilyNode)
        ' With no scope, such as no participant selected, the result is an empty list rather than
        ' Nothing.
        If scope IsNot Nothing Then Collect(scope, result)
        Return result
    End Function

    ''' <summary>
    ''' Recursive, but it never enters a participant node. Without that stop,
    ''' SelectedFamilyIncomeDeterms would also pick up participants' checked cIncomeDeterm records.
    ''' Only checked record nodes count; a checked group node contributes nothing by itself.
    ''' </summary>
    Private Shared Sub Collect(Of T)(ByVal node As TreeNode, ByVal result As ClientList(Of T))
        For Each child As TreeNode In node.Nodes
            If Not TypeOf child.Tag Is cParticipant Then
                If child.Checked AndAlso TypeOf child.Tag Is T Then result.Add(DirectCast(child.Tag, T))
                Collect(child, result)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks only at the parent's direct children for the group tagged EBTCards. A Nothing parent,
    ''' such as no selected participant, gives Nothing.
    ''' </summary>
    Private Shared Function EBTNode(ByVal parent As TreeNode) As TreeNode
        If parent Is Nothing Then Return Nothing
        ' String.Equals with an Object is false for Nothing tags and for tags holding records, so
        ' only the EBT group matches.
        Return parent.Nodes.Cast(Of TreeNode)().FirstOrDefault(Function(n) EBTCards.Equals(n.Tag))
    End Function

    Private Shared Function PseudoID(ByVal node As TreeNode) As Guid?
        If node Is Nothing Then Return Nothing
        ' Nodes found by EBTNode always carry the Guid text that AddEBTCards set as their Name, so
        ' the parse matches the pseudo ID made at the last build.
        Return Guid.Parse(node.Name)
    End Function

#End Region

#Region " IMergeUtilityView "

    ''' <summary>
    ''' Nothing while the From box holds no whole number.
    ''' </summary>
    Public ReadOnly Property FromFamilyID As Integer? Implements IMergeUtilityView.FromFamilyID
        Get
            Return FamilyNumber(txtFromFamily)
        End Get
    End Property

    Public ReadOnly Property ToFamilyID As Integer? Implements IMergeUtilityView.ToFamilyID
        Get
            Return FamilyNumber(txtToFamily)
        End Get
    End Property

    Private Shared Function FamilyNumber(ByVal box As TextBox) As Integer?
        Dim number As Integer
        ' Text that is not a number, or is out of Integer range, gives Nothing instead of
        ' throwing.
        If Integer.TryParse(box.Text.Trim(), number) Then Return number
        Return Nothing
    End Function

    ''' <summary>
    ''' Set when the selected From node is a participant or any node below one, so checking records
    ''' under a participant and then selecting one of them still counts.
    ''' </summary>
    Public ReadOnly Property FromParticipant As cParticipant Implements IMergeUtilityView.FromParticipant
        Get
            Return ParticipantOf(tvFrom)
        End Get
    End Property

    Public ReadOnly Property ToParticipant As cParticipant Implements IMergeUtilityView.ToParticipant
        Get
            Return ParticipantOf(tvTo)
        End Get
    End Property

    ''' <summary>
    ''' Read from the tree as it is now, because AddEBTCards makes a new pseudo ID each time the
    ''' tree is rebuilt.
    ''' </summary>
    Public ReadOnly Property FromFamilyEBTCardPseudoID As Guid? Implements IMergeUtilityView.FromFamilyEBTCardPseudoID
        Get
            Return PseudoID(EBTNode(FromFamilyNode))
        End Get
    End Property

    Public ReadOnly Property FromParticiapntEBTCardPseudoID As Guid? Implements IMergeUtilityView.FromParticiapntEBTCardPseudoID
        Get
            Return PseudoID(EBTNode(SelectedParticipantNode(tvFrom)))
        End Get
    End Property

    ''' <summary>
    ''' Reflects the check box on the EBT group node itself, not on the individual card nodes under
    ''' it.
    ''' </summary>
    Public ReadOnly Property FamilyEBTCardsAreChecked As Boolean Implements IMergeUtilityView.FamilyEBTCardsAreChecked
        Get
            Dim node = EBTNode(FromFamilyNode)
            Return node IsNot Nothing AndAlso node.Checked
        End Get
    End Property

    Public ReadOnly Property ParticipantEBTCardsAreChecked As Boolean Implements IMergeUtilityView.ParticipantEBTCardsAreChecked
        Get
            Dim node = EBTNode(SelectedParticipantNode(tvFrom))
            Return node IsNot Nothing AndAlso node.Checked
        End Get
    End Property

    ''' <summary>
    ''' Each Selected property builds a new list on every read from the current check marks. Family
    ''' kinds look in the From family's groups only.
    ''' </summary>
    Public ReadOnly Property SelectedFamilySacnnedDocuments As ClientList(Of cScannedDocument) Implements IMergeUtilityView.SelectedFamilySacnnedDocuments
        Get
            Return Checked(Of cScannedDocument)(False)
        End Get
    End Property

    ''' <summary>
    ''' Same record type as SelectedParticipantIncomeDeterms. The family flag keeps participants'
    ''' determinations out of this list.
    ''' </summary>
    Public ReadOnly Property SelectedFamilyIncomeDeterms As ClientList(Of cIncomeDeterm) Implements IMergeUtilityView.SelectedFamilyIncomeDeterms
        Get
            Return Checked(Of cIncomeDeterm)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedResidency As ClientList(Of cResidency) Implements IMergeUtilityView.SelectedResidency
        Get
            Return Checked(Of cResidency)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedFamilyAddresses As ClientList(Of cFamilyAddress) Implements IMergeUtilityView.SelectedFamilyAddresses
        Get
            Return Checked(Of cFamilyAddress)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedFamilyClinics As ClientList(Of cFamilyClinic) Implements IMergeUtilityView.SelectedFamilyClinics
        Get
            Return Checked(Of cFamilyClinic)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedFamilyMotorVoters As ClientList(Of cMotorVoter) Implements IMergeUtilityView.SelectedFamilyMotorVoters
        Get
            Return Checked(Of cMotorVoter)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedFamilyCarePlans As ClientList(Of cFamilyCarePlan) Implements IMergeUtilityView.SelectedFamilyCarePlans
        Get
            Return Checked(Of cFamilyCarePlan)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedFamilyCustomerServices As ClientList(Of cCustomerService) Implements IMergeUtilityView.SelectedFamilyCustomerServices
        Get
            Return Checked(Of cCustomerService)(False)
        End Get
    End Property

    Public ReadOnly Property SelectedFamilyReferrals As ClientList(Of cFamilyReferral) Implements IMergeUtilityView.SelectedFamilyReferrals
        Get
            Return Checked(Of cFamilyReferral)(False)
        End Get
    End Property

    ''' <summary>
    ''' Participant kinds come only from under the selected From participant, and are empty when
    ''' none is selected.
    ''' </summary>
    Public ReadOnly Property SelectedParticipantIncomeDeterms As ClientList(Of cIncomeDeterm) Implements IMergeUtilityView.SelectedParticipantIncomeDeterms
        Get
            Return Checked(Of cIncomeDeterm)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantViolations As ClientList(Of cParticipantViolation) Implements IMergeUtilityView.SelectedParticipantViolations
        Get
            Return Checked(Of cParticipantViolation)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantReferrals As ClientList(Of cParticipantReferral) Implements IMergeUtilityView.SelectedParticipantReferrals
        Get
            Return Checked(Of cParticipantReferral)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantApplications As ClientList(Of cApplication) Implements IMergeUtilityView.SelectedParticipantApplications
        Get
            Return Checked(Of cApplication)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantBenefitRestrictions As ClientList(Of cParticipantBenefitRestriction) Implements IMergeUtilityView.SelectedParticipantBenefitRestrictions
        Get
            Return Checked(Of cParticipantBenefitRestriction)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantSanctions As ClientList(Of cParticipantSanction) Implements IMergeUtilityView.SelectedParticipantSanctions
        Get
            Return Checked(Of cParticipantSanction)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantTypes As ClientList(Of cParticipantType) Implements IMergeUtilityView.SelectedParticipantTypes
        Get
            Return Checked(Of cParticipantType)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantHearings As ClientList(Of cParticipantHearing) Implements IMergeUtilityView.SelectedParticipantHearings
        Get
            Return Checked(Of cParticipantHearing)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantComments As ClientList(Of cComment) Implements IMergeUtilityView.SelectedParticipantComments
        Get
            Return Checked(Of cComment)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantWaitlists As ClientList(Of cParticipantWaitlist) Implements IMergeUtilityView.SelectedParticipantWaitlists
        Get
            Return Checked(Of cParticipantWaitlist)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantIdentities As ClientList(Of cParticipantIdentity) Implements IMergeUtilityView.SelectedParticipantIdentities
        Get
            Return Checked(Of cParticipantIdentity)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantAnthros As ClientList(Of cAnthro) Implements IMergeUtilityView.SelectedParticipantAnthros
        Get
            Return Checked(Of cAnthro)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantBloodworks As ClientList(Of cBloodWork) Implements IMergeUtilityView.SelectedParticipantBloodworks
        Get
            Return Checked(Of cBloodWork)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantCompletedNutritionalEds As ClientList(Of cCompletedNtrEd) Implements IMergeUtilityView.SelectedParticipantCompletedNutritionalEds
        Get
            Return Checked(Of cCompletedNtrEd)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantCarePlans As ClientList(Of cParticipantCarePlan) Implements IMergeUtilityView.SelectedParticipantCarePlans
        Get
            Return Checked(Of cParticipantCarePlan)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantPregnancies As ClientList(Of cPregnancy) Implements IMergeUtilityView.SelectedParticipantPregnancies
        Get
            Return Checked(Of cPregnancy)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantInterviewInfants As ClientList(Of cInterviewInfant) Implements IMergeUtilityView.SelectedParticipantInterviewInfants
        Get
            Return Checked(Of cInterviewInfant)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantInterviewChilds As ClientList(Of cInterviewChild) Implements IMergeUtilityView.SelectedParticipantInterviewChilds
        Get
            Return Checked(Of cInterviewChild)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantInterviewPPBFs As ClientList(Of cInterviewPPBF) Implements IMergeUtilityView.SelectedParticipantInterviewPPBFs
        Get
            Return Checked(Of cInterviewPPBF)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantInterviewPregnants As ClientList(Of cInterviewPregnant) Implements IMergeUtilityView.SelectedParticipantInterviewPregnants
        Get
            Return Checked(Of cInterviewPregnant)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantReturnedFormula As ClientList(Of cReturnedFormula) Implements IMergeUtilityView.SelectedParticipantReturnedFormula
        Get
            Return Checked(Of cReturnedFormula)(True)
        End Get
    End Property

    ''' <summary>
    ''' Empty whenever IsFamrersMarket was false at the last bind, since no FM Checkbooks group was
    ''' drawn.
    ''' </summary>
    Public ReadOnly Property SelectedParticipantFMCheckbooks As ClientList(Of cFMCheckBook) Implements IMergeUtilityView.SelectedParticipantFMCheckbooks
        Get
            Return Checked(Of cFMCheckBook)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantRxs As ClientList(Of cParticipantRX) Implements IMergeUtilityView.SelectedParticipantRxs
        Get
            Return Checked(Of cParticipantRX)(True)
        End Get
    End Property

    Public ReadOnly Property SelectedParticipantScannedDocument As ClientList(Of cParticipantScannedDocument) Implements IMergeUtilityView.SelectedParticipantScannedDocument
        Get
            Return Checked(Of cParticipantScannedDocument)(True)
        End Get
    End Property

    ''' <summary>Shows the income family kept by a merge under the participant's income node.</summary>
    Public Sub CopyIncFamily(ByVal partID As Guid, ByVal familyType As String, ByVal incFamily As cIncomeFamily) Implements IMergeUtilityView.CopyIncFamily
        ' EqualsMe against "TO" picks the To tree; any other familyType picks the From tree.
        Dim node = ParticipantNode(If(familyType.EqualsMe("TO"), tvTo, tvFrom), partID)
        ' A participant that is not in the chosen tree leaves both trees untouched.
        If node Is Nothing Then Return
        ' Relies on AddIncome having added a group named IncomeGroup under every participant node.
        Dim group = node.Nodes(IncomeGroup)
        ' Old determination nodes are dropped first. With a Nothing incFamily, the group is left
        ' empty.
        group.Nodes.Clear()
        If incFamily IsNot Nothing Then AddRecords(group, incFamily.cIncomeDetermList, AddressOf DescribeIncome)
        group.Expand()
    End Sub

    ''' <summary>Marks the nodes whose record ID or pseudo ID is listed, and clears the others.</summary>
    Public Sub HighlightInvalidNodes(ByVal invalidIDs As List(Of Guid)) Implements IMergeUtilityView.HighlightInvalidNodes
        ' Both trees are walked, so a call also clears marks set by an earlier call.
        For Each node In AllNodes(tvFrom.Nodes).Concat(AllNodes(tvTo.Nodes))
            Dim id As Guid
            ' Group nodes have no Guid Name (or just "Income"), so they fail TryParse and return
            ' to the default color. The EBT group's pseudo ID does parse and can be highlighted.
            node.BackColor = If(Guid.TryParse(node.Name, id) AndAlso invalidIDs.Contains(id), Color.LightCoral, Color.Empty)
        Next
    End Sub

    ''' <summary>
    ''' Only the family boxes and Retrieve are switched. The trees stay usable for checking and
    ''' selecting.
    ''' </summary>
    Public Sub MakeReadOnly(ByVal value As Boolean) Implements IMergeUtilityView.MakeReadOnly
        txtFromFamily.ReadOnly = value
        txtToFamily.ReadOnly = value
        btnRetrieve.Enabled = Not value
    End Sub

    ''' <summary>
    ''' Emptying the trees also lets go of the node tags that point at the families' record objects.
    ''' </summary>
    Public Sub PrepareToClose() Implements IMergeUtilityView.PrepareToClose
        tvFrom.Nodes.Clear()
        tvTo.Nodes.Clear()
    End Sub

#End Region

End Class
