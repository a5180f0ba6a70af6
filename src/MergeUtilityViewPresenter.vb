' Presents two benefit families side by side so a user can move selected records from a FROM
' family or participant into a TO family or participant, delete the FROM side, and save the
' result. Retrieve loads both families through the clinic proxy service, translates them into
' client entities and checks access. Merge and Delete then edit those in-memory entities, while
' CreateMergeData queues a table name, a target id and record ids for each moved row in
' _mergeDataEntity. Save first sends that queue to the system administration service, then saves
' any deletions on the FROM side, and finally rereads both families. Validation helpers fill the
' shared _errorMessages list, which reaches the message board through the SendMessages event.
' Changes stay in memory until Save runs, and CheckAndSave asks about them before a new retrieve,
' a refresh or a close.
Imports System.Text
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
Imports TALMEBEX.MergeUtility.Interface.BusinessEntities
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Commands
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities

Public Class MergeUtilityViewPresenter
    Inherits Presenter(Of IMergeUtilityView)

    Private _LAClinicService As LAClinicCountiesController.Interface.Services.ILocalAgencyService
    Private _service As ClinicProxyService.IClinicProxyService
    Private _errorService As IErrorMessageService
    ''' <summary>
    ''' Shared by every validation and by AddError. ClearSystemMessages empties it and
    ''' SendSystemMessages publishes it, so each validator clears it first and publishes what it
    ''' added at the end.
    ''' </summary>
    Private _errorMessages As New ClientList(Of cErrorMessage)
    ''' <summary>
    ''' Hold the datasets read by GetBenefitFamily. FromFamily and ToFamily read a family out of
    ''' them only when the dataset holds exactly one. Retrieve sets either dataset to Nothing when
    ''' the user may not access that family.
    ''' </summary>
    Private _fromFamilyDataset As cBenefitFamilyDatasetEntity
    Private _toFamilyDataset As cBenefitFamilyDatasetEntity
    ''' <summary>
    ''' Gathers one cMergeUtilityDataChange per table and target through CreateMergeData during a
    ''' merge. Save sends it to MergeBenefitFamilyData and then clears it. While it is non-empty,
    ''' CheckAndSave asks the user before the view is refreshed, reloaded or closed.
    ''' </summary>
    Private _mergeDataEntity As New cMergeUtilityEntity
    Private _translator As IEntityTranslatorService
    Private _growthDataService As GrowthDataController.Interface.Services.IGrowthDataService
    ''' <summary>
    ''' Set from system parameters in GatherSystemParameters. _isEBT and _isFarmersMarket are passed
    ''' to every read and save of a benefit family.
    ''' </summary>
    Private _isFI As Boolean
    Private _isEBT As Boolean
    Private _isFarmersMarket As Boolean
    ''' <summary>
    ''' Cache for EndorserType, filled on its first read.
    ''' </summary>
    Private _endorserType As String

    Private _mergeButton As ToolStripButton
    Private _deleteButton As ToolStripButton
    Private _refreshButton As ToolStripButton
    Private _spacer As ToolStripLabel

    ''' <summary>
    ''' Family ids last passed to Retrieve. They are stored before the reads, so Refresh repeats the
    ''' same request even when a family was not found.
    ''' </summary>
    Private _lastReadToFFFamilyID As Integer
    Private _lastReadFromFFFamilyID As Integer
    Private _canDeleteCriticalData As Boolean

    ''' <summary>
    ''' Income families captured by the last participant merge that moved income determinations.
    ''' GetIncFam hands them out by the keys TO and FROM.
    ''' </summary>
    Private _toIncome As cIncomeFamily
    Private _fromIncome As cIncomeFamily


    ''' <summary>
    ''' Published globally under the topic names given in the attributes. Subscribers are matched by
    ''' those topic strings, not by the event names.
    ''' </summary>
    <EventPublication("ShowMessages", Microsoft.Practices.CompositeUI.EventBroker.PublicationScope.Global)> Public Event SendMessages As EventHandler(Of EventArgs(Of ClientList(Of cErrorMessage)))
    <EventPublication("LoadMessageBoard", Microsoft.Practices.CompositeUI.EventBroker.PublicationScope.Global)> Public Event LoadSystemMessages As EventHandler(Of EventArgs)
    <EventPublication("RemoveMessageBoard", Microsoft.Practices.CompositeUI.EventBroker.PublicationScope.Global)> Public Event RemoveSystemMessages As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Both close topics run the same path. CheckAndSave decides whether the view may close, and
    ''' the answer goes back to the publisher through e.Data.
    ''' </summary>
    <EventSubscription("CloseYourView", Thread:=ThreadOption.UserInterface)> Public Sub OnCloseMyView(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Boolean))
        CloseMyView(e)
    End Sub

    <EventSubscription("Close", Thread:=ThreadOption.UserInterface)> Public Sub OnClose(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Boolean))
        CloseMyView(e)
    End Sub


    ''' <summary>
    ''' Command handlers for the named commands. AddToolbarItems also wires these same methods to
    ''' the toolbar buttons' Click events, so a command and a button click both end in Merge,
    ''' Refresh or Delete.
    ''' </summary>
    <CommandHandler("MergeUtilityMerge")>
    Protected Sub OnMerge(ByVal sender As Object, ByVal e As EventArgs)
        Merge()
    End Sub

    <CommandHandler("MergeUtilityRefresh")>
    Protected Sub OnRefresh(ByVal sender As Object, ByVal e As EventArgs)
        Refresh()
    End Sub

    <CommandHandler("MergeUtilityDelete")>
    Protected Sub OnDelete(ByVal sender As Object, ByVal e As EventArgs)
        Delete()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Properties marked ServiceDependency are filled by the CompositeUI builder when the presenter
    ''' is built, before OnViewReady runs.
    ''' </summary>
    <ServiceDependency()>
    Property LAClinicService() As LAClinicCountiesController.Interface.Services.ILocalAgencyService
        Get
            Return _LAClinicService
        End Get
        Set(ByVal value As LAClinicCountiesController.Interface.Services.ILocalAgencyService)
            _LAClinicService = value
        End Set
    End Property

    <ServiceDependency()>
    WriteOnly Property GrowthDataService() As GrowthDataController.Interface.Services.IGrowthDataService
        Set(ByVal value As GrowthDataController.Interface.Services.IGrowthDataService)
            _growthDataService = value
        End Set
    End Property

    <ServiceDependency()>
    Property ClinicServicesService() As ClinicProxyService.IClinicProxyService
        Get
            Return _service
        End Get
        Set(ByVal value As ClinicProxyService.IClinicProxyService)
            _service = value
        End Set
    End Property

    <ServiceDependency()>
    Property ErrorService() As IErrorMessageService
        Get
            Return _errorService
        End Get
        Set(ByVal value As IErrorMessageService)
            _errorService = value
        End Set
    End Property


    <ServiceDependency()>
    Property Translator() As IEntityTranslatorService
        Get
            Return _translator
        End Get
        Set(ByVal value As IEntityTranslatorService)
            _translator = value
        End Set
    End Property


    ''' <summary>
    ''' Computed on each access, so it becomes Nothing as soon as the dataset is cleared or
    ''' replaced, or its family list stops holding exactly one entry. DeleteFamily relies on this to
    ''' order its two steps.
    ''' </summary>
    ReadOnly Property FromFamily() As cBenefitFamily
        Get
            Dim fam As cBenefitFamily = Nothing
            If _fromFamilyDataset IsNot Nothing Then
                If _fromFamilyDataset.cBenefitFamilyList.Count = 1 Then
                    fam = _fromFamilyDataset.cBenefitFamilyList(0)
                End If
            End If
            Return fam
        End Get
    End Property

    ReadOnly Property ToFamily() As cBenefitFamily
        Get
            Dim fam As cBenefitFamily = Nothing
            If _toFamilyDataset IsNot Nothing Then
                If _toFamilyDataset.cBenefitFamilyList.Count = 1 Then
                    fam = _toFamilyDataset.cBenefitFamilyList(0)
                End If
            End If
            Return fam
        End Get
    End Property

    ReadOnly Property IsFI() As Boolean
        Get
            Return _isFI
        End Get
    End Property

    ReadOnly Property IsEBT() As Boolean
        Get
            Return _isEBT
        End Get
    End Property

    ReadOnly Property IsFamrersMarket() As Boolean
        Get
            Return _isFarmersMarket
        End Get
    End Property

    ''' <summary>
    ''' Reads the HeadofHouseholdLabelToUse parameter once and caches it; a blank parameter value
    ''' gives Endorser. ValidateParticipantDelete uses it as an argument for error 80011.
    ''' </summary>
    Private ReadOnly Property EndorserType As String
        Get
            'Get Endorser alias
            If String.IsNullOrWhiteSpace(_endorserType) Then
                Dim endorsersysparam As cSystemParameter = WorkItem.Services.Get(Of SystemParameterController.Interface.Services.ISystemParameterService).GetSystemParameter("ClinicServices.HeadofHouseholdLabelToUse")
                If Not String.IsNullOrWhiteSpace(endorsersysparam.CharacterValue) Then
                    _endorserType = endorsersysparam.CharacterValue
                Else
                    _endorserType = "Endorser"
                End If
            End If
            Return _endorserType
        End Get
    End Property

#End Region

