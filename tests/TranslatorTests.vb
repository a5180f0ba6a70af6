Imports TALMEBEX.Infrastructure.Library.EntityTranslators
Imports TALMEBEX.MergeUtility.EntityTranslators
Imports TALMEBEX.MergeUtility.Interface.BusinessEntities
Imports TALMEBEX.Services.SystemAdministration.BusinessObjects

Public Class TranslatorTests
    <Fact>
    Public Sub MergeEntityGoesToTheServiceAndBack()
        Dim translator As New EntityTranslatorService()
        ' Both translators are registered so that Translate can convert in each direction.
        translator.RegisterEntityTranslator(New MergeUtilityEntityTranslator())
        translator.RegisterEntityTranslator(New MergeUtiltityDataChangeTranslator())
        Dim target = Guid.NewGuid()
        Dim records = {Guid.NewGuid(), Guid.NewGuid()}
        Dim entity As New cMergeUtilityEntity With {.Disconnected = True}
        entity.ServiceMessages.Add("queued")
        ' The first change carries a target ID and two record IDs.
        entity.cMergeUtilityDataChangeList.Add(New cMergeUtilityDataChange With {.TableName = "Comment", .ChangeToId = target, .RecordId = records.ToList()})
        ' The second change carries a set clause, uses the target only as its record, and leaves
        ' ChangeToId unset.
        entity.cMergeUtilityDataChangeList.Add(New cMergeUtilityDataChange With {.TableName = "IncomeFamily", .SetClause = "set Description = 'Ana'", .RecordId = New List(Of Guid) From {target}})

        Dim sent = translator.Translate(Of MergeUtilityEntity)(entity)
        ' The forward translation carries the record IDs, target and set clause across unchanged.
        Assert.Equal(records, sent.MergeUtilityDataChangeList(0).RecordId)
        Assert.Equal(target, sent.MergeUtilityDataChangeList(0).ChangeToId)
        Assert.Equal("set Description = 'Ana'", sent.MergeUtilityDataChangeList(1).SetClause)

        Dim back = translator.Translate(Of cMergeUtilityEntity)(sent)
        ' The translation back keeps Disconnected and the service messages.
        Assert.True(back.Disconnected)
        Assert.Equal({"queued"}, back.ServiceMessages)
        Assert.Equal(records, back.cMergeUtilityDataChangeList(0).RecordId)
        Assert.Equal(target, back.cMergeUtilityDataChangeList(0).ChangeToId)
        Assert.Equal("IncomeFamily", back.cMergeUtilityDataChangeList(1).TableName)
        ' A ChangeToId that was never set comes back as Guid.Empty, the default for the Guid value
        ' type.
        Assert.Equal(Guid.Empty, back.cMergeUtilityDataChangeList(1).ChangeToId)
    End Sub
End Class
