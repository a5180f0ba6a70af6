' Stand-in for the clinic web services (IClinicProxyService and ISystemAdminClinicService) and their
' data objects: one small in-memory server, loaded from SampleData.xml, that reads, saves and merges
' benefit families. The same file holds the other stand-ins' data.
Imports System.IO
Imports System.Text.RegularExpressions
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Namespace TALMEBEX.Services.ClinicServices.BusinessObjects
    ''' <summary>The family's dataset as the service sends it: its entities as XML.</summary>
    Public Class BenefitFamilyDatasetEntity
        Public Property Xml As String
    End Class
End Namespace

Namespace TALMEBEX.Services.SystemAdministration.BusinessObjects
    Public Class MergeUtilityEntity
        Public Property Disconnected As Boolean
        Public Property SessionID As Guid
        Public Property FromId As Guid
        Public Property ToId As Guid
        Public Property ServiceMessages As String()
        Public Property MergeUtilityDataChangeList As MergeUtilityDataChange()
    End Class

    Public Class MergeUtilityDataChange
        Public Property ChangeToId As Guid
        Public Property RecordId As Guid()
        Public Property TableName As String
        Public Property SetClause As String
    End Class
End Namespace

Namespace TALMEBEX.SystemAdminCSProxyService
    Public Interface ISystemAdminClinicService
        Function MergeBenefitFamilyData(entity As MergeUtilityEntity) As MergeUtilityEntity
    End Interface
End Namespace

Namespace TALMEBEX.ClinicProxyService
    Public Interface IClinicProxyService
        Function GetBenefitFamilyByFFFamilyId(ffFamilyId As Integer, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity
        Function GetBenefitFamilyById(id As Guid, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity
        Function SaveBenefitFamily(dataset As BenefitFamilyDatasetEntity, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity
    End Interface

    ''' <summary>Everything the stand-ins serve, as SampleData.xml holds it.</summary>
    Public Class SampleData
        Public Property Families As New List(Of cBenefitFamilyDatasetEntity)
        Public Property ErrorMessages As New List(Of ErrorMessageController.Interface.BusinessEntities.cErrorMessage)
        Public Property Clinics As New List(Of LAClinicCountiesController.Interface.BusinessEntities.cClinicList)
        Public Property FoodCategories As New List(Of FoodRuleController.Interface.BusinessEntities.cFoodCategoryReadOnly)
        Public Property GrowthData As New List(Of GrowthDataController.Interface.BusinessEntities.cGrowthData)

        Public Shared Function Load(path As String) As SampleData
            Return FromXml(Of SampleData)(File.ReadAllText(path))
        End Function
    End Class

    ''' <summary>The clinic server: each family is stored as one dataset (the family and its appointments).</summary>
    Public Class ClinicServer
        Implements IClinicProxyService, SystemAdminCSProxyService.ISystemAdminClinicService

        Private ReadOnly _families As List(Of cBenefitFamilyDatasetEntity)

        Public Sub New(families As List(Of cBenefitFamilyDatasetEntity))
            _families = families
        End Sub

        Private Function Stored(match As Func(Of cBenefitFamily, Boolean)) As cBenefitFamilyDatasetEntity
            Return _families.FirstOrDefault(Function(d) d.cBenefitFamilyList.Any(match))
        End Function

        ''' <summary>A fresh copy of the dataset; without EBT no cards or issuances, without farmers market no checkbooks.</summary>
        Private Function Read(dataset As cBenefitFamilyDatasetEntity, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity
            If dataset Is Nothing Then Return Nothing
            Dim copy = dataset.CloneMe()
            For Each family In copy.cBenefitFamilyList
                If Not isEBT Then family.cIncomeFamilyList.ForEach(Sub(f) f.cEBTCardList.Clear())
                For Each participant In family.AllParticipants
                    If Not isEBT Then participant.cParticipantEBTIssuanceList.Clear()
                    If Not isFarmersMarket Then participant.cFMCheckBookList.Clear()
                Next
            Next
            If Not includeAppointments Then copy.cAppointmentList.Clear()
            Return New BenefitFamilyDatasetEntity With {.Xml = ToXml(copy)}
        End Function

        Public Function GetBenefitFamilyByFFFamilyId(ffFamilyId As Integer, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity Implements IClinicProxyService.GetBenefitFamilyByFFFamilyId
            Return Read(Stored(Function(f) f.FFFamilyId = ffFamilyId), isEBT, includeAppointments, isFarmersMarket)
        End Function

        Public Function GetBenefitFamilyById(id As Guid, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity Implements IClinicProxyService.GetBenefitFamilyById
            Return Read(Stored(Function(f) f.ID = id), isEBT, includeAppointments, isFarmersMarket)
        End Function

        ''' <summary>Applies the deleted lists, stores the records carried, and returns the family (none once deleted).</summary>
        Public Function SaveBenefitFamily(dataset As BenefitFamilyDatasetEntity, isEBT As Boolean, includeAppointments As Boolean, isFarmersMarket As Boolean) As BenefitFamilyDatasetEntity Implements IClinicProxyService.SaveBenefitFamily
            Dim carried = FromXml(Of cBenefitFamilyDatasetEntity)(dataset.Xml)
            Dim familyId = carried.cBenefitFamilyList.Concat(carried.cBenefitFamilyDeletedList).First().ID
            Dim target = Stored(Function(f) f.ID = familyId)
            Store(target, carried)
            If target.cBenefitFamilyList.Count = 0 Then
                _families.Remove(target)
                Return Nothing
            End If
            Return Read(target, isEBT, includeAppointments, isFarmersMarket)
        End Function

        ''' <summary>
        ''' Copies the carried record's values onto the stored one, adds or stores each carried child
        ''' record, and removes the child records that its deleted lists name.
        ''' </summary>
        Private Sub Store(target As Object, carried As Object)
            For Each prop In target.GetType().GetProperties().Where(Function(p) p.CanWrite)
                Dim carriedList = TryCast(prop.GetValue(carried), IList)
                If carriedList Is Nothing Then
                    prop.SetValue(target, prop.GetValue(carried))
                    Continue For
                End If
                Dim deleted = prop.Name.EndsWith("DeletedList")
                Dim list = DirectCast(target.GetType().GetProperty(prop.Name.Replace("DeletedList", "List")).GetValue(target), IList)
                For Each item As cEntity In carriedList
                    Dim existing = list.Cast(Of cEntity)().FirstOrDefault(Function(e) e.ID = item.ID)
                    If deleted Then
                        list.Remove(existing)
                    ElseIf existing Is Nothing Then
                        list.Add(item)
                    Else
                        Store(existing, item)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Moves each named record under the record of ChangeToId, or sets the columns of the set
        ''' clause; a set column that linked the record to its parent moves it under the new one.
        ''' </summary>
        Public Function MergeBenefitFamilyData(entity As MergeUtilityEntity) As MergeUtilityEntity Implements SystemAdminCSProxyService.ISystemAdminClinicService.MergeBenefitFamilyData
            For Each change In entity.MergeUtilityDataChangeList
                For Each recordId In change.RecordId
                    Dim found = Find(recordId)
                    If Not change.ChangeToId.Equals(Guid.Empty) Then
                        MoveUnder(found, change.ChangeToId)
                        Continue For
                    End If
                    For Each column As Match In Regex.Matches(change.SetClause, "(\w+)\s*=\s*'((?:[^']|'')*)'")
                        Dim prop = found.Item1.GetType().GetProperty(column.Groups(1).Value, BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
                        Dim value = column.Groups(2).Value.Replace("''", "'")
                        If prop.PropertyType Is GetType(Guid) AndAlso prop.GetValue(found.Item1).Equals(found.Item3.ID) Then
                            MoveUnder(found, Guid.Parse(value))
                        Else
                            prop.SetValue(found.Item1, If(prop.PropertyType Is GetType(Guid), CObj(Guid.Parse(value)), value))
                        End If
                    Next
                Next
            Next
            Return entity
        End Function

        ''' <summary>The stored record with this ID, the list that holds it and the record that holds the list.</summary>
        Private Function Find(id As Guid) As Tuple(Of cEntity, IList, cEntity)
            Return _families.Select(Function(d) Find(id, d)).FirstOrDefault(Function(f) f IsNot Nothing)
        End Function

        Private Function Find(id As Guid, owner As Object) As Tuple(Of cEntity, IList, cEntity)
            Dim lists = owner.GetType().GetProperties().Where(Function(p) p.CanWrite AndAlso p.PropertyType.Name.StartsWith("ClientList") AndAlso Not p.Name.EndsWith("DeletedList")).Select(Function(p) p.GetValue(owner))
            For Each list As IList In lists.Where(Function(l) l IsNot Nothing)
                For Each item In list.OfType(Of cEntity)()
                    If item.ID = id Then Return Tuple.Create(item, list, TryCast(owner, cEntity))
                    Dim found = Find(id, item)
                    If found IsNot Nothing Then Return found
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>Moves the record into the same kind of list under the new parent, re-pointing its links to the old one.</summary>
        Private Sub MoveUnder(found As Tuple(Of cEntity, IList, cEntity), newParentId As Guid)
            Dim newParent = Find(newParentId).Item1
            found.Item2.Remove(found.Item1)
            For Each link In found.Item1.GetType().GetProperties().Where(Function(p) p.CanWrite AndAlso p.Name <> "ID" AndAlso Equals(p.GetValue(found.Item1), found.Item3.ID))
                link.SetValue(found.Item1, newParentId)
            Next
            Dim target = newParent.GetType().GetProperties().First(Function(p) p.PropertyType Is found.Item2.GetType() AndAlso Not p.Name.EndsWith("DeletedList"))
            DirectCast(target.GetValue(newParent), IList).Add(found.Item1)
        End Sub
    End Class
End Namespace