#Region "OnEvents"
    ''' <summary>
    ''' Provides easy access to 
    ''' WorkItemName initialization code while we wait for 
    ''' a real constructor will.  This gets called after the 
    ''' smart part is completely hooked up to the work item, 
    ''' event handlers are defined, etc.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnViewReady()
        ' Runs after the view is attached to its work item, so WorkItem services and UI extension
        ' sites are available here. Parameters are read before any family is loaded, because
        ' GetBenefitFamily passes the EBT and farmers market flags.
        MyBase.OnViewReady()

        'Get system parameters
        GatherSystemParameters()

        'Load the Message Board
        RaiseEvent LoadSystemMessages(Me, New EventArgs())

        'add save button to the toolbar
        AddSaveTask("Save", "&Save")

        AddToolbarItems()

    End Sub

    ''' <summary>
    ''' Only ever sets the delivery-method flags to True and never resets them, so it relies on
    ''' being called once per presenter, from OnViewReady.
    ''' </summary>
    Private Sub GatherSystemParameters()
        Dim svc As SystemParameterController.Interface.Services.ISystemParameterService = WorkItem.Services.Get(Of SystemParameterController.Interface.Services.ISystemParameterService)
        Dim fbdm As cSystemParameter = svc.GetSystemParameter("System.FoodBenefitDeliveryMethod")
        Dim canDeleteCriticalData As cSystemParameter = svc.GetSystemParameter("System.CriticalDataDeleteAllowed")
        Dim useMarketPlace As cSystemParameter = svc.GetSystemParameter("ClinicServices.UseFarmersMarket")

        ' The emptiness test runs first, so EqualsMe is only called on a non-empty value.
        If Not String.IsNullOrEmpty(canDeleteCriticalData.CharacterValue) AndAlso canDeleteCriticalData.CharacterValue.EqualsMe("YES") Then
            _canDeleteCriticalData = True
        End If

        ' The value is trimmed and upper-cased before the comparison, so " ebt " sets _isEBT. Only
        ' one value is tested, so at most one of _isEBT and _isFI becomes True.
        If Not String.IsNullOrEmpty(fbdm.CharacterValue) Then
            If fbdm.CharacterValue.Trim.ToUpper = "EBT" Then
                _isEBT = True
            End If

            If fbdm.CharacterValue.Trim.ToUpper = "FI" Then
                _isFI = True
            End If
        End If

        ' Unlike the other flags, this one is assigned the comparison result, so a non-empty value
        ' other than YES leaves it False.
        If Not String.IsNullOrEmpty(useMarketPlace.CharacterValue) Then
            _isFarmersMarket = useMarketPlace.CharacterValue.EqualsMe("YES")
        End If
    End Sub

    ''' <summary>
    ''' Adds a spacer label and three buttons to the shared MainToolbar site. All three buttons
    ''' start disabled until Retrieve finds both families, and OnCloseView removes the same four
    ''' items.
    ''' </summary>
    Private Sub AddToolbarItems()
        ' A label of 185 spaces, added to the site ahead of the buttons.
        _spacer = New ToolStripLabel(Space(185))
        WorkItem.UIExtensionSites("MainToolbar").Add(_spacer)

        ' Click goes to OnMerge, the same handler as the MergeUtilityMerge command, so both routes
        ' run Merge with its mouse lock.
        _mergeButton = New ToolStripButton("Cu&t")
        With _mergeButton
            .Enabled = False
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .ImageScaling = ToolStripItemImageScaling.None
            .Image = My.Resources.merge
            .ToolTipText = "Merge"
            AddHandler .Click, New EventHandler(AddressOf OnMerge)
        End With

        WorkItem.UIExtensionSites("MainToolbar").Add(_mergeButton)

        _deleteButton = New ToolStripButton

        With _deleteButton
            .Enabled = False
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .ImageScaling = ToolStripItemImageScaling.None
            .Image = My.Resources.delete
            .ToolTipText = "Delete"
            AddHandler .Click, New EventHandler(AddressOf OnDelete)
        End With

        WorkItem.UIExtensionSites("MainToolbar").Add(_deleteButton)

        _refreshButton = New ToolStripButton

        With _refreshButton
            .Enabled = False
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .ImageScaling = ToolStripItemImageScaling.None
            .Image = My.Resources.refresh
            .ToolTipText = "Refresh"
            AddHandler .Click, New EventHandler(AddressOf OnRefresh)
        End With

        WorkItem.UIExtensionSites("MainToolbar").Add(_refreshButton)

    End Sub

#End Region

    ''' <summary>
    ''' Returns an empty string, not Nothing, when the local agency service has no clinic for the
    ''' id.
    ''' </summary>
    Function GetClinicName(ByVal clinicID As Guid) As String
        Dim name As String = String.Empty
        Dim clinic As cClinicList = _LAClinicService.GetClinic(clinicID)
        If clinic IsNot Nothing Then
            name = clinic.Name
        End If
        Return name

    End Function

    ''' <summary>
    ''' Asks the security service for the current permission on the named unit. The True argument to
    ''' Services.Get makes a missing service raise an error instead of returning Nothing.
    ''' </summary>
    Function Setsecurity(ByVal viewName As String) As Infrastructure.Interface.IUnitAccess
        Dim securityService = WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetUnitPermission(viewName)
    End Function


#Region " Retrieve Methods "
    ''' <summary>
    ''' Loads both families by family id after CheckAndSave has handled any pending edits; if it
    ''' returns False, nothing is read and only the board is cleared. The mouse stays locked for the
    ''' whole read and is released in Finally, even when a service call throws. Problems are
    ''' reported in a fixed order: permission messages first, then not-found messages for FROM and
    ''' then TO. Any one of them leaves the toolbar buttons disabled.
    ''' </summary>
    Public Sub Retrieve(ByVal fromFFFamilyID As Integer, ByVal toFFFamilyID As Integer)

        If CheckAndSave() Then
            Try
                LockMouse()

                DisplayStatus("Retrieving Data ...")

                Dim fromFamilyCanBeAccessed As Boolean = True
                Dim toFamilyCanBeAccessed As Boolean = True
                Dim fromFamilyNotFound As Integer? = Nothing
                Dim toFamilyNotFound As Integer? = Nothing
                Dim canEnableToolstripButtons As Boolean = True

                _lastReadToFFFamilyID = toFFFamilyID
                _lastReadFromFFFamilyID = fromFFFamilyID

                ' The benefit family translators are registered only around the two reads and
                ' removed right after, because GetBenefitFamily's Translate call needs them.
                Dim clinicServicesDataModuleService As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True)
                Dim translatorsList As List(Of Infrastructure.Interface.Services.IEntityTranslator) = clinicServicesDataModuleService.RegisterBenefitFamilyEntityTranslators()

                ' The FROM family is read before the TO family. Each read replaces the previous
                ' dataset even when it finds nothing.
                _fromFamilyDataset = GetBenefitFamily(fromFFFamilyID)

                ' A family counts as not found when the service returns nothing, or a dataset
                ' holding anything other than exactly one family. This is the same test FromFamily
                ' and ToFamily use.
                If _fromFamilyDataset Is Nothing OrElse _fromFamilyDataset.cBenefitFamilyList.Count <> 1 Then
                    fromFamilyNotFound = fromFFFamilyID
                End If

                _toFamilyDataset = GetBenefitFamily(toFFFamilyID)

                If _toFamilyDataset Is Nothing OrElse _toFamilyDataset.cBenefitFamilyList.Count <> 1 Then
                    toFamilyNotFound = toFFFamilyID
                End If

                'unregister translators
                clinicServicesDataModuleService.RemoveBenefitFamilyTranslators(translatorsList)

                ' A family that was not found makes FromFamily Nothing, and UserCanAccessFamily
                ' returns True for Nothing. A missing family is therefore reported only as not
                ' found, never also as forbidden.
                If Not UserCanAccessFamily(FromFamily) Then
                    fromFamilyCanBeAccessed = False
                    'don't display it if user cannot access it
                    _fromFamilyDataset = Nothing
                End If

                If Not UserCanAccessFamily(ToFamily) Then
                    toFamilyCanBeAccessed = False
                    'don't display it if user cannot access it
                    _toFamilyDataset = Nothing
                End If

                ' The view is bound before any message box appears, so it already shows the
                ' permitted families, or empty sides, while the messages are read.
                View.BindData(True)

                If Not fromFamilyCanBeAccessed AndAlso Not toFamilyCanBeAccessed Then
                    MessageBox.Show("You do not have permissions to either the TO or the FROM Family.")
                    canEnableToolstripButtons = False
                ElseIf Not toFamilyCanBeAccessed Then
                    MessageBox.Show("You do not have permissions to the TO Family.")
                    canEnableToolstripButtons = False
                ElseIf Not fromFamilyCanBeAccessed Then
                    MessageBox.Show("You do not have permissions to the FROM Family.")
                    canEnableToolstripButtons = False
                End If

                If fromFamilyNotFound.HasValue Then
                    ' An id of 0 gets the generic wording instead of "Family 0 cannot be found."
                    ' For example, a missing family 512 shows "Family 512 cannot be found."
                    If fromFamilyNotFound.Value <> 0 Then
                        MessageBox.Show("Family " & fromFamilyNotFound.Value.ToString & " cannot be found.")
                    Else
                        'a friendlier message to display to the user in this case
                        MessageBox.Show("Family cannot be found.")
                    End If

                    canEnableToolstripButtons = False
                End If

                If toFamilyNotFound.HasValue Then
                    If toFamilyNotFound.Value <> 0 Then
                        MessageBox.Show("Family " & toFamilyNotFound.Value.ToString & " cannot be found.")
                    Else
                        'a friendlier message to display to the user in this case
                        MessageBox.Show("Family cannot be found.")
                    End If

                    canEnableToolstripButtons = False
                End If

                ' Buttons are enabled only when both families were found and both are accessible.
                ' A single problem on either side disables Merge, Delete and Refresh together.
                EnableToolstripButtons(canEnableToolstripButtons)

                DisplayStatus("Ready")

                ClearSystemMessages()
            Finally
                UnLockMouse()
            End Try
        Else
            ' Reached when CheckAndSave returned False: the user cancelled, or the save was
            ' blocked or failed. The families already loaded stay in place.
            ClearSystemMessages()
        End If

    End Sub

#End Region

