' Converts merge-utility entities and their data-change records between client business objects
' (the c-prefixed types) and service-side entity types, with one translator class per pair. Each
' class overrides both directions of EntityMapperTranslator. The entity translator does not map
' its nested changes itself but passes them to the translator service, so a translator for the
' change types has to be reachable through that service. Going to the service, lists become
' arrays; coming back, arrays are wrapped in new List or ClientList instances.
Imports TALMEBEX.Infrastructure.Library.EntityTranslators
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.MergeUtility.Interface.BusinessEntities
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects


Namespace EntityTranslators

    Public Class MergeUtiltityDataChangeTranslator
        Inherits EntityMapperTranslator(Of cMergeUtilityDataChange, MergeUtilityDataChange)

        ''' <summary>
        ''' ToArray copies the record ids, so later edits to the business list do not reach the
        ''' service entity; a null RecordId throws here.
        ''' </summary>
        Protected Overrides Function BusinessToService(service As IEntityTranslatorService, value As cMergeUtilityDataChange) As MergeUtilityDataChange
            Return New MergeUtilityDataChange With {
            .ChangeToId = value.ChangeToId,
            .RecordId = value.RecordId.ToArray,
            .TableName = value.TableName,
            .SetClause = value.SetClause}
        End Function

        ''' <summary>
        ''' New List copies the incoming id array rather than sharing it; a null array raises
        ''' ArgumentNullException.
        ''' </summary>
        Protected Overrides Function ServiceToBusiness(service As IEntityTranslatorService, value As MergeUtilityDataChange) As cMergeUtilityDataChange
            Return New cMergeUtilityDataChange With {
                            .ChangeToId = value.ChangeToId,
                            .RecordId = New List(Of System.Guid)(value.RecordId),
                            .TableName = value.TableName,
                            .SetClause = value.SetClause}
        End Function
    End Class

    Public Class MergeUtilityEntityTranslator
        Inherits EntityMapperTranslator(Of cMergeUtilityEntity, MergeUtilityEntity)

        ''' <summary>
        ''' ServiceMessages becomes an array, and the change list is turned into an array and passed
        ''' as a whole to service.Translate.
        ''' </summary>
        Protected Overrides Function BusinessToService(service As IEntityTranslatorService, value As cMergeUtilityEntity) As MergeUtilityEntity
            Return New MergeUtilityEntity With {
                .Disconnected = value.Disconnected,
                .SessionID = value.SessionID,
                .FromId = value.FromId,
                .ServiceMessages = value.ServiceMessages.ToArray,
                .ToId = value.ToId,
                .MergeUtilityDataChangeList = service.Translate(Of MergeUtilityDataChange())(value.cMergeUtilityDataChangeList.ToArray)}
        End Function

        Protected Overrides Function ServiceToBusiness(service As IEntityTranslatorService, value As MergeUtilityEntity) As cMergeUtilityEntity
            Dim result = New cMergeUtilityEntity With {
                    .Disconnected = value.Disconnected,
                    .SessionID = value.SessionID,
                    .FromId = value.FromId,
                    .ServiceMessages = New TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of String)(value.ServiceMessages),
                    .ToId = value.ToId}

            ' The nested changes go through the service first, then are wrapped in a ClientList
            ' and assigned after the object initializer.
            Dim cMergeUtilityDataChanges = service.Translate(Of cMergeUtilityDataChange())(value.MergeUtilityDataChangeList)

            result.cMergeUtilityDataChangeList = New TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of cMergeUtilityDataChange)(cMergeUtilityDataChanges)

            Return result
        End Function
    End Class

End Namespace
