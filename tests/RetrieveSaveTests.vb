''' <summary>
''' Tests the Retrieve step that fills the From and To trees from two family numbers, the ways it
''' refuses input, and the Save and Refresh paths. Results are checked against Session.Stored, which
''' rereads the clinic server, and Session.Shown, which records the message-box texts. Most tests
''' start with MergeMariasComment, which leaves one Comment and one Anthro change pending. Input
''' errors go to the message board, while lookup, permission, save and refusal messages arrive as
''' message boxes.
''' </summary>
Public Class RetrieveSaveTests
    <Fact>
    Public Sub RetrieveFillsBothTreesAndEnablesTheButtons()
        Using session As New Session()
            session.Retrieve("1001", "1002")

            ' The first ten children of the family node precede the participants, so Skip(10)
            ' leaves only the participant names.
            Assert.Equal({"Maria Lopez", "Sofia Lopez"}, session.Texts("From").Skip(10))
            Assert.Equal({"Duplicate record made at the east clinic"}, session.Texts("To", "Maria Lopez", "Comments"))
            Assert.Equal({"6001 0000 0001"}, session.Texts("From", "EBT Cards"))
            Assert.StartsWith("Eastside Clinic", session.Texts("To", "Clinics").Single())
            Assert.Contains("FM Checkbooks", session.Texts("From", "Maria Lopez"))
            Assert.True(session.Button("Merge").Enabled AndAlso session.Button("Delete").Enabled AndAlso session.Button("Refresh").Enabled)
            ' A successful retrieve shows no message box.
            Assert.Empty(session.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub RetrieveRefusesMissingEqualUnknownAndForbiddenFamilies()
        Using session As New Session()
            session.Retrieve("", "1002")
            ' Each refusal replaces the board's content, so Equal sees only the newest message.
            Assert.Equal({"From Family ID is required."}, session.Board)
            session.Retrieve("1001", "1001")
            Assert.Equal({"From Family ID and To Family ID must be different."}, session.Board)

            session.Retrieve("9999", "1002")
            ' An unknown family is reported in a message box, not on the board.
            Assert.Equal({"Family 9999 cannot be found."}, session.Shown)
            session.Retrieve("1003", "1002")
            ' Shown accumulates over the whole session, so only its last entry is checked here.
            Assert.Equal("You do not have permissions to the FROM Family.", session.Shown.Last())
            ' The refused retrieve leaves the From tree empty and Merge disabled.
            Assert.Empty(session.Find(Of TreeView)("tvFrom").Nodes)
            Assert.False(session.Button("Merge").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SaveSendsTheMergeAndRereadsWhatTheServerHolds()
        Using session As New Session()
            session.MergeMariasComment()
            session.Answer(DialogResult.Yes)
            session.Press("&Save")

            Assert.Equal({"Are you sure you want to Save these changes?"}, session.Shown)
            Assert.Empty(session.Pending())
            Dim stored = session.Stored(1002).cBenefitFamilyList(0).cFamilyMemberList(0).cParticipantList(0)
            ' The To participant's existing comment comes first, followed by the merged one.
            Assert.Equal({"Duplicate record made at the east clinic", "Moved from the county office"}, stored.cCommentList.Select(Function(c) c.CommentTx))
            ' The merged anthro now points at the To participant's ID.
            Assert.Equal(stored.ID, stored.cAnthroList.Single().Part_ID)
            Assert.Equal(2, session.Texts("To", "Maria Lopez", "Comments").Count)
            ' Family 1001's participant started with two comments and gave up one, leaving 2 - 1 =
            ' 1.
            Assert.Single(session.Stored(1001).cBenefitFamilyList(0).cFamilyMemberList(0).cParticipantList(0).cCommentList)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshWithPendingChangesAsksFirst()
        Using session As New Session()
            session.MergeMariasComment()
            ' Cancel on the save question stops the refresh, so the To tree and the pending
            ' changes stay as they were.
            session.Answer(DialogResult.Cancel)
            session.Press("Refresh")

            Assert.Equal({"Do you want to save your changes?"}, session.Shown)
            Assert.Equal(2, session.Texts("To", "Maria Lopez", "Comments").Count)
            Assert.Equal({"Comment: 1", "Anthro: 1"}, session.Pending())

            ' No discards the pending merge, and the refresh rereads the To tree, bringing it back
            ' to one comment.
            session.Answer(DialogResult.No)
            session.Press("Refresh")
            Assert.Single(session.Texts("To", "Maria Lopez", "Comments"))
        End Using
    End Sub

    <Fact>
    Public Sub SavingFromRefreshIsRefusedWhileTheBoardShowsErrors()
        Using session As New Session()
            session.MergeMariasComment()
            session.Check("Maria Lopez", "Comments", "Prefers morning appointments")
            session.Select("To", "Sofia Lopez")
            ' This second merge is refused with the Adult and Non-Adult message.
            session.Press("Merge")
            session.Answer(DialogResult.Yes)
            ' Yes is given to the save question, but the save is refused while the board shows the
            ' error. That error is displayed as the second message box.
            session.Press("Refresh")

            Assert.Equal("Do you want to save your changes?", session.Shown(0))
            Assert.StartsWith("The participants cannot be merged", session.Shown(1))
            Assert.Equal({"Comment: 1", "Anthro: 1"}, session.Pending())
            ' The server still holds the To participant's single comment, so nothing was saved.
            Assert.Single(session.Stored(1002).cBenefitFamilyList(0).cFamilyMemberList(0).cParticipantList(0).cCommentList)
        End Using
    End Sub

    <Fact>
    Public Sub SaveIsRefusedWhileAFromParticipantLacksAnApplication()
        Using session As New Session()
            session.Retrieve("1001", "1002")
            ' Every From application is checked, so after the merge Maria Lopez has none left.
            For Each application As TreeNode In session.Node("From", "Maria Lopez", "Applications").Nodes
                application.Checked = True
            Next
            session.Select("From", "Maria Lopez")
            session.Select("To", "Maria Lopez")
            session.Press("Merge")
            session.Answer(DialogResult.Yes)
            session.Press("&Save")

            ' Shown(1) is the box that follows the save confirmation, and its text is compared
            ' after Trim.
            Assert.Equal("Maria Lopez has no Application.", session.Shown(1).Trim())
            ' The two checked applications make up one pending change with two records.
            Assert.Contains("Application: 2", session.Pending())
            ' The refused save leaves the server's To participant with its one application.
            Assert.Single(session.Stored(1002).cBenefitFamilyList(0).cFamilyMemberList(0).cParticipantList(0).cApplicationList)
        End Using
    End Sub
End Class