#Region " Merge Methods "
    ''' <summary>
    ''' A selected FROM participant means a participant-level merge; with none selected, the
    ''' whole-family merge runs. The mouse lock is released even if a merge step throws.
    ''' </summary>
    Public Sub Merge()
        Try
            LockMouse()
            If View.FromParticipant IsNot Nothing Then
                MergeParticipantData()
            Else
                MergeFamilyData()
            End If

        Finally
            UnLockMouse()
        End Try


    End Sub

    ''' <summary>
    ''' Returns the income families saved by MergeParticipantData. Any key other than TO or FROM
    ''' gives Nothing, and so does calling it before such a merge.
    ''' </summary>
    Function GetIncFam(ByVal familytype As String) As cIncomeFamily
        Dim income As cIncomeFamily = Nothing
        If familytype = "TO" Then
            income = _toIncome

        ElseIf familytype = "FROM" Then
            income = _fromIncome
        End If
        Return income
    End Function
    ''' <summary>
    ''' Queues a row move. Records with the same table name (compared ignoring case) and the same
    ''' target id share one change entry. For example, moving income determinations d1 and d2 into
    ''' income family F gives one IncomeDeterm entry with ChangeToId F and RecordId {d1, d2}. A
    ''' third determination moved into family G adds a second entry.
    ''' </summary>
    Private Sub CreateMergeData(ByVal tableName As String, ByVal changeToId As Guid, ByVal recordId As Guid)
        Dim changeFound As Boolean = False
        ' The loop stops at the first matching entry, so adding through this method keeps at most
        ' one entry per table and target.
        For Each thisChange In _mergeDataEntity.cMergeUtilityDataChangeList
            If thisChange.TableName.Equals(tableName, StringComparison.CurrentCultureIgnoreCase) Then
                If thisChange.ChangeToId.Equals(changeToId) Then
                    thisChange.RecordId.Add(recordId)
                    changeFound = True
                    Exit For
                End If
            End If
        Next

        If Not changeFound Then
            Dim thisChange = New cMergeUtilityDataChange
            thisChange.TableName = tableName
            thisChange.ChangeToId = changeToId
            thisChange.RecordId = New List(Of Guid) From {recordId}
            _mergeDataEntity.cMergeUtilityDataChangeList.Add(thisChange)
        End If

    End Sub

    ''' <summary>
    ''' Variant for a change that is a set clause rather than a plain re-parenting. Entries are
    ''' grouped by table and exact SetClause text, and ChangeToId stays Guid.Empty.
    ''' MergeParticipantData uses it to move an income family with a new description.
    ''' </summary>
    Private Sub CreateMergeData(ByVal tableName As String, ByVal setClause As String, ByVal recordId As Guid)
        Dim changeFound As Boolean = False
        For Each thisChange In _mergeDataEntity.cMergeUtilityDataChangeList
            ' TableName is compared ignoring case, but SetClause uses the default String.Equals,
            ' which is ordinal and case-sensitive.
            If thisChange.TableName.Equals(tableName, StringComparison.CurrentCultureIgnoreCase) AndAlso thisChange.SetClause.Equals(setClause) Then
                thisChange.RecordId.Add(recordId)
                changeFound = True
                Exit For
            End If
        Next

        If Not changeFound Then
            Dim thisChange = New cMergeUtilityDataChange
            thisChange.TableName = tableName
            thisChange.ChangeToId = Guid.Empty
            thisChange.SetClause = setClause
            thisChange.RecordId = New List(Of Guid) From {recordId}
            _mergeDataEntity.cMergeUtilityDataChangeList.Add(thisChange)
        End If

    End Sub


    ''' <summary>
    ''' moves a cSignatureImage object from the From Family to the To Family
    ''' </summary>
    ''' <param name="siId">ID of the Signature Image to be moved</param>
    ''' <remarks></remarks>
    Private Sub MoveSignatureImage(ByVal siId As Guid)
        ' Always clears the image's member id (wipeoutMemId is True). The three-argument overload
        ' is the one that can keep a member link.
        MoveSignatureImage(siId, True)
    End Sub

    ''' <summary>
    ''' Moves every signature image with this id, not only the first. The index advances only when
    ''' nothing was removed, because Remove shifts the following items down. FromFamily and ToFamily
    ''' are re-read on each pass, so both families must be loaded. Each move is queued under
    ''' SignatureImage with the TO family id as target.
    ''' </summary>
    Private Sub MoveSignatureImage(ByVal siId As Guid, ByVal wipeoutMemId As Boolean)
        Dim i As Integer = 0
        Do While i < FromFamily.cSignatureImageList.Count
            If FromFamily.cSignatureImageList(i).ID.Equals(siId) Then
                Dim signatureImage As cSignatureImage = FromFamily.cSignatureImageList(i)
                If wipeoutMemId Then
                    signatureImage.FMem_ID = Guid.Empty
                End If
                ' The image leaves the FROM list before it is re-parented, which keeps the loop
                ' index valid. The same object is then added to the TO family with BFam_ID
                ' changed, so the in-memory move matches the queued change.
                FromFamily.cSignatureImageList.Remove(signatureImage)
                CreateMergeData("SignatureImage", ToFamily.ID, signatureImage.ID)

                'add this signature image to the To Family
                signatureImage.BFam_ID = ToFamily.ID
                ToFamily.cSignatureImageList.Add(signatureImage)
            Else
                i += 1
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Used for certification signature images. The member link is carried over when it points at
    ''' fromMemberId: FMem_ID A, with from A and to B, becomes B. An image pointing at any other
    ''' member, or a call where either id is empty, ends with Guid.Empty.
    ''' </summary>
    Private Sub MoveSignatureImage(ByVal siId As Guid, ByVal fromMemberId As Guid, ByVal toMemberId As Guid)
        Dim i As Integer = 0
        Do While i < FromFamily.cSignatureImageList.Count
            If FromFamily.cSignatureImageList(i).ID.Equals(siId) Then
                Dim signatureImage As cSignatureImage = FromFamily.cSignatureImageList(i)
                'For Foster Children, we are merging by Family, so change the Foster Member ID to the To Family's Foster Member ID

                If Not fromMemberId.Equals(Guid.Empty) AndAlso Not toMemberId.Equals(Guid.Empty) Then
                    If signatureImage.FMem_ID.HasValue AndAlso signatureImage.FMem_ID.Value.Equals(fromMemberId) Then
                        signatureImage.FMem_ID = toMemberId
                    Else
                        signatureImage.FMem_ID = Guid.Empty
                    End If
                Else  'if all else fails, set the Signature Image's member id to the empty guid
                    signatureImage.FMem_ID = Guid.Empty
                End If

                FromFamily.cSignatureImageList.Remove(signatureImage)

                CreateMergeData("SignatureImage", ToFamily.ID, signatureImage.ID)

                'add this signature image to the To Family
                signatureImage.BFam_ID = ToFamily.ID
                ToFamily.cSignatureImageList.Add(signatureImage)
            Else
                i += 1
            End If
        Loop
    End Sub


    ''' <summary>
    ''' moves a cSerializedInventoryItemHistory object from the From Participant to the To Participant
    ''' </summary>
    ''' <param name="historyItemId">ID of the history item to move</param>
    ''' <param name="toParticipant">The person to move the item to</param>
    ''' <param name="fromParticipant">The person to move the item from</param>
    ''' <remarks></remarks>
    Private Sub MoveSerializedInventoryItemHistory(ByVal historyItemId As Guid, ByVal toParticipant As cParticipant, ByVal fromParticipant As cParticipant)
        ' Uses the same remove-then-advance loop as MoveSignatureImage. Every history item with
        ' this id leaves the FROM participant, is queued under SerializedInventoryItemHistory with
        ' the TO participant as target, and joins the TO participant.
        Dim i As Integer = 0
        Do While i < fromParticipant.cSerializedInventoryItemHistoryList.Count
            If fromParticipant.cSerializedInventoryItemHistoryList(i).ID.Equals(historyItemId) Then
                Dim siih As cSerializedInventoryItemHistory = fromParticipant.cSerializedInventoryItemHistoryList(i)

                fromParticipant.cSerializedInventoryItemHistoryList.Remove(siih)

                CreateMergeData("SerializedInventoryItemHistory", toParticipant.ID, siih.ID)

                'add this history item to the To Participant
                siih.Part_ID = toParticipant.ID
                toParticipant.cSerializedInventoryItemHistoryList.Add(siih)
            Else
                i += 1
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Moves each record the user selected on the FROM participant to the TO participant, but only
    ''' after ValidateParticipantMerge passes; otherwise nothing is touched. Most kinds follow one
    ''' pattern: clone the record, point its Part_ID or IncF_ID at the target, queue the change, add
    ''' the clone to the target list and remove the original from the source list. Linked rows such
    ''' as signature images, adjunct eligibilities, risk headers, FIs, EBT issuances and inventory
    ''' history move with their owner.
    ''' </summary>
    Private Sub MergeParticipantData()

        If ValidateParticipantMerge() Then
            Dim toParticipant As cParticipant = View.ToParticipant
            Dim fromParticipant As cParticipant = View.FromParticipant
            Dim toIncFam As cIncomeFamily = Nothing
            Dim fromIncFam As cIncomeFamily = Nothing

            For Each incomeDeterm In View.SelectedParticipantIncomeDeterms
                Dim thisIncomeDeterm As cIncomeDeterm = incomeDeterm.CloneMe()
                ' The target income family is looked up by the TO participant's full name in the
                ' TO family, so it must exist there. The clone is queued under the id it now
                ' points at.
                thisIncomeDeterm.IncF_ID = ToFamily.GetIncomeFamily(View.ToParticipant.FullNameFirstNameFirst).ID

                CreateMergeData("IncomeDeterm", thisIncomeDeterm.IncF_ID, thisIncomeDeterm.ID)

                ' A null or empty SI_ID means there is no signature image to move.
                If incomeDeterm.SI_ID.HasValue AndAlso Not incomeDeterm.SI_ID.Value.Equals(Guid.Empty) Then
                    MoveSignatureImage(incomeDeterm.SI_ID.Value)
                End If

                ' These are re-read on every pass. After the loop they hold the values from the
                ' last selected determination, and those are what _toIncome and _fromIncome
                ' receive.
                toIncFam = ToFamily.GetIncomeFamily(toParticipant.FullNameFirstNameFirst)
                fromIncFam = FromFamily.GetIncomeFamily(View.FromParticipant.FullNameFirstNameFirst)

                If toIncFam IsNot Nothing Then
                    toIncFam.cIncomeDetermList.Add(thisIncomeDeterm)
                End If

                If fromIncFam IsNot Nothing Then
                    fromIncFam.cIncomeDetermList.Remove(incomeDeterm)
                End If

                'Move Adjunct Eligibilities
                Dim counter = 0
                ' Moves the adjunct eligibilities tied to this determination. A removal shifts the
                ' list, so counter advances only when the item stays. Unlike most records here,
                ' these move as the same object, not as a clone.
                While counter <= View.FromParticipant.cAdjunctEligibilityList.Count - 1
                    Dim adjEligibility = View.FromParticipant.cAdjunctEligibilityList(counter)
                    If adjEligibility.IncD_ID.Equals(incomeDeterm.ID) Then
                        View.FromParticipant.cAdjunctEligibilityList.Remove(adjEligibility)
                        adjEligibility.Part_ID = View.ToParticipant.ID
                        View.ToParticipant.cAdjunctEligibilityList.Add(adjEligibility)
                        CreateMergeData("AdjunctEligibility", adjEligibility.Part_ID, adjEligibility.ID)
                    Else
                        counter += 1
                    End If
                End While
            Next

            ' Only a merge that moved income determinations replaces the saved income families;
            ' otherwise the values from an earlier merge are kept.
            If View.SelectedParticipantIncomeDeterms.Count > 0 Then
                'save these for later on
                _toIncome = toIncFam
                _fromIncome = fromIncFam
            End If


            ' Moves every EBT card of the FROM participant's income family, not only selected
            ' ones. Nothing moves unless both income families are found.
            If View.ParticipantEBTCardsAreChecked Then
                Dim fromIncomeFam As cIncomeFamily = FromFamily.GetIncomeFamily(View.FromParticipant.FullNameFirstNameFirst)
                Dim toincomeFamily As cIncomeFamily = ToFamily.GetIncomeFamily(toParticipant.FullNameFirstNameFirst)

                If fromIncomeFam IsNot Nothing AndAlso toincomeFamily IsNot Nothing Then
                    ' Cards are collected and removed only after the For Each, because removing
                    ' from cEBTCardList while enumerating it would break the enumeration.
                    Dim cardsToRemove As New ClientList(Of cEBTCard)
                    For Each card In fromIncomeFam.cEBTCardList
                        Dim thisCard As cEBTCard = card.CloneMe()
                        thisCard.IncF_ID = toincomeFamily.ID
                        CreateMergeData("EBTCard", toincomeFamily.ID, thisCard.ID)
                        toincomeFamily.cEBTCardList.Add(thisCard)
                        cardsToRemove.Add(card)
                    Next

                    For Each card In cardsToRemove
                        fromIncomeFam.cEBTCardList.Remove(card)
                    Next
                End If
            End If

            ' Violations, referrals, sanctions and identities each take their signature image
            ' along through MoveSignatureImage, which clears the image's member id.
            For Each violation In View.SelectedParticipantViolations
                Dim thisViolation As cParticipantViolation = violation.CloneMe()
                thisViolation.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantViolation", toParticipant.ID, thisViolation.ID)

                If violation.SI_ID.HasValue AndAlso Not violation.SI_ID.Value.Equals(Guid.Empty) Then
                    MoveSignatureImage(violation.SI_ID.Value)
                End If

                ' Only violations have OriginalValues cleared on the clone; no other record kind
                ' in this method does this.
                thisViolation.OriginalValues.Clear()
                toParticipant.cParticipantViolationList.Add(thisViolation)
                fromParticipant.cParticipantViolationList.Remove(violation)
            Next

            For Each referral In View.SelectedParticipantReferrals
                Dim thisReferral As cParticipantReferral = referral.CloneMe()
                thisReferral.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantReferral", toParticipant.ID, thisReferral.ID)

                If referral.SI_ID.HasValue AndAlso Not referral.SI_ID.Value.Equals(Guid.Empty) Then
                    MoveSignatureImage(referral.SI_ID.Value)
                End If

                toParticipant.cParticipantReferralList.Add(thisReferral)
                fromParticipant.cParticipantReferralList.Remove(referral)
            Next

            ' Applications carry their certifications. The risk headers, signature images and
            ' dates tied to those certifications are handled before the clone joins the TO list.
            For Each applic In View.SelectedParticipantApplications
                Dim thisApplication As cApplication = applic.CloneMe()
                thisApplication.Part_ID = toParticipant.ID
                CreateMergeData("Application", toParticipant.ID, thisApplication.ID)

                ' Risk headers are found through the original application's certifications and
                ' moved as clones. RemoveAt on a match keeps counter pointing at the next item. A
                ' header with an empty Cert_ID never moves.
                For Each cert In applic.cCertificationList
                    Dim counter As Integer = 0
                    Do While counter <= fromParticipant.cRiskHeaderList.Count - 1
                        If Not fromParticipant.cRiskHeaderList(counter).Cert_ID.Equals(Guid.Empty) AndAlso fromParticipant.cRiskHeaderList(counter).Cert_ID.Equals(cert.ID) Then
                            Dim riskHeader As cRiskHeader = fromParticipant.cRiskHeaderList(counter).CloneMe
                            riskHeader.Part_ID = toParticipant.ID
                            CreateMergeData("RiskHeader", toParticipant.ID, riskHeader.ID)
                            toParticipant.cRiskHeaderList.Add(riskHeader)
                            fromParticipant.cRiskHeaderList.RemoveAt(counter)
                        Else
                            counter += 1
                        End If
                    Loop
                Next


                ' Loops over the clone's certifications. A signature image keeps its member link
                ' only when it points at the FROM participant's family member, which is then
                ' swapped for the TO participant's member.
                For Each cert In thisApplication.cCertificationList
                    If cert.SI_ID.HasValue AndAlso Not cert.SI_ID.Value.Equals(Guid.Empty) Then
                        MoveSignatureImage(cert.SI_ID.Value, fromParticipant.FMem_ID, toParticipant.FMem_ID)
                    End If

                    'Fix Cert Term effective dates
                    FixEffectiveDates(cert.cCertificationTerminationList)
                Next

                'Fix Cert effective dates.  Certifications carry over
                FixEffectiveDates(thisApplication.cCertificationList)

                ' Once all selected applications are in place, the whole TO application list is
                ' sorted and its dates adjusted by FixEffectiveDates. Earlier TO applications can
                ' therefore get end dates as well.
                toParticipant.cApplicationList.Add(thisApplication)
                fromParticipant.cApplicationList.Remove(applic)
            Next

            'Fix Appication effective dates
            FixEffectiveDates(toParticipant.cApplicationList)

            For Each restriction In View.SelectedParticipantBenefitRestrictions
                Dim thisRestriction As cParticipantBenefitRestriction = restriction.CloneMe()
                thisRestriction.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantBenefitRestriction", toParticipant.ID, thisRestriction.ID)

                toParticipant.cParticipantBenefitRestrictionList.Add(thisRestriction)
                fromParticipant.cParticipantBenefitRestrictionList.Remove(restriction)
            Next

            For Each sanction In View.SelectedParticipantSanctions
                Dim thisSanction As cParticipantSanction = sanction.CloneMe()
                thisSanction.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantSanction", toParticipant.ID, thisSanction.ID)

                If sanction.SI_ID.HasValue AndAlso Not sanction.SI_ID.Value.Equals(Guid.Empty) Then
                    MoveSignatureImage(sanction.SI_ID.Value)
                End If

                toParticipant.cParticipantSanctionList.Add(thisSanction)
                fromParticipant.cParticipantSanctionList.Remove(sanction)
            Next


            ' Participant types and the lists that follow move without linked rows. ValidateSave
            ' later requires every participant still in the FROM family to keep at least one type
            ' and one application.
            For Each thisParticipantType In View.SelectedParticipantTypes
                Dim pType = thisParticipantType.CloneMe()
                pType.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantType", toParticipant.ID, pType.ID)

                toParticipant.cParticipantTypeList.Add(pType)

                fromParticipant.cParticipantTypeList.Remove(thisParticipantType)
            Next

            For Each pHearing In View.SelectedParticipantHearings
                Dim thispHearing As cParticipantHearing = pHearing.CloneMe()
                thispHearing.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantHearing", toParticipant.ID, thispHearing.ID)

                toParticipant.cParticipantHearingList.Add(thispHearing)
                fromParticipant.cParticipantHearingList.Remove(pHearing)
            Next


            For Each PartComment In View.SelectedParticipantComments

                Dim thisPartComment As cComment = PartComment.CloneMe()

                thisPartComment.Part_ID = toParticipant.ID
                CreateMergeData("Comment", toParticipant.ID, thisPartComment.ID)
                toParticipant.cCommentList.Add(thisPartComment)

                fromParticipant.cCommentList.Remove(PartComment)
            Next


            'For WaitingListTypes
            For Each wl In View.SelectedParticipantWaitlists

                Dim thisWaitlist As cParticipantWaitlist = wl.CloneMe()

                thisWaitlist.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantWaitlist", toParticipant.ID, thisWaitlist.ID)

                toParticipant.cParticipantWaitlistList.Add(thisWaitlist)
                fromParticipant.cParticipantWaitlistList.Remove(wl)
            Next

            For Each partIdentity In View.SelectedParticipantIdentities
                Dim thisId As cParticipantIdentity = partIdentity.CloneMe()
                thisId.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantIdentity", toParticipant.ID, thisId.ID)

                If partIdentity.SI_ID.HasValue AndAlso Not partIdentity.SI_ID.Value.Equals(Guid.Empty) Then
                    MoveSignatureImage(partIdentity.SI_ID.Value)
                End If

                toParticipant.cParticipantIdentityList.Add(thisId)
                fromParticipant.cParticipantIdentityList.Remove(partIdentity)


            Next


            For Each anthro In View.SelectedParticipantAnthros

                'Add this Anthro object to the TO person and Delete it from the From Person
                Dim thisAnthro As cAnthro = anthro.CloneMe
                thisAnthro.Part_ID = toParticipant.ID
                CreateMergeData("Anthro", toParticipant.ID, thisAnthro.ID)

                toParticipant.cAnthroList.Add(thisAnthro)
                fromParticipant.cAnthroList.Remove(anthro)

            Next


            For Each bloodwork In View.SelectedParticipantBloodworks
                Dim thisBloodwork As cBloodWork = bloodwork.CloneMe
                thisBloodwork.Part_ID = toParticipant.ID
                CreateMergeData("BloodWork", toParticipant.ID, thisBloodwork.ID)

                toParticipant.cBloodWorkList.Add(thisBloodwork)
                fromParticipant.cBloodWorkList.Remove(bloodwork)
            Next


            'For Participant Completed Nutritional Education
            For Each NtrEd In View.SelectedParticipantCompletedNutritionalEds

                Dim thisNtrEd As cCompletedNtrEd = NtrEd.CloneMe
                thisNtrEd.Part_ID = toParticipant.ID
                CreateMergeData("CompletedNtrEd", toParticipant.ID, thisNtrEd.ID)

                toParticipant.cCompletedNtrEdList.Add(thisNtrEd)
                fromParticipant.cCompletedNtrEdList.Remove(NtrEd)

            Next

            For Each carePlan In View.SelectedParticipantCarePlans

                Dim thisCarePlan As cParticipantCarePlan = carePlan.CloneMe
                thisCarePlan.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantCarePlan", toParticipant.ID, thisCarePlan.ID)

                toParticipant.cParticipantCarePlanList.Add(thisCarePlan)
                fromParticipant.cParticipantCarePlanList.Remove(carePlan)
            Next

            For Each pregnancy In View.SelectedParticipantPregnancies
                Dim newPreg As cPregnancy = pregnancy.CloneMe
                newPreg.Part_ID = toParticipant.ID
                CreateMergeData("Pregnancy", toParticipant.ID, newPreg.ID)

                ' Breast pumps are reached through the cloned pregnancy. Their signature image and
                ' their issued and disposition inventory-history rows move as well, the history
                ' rows to the TO participant.
                For Each breastPump In newPreg.cBreastPumpList
                    If breastPump.SI_ID.HasValue AndAlso Not breastPump.SI_ID.Value.Equals(Guid.Empty) Then
                        MoveSignatureImage(breastPump.SI_ID.Value)
                    End If

                    If breastPump.SIIHDisposition_ID.HasValue AndAlso Not breastPump.SIIHDisposition_ID.Value.Equals(Guid.Empty) Then
                        MoveSerializedInventoryItemHistory(breastPump.SIIHDisposition_ID.Value, toParticipant, fromParticipant)
                    End If

                    If breastPump.SIIHIssued_ID.HasValue AndAlso Not breastPump.SIIHIssued_ID.Value.Equals(Guid.Empty) Then
                        MoveSerializedInventoryItemHistory(breastPump.SIIHIssued_ID.Value, toParticipant, fromParticipant)
                    End If

                Next

                toParticipant.cPregnancyList.Add(newPreg)
                fromParticipant.cPregnancyList.Remove(pregnancy)
            Next

            For Each interviewInfant In View.SelectedParticipantInterviewInfants
                Dim newInterviewInfant As cInterviewInfant = interviewInfant.CloneMe
                newInterviewInfant.Part_ID = toParticipant.ID
                CreateMergeData("InterviewInfant", toParticipant.ID, newInterviewInfant.ID)

                toParticipant.cInterviewInfantList.Add(newInterviewInfant)
                fromParticipant.cInterviewInfantList.Remove(interviewInfant)
            Next

            For Each interviewChild In View.SelectedParticipantInterviewChilds
                Dim newInterviewChild As cInterviewChild = interviewChild.CloneMe
                newInterviewChild.Part_ID = toParticipant.ID
                CreateMergeData("InterviewChild", toParticipant.ID, newInterviewChild.ID)

                toParticipant.cInterviewChildList.Add(newInterviewChild)
                fromParticipant.cInterviewChildList.Remove(interviewChild)
            Next

            For Each interviewPregnant In View.SelectedParticipantInterviewPregnants
                Dim newInterviewPregnant As cInterviewPregnant = interviewPregnant.CloneMe
                newInterviewPregnant.Part_ID = toParticipant.ID
                CreateMergeData("InterviewPregnant", toParticipant.ID, newInterviewPregnant.ID)

                toParticipant.cInterviewPregnantList.Add(newInterviewPregnant)
                fromParticipant.cInterviewPregnantList.Remove(interviewPregnant)
            Next

            For Each interviewPPBF In View.SelectedParticipantInterviewPPBFs
                Dim newInterviewPPBF As cInterviewPPBF = interviewPPBF.CloneMe
                newInterviewPPBF.Part_ID = toParticipant.ID
                CreateMergeData("InterviewPPBF", toParticipant.ID, newInterviewPPBF.ID)

                toParticipant.cInterviewPPBFList.Add(newInterviewPPBF)
                fromParticipant.cInterviewPPBFList.Remove(interviewPPBF)
            Next

            For Each returnedFormula In View.SelectedParticipantReturnedFormula
                Dim newRF As cReturnedFormula = returnedFormula.CloneMe
                newRF.Part_ID = toParticipant.ID
                CreateMergeData("ReturnedFormula", toParticipant.ID, newRF.ID)

                toParticipant.cReturnedFormulaList.Add(newRF)
                fromParticipant.cReturnedFormulaList.Remove(returnedFormula)
            Next

            ' Each RX takes along the FIs and EBT issuances whose PRX_ID matches it; each is
            ' cloned, re-parented to the TO participant and queued. The FROM lists shrink only
            ' after each scan, for the same enumeration reason as the EBT cards.
            For Each rx In View.SelectedParticipantRxs
                Dim newRx As cParticipantRX = rx.CloneMe
                newRx.Part_ID = toParticipant.ID
                CreateMergeData("ParticipantRX", toParticipant.ID, newRx.ID)

                'Change the FI to the new RX
                Dim fisToRemove As New ClientList(Of cFI)

                ' FIs are scanned on View.FromParticipant and matched by PRX_ID against the
                ' original RX's id.
                For Each fi In View.FromParticipant.cFIList
                    If fi.PRX_ID = rx.ID Then
                        Dim newFI As cFI = fi.CloneMe()
                        newFI.Part_ID = toParticipant.ID
                        CreateMergeData("FI", toParticipant.ID, newFI.ID)
                        toParticipant.cFIList.Add(newFI)
                        fisToRemove.Add(fi)
                    End If
                Next

                For Each fi In fisToRemove
                    View.FromParticipant.cFIList.Remove(fi)
                Next

                'Change the EBTIssuance to the new RX
                Dim ebtIssuancesToRemove As New ClientList(Of cParticipantEBTIssuance)

                For Each ebti In fromParticipant.cParticipantEBTIssuanceList
                    If ebti.PRx_ID = rx.ID Then
                        Dim newEBTIssuance As cParticipantEBTIssuance = ebti.CloneMe()
                        newEBTIssuance.Part_ID = View.ToParticipant.ID
                        CreateMergeData("ParticipantEBTIssuance", toParticipant.ID, newEBTIssuance.ID)
                        toParticipant.cParticipantEBTIssuanceList.Add(newEBTIssuance)
                        ebtIssuancesToRemove.Add(ebti)
                    End If
                Next

                For Each Ebti In ebtIssuancesToRemove
                    View.FromParticipant.cParticipantEBTIssuanceList.Remove(Ebti)
                Next


                ' The RX itself moves only after its FIs and issuances, which were matched against
                ' the original rx.ID.
                toParticipant.cParticipantRXList.Add(newRx)
                fromParticipant.cParticipantRXList.Remove(rx)
            Next

            'Fix RX effective dates
            FixEffectiveDates(View.FromParticipant.cParticipantRXList)
            ' Both RX lists are re-sorted and adjusted, since each has gained or lost entries.
            FixEffectiveDates(View.ToParticipant.cParticipantRXList)

            For Each ckBook In View.SelectedParticipantFMCheckbooks
                Dim newCB As cFMCheckBook = ckBook.CloneMe()
                newCB.Part_ID = toParticipant.ID
                CreateMergeData("FMCheckBook", toParticipant.ID, newCB.ID)
                toParticipant.cFMCheckBookList.Add(newCB)
                fromParticipant.cFMCheckBookList.Remove(ckBook)
            Next

            Dim partScannedDoc As cParticipantScannedDocument
            For Each partScannedDoc In View.SelectedParticipantScannedDocument
                Dim newPartScannedDoc As cParticipantScannedDocument = partScannedDoc.CloneMe()
                newPartScannedDoc.Part_Id = toParticipant.ID
                CreateMergeData("ParticipantScannedDocument", toParticipant.ID, newPartScannedDoc.ID)
                toParticipant.cParticipantScannedDocumentList.Add(newPartScannedDoc)
                fromParticipant.cParticipantScannedDocumentList.Remove(partScannedDoc)
            Next

            'If there are no more Applications or Participant Types on the From Participant, Add the From Income Family to the To Family if it has not already been added
            If fromParticipant.cApplicationList.Count <= 0 OrElse fromParticipant.cParticipantTypeList.Count <= 0 Then
                ' Runs when the FROM participant has no applications or no participant types left.
                ' The FROM income family moves whole only under all of these conditions: the TO
                ' participant has no income family, the FROM one has an end date other than
                ' Date.MinValue, and it still holds at least one EBT card.
                Dim thisIncomeFamily As cIncomeFamily = FromFamily.GetAnyIncomeFamily(fromParticipant.FullNameFirstNameFirst)
                Dim toIncomeFamily As cIncomeFamily = ToFamily.GetAnyIncomeFamily(toParticipant.FullNameFirstNameFirst)

                If thisIncomeFamily IsNot Nothing AndAlso toIncomeFamily Is Nothing Then

                    If thisIncomeFamily.EndDt.HasValue AndAlso Not thisIncomeFamily.EndDt.Value.Date.Equals(Date.MinValue.Date) Then
                        'do not add if there are no EBT Cards
                        If thisIncomeFamily.cEBTCardList.Count > 0 Then
                            ' The move is queued with the set-clause overload, so BFam_ID and
                            ' Description change in one update keyed by the income family's id.
                            toIncomeFamily = thisIncomeFamily.CloneMe()
                            toIncomeFamily.BFam_ID = ToFamily.ID
                            Dim description As String = toParticipant.FullNameFirstNameFirst
                            ' The TO participant's name becomes the description, cut to 40
                            ' characters: a 45-character name keeps its first 40.
                            If description.Length > 40 Then
                                description = description.Substring(0, 40)
                            End If
                            ' Single quotes are doubled because the description is placed inside a
                            ' quoted literal in the set clause, so a name with one apostrophe ends
                            ' up with two.
                            description = description.Replace("'", "''")

                            CreateMergeData("IncomeFamily", "set bfam_id = '" & toIncomeFamily.BFam_ID.ToString() & "', Description = '" & description & "'", toIncomeFamily.ID)

                            ' Only the FROM family list changes here; the clone is not added to
                            ' any TO family list.
                            FromFamily.cIncomeFamilyList.Remove(thisIncomeFamily)


                            ' Moves all remaining adjunct eligibilities of the FROM participant. i
                            ' is never advanced, so the loop depends on each pass removing the
                            ' item at index 0 from the list it reads. It ends when that list is
                            ' empty.
                            Dim i As Integer = 0
                            While i <= View.FromParticipant.cAdjunctEligibilityList.Count - 1
                                Dim adjEligibility As cAdjunctEligibility = View.FromParticipant.cAdjunctEligibilityList(i)
                                Dim toAdjEligibility As cAdjunctEligibility = adjEligibility.CloneMe
                                toAdjEligibility.Part_ID = toParticipant.ID
                                CreateMergeData("AdjunctEligibility", toParticipant.ID, toAdjEligibility.ID)

                                toParticipant.cAdjunctEligibilityList.Add(toAdjEligibility)
                                fromParticipant.cAdjunctEligibilityList.Remove(adjEligibility)
                            End While


                        End If
                    End If
                End If

            End If


            If View.SelectedParticipantIncomeDeterms.Count > 0 Then
                'return the nodes to the Income Determinations so the donor Income Deterimnation can be chosen.
                View.BindData(False, True)
            Else
                View.BindData(False)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Family-level counterpart of MergeParticipantData. Once ValidateFamilyMerge passes, the
    ''' selected family records are cloned, pointed at the TO family's id or at its current endorser
    ''' income family, queued and moved. Afterwards, the address and clinic lists on both sides are
    ''' re-sorted and adjusted. The view is rebound only when the merge ran.
    ''' </summary>
    Private Sub MergeFamilyData()
        If ValidateFamilyMerge() Then
            ' With no FROM family, nothing moves and the view is not rebound.
            If Not FromFamily Is Nothing Then
                'Change all EBT cards in the current endorser income family to the targeted families current endorser income family
                If View.FamilyEBTCardsAreChecked Then
                    ' EBT cards move between the two current endorser income families, and only
                    ' when both exist. Collecting the cards first and removing them afterwards
                    ' avoids changing the list during enumeration.
                    Dim fromIncomeFam As cIncomeFamily = FromFamily.CurrentEndorserIncomeFamily
                    Dim toincomeFamily As cIncomeFamily = ToFamily.CurrentEndorserIncomeFamily

                    If fromIncomeFam IsNot Nothing AndAlso toincomeFamily IsNot Nothing Then
                        Dim cardsToRemove As New ClientList(Of cEBTCard)
                        For Each card In fromIncomeFam.cEBTCardList
                            Dim thisCard As cEBTCard = card.CloneMe()
                            thisCard.IncF_ID = toincomeFamily.ID
                            CreateMergeData("EBTCard", toincomeFamily.ID, thisCard.ID)
                            toincomeFamily.cEBTCardList.Add(thisCard)
                            cardsToRemove.Add(card)
                        Next

                        For Each card In cardsToRemove
                            fromIncomeFam.cEBTCardList.Remove(card)
                        Next
                    End If

                End If

                For Each incomeDeterm In View.SelectedFamilyIncomeDeterms
                    Dim thisIncomeDeterm As cIncomeDeterm = incomeDeterm.CloneMe()
                    ' Each determination is re-parented to the TO family's current endorser income
                    ' family, which must exist.
                    thisIncomeDeterm.IncF_ID = ToFamily.CurrentEndorserIncomeFamily.ID
                    CreateMergeData("IncomeDeterm", thisIncomeDeterm.IncF_ID, thisIncomeDeterm.ID)

                    If incomeDeterm.SI_ID.HasValue AndAlso Not incomeDeterm.SI_ID.Value.Equals(Guid.Empty) Then
                        MoveSignatureImage(incomeDeterm.SI_ID.Value)
                    End If
                    ' Adjunct eligibilities linked to the determination are deleted from every
                    ' participant of the FROM family, not moved. The index advances only when
                    ' nothing was removed.
                    For Each member In FromFamily.cFamilyMemberList
                        For Each Part In member.cParticipantList

                            Dim counter = 0
                            While counter < Part.cAdjunctEligibilityList.Count

                                Dim adjEligibility = Part.cAdjunctEligibilityList(counter)
                                If adjEligibility.IncD_ID.Equals(incomeDeterm.ID) Then
                                    Part.cAdjunctEligibilityList.Remove(adjEligibility)
                                Else
                                    counter += 1
                                End If

                            End While
                        Next
                    Next

                    ' The clone joins the TO family's current endorser income family, and the
                    ' original is removed from the FROM family's current endorser income family.
                    ToFamily.CurrentEndorserIncomeFamily.cIncomeDetermList.Add(thisIncomeDeterm)
                    FromFamily.CurrentEndorserIncomeFamily.cIncomeDetermList.Remove(incomeDeterm)
                Next


                'Move Residency History Object
                For Each focusResidency In View.SelectedResidency
                    ' Residencies take their signature image along; MoveSignatureImage re-parents
                    ' it to the TO family and clears its member id.
                    Dim newResidency As cResidency = focusResidency.CloneMe
                    newResidency.BFam_ID = ToFamily.ID
                    CreateMergeData("Residency", ToFamily.ID, newResidency.ID)

                    If focusResidency.SI_ID.HasValue AndAlso Not focusResidency.SI_ID.Value.Equals(Guid.Empty) Then
                        MoveSignatureImage(focusResidency.SI_ID.Value)
                    End If

                    ToFamily.cResidencyList.Add(newResidency)
                    FromFamily.cResidencyList.Remove(focusResidency)
                Next

                For Each focusAddress In View.SelectedFamilyAddresses
                    Dim newFocusAddress As cFamilyAddress = focusAddress.CloneMe
                    newFocusAddress.BFam_ID = ToFamily.ID
                    CreateMergeData("FamilyAddress", ToFamily.ID, newFocusAddress.ID)

                    ToFamily.cFamilyAddressList.Add(newFocusAddress)
                    FromFamily.cFamilyAddressList.Remove(focusAddress)
                Next

                'Fix Address effective dates
                FixEffectiveDates(FromFamily.cFamilyAddressList)
                ' Both address lists are sorted by EffectiveDt and given end dates and shifted
                ' starts by FixEffectiveDates, after all selected addresses have moved.
                FixEffectiveDates(ToFamily.cFamilyAddressList)

                'End Address change (for loop)
                For Each focusClinic In View.SelectedFamilyClinics

                    Dim newFocusClinic As cFamilyClinic = focusClinic.CloneMe
                    newFocusClinic.BFam_ID = ToFamily.ID
                    CreateMergeData("FamilyClinic", ToFamily.ID, newFocusClinic.ID)

                    ToFamily.cFamilyClinicList.Add(newFocusClinic)
                    FromFamily.cFamilyClinicList.Remove(focusClinic)

                Next

                'Fix Clinic effective dates
                FixEffectiveDates(FromFamily.cFamilyClinicList)
                FixEffectiveDates(ToFamily.cFamilyClinicList)


                'Move Motor Voter Record for family from Family #1 to Family #2
                For Each motorVoter In View.SelectedFamilyMotorVoters
                    Dim newMVR As cMotorVoter = motorVoter.CloneMe()
                    newMVR.BFam_ID = ToFamily.ID
                    CreateMergeData("MotorVoter", ToFamily.ID, newMVR.ID)
                    ToFamily.cMotorVoterList.Add(newMVR)
                    FromFamily.cMotorVoterList.Remove(motorVoter)
                Next

                For Each scannedDoc In View.SelectedFamilySacnnedDocuments
                    Dim newScannedDoc As cScannedDocument = scannedDoc.CloneMe
                    newScannedDoc.BFam_ID = ToFamily.ID
                    CreateMergeData("ScannedDocument", ToFamily.ID, newScannedDoc.ID)

                    ToFamily.cScannedDocumentList.Add(newScannedDoc)
                    FromFamily.cScannedDocumentList.Remove(scannedDoc)
                Next

                For Each carePlan In View.SelectedFamilyCarePlans
                    Dim newCarePlan As cFamilyCarePlan = carePlan.CloneMe
                    CreateMergeData("FamilyCarePlan", ToFamily.ID, newCarePlan.ID)
                    newCarePlan.BFam_ID = ToFamily.ID
                    ToFamily.cFamilyCarePlanList.Add(newCarePlan)
                    FromFamily.cFamilyCarePlanList.Remove(carePlan)
                Next

                For Each customerService In View.SelectedFamilyCustomerServices
                    Dim newCustSvc As cCustomerService = customerService.CloneMe
                    newCustSvc.BFam_ID = ToFamily.ID
                    CreateMergeData("CustomerService", ToFamily.ID, newCustSvc.ID)

                    ToFamily.cCustomerServiceList.Add(newCustSvc)
                    FromFamily.cCustomerServiceList.Remove(customerService)

                Next


                For Each referral In View.SelectedFamilyReferrals
                    Dim newReferral As cFamilyReferral = referral.CloneMe()
                    newReferral.BFam_ID = ToFamily.ID
                    CreateMergeData("FamilyReferral", ToFamily.ID, newReferral.ID)

                    If referral.SI_ID.HasValue AndAlso Not referral.SI_ID.Value.Equals(Guid.Empty) Then
                        MoveSignatureImage(referral.SI_ID.Value)
                    End If

                    ToFamily.cFamilyReferralList.Add(newReferral)
                    FromFamily.cFamilyReferralList.Remove(referral)
                Next

                ' Rebinds only when the merge ran. A failed validation leaves the view as it was,
                ' with the invalid nodes highlighted.
                View.BindData(False)

            End If

        End If
    End Sub

