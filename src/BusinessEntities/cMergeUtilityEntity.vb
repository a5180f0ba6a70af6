Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace [Interface].BusinessEntities
    ''' <summary>
    ''' The pending merge: one change per table and target, sent to MergeBenefitFamilyData on Save.
    ''' </summary>
    Public Class cMergeUtilityEntity
        Public Property Disconnected As Boolean
        Public Property SessionID As Guid
        Public Property FromId As Guid
        Public Property ToId As Guid
        Public Property ServiceMessages As New ClientList(Of String)
        Public Property cMergeUtilityDataChangeList As New ClientList(Of cMergeUtilityDataChange)
    End Class

    ''' <summary>
    ''' Moves the records of RecordId under ChangeToId, or sets the columns of SetClause on them.
    ''' </summary>
    Public Class cMergeUtilityDataChange
        Public Property ChangeToId As Guid
        Public Property RecordId As List(Of Guid)
        Public Property TableName As String
        Public Property SetClause As String
    End Class
End Namespace
