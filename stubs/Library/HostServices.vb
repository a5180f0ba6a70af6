' Stand-ins for the host's other modules that the Merge Utility asks for services: error messages,
' system parameters, security, clinics, food rules and growth data. Their answers come from the
' stand-in data file and the shell's settings.
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.ErrorMessageController.Interface.BusinessEntities
    Public Class cErrorMessage
        Public Property PublicErrorCd As Integer
        Public Property PublicErrorDc As String
        ''' <summary>MsgBoxStyle.Critical (16) marks an error that blocks; other values are warnings and questions.</summary>
        Public Property MessageBoxType As Integer?
    End Class
End Namespace

Namespace TALMEBEX.ErrorMessageController.Interface.Services
    Public Interface IErrorMessageService
        Function GetErrorMessage(publicErrorCd As Integer) As cErrorMessage
    End Interface

    Public Class ErrorMessageService
        Implements IErrorMessageService

        Private ReadOnly _messages As List(Of cErrorMessage)

        Public Sub New(messages As List(Of cErrorMessage))
            _messages = messages
        End Sub

        ''' <summary>A new copy each time, since callers fill in its placeholders.</summary>
        Public Function GetErrorMessage(publicErrorCd As Integer) As cErrorMessage Implements IErrorMessageService.GetErrorMessage
            Return _messages.First(Function(m) m.PublicErrorCd = publicErrorCd).CloneMe()
        End Function
    End Class
End Namespace

Namespace TALMEBEX.SystemParameterController.Interface.BusinessEntities
    Public Class cSystemParameter
        Public Property CharacterValue As String
    End Class
End Namespace

Namespace TALMEBEX.SystemParameterController.Interface.Services
    Public Interface ISystemParameterService
        Function GetSystemParameter(name As String) As BusinessEntities.cSystemParameter
    End Interface

    Public Class SystemParameterService
        Implements ISystemParameterService

        Private ReadOnly _settings As IDictionary(Of String, String)

        Public Sub New(settings As IDictionary(Of String, String))
            _settings = settings
        End Sub

        Public Function GetSystemParameter(name As String) As BusinessEntities.cSystemParameter Implements ISystemParameterService.GetSystemParameter
            Dim value As String = Nothing
            _settings.TryGetValue(name, value)
            Return New BusinessEntities.cSystemParameter With {.CharacterValue = value}
        End Function
    End Class
End Namespace

Namespace TALMEBEX.SecurityController.Interface.Services
    Public Interface ISecurityService
        Function GetUnitPermission(viewName As String) As IUnitAccess
        Function GetUnitPermission(application As String, unit As String, localAgencyId As Integer, clinicId As Guid) As IUnitAccess
        Function GetExecutePermissionLevel(application As String, name As String) As Level
    End Interface

    Public Class UnitAccess
        Implements IUnitAccess
        Public Property CanAccess As Boolean Implements IUnitAccess.CanAccess
    End Class

    ''' <summary>
    ''' Answers from the shell's settings: Security.Units (the screens the user may open),
    ''' Security.LocalAgencies (the local agencies whose families the user may open) and
    ''' Security.InvestigatorLevel (None, Local or Statewide).
    ''' </summary>
    Public Class SecurityService
        Implements ISecurityService

        Private ReadOnly _settings As IDictionary(Of String, String)

        Public Sub New(settings As IDictionary(Of String, String))
            _settings = settings
        End Sub

        Private Function Setting(name As String) As String()
            Dim value As String = Nothing
            _settings.TryGetValue(name, value)
            Return (If(value, "")).Split(","c).Select(Function(v) v.Trim()).ToArray()
        End Function

        Public Function GetUnitPermission(viewName As String) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Return New UnitAccess With {.CanAccess = Setting("Security.Units").Contains(viewName)}
        End Function

        Public Function GetUnitPermission(application As String, unit As String, localAgencyId As Integer, clinicId As Guid) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Return New UnitAccess With {.CanAccess = Setting("Security.LocalAgencies").Contains(localAgencyId.ToString())}
        End Function

        Public Function GetExecutePermissionLevel(application As String, name As String) As Level Implements ISecurityService.GetExecutePermissionLevel
            Dim level As Level
            [Enum].TryParse(Setting("Security.InvestigatorLevel")(0), True, level)
            Return level
        End Function
    End Class
End Namespace

Namespace TALMEBEX.LAClinicCountiesController.Interface.BusinessEntities
    Public Class cClinicList
        Public Property ID As Guid
        Public Property Name As String
    End Class
End Namespace

Namespace TALMEBEX.LAClinicCountiesController.Interface.Services
    Public Interface ILocalAgencyService
        Function GetClinic(clinicId As Guid) As BusinessEntities.cClinicList
    End Interface

    Public Class LocalAgencyService
        Implements ILocalAgencyService

        Private ReadOnly _clinics As List(Of BusinessEntities.cClinicList)

        Public Sub New(clinics As List(Of BusinessEntities.cClinicList))
            _clinics = clinics
        End Sub

        Public Function GetClinic(clinicId As Guid) As BusinessEntities.cClinicList Implements ILocalAgencyService.GetClinic
            Return _clinics.FirstOrDefault(Function(c) c.ID = clinicId)
        End Function
    End Class
End Namespace

Namespace TALMEBEX.FoodRuleController.Interface.BusinessEntities
    Public Class cFoodCategoryReadOnly
        Public Property ID As Guid
        Public Property Name As String
        Public Property ActiveIn As Boolean
    End Class
End Namespace

Namespace TALMEBEX.FoodRuleController.Interface.Services
    Public Interface IFoodRuleService
        Function GetFoodCategories(includeInactive As Boolean, refresh As Boolean) As ClientList(Of BusinessEntities.cFoodCategoryReadOnly)
    End Interface

    Public Class FoodRuleService
        Implements IFoodRuleService

        Private ReadOnly _categories As List(Of BusinessEntities.cFoodCategoryReadOnly)

        Public Sub New(categories As List(Of BusinessEntities.cFoodCategoryReadOnly))
            _categories = categories
        End Sub

        Public Function GetFoodCategories(includeInactive As Boolean, refresh As Boolean) As ClientList(Of BusinessEntities.cFoodCategoryReadOnly) Implements IFoodRuleService.GetFoodCategories
            Return New ClientList(Of BusinessEntities.cFoodCategoryReadOnly)(_categories.Where(Function(c) includeInactive OrElse c.ActiveIn))
        End Function
    End Class
End Namespace

Namespace TALMEBEX.GrowthDataController.Interface.BusinessEntities
    ''' <summary>The reference weight for an age.</summary>
    Public Class cGrowthData
        Public Property AgeInMonths As Integer
        Public Property MedianWeight As Decimal
    End Class
End Namespace

Namespace TALMEBEX.GrowthDataController.Interface.Services
    Public Interface IGrowthDataService
        Function GetGrowthData(ageInMonths As Integer) As BusinessEntities.cGrowthData
    End Interface

    Public Class GrowthDataService
        Implements IGrowthDataService

        Private ReadOnly _growthData As List(Of BusinessEntities.cGrowthData)

        Public Sub New(growthData As List(Of BusinessEntities.cGrowthData))
            _growthData = growthData
        End Sub

        ''' <summary>The reference of the nearest age at or below the one asked for.</summary>
        Public Function GetGrowthData(ageInMonths As Integer) As BusinessEntities.cGrowthData Implements IGrowthDataService.GetGrowthData
            Return _growthData.Where(Function(g) g.AgeInMonths <= ageInMonths).OrderByDescending(Function(g) g.AgeInMonths).FirstOrDefault()
        End Function
    End Class
End Namespace