#End Region

#Region " Delete Methods "

    ''' <summary>
    ''' A selected FROM participant takes precedence: its family member is deleted. The whole FROM
    ''' family is deleted only when no participant is selected. Each path asks first, using message
    ''' 9040 with Participant or Family filled in.
    ''' </summary>
    Public Sub Delete()
        If View.FromParticipant IsNot Nothing Then
            If ConfirmDeletion("Participant") Then
                DeleteParticipant()
            End If
        ElseIf FromFamily IsNot Nothing Then
            If ConfirmDeletion("Family") Then
                DeleteFamily()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the whole family member that owns the FROM participant, so any other participants of
    ''' that member go with it. The member moves to cFamilyMemberDeletedList, which Save uses to
    ''' detect the deletion and to detach appointments and signature images.
    ''' </summary>
    Private Sub DeleteParticipant()
        If ValidateParticipantDelete() Then
            Dim fromFamilyMember As cFamilyMember = FromFamily.cFamilyMemberList.FirstOrDefault(Function(fm) fm.ID = View.FromParticipant.FMem_ID)
            If fromFamilyMember IsNot Nothing Then
                ' The member is only marked for deletion here; nothing reaches the service until
                ' Save.
                FromFamily.cFamilyMemberDeletedList.Add(fromFamilyMember)
                FromFamily.cFamilyMemberList.Remove(fromFamilyMember)
            End If
            View.BindData(False)
        End If
    End Sub

    Private Sub DeleteFamily()
        If ValidateFamilyDelete() Then
            ' The family is added to the deleted list before it is removed, because FromFamily
            ' returns Nothing as soon as the family list stops holding exactly one entry.
            _fromFamilyDataset.cBenefitFamilyDeletedList.Add(FromFamily)
            _fromFamilyDataset.cBenefitFamilyList.Remove(FromFamily)
            View.BindData(False)
        End If
    End Sub

