' Declares the contract that a merge screen's view fulfils, so that other code can drive the
' screen without depending on its controls. Through it, callers read which family and participant
' are the merge source and target, the records chosen in each category, and whether the EBT card
' options are checked. Callers also send commands back to the view: rebind its data, copy an
' income family, highlight invalid items, switch it to read-only, and prepare it to close.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Public Interface IMergeUtilityView

   ''' <summary>
   ''' The two flags are separate: each call states whether this bind is for a retrieval, and
   ''' only a merge that moved income determinations states ismerge.
   ''' </summary>
   Sub BindData(ByVal isRetrieval As Boolean, Optional ByVal ismerge As Boolean = False)
    ''' <summary>
    ''' The source and target identifiers are nullable, so callers must check HasValue before using
    ''' them; an unset side reads as Nothing rather than as a default Guid or zero.
    ''' </summary>
    ReadOnly Property FromFamilyEBTCardPseudoID As Guid?
    ReadOnly Property FromParticiapntEBTCardPseudoID As Guid?
    ReadOnly Property ToFamilyID As Integer?
    ReadOnly Property FromFamilyID As Integer?
    ''' <summary>
    ''' The two participant properties return the entity objects themselves rather than IDs, so both
    ''' sides of a participant merge are read here.
    ''' </summary>
    ReadOnly Property ToParticipant As cParticipant
    ReadOnly Property FromParticipant As cParticipant

    ''' <summary>
    ''' The family-level selections start here; each list holds only the records chosen in that
    ''' category.
    ''' </summary>
    ReadOnly Property SelectedFamilySacnnedDocuments As ClientList(Of cScannedDocument)
    ReadOnly Property SelectedFamilyIncomeDeterms As ClientList(Of cIncomeDeterm)
    ReadOnly Property SelectedResidency As ClientList(Of cResidency)
    ReadOnly Property SelectedFamilyAddresses As ClientList(Of cFamilyAddress)
    ReadOnly Property SelectedFamilyClinics As ClientList(Of cFamilyClinic)
    ReadOnly Property SelectedFamilyMotorVoters As ClientList(Of cMotorVoter)
    ReadOnly Property SelectedFamilyCarePlans As ClientList(Of cFamilyCarePlan)
    ReadOnly Property SelectedFamilyCustomerServices As ClientList(Of cCustomerService)
    ReadOnly Property SelectedFamilyReferrals As ClientList(Of cFamilyReferral)
    ''' <summary>
    ''' Income determinations appear twice, here and at family level, with the same element type, so
    ''' callers must read the right list for the merge level.
    ''' </summary>
    ReadOnly Property SelectedParticipantIncomeDeterms As ClientList(Of cIncomeDeterm)
    ReadOnly Property SelectedParticipantViolations As ClientList(Of cParticipantViolation)
    ReadOnly Property SelectedParticipantReferrals As ClientList(Of cParticipantReferral)
    ReadOnly Property SelectedParticipantApplications As ClientList(Of cApplication)
    ReadOnly Property SelectedParticipantBenefitRestrictions As ClientList(Of cParticipantBenefitRestriction)
    ReadOnly Property SelectedParticipantSanctions As ClientList(Of cParticipantSanction)
    ReadOnly Property SelectedParticipantTypes As ClientList(Of cParticipantType)
    ReadOnly Property SelectedParticipantHearings As ClientList(Of cParticipantHearing)
    ReadOnly Property SelectedParticipantComments As ClientList(Of cComment)
    ReadOnly Property SelectedParticipantWaitlists As ClientList(Of cParticipantWaitlist)
    ReadOnly Property SelectedParticipantIdentities As ClientList(Of cParticipantIdentity)
    ReadOnly Property SelectedParticipantAnthros As ClientList(Of cAnthro)
    ReadOnly Property SelectedParticipantBloodworks As ClientList(Of cBloodWork)
    ReadOnly Property SelectedParticipantCompletedNutritionalEds As ClientList(Of cCompletedNtrEd)
    ReadOnly Property SelectedParticipantCarePlans As ClientList(Of cParticipantCarePlan)
    ReadOnly Property SelectedParticipantPregnancies As ClientList(Of cPregnancy)
    ReadOnly Property SelectedParticipantInterviewInfants As ClientList(Of cInterviewInfant)
    ReadOnly Property SelectedParticipantInterviewChilds As ClientList(Of cInterviewChild)
    ReadOnly Property SelectedParticipantInterviewPPBFs As ClientList(Of cInterviewPPBF)
    ReadOnly Property SelectedParticipantInterviewPregnants As ClientList(Of cInterviewPregnant)
    ReadOnly Property SelectedParticipantReturnedFormula As ClientList(Of cReturnedFormula)
    ReadOnly Property SelectedParticipantFMCheckbooks As ClientList(Of cFMCheckBook)
    ReadOnly Property SelectedParticipantRxs As ClientList(Of cParticipantRX)
    ReadOnly Property SelectedParticipantScannedDocument As ClientList(Of cParticipantScannedDocument)

    ''' <summary>
    ''' These two flags are separate from the selected lists and from the pseudo-ID properties, so
    ''' callers read each one on its own.
    ''' </summary>
    ReadOnly Property ParticipantEBTCardsAreChecked As Boolean
    ReadOnly Property FamilyEBTCardsAreChecked As Boolean

    Sub CopyIncFamily(ByVal partID As Guid, ByVal familyType As String, ByVal incFamily As cIncomeFamily)

    ''' <summary>
    ''' The IDs passed here are Guids, matching the Guid keys the view uses elsewhere.
    ''' </summary>
    Sub HighlightInvalidNodes(ByVal invalidIDs As List(Of Guid))

    ''' <summary>
    ''' One flag both locks and unlocks the view: True locks it and False unlocks it.
    ''' </summary>
    Sub MakeReadOnly(ByVal value As Boolean)
    Sub PrepareToClose()
End Interface
