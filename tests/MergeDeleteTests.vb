Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

''' <summary>
''' Each test opens its own Session, which composes a fresh shell and services from the sample
''' files. The session's timer answers the message boxes that a step raises, taking the queued
''' Answer values in order and OK once the queue is empty.
''' </summary>
Public Class MergeDeleteTests
    <Fact>
    Public Sub ParticipantMergeMovesTheCheckedRecordsToTheToParticipant()
        Using session As New Session()
            session.Retrieve("1001", "1002")
            ' Node walks the From tree by child texts below the family node and takes the first
            ' match. Nodes(0) is the first application under Maria Lopez, so only that one record
            ' is checked.
            session.Node("From", "Maria Lopez", "Applications").Nodes(0).Checked = True
            session.Check("Maria Lopez", "Comments", "Moved from the county office")
            session.Check("Maria Lopez", "Comments", "Prefers morning appointments")
            session.Node("From", "Maria Lopez", "Anthros").Nodes(0).Checked = True
            session.Node("From", "Maria Lopez", "Income Determinations").Nodes(0).Checked = True
            session.Select("From", "Maria Lopez")
            session.Select("To", "Maria Lopez")
            session.Press("Merge")

            ' Assert.Equal compares the sequences element by element, so the order of the pending
            ' changes matters as well as each record count. The two checked comments form one
            ' Comment change that holds two record IDs.
            Assert.Equal({"IncomeDeterm: 1", "AdjunctEligibility: 1", "Application: 1", "RiskHeader: 1", "SignatureImage: 1", "Comment: 2", "Anthro: 1"}, session.Pending())
            ' The To participant starts with one comment, and the two moved comments are added to
            ' it, so 1 + 2 = 3.
            Assert.Equal(3, session.Texts("To", "Maria Lopez", "Comments").Count)
            Assert.Equal(2, session.Texts("To", "Maria Lopez", "Applications").Count)
            Assert.Equal(2, session.Texts("To", "Maria Lopez", "Income Determinations").Count)
            ' The single checked income determination has left the From side, and the To side now
            ' holds two of them.
            Assert.Empty(session.Texts("From", "Maria Lopez", "Income Determinations"))
            Assert.Single(session.Texts("From", "Maria Lopez", "Applications"))

            ' Pressing Merge is not needed here: selecting both Sofia Lopez nodes is enough to
            ' fill the board. The earlier content is replaced rather than added to, which is why
            ' Equal matches exactly one message.
            session.Select("From", "Sofia Lopez")
            session.Select("To", "Sofia Lopez")
            Assert.Equal({"The birth dates of the From and To participants differ."}, session.Board)
        End Using
    End Sub

    <Fact>
    Public Sub FamilyMergeMovesFamilyRecordsAndTheEBTCards()
        Using session As New Session()
            session.Retrieve("1001", "1002")
            session.Node("From", "Addresses").Nodes(0).Checked = True
            ' Only the first node under each of Addresses, Clinics and Scanned Documents is
            ' checked.
            session.Node("From", "Clinics").Nodes(0).Checked = True
            session.Node("From", "Scanned Documents").Nodes(0).Checked = True
            ' The "EBT Cards" group node itself is checked, not one of its children. This still
            ' yields an EBTCard change with one record.
            session.Node("From", "EBT Cards").Checked = True
            ' With no path, Select picks the family node of each tree, so the merge works at
            ' family level.
            session.Select("From")
            session.Select("To")
            session.Press("Merge")

            Assert.Equal({"EBTCard: 1", "FamilyAddress: 1", "FamilyClinic: 1", "ScannedDocument: 1"}, session.Pending())
            ' The moved card is listed after the card the To family already had.
            Assert.Equal({"6001 0000 0002", "6001 0000 0001"}, session.Texts("To", "EBT Cards"))
            Assert.Empty(session.Texts("From", "EBT Cards"))
            Assert.Equal(2, session.Texts("To", "Addresses").Count)

            ' The single Yes answers the save confirmation.
            session.Answer(DialogResult.Yes)
            session.Press("&Save")
            ' Stored rereads family 1002 from the clinic server, so this count checks what was
            ' saved rather than what the tree shows.
            Assert.Equal(2, session.Stored(1002).cBenefitFamilyList(0).CurrentEndorserIncomeFamily.cEBTCardList.Count)
            Assert.Equal({"Scanned Documents 1"}, session.Texts("To", "Scanned Documents"))
        End Using
    End Sub

    <Fact>
    Public Sub DeletedParticipantLeavesTheFamilyOnSave()
        Using session As New Session()
            session.Retrieve("1001", "1002")
            session.Select("From", "Sofia Lopez")
            session.Answer(DialogResult.Yes, DialogResult.Cancel, DialogResult.Yes)
            session.Press("Delete")
            session.Press("Refresh")
            ' Sofia Lopez has already left the From tree before anything is saved.
            Assert.DoesNotContain("Sofia Lopez", session.Texts("From"))
            session.Press("&Save")

            Assert.Equal({"Are you sure you want to delete this Participant?", "Do you want to save your changes?", "Are you sure you want to Save these changes?"}, session.Shown)
            Dim stored = session.Stored(1001)
            Assert.Equal({"Maria"}, stored.cBenefitFamilyList(0).cFamilyMemberList.Select(Function(m) m.FirstName))
            ' The appointment whose type code is "1" keeps exactly one appointment participant in
            ' the stored family.
            Assert.Single(stored.cAppointmentList.Single(Function(a) a.AppointmentTypeCd = "1").cAppointmentParticipantList)
            ' Skip(10) passes over the family node's first ten children, which come before the
            ' participant nodes in this sample.
            Assert.Equal({"Maria Lopez"}, session.Texts("From").Skip(10))
        End Using
    End Sub

    <Fact>
    Public Sub DeletedFamilyLeavesTheServerAndTheRecentFamiliesOnSave()
        Using session As New Session()
            session.Retrieve("1004", "1002")
            session.Select("From")
            session.Answer(DialogResult.Yes, DialogResult.Yes)
            session.Press("Delete")
            ' Deleting the From family empties its tree at once, before the Save.
            Assert.Empty(session.Find(Of TreeView)("tvFrom").Nodes)
            session.Press("&Save")

            Assert.Equal({"Are you sure you want to delete this Family?", "Are you sure you want to Save these changes?"}, session.Shown)
            ' Stored gives Nothing because the server returns no dataset for 1004.
            Assert.Null(session.Stored(1004))
            Dim recent = session.Shell.RootWorkItem.Services.Get(Of IClinicServicesDataModuleService)().RecentlyReadFamilies
            ' After the save, the recent-families list holds only the To family's benefit family
            ' ID.
            Assert.Equal({session.Stored(1002).cBenefitFamilyList(0).ID}, recent.Select(Function(r) r.BenefitFamilyId))
        End Using
    End Sub

    <Fact>
    Public Sub RefusedMergesAndDeletionsChangeNothing()
        Using session As New Session()
            session.Retrieve("1001", "1002")
            session.Check("Maria Lopez", "Comments", "Moved from the county office")
            session.Select("From", "Maria Lopez")
            session.Select("To", "Sofia Lopez")
            session.Press("Merge")
            ' A Maria Lopez comment is checked, but the merge is refused because one participant
            ' is an Adult and the other a Non-Adult.
            Assert.Contains("The participants cannot be merged: one Participant is an Adult and the other is a Non-Adult.", session.Board)

            ' The node is kept in a variable so that its colour can be read after the refused
            ' merge.
            Dim application = session.Node("From", "Sofia Lopez", "Applications").Nodes(0)
            application.Checked = True
            session.Select("From", "Sofia Lopez")
            session.Press("Merge")
            Assert.Contains("The Application has the same date as one that the To side already holds.", session.Board)
            ' The refused record is marked in LightCoral.
            Assert.Equal(Color.LightCoral, application.BackColor)
            ' Neither refused merge left a pending change.
            Assert.Empty(session.Pending())

            session.Select("From", "Maria Lopez")
            session.Answer(DialogResult.Yes, DialogResult.Yes)
            session.Press("Delete")
            ' Both reasons for refusing the delete appear on the board, in this order.
            Assert.Equal({"The Participant has critical data and cannot be deleted.", "Maria Lopez is the Endorser of other participants and cannot be deleted."}, session.Board)
            session.Select("From")
            session.Press("Delete")
            Assert.Equal({"The Family has critical data and cannot be deleted."}, session.Board)
            ' Both participants remain after the refused deletes.
            Assert.Equal({"Maria Lopez", "Sofia Lopez"}, session.Texts("From").Skip(10))
        End Using
    End Sub
End Class