#End Region

#Region " Validation Methods "
    ''' <summary>
    ''' Checks that both family ids are entered and differ. It adds error 9001 for each missing id,
    ''' with one combined message when both are missing, then publishes the messages.
    ''' </summary>
    Function ValidateRetrieval()
        Dim retVal As Boolean = True
        ClearSystemMessages()

        If Not View.FromFamilyID.HasValue AndAlso Not View.ToFamilyID.HasValue Then
            AddError(9001, "To Family ID and From Family ID")
            retVal = False
        Else
            If Not View.FromFamilyID.HasValue Then
                AddError(9001, "From Family ID")
                retVal = False
            ElseIf Not View.ToFamilyID.HasValue Then
                AddError(9001, "To Family ID")
                retVal = False
            ElseIf View.FromFamilyID.Value = View.ToFamilyID.Value Then
                ' Equal ids are rejected with error 9010, which names both fields.
                AddError(9010, "From Family ID", "To Family ID")
                retVal = False
            End If
        End If

        SendSystemMessages()

        Return retVal

    End Function

    ''' <summary>
    ''' Function that validates the merge to ensure that we can proceed with the merge process. 
    ''' </summary>
    ''' <returns>boolean, True if the merge is valid; otherwise false</returns>
    ''' <remarks></remarks>
    Public Function ValidateParticipantMerge() As Boolean

        ' Ids collects the nodes to highlight; View.HighlightInvalidNodes is called with it even
        ' when it is empty.
        Dim retVal As Boolean = True
        Dim Ids As New List(Of Guid)
        ClearSystemMessages()

        ' A participant merge needs a TO participant; without one, only error 80000 is reported.
        If View.ToParticipant Is Nothing Then
            AddError(80000)
            retVal = False
        Else
            Dim toPartAdult As Boolean
            Dim fromPartAdult As Boolean

            ' Select Case True runs the case when any listed value is True, so a participant
            ' counts as an adult when IsNotBreastfeeding, IsPregnant or IsBreastfeeding is set.
            Select Case True
                Case View.ToParticipant.IsNotBreastfeeding, View.ToParticipant.IsPregnant, View.ToParticipant.IsBreastfeeding
                    toPartAdult = True
            End Select
            Select Case True
                Case View.FromParticipant.IsNotBreastfeeding, View.FromParticipant.IsPregnant, View.FromParticipant.IsBreastfeeding
                    fromPartAdult = True
            End Select

            ' The two adult flags must agree. For example, a pregnant FROM participant with an
            ' infant TO participant fails here.
            If (toPartAdult AndAlso Not fromPartAdult) OrElse (Not toPartAdult AndAlso fromPartAdult) Then
                AddError(80002, "one Participant is an Adult and the other is a Non-Adult")
                retVal = False
            End If

            ' Among non-adults, only a child merged into an infant is rejected; an infant merged
            ' into a child passes this test.
            If Not toPartAdult AndAlso Not fromPartAdult Then
                If View.FromParticipant.IsChild AndAlso View.ToParticipant.IsInfant Then
                    AddError(80002, "From Participant is a Child and the other is a Infant")
                    retVal = False
                End If
            End If

            If (View.FromParticipant.IsFosterChild AndAlso Not View.ToParticipant.IsFosterChild) OrElse (Not View.FromParticipant.IsFosterChild AndAlso View.ToParticipant.IsFosterChild) Then
                AddError(80002, "both Participants are not Foster children")
                retVal = False
            End If


            ' A selected application whose ApplicationDt falls on the same day as any TO
            ' application is rejected once per matching pair. One application can therefore add
            ' several errors and repeated ids.
            For Each appl In View.SelectedParticipantApplications
                For Each toPartAppl In View.ToParticipant.cApplicationList
                    If appl.ApplicationDt.Date = toPartAppl.ApplicationDt.Date Then
                        AddError(80001, "Application")
                        Ids.Add(appl.ID)
                        retVal = False
                    End If
                Next
            Next


            For Each preg In View.SelectedParticipantPregnancies
                For Each toPartPreg In View.ToParticipant.cPregnancyList
                    If toPartPreg.EffectiveDt.Date = preg.EffectiveDt.Date Then
                        AddError(80001, "Pregnancy")
                        Ids.Add(preg.ID)
                        retVal = False
                    End If
                Next
            Next

            ' Compares each selected application's end date with the end date of the TO
            ' participant's latest application by ApplicationDt. The check fails only when both
            ' end dates are present and the selected one is later. With no TO applications,
            ' nothing is checked.
            For Each applic In View.SelectedParticipantApplications

                ' highestApp ends as the TO application with the latest ApplicationDt; when dates
                ' are equal, the first one found is kept.
                Dim highestApp As cApplication = Nothing
                If View.ToParticipant.cApplicationList IsNot Nothing Then
                    For Each tocApp As cApplication In View.ToParticipant.cApplicationList
                        If highestApp Is Nothing Then
                            highestApp = tocApp
                        ElseIf tocApp.ApplicationDt > highestApp.ApplicationDt Then
                            highestApp = tocApp
                        End If
                    Next

                    If highestApp IsNot Nothing Then
                        If applic.ApplicationEndDt.HasValue And highestApp.ApplicationEndDt.HasValue Then
                            If applic.ApplicationEndDt > highestApp.ApplicationEndDt Then
                                'the Participant's highestOne application End Date is after the active application's End Date on the To person. 
                                AddError(80004, "Application", "Participant")
                                Ids.Add(applic.ID)
                                retVal = False
                            End If
                        End If

                    End If

                End If

            Next

            ' A differing or half-missing birth date adds error 80003 but leaves retVal True, so
            ' it appears as a message without blocking the merge.
            If (View.ToParticipant.BirthDtDate.HasValue AndAlso Not View.FromParticipant.BirthDtDate.HasValue) OrElse (Not View.ToParticipant.BirthDtDate.HasValue AndAlso View.FromParticipant.BirthDtDate.HasValue) Then
                AddError(80003)
            ElseIf View.ToParticipant.BirthDtDate.HasValue Then
                If View.FromParticipant.BirthDtDate.HasValue Then
                    If View.ToParticipant.BirthDtDate.Value.Date <> View.FromParticipant.BirthDtDate.Value.Date Then
                        AddError(80003)
                    End If
                End If
            End If

            ' With EBT cards checked, the merge is rejected in two cases. One is when both income
            ' families hold an active card (80006). The other is when the FROM family has an
            ' active card and any card with unsent benefits or transactions (80012). The view's
            ' EBT pseudo id is highlighted for either.
            If View.ParticipantEBTCardsAreChecked Then
                Dim fromIncomeFamily As cIncomeFamily = FromFamily.GetIncomeFamily(View.FromParticipant.FullNameFirstNameFirst)

                If ActiveEBTCardExists(fromIncomeFamily) AndAlso ActiveEBTCardExists(ToFamily.GetIncomeFamily(View.ToParticipant.FullNameFirstNameFirst)) Then
                    AddError(80006)
                    retVal = False
                    Ids.Add(View.FromParticiapntEBTCardPseudoID)
                End If

                If ActiveEBTCardExists(fromIncomeFamily) AndAlso EBTCardHasUnsentBenefitsOrTransactions(fromIncomeFamily) Then
                    AddError(80012)
                    retVal = False
                    Ids.Add(View.FromParticiapntEBTCardPseudoID)
                End If

            End If

        End If

        ' Highlighting and publishing happen on every path, so the board shows the result of this
        ' validation alone.
        View.HighlightInvalidNodes(Ids)
        SendSystemMessages()

        Return retVal

    End Function

    ''' <summary>
    ''' Function that validates the merge to ensure that we can proceed with the merge process. 
    ''' </summary>
    ''' <returns>boolean, True if the merge is valid; otherwise false</returns>
    ''' <remarks></remarks>
    Public Function ValidateFamilyMerge() As Boolean

        Dim retVal As Boolean = True
        Dim Ids As New List(Of Guid)
        ClearSystemMessages()

        ' A family merge is refused while a TO participant is selected, with error 80000.
        If View.ToParticipant IsNot Nothing Then
            AddError(80000)
            retVal = False
        Else

            ' Same-day checks: a selected address or clinic whose EffectiveDt falls on the same
            ' day as one already in the TO family is rejected and highlighted.
            For Each focusAddress In View.SelectedFamilyAddresses

                For Each toFocusAddress In ToFamily.cFamilyAddressList
                    If toFocusAddress.EffectiveDt.Date = focusAddress.EffectiveDt.Date Then
                        AddError(80001, "Address")
                        Ids.Add(focusAddress.ID)
                        retVal = False
                    End If
                Next


            Next

            'Checking for Overlapping Effective Dates and Record History
            For Each focusClinic In View.SelectedFamilyClinics
                For Each toFocusClinic In ToFamily.cFamilyClinicList
                    If toFocusClinic.EffectiveDt.Date = focusClinic.EffectiveDt.Date Then
                        AddError(80001, "Clinic")
                        Ids.Add(focusClinic.ID)
                        retVal = False
                    End If
                Next
            Next


            ' The end-date and EBT checks below are skipped when there is no TO family.
            If Not ToFamily Is Nothing Then
                'Need to check that The From Family End Dates do not go outside the To Family's current ones
                If Not ToFamily.CurrentPhysicalAddress Is Nothing OrElse Not ToFamily.CurrentMailingAddress Is Nothing Then

                    ' Selected addresses are compared by type code: M against the TO family's
                    ' current mailing address, and P against its current physical address. Each
                    ' fails only when both end dates are present and the selected one is later.
                    ' Other codes are not checked.
                    For Each focusAddress In View.SelectedFamilyAddresses
                        If Not String.IsNullOrEmpty(focusAddress.AddressTypeCd) Then
                            If focusAddress.AddressTypeCd.Trim.ToUpper = "M" AndAlso Not ToFamily.CurrentMailingAddress Is Nothing Then
                                If focusAddress.EndDt.HasValue Then
                                    If ToFamily.CurrentMailingAddress.EndDt.HasValue Then
                                        If focusAddress.EndDt.Value > ToFamily.CurrentMailingAddress.EndDt.Value Then
                                            AddError(80004, "Address", "Family")
                                            Ids.Add(focusAddress.ID)
                                            retVal = False
                                        End If
                                    End If
                                End If
                            End If

                            If focusAddress.AddressTypeCd.Trim.ToUpper = "P" AndAlso Not ToFamily.CurrentPhysicalAddress Is Nothing Then
                                If focusAddress.EndDt.HasValue Then
                                    If ToFamily.CurrentPhysicalAddress.EndDt.HasValue Then
                                        If focusAddress.EndDt.Value > ToFamily.CurrentPhysicalAddress.EndDt.Value Then
                                            AddError(80004, "Address", "Family")
                                            Ids.Add(focusAddress.ID)
                                            retVal = False
                                        End If
                                    End If
                                End If

                            End If
                        End If
                    Next
                End If

                ' Clinics follow the same end-date rule, compared with the TO family's current
                ' clinic.
                If Not ToFamily.CurrentFamilyClinic Is Nothing Then

                    For Each focusClinic In View.SelectedFamilyClinics
                        If focusClinic.EndDt.HasValue Then
                            If ToFamily.CurrentFamilyClinic.EndDt.HasValue Then
                                If focusClinic.EndDt.Value > ToFamily.CurrentFamilyClinic.EndDt.Value Then
                                    AddError(80004, "Clinic", "Family")
                                    Ids.Add(focusClinic.ID)
                                    retVal = False
                                End If
                            End If
                        End If
                    Next

                End If

                ' EBT checks use the current endorser income families. Error 80010 is raised when
                ' both hold an active card. Error 80012 is raised when the FROM one has an active
                ' card and any card with unsent benefits or transactions.
                If View.FamilyEBTCardsAreChecked Then
                    If ActiveEBTCardExists(ToFamily.CurrentEndorserIncomeFamily) AndAlso ActiveEBTCardExists(FromFamily.CurrentEndorserIncomeFamily) Then
                        AddError(80010)
                        retVal = False
                        Ids.Add(View.FromFamilyEBTCardPseudoID)

                    End If

                    If ActiveEBTCardExists(FromFamily.CurrentEndorserIncomeFamily) AndAlso EBTCardHasUnsentBenefitsOrTransactions(FromFamily.CurrentEndorserIncomeFamily) Then
                        AddError(80012)
                        retVal = False
                        Ids.Add(View.FromFamilyEBTCardPseudoID)
                    End If

                End If
            End If
        End If
        View.HighlightInvalidNodes(Ids)
        SendSystemMessages()

        Return retVal
    End Function

    ''' <summary>
    ''' Function that validates the participant to ensure that we can proceed with the delete process. 
    ''' </summary>
    ''' <returns>boolean, True if the deletion is valid; otherwise false</returns>
    ''' <remarks></remarks>
    Public Function ValidateParticipantDelete() As Boolean
        Dim retVal As Boolean = True
        ClearSystemMessages()

        ' Critical data is decided by ParticipantHasCriticalData: FIs, FM checkbooks or EBT cards.
        If ParticipantHasCriticalData(View.FromParticipant) Then
            AddError(80005, "Participant")
            retVal = False
        End If

        Dim fromFamilyMember As cFamilyMember = FromFamily.cFamilyMemberList.FirstOrDefault(Function(fm) fm.ID = View.FromParticipant.FMem_ID)

        ' A parent or guardian may be deleted only when no other member of the family has
        ' participants. For example, a guardian whose child is still a participant gives error
        ' 80011 with the member's name and the endorser label.
        If fromFamilyMember IsNot Nothing AndAlso fromFamilyMember.ParentGuardianIn Then
            'determine if person is the ONLY participant in the family
            If FromFamily.cFamilyMemberList.Exists(Function(fm) fm.ID <> View.FromParticipant.FMem_ID AndAlso fm.cParticipantList.Count > 0) Then
                AddError(80011, fromFamilyMember.FullNameFirstNameFirst, EndorserType)
                retVal = False
            End If
        End If

        SendSystemMessages()

        Return retVal
    End Function


    ''' <summary>
    ''' Function that validates the family to ensure that we can proceed with the delete process. 
    ''' </summary>
    ''' <returns>boolean, True if the deletion is valid; otherwise false</returns>
    ''' <remarks></remarks>
    Public Function ValidateFamilyDelete() As Boolean
        Dim retVal As Boolean = True
        Dim hasParticipantWithCriticalData As Boolean
        ClearSystemMessages()

        ' One participant with critical data, or any EBT card in the current endorser income
        ' family, blocks the family delete with a single 80005 error.
        For Each participant In FromFamily.AllParticipants
            If ParticipantHasCriticalData(participant) Then
                hasParticipantWithCriticalData = True
                Exit For
            End If
        Next

        If FromFamily.CurrentEndorserIncomeFamily IsNot Nothing Then
            If FromFamily.CurrentEndorserIncomeFamily.cEBTCardList.Count > 0 Then
                hasParticipantWithCriticalData = True
            End If
        End If

        If hasParticipantWithCriticalData Then
            AddError(80005, "Family")
            retVal = False
        End If

        SendSystemMessages()

        Return retVal
    End Function

    ''' <summary>
    ''' Checks the FROM family as it will be saved. Every remaining participant needs at least one
    ''' application and one participant type (80007, once per participant and missing kind). A
    ''' family with no participants may not keep a current endorser income family (80008). The
    ''' family must keep at least one member (80009). A deleted or missing FROM family passes.
    ''' </summary>
    Public Function ValidateSave() As Boolean
        Dim returnVal As Boolean = True
        ClearSystemMessages()
        If FromFamily IsNot Nothing Then

            For Each member In FromFamily.cFamilyMemberList
                For Each participant In member.cParticipantList
                    If participant.cApplicationList.Count <= 0 Then
                        AddError(80007, participant.FullNameFirstNameFirst, "Application")
                        returnVal = False
                    End If
                    If participant.cParticipantTypeList.Count <= 0 Then
                        AddError(80007, participant.FullNameFirstNameFirst, "Participant Type")
                        returnVal = False
                    End If
                Next
            Next

            If FromFamily.AllParticipants.Count <= 0 AndAlso FromFamily.CurrentEndorserIncomeFamily IsNot Nothing Then
                AddError(80008)
                returnVal = False
            End If

            If FromFamily.cFamilyMemberList.Count <= 0 Then
                AddError(80009)
                returnVal = False
            End If

        End If

        SendSystemMessages()

        Return returnVal

    End Function

