' Stand-in for the host's ClinicServicesDataModule: the benefit family entities that the Merge
' Utility reads and changes, their computed members, the data module service with its dataset
' translator and the recently read families.
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Library.EntityTranslators
Imports TALMEBEX.Services.ClinicServices.BusinessObjects

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
    Public MustInherit Class cEntity
        Public Property ID As Guid
    End Class

    Public MustInherit Class cParticipantRecord : Inherits cEntity
        Public Property Part_ID As Guid
    End Class

    Public MustInherit Class cSignedParticipantRecord : Inherits cParticipantRecord
        Public Property SI_ID As Guid?
    End Class

    Public MustInherit Class cFamilyRecord : Inherits cEntity
        Public Property BFam_ID As Guid
    End Class

    Public MustInherit Class cDatedFamilyRecord : Inherits cFamilyRecord
        Public Property EffectiveDt As Date
        Public Property EndDt As Date?

        Friend ReadOnly Property IsCurrent As Boolean
            Get
                Return EffectiveDt <= Today AndAlso (Not EndDt.HasValue OrElse EndDt.Value >= Today)
            End Get
        End Property
    End Class

    ''' <summary>One family as the clinic service sends it: the family and its appointments.</summary>
    Public Class cBenefitFamilyDatasetEntity
        Friend ReadXml As String
        Public Property cBenefitFamilyList As New ClientList(Of cBenefitFamily)
        Public Property cBenefitFamilyDeletedList As New ClientList(Of cBenefitFamily)
        Public Property cAppointmentList As New ClientList(Of cAppointment)
        Public Property cAppointmentDeletedList As New ClientList(Of cAppointment)
        Public Property cFIFoodItemList As New ClientList(Of cFIFoodItem)

        ''' <summary>True when the dataset differs from what was read.</summary>
        Public Function CheckIfSaveNeeded() As Boolean
            Return ToXml(Me) <> ReadXml
        End Function
    End Class

    Public Class cBenefitFamily : Inherits cEntity
        Public Property FFFamilyId As Integer
        Public Property LocalAgencyId As Integer
        Public Property ClinicId As Guid
        Public Property InvestigatorCd As String
        Public Property NeedInterpreterIn As Boolean
        Public Property cFamilyMemberList As New ClientList(Of cFamilyMember)
        Public Property cFamilyMemberDeletedList As New ClientList(Of cFamilyMember)
        Public Property cCustomerServiceList As New ClientList(Of cCustomerService)
        Public Property cCustomerServiceDeletedList As New ClientList(Of cCustomerService)
        Public Property cAppointmentHistoryReadOnlyList As New ClientList(Of cAppointmentHistoryReadOnly)
        Public Property cAppointmentHistoryReadOnlyDeletedList As New ClientList(Of cAppointmentHistoryReadOnly)
        Public Property cFamilyAddressList As New ClientList(Of cFamilyAddress)
        Public Property cFamilyAddressDeletedList As New ClientList(Of cFamilyAddress)
        Public Property cFamilyReferralList As New ClientList(Of cFamilyReferral)
        Public Property cFamilyReferralDeletedList As New ClientList(Of cFamilyReferral)
        Public Property cIncomeFamilyList As New ClientList(Of cIncomeFamily)
        Public Property cIncomeFamilyDeletedList As New ClientList(Of cIncomeFamily)
        Public Property cMotorVoterList As New ClientList(Of cMotorVoter)
        Public Property cMotorVoterDeletedList As New ClientList(Of cMotorVoter)
        Public Property cScannedDocumentList As New ClientList(Of cScannedDocument)
        Public Property cScannedDocumentDeletedList As New ClientList(Of cScannedDocument)
        Public Property cSignatureImageList As New ClientList(Of cSignatureImage)
        Public Property cSignatureImageDeletedList As New ClientList(Of cSignatureImage)
        Public Property cFamilyClinicList As New ClientList(Of cFamilyClinic)
        Public Property cFamilyClinicDeletedList As New ClientList(Of cFamilyClinic)
        Public Property cFamilyCarePlanList As New ClientList(Of cFamilyCarePlan)
        Public Property cFamilyCarePlanDeletedList As New ClientList(Of cFamilyCarePlan)
        Public Property cResidencyList As New ClientList(Of cResidency)
        Public Property cResidencyDeletedList As New ClientList(Of cResidency)

        Public ReadOnly Property CurrentFamilyClinic As cFamilyClinic
            Get
                Return cFamilyClinicList.FirstOrDefault(Function(c) c.IsCurrent)
            End Get
        End Property

        Public ReadOnly Property CurrentPhysicalAddress As cFamilyAddress
            Get
                Return cFamilyAddressList.FirstOrDefault(Function(a) a.IsCurrent AndAlso a.AddressTypeCd.EqualsMe("P"))
            End Get
        End Property

        Public ReadOnly Property CurrentMailingAddress As cFamilyAddress
            Get
                Return cFamilyAddressList.FirstOrDefault(Function(a) a.IsCurrent AndAlso a.AddressTypeCd.EqualsMe("M"))
            End Get
        End Property

        ''' <summary>The open income family of the member who is the parent or guardian.</summary>
        Public ReadOnly Property CurrentEndorserIncomeFamily As cIncomeFamily
            Get
                Dim endorser = cFamilyMemberList.FirstOrDefault(Function(m) m.ParentGuardianIn)
                Return If(endorser Is Nothing, Nothing, GetIncomeFamily(endorser.FullNameFirstNameFirst))
            End Get
        End Property

        ''' <summary>The open income family of the named person.</summary>
        Public Function GetIncomeFamily(name As String) As cIncomeFamily
            Return cIncomeFamilyList.FirstOrDefault(Function(f) f.Description.EqualsMe(name) AndAlso (Not f.EndDt.HasValue OrElse f.EndDt.Value.Date = Date.MinValue.Date))
        End Function

        ''' <summary>The named person's income family, open or ended.</summary>
        Public Function GetAnyIncomeFamily(name As String) As cIncomeFamily
            Return If(GetIncomeFamily(name), cIncomeFamilyList.FirstOrDefault(Function(f) f.Description.EqualsMe(name)))
        End Function

        Public ReadOnly Property AllParticipants As ClientList(Of cParticipant)
            Get
                Return New ClientList(Of cParticipant)(cFamilyMemberList.SelectMany(Function(m) m.cParticipantList))
            End Get
        End Property
    End Class

    Public Class cFamilyMember : Inherits cEntity
        Public Property FirstName As String
        Public Property LastName As String
        Public Property BirthDt As Date?
        Public Property ParentGuardianIn As Boolean
        Public Property cParticipantList As New ClientList(Of cParticipant)

        Public ReadOnly Property FullNameFirstNameFirst As String
            Get
                Return FirstName & " " & LastName
            End Get
        End Property
    End Class

    Public Class cParticipant : Inherits cEntity
        Public Property FMem_ID As Guid
        Public Property IsFosterChild As Boolean
        Public Property cAdjunctEligibilityList As New ClientList(Of cAdjunctEligibility)
        Public Property cSerializedInventoryItemHistoryList As New ClientList(Of cSerializedInventoryItemHistory)
        Public Property cParticipantViolationList As New ClientList(Of cParticipantViolation)
        Public Property cParticipantReferralList As New ClientList(Of cParticipantReferral)
        Public Property cApplicationList As New ClientList(Of cApplication)
        Public Property cRiskHeaderList As New ClientList(Of cRiskHeader)
        Public Property cParticipantBenefitRestrictionList As New ClientList(Of cParticipantBenefitRestriction)
        Public Property cParticipantSanctionList As New ClientList(Of cParticipantSanction)
        Public Property cParticipantTypeList As New ClientList(Of cParticipantType)
        Public Property cParticipantHearingList As New ClientList(Of cParticipantHearing)
        Public Property cCommentList As New ClientList(Of cComment)
        Public Property cParticipantWaitlistList As New ClientList(Of cParticipantWaitlist)
        Public Property cParticipantIdentityList As New ClientList(Of cParticipantIdentity)
        Public Property cAnthroList As New ClientList(Of cAnthro)
        Public Property cBloodWorkList As New ClientList(Of cBloodWork)
        Public Property cCompletedNtrEdList As New ClientList(Of cCompletedNtrEd)
        Public Property cParticipantCarePlanList As New ClientList(Of cParticipantCarePlan)
        Public Property cPregnancyList As New ClientList(Of cPregnancy)
        Public Property cInterviewInfantList As New ClientList(Of cInterviewInfant)
        Public Property cInterviewChildList As New ClientList(Of cInterviewChild)
        Public Property cInterviewPregnantList As New ClientList(Of cInterviewPregnant)
        Public Property cInterviewPPBFList As New ClientList(Of cInterviewPPBF)
        Public Property cReturnedFormulaList As New ClientList(Of cReturnedFormula)
        Public Property cFIList As New ClientList(Of cFI)
        Public Property cParticipantEBTIssuanceList As New ClientList(Of cParticipantEBTIssuance)
        Public Property cParticipantRXList As New ClientList(Of cParticipantRX)
        Public Property cFMCheckBookList As New ClientList(Of cFMCheckBook)
        Public Property cParticipantScannedDocumentList As New ClientList(Of cParticipantScannedDocument)

        ' Set after a read, for the screens of the host; not part of the stored data.
        <XmlIgnore> Public Property FamilyMember As cFamilyMember
        <XmlIgnore> Public Property IsInterpreterNeeded As Boolean
        <XmlIgnore> Public Property AppointmentHistory As ClientList(Of cAppointmentHistoryReadOnly)
        <XmlIgnore> Public Property FoodRuleService As FoodRuleController.Interface.Services.IFoodRuleService
        <XmlIgnore> Public Property FamilyClinicId As Guid
        <XmlIgnore> Public ReadOnly Property GrowthChartObjects As New List(Of KeyValuePair(Of cAnthro, GrowthDataController.Interface.BusinessEntities.cGrowthData))
        <XmlIgnore> Public Property InterviewQuestions As IList
        <XmlIgnore> Public Property RxFoodPackage As List(Of cFIFoodItem)

        Public ReadOnly Property FullNameFirstNameFirst As String
            Get
                Return FamilyMember.FullNameFirstNameFirst
            End Get
        End Property

        Public ReadOnly Property BirthDtDate As Date?
            Get
                Return FamilyMember.BirthDt
            End Get
        End Property

        ''' <summary>The code of the participant type in effect today.</summary>
        Private ReadOnly Property CurrentTypeCd As String
            Get
                Dim current = cParticipantTypeList.Where(Function(t) t.EffectiveDt <= Today).OrderByDescending(Function(t) t.EffectiveDt).FirstOrDefault()
                Return If(current Is Nothing, "", current.ParticipantTypeCd)
            End Get
        End Property

        Public ReadOnly Property IsPregnant As Boolean
            Get
                Return CurrentTypeCd.EqualsMe("P")
            End Get
        End Property

        Public ReadOnly Property IsBreastfeeding As Boolean
            Get
                Return CurrentTypeCd.EqualsMe("B")
            End Get
        End Property

        Public ReadOnly Property IsNotBreastfeeding As Boolean
            Get
                Return CurrentTypeCd.EqualsMe("N")
            End Get
        End Property

        Public ReadOnly Property IsInfant As Boolean
            Get
                Return CurrentTypeCd.EqualsMe("I")
            End Get
        End Property

        Public ReadOnly Property IsChild As Boolean
            Get
                Return CurrentTypeCd.EqualsMe("C")
            End Get
        End Property

        Public ReadOnly Property SortedAnthroList As List(Of cAnthro)
            Get
                Return cAnthroList.OrderBy(Function(a) a.MeasureDt).ToList()
            End Get
        End Property

        ''' <summary>Pairs the anthro with the growth reference for the participant's age at it.</summary>
        Public Sub CreateGrowthChartObjects(growthDataService As GrowthDataController.Interface.Services.IGrowthDataService, anthro As cAnthro)
            Dim ageInMonths = CInt(DateDiff(DateInterval.Month, BirthDtDate.GetValueOrDefault(anthro.MeasureDt), anthro.MeasureDt))
            GrowthChartObjects.Add(New KeyValuePair(Of cAnthro, GrowthDataController.Interface.BusinessEntities.cGrowthData)(anthro, growthDataService.GetGrowthData(ageInMonths)))
        End Sub

        ''' <summary>The interviews that the participant's category asks for.</summary>
        Public Sub CreateInterviewQuestions()
            InterviewQuestions = If(IsInfant, cInterviewInfantList, If(IsChild, cInterviewChildList, If(IsPregnant, CType(cInterviewPregnantList, IList), cInterviewPPBFList)))
        End Sub

        ''' <summary>The food items of the participant's FIs, each with its food category.</summary>
        Public Sub CreateRxFoodPackage(foodItems As ClientList(Of cFIFoodItem), foodCategories As ClientList(Of FoodRuleController.Interface.BusinessEntities.cFoodCategoryReadOnly))
            RxFoodPackage = foodItems.Where(Function(i) cFIList.Any(Function(f) f.ID = i.FI_ID)).ToList()
            For Each item In RxFoodPackage
                item.FoodCategory = foodCategories.FirstOrDefault(Function(c) c.ID = item.FoodCategory_ID)
            Next
        End Sub
    End Class

    Public Class cIncomeFamily : Inherits cFamilyRecord
        Public Property Description As String
        Public Property EndDt As Date?
        Public Property cIncomeDetermList As New ClientList(Of cIncomeDeterm)
        Public Property cEBTCardList As New ClientList(Of cEBTCard)
    End Class

    Public Class cIncomeDeterm : Inherits cEntity
        Public Property IncF_ID As Guid
        Public Property SI_ID As Guid?
        Public Property DeterminationDt As Date
    End Class

    Public Class cEBTCard : Inherits cEntity
        Public Property IncF_ID As Guid
        Public Property CardNumber As String
        Public Property StatusCd As String
        Public Property HasUnsentBenefits As Boolean
        Public Property HasUnsentTransactions As Boolean

        Public ReadOnly Property IsAnActiveCard As Boolean
            Get
                Return StatusCd.EqualsMe("A")
            End Get
        End Property
    End Class

    Public Class cAdjunctEligibility : Inherits cParticipantRecord
        Public Property IncD_ID As Guid
    End Class

    Public Class cParticipantViolation : Inherits cSignedParticipantRecord
        <XmlIgnore> Public ReadOnly Property OriginalValues As New Hashtable
    End Class

    Public Class cApplication : Inherits cParticipantRecord
        Public Property ApplicationDt As Date
        Public Property ApplicationEndDt As Date?
        Public Property cCertificationList As New ClientList(Of cCertification)
    End Class

    Public Class cCertification : Inherits cEntity
        Public Property SI_ID As Guid?
        Public Property StartDt As Date
        Public Property CertificationEndDt As Date
        Public Property cCertificationTerminationList As New ClientList(Of cCertificationTermination)
    End Class

    Public Class cCertificationTermination : Inherits cEntity
        Public Property EffectiveDt As Date
        Public Property CertificationEndDt As Date
    End Class

    Public Class cRiskHeader : Inherits cParticipantRecord
        Public Property Cert_ID As Guid
    End Class

    Public Class cParticipantType : Inherits cParticipantRecord
        Public Property ParticipantTypeCd As String
        Public Property EffectiveDt As Date
    End Class

    Public Class cComment : Inherits cParticipantRecord
        Public Property CommentTx As String
    End Class

    Public Class cAnthro : Inherits cParticipantRecord
        Public Property MeasureDt As Date
        Public Property Weight As Decimal
    End Class

    Public Class cPregnancy : Inherits cParticipantRecord
        Public Property EffectiveDt As Date
        Public Property cBreastPumpList As New ClientList(Of cBreastPump)
    End Class

    Public Class cBreastPump : Inherits cEntity
        Public Property SI_ID As Guid?
        Public Property SIIHDisposition_ID As Guid?
        Public Property SIIHIssued_ID As Guid?
        <XmlIgnore> Public Property Participant As cParticipant
    End Class

    Public Class cParticipantRX : Inherits cParticipantRecord
        Public Property EffectiveBegDt As Date
        Public Property EffectiveEndDt As Date?
    End Class

    Public Class cFI : Inherits cParticipantRecord
        Public Property PRX_ID As Guid
    End Class

    Public Class cParticipantEBTIssuance : Inherits cParticipantRecord
        Public Property PRx_ID As Guid
    End Class

    Public Class cParticipantReferral : Inherits cSignedParticipantRecord : End Class
    Public Class cParticipantSanction : Inherits cSignedParticipantRecord : End Class
    Public Class cParticipantIdentity : Inherits cSignedParticipantRecord : End Class
    Public Class cSerializedInventoryItemHistory : Inherits cParticipantRecord : End Class
    Public Class cParticipantBenefitRestriction : Inherits cParticipantRecord : End Class
    Public Class cParticipantHearing : Inherits cParticipantRecord : End Class
    Public Class cParticipantWaitlist : Inherits cParticipantRecord : End Class
    Public Class cBloodWork : Inherits cParticipantRecord : End Class
    Public Class cCompletedNtrEd : Inherits cParticipantRecord : End Class
    Public Class cParticipantCarePlan : Inherits cParticipantRecord : End Class
    Public Class cInterviewInfant : Inherits cParticipantRecord : End Class
    Public Class cInterviewChild : Inherits cParticipantRecord : End Class
    Public Class cInterviewPregnant : Inherits cParticipantRecord : End Class
    Public Class cInterviewPPBF : Inherits cParticipantRecord : End Class
    Public Class cReturnedFormula : Inherits cParticipantRecord : End Class
    Public Class cFMCheckBook : Inherits cParticipantRecord : End Class
    Public Class cParticipantScannedDocument : Inherits cParticipantRecord : End Class
    Public Class cAppointmentParticipant : Inherits cParticipantRecord : End Class

    Public Class cFamilyAddress : Inherits cDatedFamilyRecord
        Public Property AddressTypeCd As String
    End Class

    Public Class cFamilyClinic : Inherits cDatedFamilyRecord
        Public Property Clinic_ID As Guid
    End Class

    Public Class cResidency : Inherits cFamilyRecord
        Public Property SI_ID As Guid?
    End Class

    Public Class cFamilyReferral : Inherits cFamilyRecord
        Public Property SI_ID As Guid?
    End Class

    Public Class cSignatureImage : Inherits cFamilyRecord
        Public Property FMem_ID As Guid?
    End Class

    Public Class cMotorVoter : Inherits cFamilyRecord : End Class
    Public Class cScannedDocument : Inherits cFamilyRecord : End Class
    Public Class cFamilyCarePlan : Inherits cFamilyRecord : End Class
    Public Class cCustomerService : Inherits cFamilyRecord : End Class
    Public Class cAppointmentHistoryReadOnly : Inherits cEntity : End Class

    Public Class cAppointment : Inherits cEntity
        Public Property AppointmentTypeCd As String
        Public Property cAppointmentParticipantList As New ClientList(Of cAppointmentParticipant)
        Public Property cAppointmentParticipantDeletedList As New ClientList(Of cAppointmentParticipant)
    End Class

    Public Class cFIFoodItem : Inherits cEntity
        Public Property FI_ID As Guid
        Public Property FoodCategory_ID As Guid
        <XmlIgnore> Public Property FoodCategory As FoodRuleController.Interface.BusinessEntities.cFoodCategoryReadOnly
    End Class
End Namespace

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
    Public Class RecentlyReadFamily
        Public Property BenefitFamilyId As Guid
    End Class
End Namespace

Namespace TALMEBEX.ClinicServicesDataModule.Interface.Services
    Public Interface IClinicServicesDataModuleService
        Function RegisterBenefitFamilyEntityTranslators() As List(Of IEntityTranslator)
        Sub RemoveBenefitFamilyTranslators(translators As List(Of IEntityTranslator))
        ReadOnly Property RecentlyReadFamilies As ClientList(Of Custom.RecentlyReadFamily)
        Sub DeleteFromRecentFamilyList(families As ClientList(Of Custom.RecentlyReadFamily))
    End Interface

    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService

        Private ReadOnly _translatorService As IEntityTranslatorService

        Public Sub New(translatorService As IEntityTranslatorService)
            _translatorService = translatorService
        End Sub

        Public ReadOnly Property RecentlyReadFamilies As New ClientList(Of Custom.RecentlyReadFamily) Implements IClinicServicesDataModuleService.RecentlyReadFamilies

        Public Function RegisterBenefitFamilyEntityTranslators() As List(Of IEntityTranslator) Implements IClinicServicesDataModuleService.RegisterBenefitFamilyEntityTranslators
            Dim translators As New List(Of IEntityTranslator) From {New BenefitFamilyDatasetTranslator(Me)}
            translators.ForEach(AddressOf _translatorService.RegisterEntityTranslator)
            Return translators
        End Function

        Public Sub RemoveBenefitFamilyTranslators(translators As List(Of IEntityTranslator)) Implements IClinicServicesDataModuleService.RemoveBenefitFamilyTranslators
            translators.ForEach(AddressOf _translatorService.RemoveEntityTranslator)
        End Sub

        Public Sub DeleteFromRecentFamilyList(families As ClientList(Of Custom.RecentlyReadFamily)) Implements IClinicServicesDataModuleService.DeleteFromRecentFamilyList
            RecentlyReadFamilies.RemoveAll(AddressOf families.Contains)
        End Sub
    End Class

    ''' <summary>The service's dataset carries the entities as XML; each family read is recorded as recently read.</summary>
    Public Class BenefitFamilyDatasetTranslator
        Inherits EntityMapperTranslator(Of cBenefitFamilyDatasetEntity, BenefitFamilyDatasetEntity)

        Private ReadOnly _dataModule As ClinicServicesDataModuleService

        Public Sub New(dataModule As ClinicServicesDataModuleService)
            _dataModule = dataModule
        End Sub

        Protected Overrides Function BusinessToService(service As IEntityTranslatorService, value As cBenefitFamilyDatasetEntity) As BenefitFamilyDatasetEntity
            Return New BenefitFamilyDatasetEntity With {.Xml = ToXml(value)}
        End Function

        Protected Overrides Function ServiceToBusiness(service As IEntityTranslatorService, value As BenefitFamilyDatasetEntity) As cBenefitFamilyDatasetEntity
            Dim dataset = FromXml(Of cBenefitFamilyDatasetEntity)(value.Xml)
            dataset.ReadXml = ToXml(dataset)
            For Each family In dataset.cBenefitFamilyList.Where(Function(f) Not _dataModule.RecentlyReadFamilies.Exists(Function(r) r.BenefitFamilyId = f.ID))
                _dataModule.RecentlyReadFamilies.Add(New Custom.RecentlyReadFamily With {.BenefitFamilyId = family.ID})
            Next
            Return dataset
        End Function
    End Class
End Namespace