#Region "Helper Validation/Information Methods"

    ''' <summary>
    ''' True when any card in the income family reports IsAnActiveCard; Nothing gives False.
    ''' </summary>
    Private Function ActiveEBTCardExists(incomeFamily As cIncomeFamily) As Boolean
        Dim returnVal As Boolean

        If incomeFamily IsNot Nothing Then
            For Each card In incomeFamily.cEBTCardList
                If card.IsAnActiveCard Then
                    returnVal = True
                    Exit For
                End If
            Next
        End If
        Return returnVal
    End Function

    ''' <summary>
    ''' True when any card has unsent benefits or unsent transactions, whether or not that card is
    ''' active; Nothing gives False.
    ''' </summary>
    Private Function EBTCardHasUnsentBenefitsOrTransactions(incomeFamily As cIncomeFamily) As Boolean
        Dim returnVal As Boolean

        If incomeFamily IsNot Nothing Then
            For Each card In incomeFamily.cEBTCardList
                If card.HasUnsentBenefits OrElse card.HasUnsentTransactions Then
                    returnVal = True
                    Exit For
                End If
            Next

        End If
        Return returnVal
    End Function

    ''' <summary>
    ''' Looks up one card by id and returns its IsAnActiveCard; a missing income family or card
    ''' gives False.
    ''' </summary>
    Private Function IsAnActiveCard(incomefamily As cIncomeFamily, Id As Guid) As Boolean
        Dim retVal As Boolean = False
        If incomefamily IsNot Nothing Then
            Dim fromCard As cEBTCard = incomefamily.cEBTCardList.FirstOrDefault(Function(card) card.ID.Equals(Id))
            If fromCard IsNot Nothing Then
                retVal = fromCard.IsAnActiveCard
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Applies the same birth date comparison as ValidateParticipantMerge, but only adds to the
    ''' existing messages and publishes them. It does not clear the list first, so repeated calls
    ''' can repeat 80003.
    ''' </summary>
    Public Sub DisplayBirthDtWarning()
        If View.ToParticipant IsNot Nothing AndAlso View.FromParticipant IsNot Nothing Then
            If (View.ToParticipant.BirthDtDate.HasValue AndAlso Not View.FromParticipant.BirthDtDate.HasValue) OrElse (Not View.ToParticipant.BirthDtDate.HasValue AndAlso View.FromParticipant.BirthDtDate.HasValue) Then
                AddError(80003)
            ElseIf View.ToParticipant.BirthDtDate.HasValue Then
                If View.FromParticipant.BirthDtDate.HasValue Then
                    If View.ToParticipant.BirthDtDate.Value.Date <> View.FromParticipant.BirthDtDate.Value.Date Then
                        AddError(80003)
                    End If
                End If
            End If

            SendSystemMessages()
        End If
    End Sub

    ''' <summary>
    ''' Passes Nothing as the argument array, so the stored message text is used without formatting.
    ''' </summary>
    Private Sub AddError(ByVal publicErrorCd As Integer)
        AddError(publicErrorCd, Nothing)
    End Sub

    ''' <summary>
    ''' Fetches the message for the code and, when arguments are given, fills them into
    ''' PublicErrorDc as {0}, {1} and so on. For example, AddError(80004, "Clinic", "Family") fills
    ''' two placeholders. The text is overwritten on the object the service returns.
    ''' </summary>
    Private Sub AddError(ByVal publicErrorCd As Integer, ByVal ParamArray args() As String)
        Dim errorMsg As cErrorMessage = _errorService.GetErrorMessage(publicErrorCd)
        If args IsNot Nothing Then
            errorMsg.PublicErrorDc = String.Format(errorMsg.PublicErrorDc, args)
        End If
        _errorMessages.Add(errorMsg)
    End Sub

    ''' <summary>
    ''' Counts FIs and FM checkbooks on the participant, and EBT cards in the income family found by
    ''' the participant's full name. That income family is always looked up in the FROM family.
    ''' </summary>
    Private Function ParticipantHasCriticalData(ByVal participant As cParticipant) As Boolean
        Dim hasCriticalData As Boolean
        If participant.cFIList.Count > 0 OrElse participant.cFMCheckBookList.Count > 0 Then
            hasCriticalData = True
        End If
        If FromFamily.GetAnyIncomeFamily(participant.FullNameFirstNameFirst) IsNot Nothing Then
            If FromFamily.GetAnyIncomeFamily(participant.FullNameFirstNameFirst).cEBTCardList.Count > 0 Then
                hasCriticalData = True
            End If
        End If
        Return hasCriticalData
    End Function


#End Region
#End Region

#Region " View Methods "

    ''' <summary>
    ''' All three buttons share one enabled state.
    ''' </summary>
    Private Sub EnableToolstripButtons(ByVal enabled As Boolean)
        _mergeButton.Enabled = enabled
        _deleteButton.Enabled = enabled
        _refreshButton.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Re-reads the ids from the last Retrieve. Like Retrieve, it first runs CheckAndSave, so the
    ''' user is asked about unsaved changes.
    ''' </summary>
    Public Sub Refresh()
        Retrieve(_lastReadFromFFFamilyID, _lastReadToFFFamilyID)
    End Sub

    ''' <summary>
    ''' Reads a family by family id with the EBT and farmers market flags, translates the result
    ''' into client entities and prepares its participants. The caller must have registered the
    ''' benefit family translators first.
    ''' </summary>
    Private Function GetBenefitFamily(ByVal FFFamilyID As Integer) As cBenefitFamilyDatasetEntity
        Dim benefitFamilyDataset As cBenefitFamilyDatasetEntity

        'Call the proxy service to pull the data from the webservice
        Dim ds As BenefitFamilyDatasetEntity = _service.GetBenefitFamilyByFFFamilyId(FFFamilyID, _isEBT, True, _isFarmersMarket)

        'Translate the Dataset to the cBenefitFamilyDatasetEntity object
        benefitFamilyDataset = _translator.Translate(Of cBenefitFamilyDatasetEntity)(ds)

        'Post process the data, like setting the participant properties so that they can be used without the dataset being bound:
        InitializeFamilyData(benefitFamilyDataset)

        Return benefitFamilyDataset

    End Function

    Private Sub InitializeFamilyData(ByVal benefitFamilyDataset As cBenefitFamilyDatasetEntity)
        ' Only a dataset holding exactly one family is prepared; any other dataset is returned
        ' untouched, and callers treat it as not found.
        If benefitFamilyDataset IsNot Nothing AndAlso benefitFamilyDataset.cBenefitFamilyList.Count = 1 Then
            Dim foodRuleService As FoodRuleController.Interface.Services.IFoodRuleService = WorkItem.Services.Get(Of FoodRuleController.Interface.Services.IFoodRuleService)(True)
            Dim foodCategories As ClientList(Of FoodRuleController.Interface.BusinessEntities.cFoodCategoryReadOnly) = foodRuleService.GetFoodCategories(False, False)

            ' Each participant receives back-references and shared data from its family, so it can
            ' work without the dataset: its family member, the interpreter flag, appointment
            ' history, the food rule service and the current clinic id. Growth charts, interview
            ' questions and the RX food package are built next. The food categories are read once
            ' for all participants.
            For Each familyMember In benefitFamilyDataset.cBenefitFamilyList(0).cFamilyMemberList
                For Each participant In familyMember.cParticipantList
                    With participant
                        .FamilyMember = familyMember
                        .IsInterpreterNeeded = benefitFamilyDataset.cBenefitFamilyList(0).NeedInterpreterIn
                        .AppointmentHistory = benefitFamilyDataset.cBenefitFamilyList(0).cAppointmentHistoryReadOnlyList
                        .FoodRuleService = foodRuleService

                        If benefitFamilyDataset.cBenefitFamilyList(0).CurrentFamilyClinic IsNot Nothing Then
                            .FamilyClinicId = benefitFamilyDataset.cBenefitFamilyList(0).CurrentFamilyClinic.ID
                        End If

                        For Each focusAnthro In .SortedAnthroList
                            .CreateGrowthChartObjects(_growthDataService, focusAnthro)
                        Next

                        .CreateInterviewQuestions()

                        .CreateRxFoodPackage(benefitFamilyDataset.cFIFoodItemList, foodCategories)

                        'set the participant for each breast pump in case we create an RX
                        For Each Pregnancy In .cPregnancyList
                            For Each bp In Pregnancy.cBreastPumpList
                                bp.Participant = participant
                            Next
                        Next
                    End With
                Next
            Next
        End If

    End Sub

#End Region

#Region " Security Methods "

    ''' <summary>
    ''' Nothing counts as accessible, so a missing family is reported only as not found. Otherwise
    ''' the user needs CanAccess on the family's local agency and clinic. A family with an
    ''' investigator code also needs the investigator permission level. Any path that does not
    ''' return True ends the function and yields False, the default Boolean.
    ''' </summary>
    Public Function UserCanAccessFamily(family As cBenefitFamily) As Boolean
        If family IsNot Nothing Then
            Dim securityService = WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
            Dim unitAccess = securityService.GetUnitPermission("CS", "IN Family", family.LocalAgencyId, family.ClinicId)
            If unitAccess IsNot Nothing AndAlso unitAccess.CanAccess Then
                'determine if user can access critical data
                If Not String.IsNullOrEmpty(family.InvestigatorCd) Then
                    Dim invCode As Level
                    invCode = securityService.GetExecutePermissionLevel("CS", "IN - Family Investigator")

                    ' With an investigator code, Local permission admits only a code equal to LCL
                    ' after trimming and upper-casing. Statewide admits any code, and any other
                    ' level denies access.
                    Select Case invCode
                        Case Level.Local
                            If family.InvestigatorCd.Trim.ToUpper = "LCL" Then
                                Return True
                            End If
                        Case Level.Statewide
                            Return True
                    End Select
                Else
                    Return True
                End If


            End If
        Else
            Return True
        End If
    End Function

#End Region

#Region " Util Methods "

    ''' <summary>
    ''' Clear system messages from the MessageBoard
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ClearSystemMessages()
        ' Publishes the now-empty list, so the message board is cleared.
        _errorMessages.Clear()
        RaiseEvent SendMessages(Me, New EventArgs(Of ClientList(Of cErrorMessage))(_errorMessages))
    End Sub


    ''' <summary>
    ''' Publishes the same list object each time; subscribers see every message added since the last
    ''' clear.
    ''' </summary>
    Private Sub SendSystemMessages()
        RaiseEvent SendMessages(Me, New EventArgs(Of ClientList(Of cErrorMessage))(_errorMessages))
    End Sub

    ''' <summary>
    ''' Save and/or Cancel any existing edits
    ''' </summary>
    ''' <returns>If it returns False let's do nothing; 
    ''' otherwise let's proceed as the user wants to</returns>
    ''' <remarks></remarks>
    Private Function CheckAndSave() As Boolean
        ' Asks about pending work when merge changes are queued or either dataset reports
        ' CheckIfSaveNeeded. Returns True when the caller may continue, which Retrieve, Refresh
        ' and closing all depend on.
        Dim retVal As Boolean = True
        Dim answer As DialogResult
        Dim validationErrors As New TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of cErrorMessage)

        If _mergeDataEntity.cMergeUtilityDataChangeList.Count > 0 OrElse (Not _toFamilyDataset Is Nothing AndAlso _toFamilyDataset.CheckIfSaveNeeded) OrElse (Not _fromFamilyDataset Is Nothing AndAlso _fromFamilyDataset.CheckIfSaveNeeded) Then
            answer = MessageBox.Show(WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9041).PublicErrorDc, "Save Confirmation", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

            ' Critical messages are those left in _errorMessages by earlier validations. If any
            ' are present, Yes shows them and returns False without saving.
            For Each focusMessage In _errorMessages
                If focusMessage.MessageBoxType.HasValue Then
                    If focusMessage.MessageBoxType.Value = MsgBoxStyle.Critical Then
                        validationErrors.Add(focusMessage)
                    End If
                End If
            Next

            Select Case answer
                Case DialogResult.Yes
                    If validationErrors.Count > 0 Then
                        PopupValidationErrors()
                        retVal = False
                    Else
                        retVal = Save()
                    End If
                ' No lets the caller proceed without saving; the queued merge changes stay in
                ' _mergeDataEntity.
                Case DialogResult.No
                    retVal = True
                Case DialogResult.Cancel
                    retVal = False
            End Select
        Else
            retVal = True
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Saves in steps after a second confirmation. Queued merge changes go to
    ''' MergeBenefitFamilyData. Deletions of the FROM family or its members then go to
    ''' SaveBenefitFamily. Finally both families are reread, so the view shows stored data.
    ''' Answering No returns True without saving.
    ''' </summary>
    Protected Overrides Function Save() As Boolean
        Dim retVal As Boolean = True

        If MessageBox.Show("Are you sure you want to Save these changes?", "Save Confirmation", MessageBoxButtons.YesNo) = DialogResult.Yes Then
            retVal = ValidateSave()
            ' Any message in _errorMessages, critical or not, stops the save here with False.
            If _errorMessages.Count > 0 Then
                PopupValidationErrors()
                Return False
            End If


            Try
                LockMouse()

                DisplayStatus("Saving Data ...")

                ' Merge utility translators are registered only when changes exist. The list is
                ' cleared after the service call, so the same changes are not sent twice.
                If _mergeDataEntity.cMergeUtilityDataChangeList.Count > 0 Then
                    Dim mergeUtilityEntityTranslater As New EntityTranslators.MergeUtilityEntityTranslator
                    _translator.RegisterEntityTranslator(mergeUtilityEntityTranslater)

                    Dim mergeUtiltityDataChangeTranslator As New EntityTranslators.MergeUtiltityDataChangeTranslator
                    _translator.RegisterEntityTranslator(mergeUtiltityDataChangeTranslator)

                    Dim mergeEntity As MergeUtilityEntity = _translator.Translate(Of TALMEBEX.Services.SystemAdministration.BusinessObjects.MergeUtilityEntity)(_mergeDataEntity)
                    Dim systemAdminService As SystemAdminCSProxyService.ISystemAdminClinicService = WorkItem.Services.Get(Of SystemAdminCSProxyService.ISystemAdminClinicService)(True)
                    mergeEntity = systemAdminService.MergeBenefitFamilyData(mergeEntity)
                    _mergeDataEntity.cMergeUtilityDataChangeList.Clear()
                End If

                'list of recently read families that need to be removed from the recent family list
                Dim recentFamiliesToRemove As New ClientList(Of Custom.RecentlyReadFamily)
                Dim rfCriteria As New Hashtable

                Dim clinicDataModuleService As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)(True)
                ' The benefit family translators stay registered through the save and the rereads
                ' below, and are removed near the end.
                Dim translatorsList As List(Of IEntityTranslator) = clinicDataModuleService.RegisterBenefitFamilyEntityTranslators()

                Dim fromFamilyDeleted As Boolean = False

                If _fromFamilyDataset IsNot Nothing Then

                    ' A non-empty deleted list means DeleteFamily deleted the whole FROM family.
                    If _fromFamilyDataset.cBenefitFamilyDeletedList.Count > 0 Then
                        fromFamilyDeleted = True
                        ' A deferred query over appointments with type code 1; it is evaluated
                        ' again each time the loops below enumerate it.
                        Dim focusAppts = From thisAppt In _fromFamilyDataset.cAppointmentList
                                         Where thisAppt.AppointmentTypeCd.EqualsMe("1")

                        Dim deletedFamily As cBenefitFamily = _fromFamilyDataset.cBenefitFamilyDeletedList(0)

                        'loop through the deleted family members and remove their participants from the Family's Appointment
                        For Each deletedMember In deletedFamily.cFamilyMemberDeletedList
                            ' Only the first participant of each deleted member is taken out of
                            ' the appointments' participant lists. Matches move to
                            ' cAppointmentParticipantDeletedList, and the index advances only when
                            ' nothing was removed.
                            Dim deletedParticipant As cParticipant = deletedMember.cParticipantList(0)
                            For Each appt In focusAppts
                                Dim counter As Integer = 0
                                Do While counter < appt.cAppointmentParticipantList.Count
                                    If appt.cAppointmentParticipantList(counter).Part_ID.Equals(deletedParticipant.ID) Then
                                        appt.cAppointmentParticipantDeletedList.Add(appt.cAppointmentParticipantList(counter))
                                        appt.cAppointmentParticipantList.RemoveAt(counter)
                                    Else
                                        counter += 1
                                    End If
                                Loop
                            Next
                        Next


                        'Remove "Participant" Appointments from the From Family's cAppointmentList and put the "Participant" Appointment in the Delete List
                        Dim focusFamilyAppts = From thisAppt In _fromFamilyDataset.cAppointmentList
                                               Where thisAppt.AppointmentTypeCd.EqualsMe("0")

                        ' AddRange copies the query results before any removal, so
                        ' cAppointmentList does not change while the deferred query is enumerating
                        ' it. The removal loop then walks the deleted list instead.
                        If focusFamilyAppts.Count > 0 Then
                            _fromFamilyDataset.cAppointmentDeletedList.AddRange(focusFamilyAppts)
                            For Each x As cAppointment In _fromFamilyDataset.cAppointmentDeletedList
                                _fromFamilyDataset.cAppointmentList.Remove(x)
                            Next
                        End If

                        ' Clearing the family list makes FromFamily Nothing. The reread by id
                        ' further down is then skipped unless SaveBenefitFamily returns a family.
                        _fromFamilyDataset.cBenefitFamilyList.Clear()
                    Else

                        ' Without a family delete, the FROM side is saved only when members were
                        ' deleted. The current and deleted lists below are emptied first. The
                        ' dataset sent to SaveBenefitFamily then keeps cFamilyMemberDeletedList
                        ' and the appointments, but none of these rows. The queued merge changes
                        ' were already sent above.
                        fromFamilyDeleted = _fromFamilyDataset.cBenefitFamilyList(0).cFamilyMemberDeletedList.Count > 0

                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyMemberList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cCustomerServiceList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cAppointmentHistoryReadOnlyList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyAddressList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyReferralList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cIncomeFamilyList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cMotorVoterList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cScannedDocumentList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyClinicList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyCarePlanList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cResidencyList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cCustomerServiceDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cAppointmentHistoryReadOnlyDeletedList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyAddressDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyReferralDeletedList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cIncomeFamilyDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cMotorVoterDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cScannedDocumentDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cSignatureImageDeletedList.Clear()

                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyClinicDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cFamilyCarePlanDeletedList.Clear()
                        _fromFamilyDataset.cBenefitFamilyList(0).cResidencyDeletedList.Clear()

                        'Remove the Deleted Members from the From Participant's Appointment(s)
                        If fromFamilyDeleted Then
                            ' For each deleted member, its first participant is removed from every
                            ' appointment in the FROM dataset. Signature images linked to that
                            ' participant's member id lose the link.
                            For Each deletedMember In FromFamily.cFamilyMemberDeletedList
                                For Each appt In _fromFamilyDataset.cAppointmentList
                                    Dim counter As Integer = 0
                                    Do While counter < appt.cAppointmentParticipantList.Count
                                        If appt.cAppointmentParticipantList(counter).Part_ID.Equals(deletedMember.cParticipantList(0).ID) Then
                                            appt.cAppointmentParticipantDeletedList.Add(appt.cAppointmentParticipantList(counter))
                                            appt.cAppointmentParticipantList.RemoveAt(counter)
                                        Else
                                            counter += 1
                                        End If
                                    Loop
                                Next

                                'Remove the family's association with any signature image that ties back to a member id that's no longer attached to the family
                                For Each SignatureImage In FromFamily.cSignatureImageList
                                    If SignatureImage.FMem_ID.HasValue AndAlso SignatureImage.FMem_ID.Value.Equals(deletedMember.cParticipantList(0).FMem_ID) Then
                                        SignatureImage.FMem_ID = Guid.Empty
                                    End If
                                Next
                            Next
                        End If 'if has deleted family members

                    End If 'EXTERNAL IF STATEMENT

                End If 'fromFamilyDataset IsNot Nothing

                ' Runs for both a family delete and a member delete. Recently-read entries are
                ' collected only for deleted families, and they leave the recent list after the
                ' rest of the save.
                If fromFamilyDeleted Then
                    'compile a list of Recent Families to remove after the save
                    For Each deletedFamily In _fromFamilyDataset.cBenefitFamilyDeletedList
                        rfCriteria.Clear()
                        rfCriteria.Add("BenefitFamilyId", deletedFamily.ID)
                        Dim rf As Custom.RecentlyReadFamily = clinicDataModuleService.RecentlyReadFamilies.FindFirstInTheList(rfCriteria)
                        If rf IsNot Nothing Then
                            recentFamiliesToRemove.Add(rf)
                        End If

                    Next 'loop through deleted families

                    ' The save returns a fresh dataset, which replaces _fromFamilyDataset after
                    ' translation. A Nothing result leaves the field Nothing.
                    Dim fromDto As BenefitFamilyDatasetEntity = _service.SaveBenefitFamily(_translator.Translate(Of BenefitFamilyDatasetEntity)(_fromFamilyDataset), _isEBT, True, _isFarmersMarket)

                    _fromFamilyDataset = Nothing

                    If fromDto IsNot Nothing Then
                        'Translate the Dataset to the cBenefitFamilyDatasetEntity object
                        _fromFamilyDataset = _translator.Translate(Of cBenefitFamilyDatasetEntity)(fromDto)

                        'Post process the data, like setting the participant properties so that they can be used without the dataset being bound:
                        InitializeFamilyData(_fromFamilyDataset)
                        fromDto = Nothing
                    End If
                End If 'whether fromFamily was deleted

                ' Both families are reread by their ids even when nothing was deleted, replacing
                ' all in-memory state. A Nothing result leaves that side empty.
                If FromFamily IsNot Nothing Then
                    Dim dataset_FromFamily As BenefitFamilyDatasetEntity = _service.GetBenefitFamilyById(FromFamily.ID, _isEBT, True, _isFarmersMarket)
                    _fromFamilyDataset = Nothing

                    If dataset_FromFamily IsNot Nothing Then
                        'Translate the Dataset to the cBenefitFamilyDatasetEntity object
                        _fromFamilyDataset = _translator.Translate(Of cBenefitFamilyDatasetEntity)(dataset_FromFamily)

                        'Post process the data, like setting the participant properties so that they can be used without the dataset being bound:
                        InitializeFamilyData(_fromFamilyDataset)
                        dataset_FromFamily = Nothing
                    End If
                End If


                If ToFamily IsNot Nothing Then
                    Dim dataset_ToFamily As BenefitFamilyDatasetEntity = _service.GetBenefitFamilyById(ToFamily.ID, _isEBT, True, _isFarmersMarket)
                    _toFamilyDataset = Nothing
                    If dataset_ToFamily IsNot Nothing Then
                        'Translate the Dataset to the cBenefitFamilyDatasetEntity object
                        _toFamilyDataset = _translator.Translate(Of cBenefitFamilyDatasetEntity)(dataset_ToFamily)
                        'Post process the data, like setting the participant properties so that they can be used without the dataset being bound:
                        InitializeFamilyData(_toFamilyDataset)
                        dataset_ToFamily = Nothing
                    End If
                End If

                rfCriteria = Nothing

                'Unregister translators
                clinicDataModuleService.RemoveBenefitFamilyTranslators(translatorsList)

                'remove recent families after successful saving
                clinicDataModuleService.DeleteFromRecentFamilyList(recentFamiliesToRemove)

                View.BindData(False)

                DisplayStatus("Ready")

            Finally
                UnLockMouse()
            End Try
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Shows only when at least one message has MessageBoxType MsgBoxStyle.Critical, but then lists every message,
    ''' including the other kinds.
    ''' </summary>
    Private Sub PopupValidationErrors()
        If GetErrorMessages.Count > 0 Then
            Dim sb As New StringBuilder
            For Each errorm In _errorMessages
                sb.Append(errorm.PublicErrorDc & Environment.NewLine)
            Next

            MessageBox.Show(sb.ToString(), "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Fills message 9040 with the word passed in and returns True only when the user answers Yes.
    ''' </summary>
    Function ConfirmDeletion(ByVal displayValue As String) As Boolean
        Dim msg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)().GetErrorMessage(9040)
        msg.PublicErrorDc = String.Format(msg.PublicErrorDc, displayValue)

        Return MessageBox.Show(msg.PublicErrorDc, "Delete Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question).Equals(Windows.Forms.DialogResult.Yes)
    End Function

    ''' <summary>
    ''' Fires the StatusUpdate topic globally. Application.DoEvents then runs pending window
    ''' messages, so the new status paints before the long operation that follows.
    ''' </summary>
    Public Sub DisplayStatus(ByVal statusMessage As String)
        WorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)(statusMessage), Nothing, Microsoft.Practices.CompositeUI.EventBroker.PublicationScope.Global)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Sorts addresses by EffectiveDt and walks neighbours in order. A record with no end date gets
    ''' one, set to the day before the next record starts. A next record that starts on or before
    ''' the current end moves to the day after. For example, A from day 1 with no end and B from day
    ''' 10 gives A an end of day 9. If A ends on day 12 instead, B moves to day 13.
    ''' </summary>
    Private Sub FixEffectiveDates(ByVal entities As ClientList(Of cFamilyAddress))
        entities.SortList("EffectiveDt", System.ComponentModel.ListSortDirection.Ascending)

        Dim i As Integer = 0
        Do While i <= entities.Count - 1
            ' Item i is compared only with item i + 1. A shift made to i + 1 is therefore carried
            ' forward when i + 1 becomes the current item on the next pass, and the last record's
            ' own end date is never set.
            If i <> entities.Count - 1 Then
                'If item does not have an end date, make up an End Date.  The day before the next record starts

                If Not entities(i).EndDt.HasValue Then
                    entities(i).EndDt = entities(i + 1).EffectiveDt.AddDays(-1)
                End If
                If entities(i).EndDt.HasValue Then
                    If entities(i + 1).EffectiveDt <= entities(i).EndDt.Value Then
                        entities(i + 1).EffectiveDt = entities(i).EndDt.Value.AddDays(1)
                    End If
                End If
            End If
            i += 1
        Loop

    End Sub
    ''' <summary>
    ''' Applies the same rule as the address overload to clinics, on EffectiveDt and EndDt.
    ''' </summary>
    Private Sub FixEffectiveDates(ByVal entities As ClientList(Of cFamilyClinic))
        entities.SortList("EffectiveDt", System.ComponentModel.ListSortDirection.Ascending)

        Dim i As Integer = 0
        Do While i <= entities.Count - 1
            If i <> entities.Count - 1 Then
                'If item does not have an end date, make up an End Date.  The day before the next record starts

                If Not entities(i).EndDt.HasValue Then
                    entities(i).EndDt = entities(i + 1).EffectiveDt.AddDays(-1)
                End If
                If entities(i).EndDt.HasValue Then
                    If entities(i + 1).EffectiveDt <= entities(i).EndDt.Value Then
                        entities(i + 1).EffectiveDt = entities(i).EndDt.Value.AddDays(1)
                    End If
                End If
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Applies the same rule on ApplicationDt and ApplicationEndDt. For example, an application
    ''' from day 5 with no end, followed by one from day 20, gets an end of day 19.
    ''' </summary>
    Private Sub FixEffectiveDates(ByVal entities As ClientList(Of cApplication))
        entities.SortList("ApplicationDt", System.ComponentModel.ListSortDirection.Ascending)

        Dim i As Integer = 0
        Do While i <= entities.Count - 1
            If i <> entities.Count - 1 Then
                'If item does not have an end date, make up an End Date.  The day before the next record starts

                If Not entities(i).ApplicationEndDt.HasValue Then
                    entities(i).ApplicationEndDt = entities(i + 1).ApplicationDt.AddDays(-1)
                End If
                If entities(i).ApplicationEndDt.HasValue Then
                    If entities(i + 1).ApplicationDt <= entities(i).ApplicationEndDt.Value Then
                        entities(i + 1).ApplicationDt = entities(i).ApplicationEndDt.Value.AddDays(1)
                    End If
                End If
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Certifications always carry CertificationEndDt, so no end date is filled in. A following
    ''' certification that starts on or before the current end is pushed to the day after; an end on
    ''' day 30 moves a start of day 25 to day 31.
    ''' </summary>
    Private Sub FixEffectiveDates(ByVal entities As ClientList(Of cCertification))
        entities.SortList("StartDt", System.ComponentModel.ListSortDirection.Ascending)

        Dim i As Integer = 0
        Do While i <= entities.Count - 1
            If i <> entities.Count - 1 AndAlso entities(i + 1).StartDt <= entities(i).CertificationEndDt Then
                entities(i + 1).StartDt = entities(i).CertificationEndDt.AddDays(1)
            End If
            i += 1
        Loop
    End Sub

    ''' <summary>
    ''' Terminations are sorted by EffectiveDt. A following termination that takes effect on or
    ''' before the current one's CertificationEndDt moves to the day after it.
    ''' </summary>
    Private Sub FixEffectiveDates(ByVal entities As ClientList(Of cCertificationTermination))
        entities.SortList("EffectiveDt", System.ComponentModel.ListSortDirection.Ascending)

        Dim i As Integer = 0
        Do While i <= entities.Count - 1
            If i <> entities.Count - 1 AndAlso entities(i + 1).EffectiveDt <= entities(i).CertificationEndDt Then
                entities(i + 1).EffectiveDt = entities(i).CertificationEndDt.AddDays(1)
            End If
            i += 1
        Loop
    End Sub


    ''' <summary>
    ''' Applies the same rule to RXs on EffectiveBegDt and EffectiveEndDt. For example, RXs from day
    ''' 1 with no end and from day 15 give the first an end of day 14.
    ''' </summary>
    Private Sub FixEffectiveDates(ByVal entities As ClientList(Of cParticipantRX))
        entities.SortList("EffectiveBegDt", System.ComponentModel.ListSortDirection.Ascending)

        Dim i As Integer = 0
        Do While i <= entities.Count - 1
            If i <> entities.Count - 1 Then
                'If item does not have an end date, make up an End Date.  The day before the next record starts

                If Not entities(i).EffectiveEndDt.HasValue Then
                    entities(i).EffectiveEndDt = entities(i + 1).EffectiveBegDt.AddDays(-1)
                End If
                If entities(i).EffectiveEndDt.HasValue Then
                    If entities(i + 1).EffectiveBegDt <= entities(i).EffectiveEndDt.Value Then
                        entities(i + 1).EffectiveBegDt = entities(i).EffectiveEndDt.Value.AddDays(1)
                    End If
                End If
            End If
            i += 1
        Loop

    End Sub

    ''' <summary>
    ''' PopupValidationErrors uses the count of this filtered list to decide whether to show
    ''' anything.
    ''' </summary>
    Private Function GetErrorMessages() As ClientList(Of cErrorMessage)
        Dim ErrorMessages As New ClientList(Of cErrorMessage)

        For Each ErrorMessage In _errorMessages
            If ErrorMessage.MessageBoxType.HasValue Then
                ' Critical marks validation errors; other types are left out.
                If ErrorMessage.MessageBoxType.Value = MsgBoxStyle.Critical Then ' this is for validation
                    ErrorMessages.Add(ErrorMessage)
                End If
            End If
        Next

        GetErrorMessages = ErrorMessages

    End Function

    ''' <summary>
    ''' e.Data carries the answer back to the publisher of the close topic; the view is torn down
    ''' only when CheckAndSave allows it.
    ''' </summary>
    Private Sub CloseMyView(ByVal e As EventArgs(Of Boolean))
        e.Data = CheckAndSave()
        If e.Data Then
            OnCloseView()
        End If
    End Sub

    ''' <summary>
    ''' Closes the view, clears the board, and removes the save task, the system message board and
    ''' the four toolbar items added by AddToolbarItems, so nothing from this view stays on the
    ''' shared toolbar.
    ''' </summary>
    Public Sub OnCloseView()
        MyBase.CloseView()
        ClearSystemMessages()

        RemoveSaveTask()
        RemoveSystemMessage()

        WorkItem.UIExtensionSites("MainToolbar").Remove(_mergeButton)
        WorkItem.UIExtensionSites("MainToolbar").Remove(_refreshButton)
        WorkItem.UIExtensionSites("MainToolbar").Remove(_deleteButton)

        WorkItem.UIExtensionSites("MainToolbar").Remove(_spacer)


        ' Closing the view will destroy this presenter, so we need
        ' to break circular reference from workspace to presenter
        ' to allow full garbage collection.

        If TypeOf View Is IDisposable Then
            DirectCast(View, IDisposable).Dispose()
        End If

        ' The presenter is disposed last, after the view it holds has been disposed.
        Dispose()

    End Sub

#End Region

End Class
