Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SecurityController.Interface.Services

Public Class ShellTests
    <Fact>
    Public Sub MenuOpensTheScreenWithItsToolbarAndMessageBoard()
        Using session As New Session()
            ' The Session constructor has already opened the screen through the menu topic.
            Assert.NotNull(session.View)
            Dim items = session.Shell.MainToolbar.Items.Cast(Of ToolStripItem)().ToList()
            Assert.Equal("&Save", items(0).Text)
            ' The second item's text is pinned only by its length.
            Assert.Equal(185, items(1).Text.Length)
            Assert.Equal({"Merge", "Delete", "Refresh"}, items.Skip(2).Select(Function(b) b.ToolTipText))
            ' Before anything is retrieved, the three buttons are disabled but already carry
            ' images.
            Assert.All(items.Skip(2), Sub(b) Assert.False(b.Enabled OrElse b.Image Is Nothing))
            Assert.True(session.Shell.MessageBoard.Visible)
            Assert.True(session.Find(Of Button)("btnRetrieve").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub CloseViewWithNothingPendingRemovesTheScreen()
        Using session As New Session()
            Dim e As New EventArgs(Of Boolean)(False)
            session.Fire("CloseYourView", e)

            ' The view sets Data to True when nothing is pending, which agrees to the close.
            Assert.True(e.Data)
            Assert.Null(session.View)
            Assert.Empty(session.Shell.MainToolbar.Items)
            ' Closing the view removes its toolbar items and hides the message board.
            Assert.False(session.Shell.MessageBoard.Visible)
            session.Fire("CloseYourView", New EventArgs(Of Boolean)(True))
            ' Firing the close topic a second time, with no view open, shows no message box.
            Assert.Empty(session.Shown)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindowWithPendingChangesCanBeCancelled()
        Using session As New Session()
            session.MergeMariasComment()
            session.Answer(DialogResult.Cancel)
            ' OnFormClosing fires "Close" and cancels the close when a view answers False. Here
            ' the Cancel answer to the save question keeps the window open.
            session.Shell.Close()

            Assert.Equal({"Do you want to save your changes?"}, session.Shown)
            Assert.True(session.Shell.Visible)
            Assert.NotNull(session.View)
        End Using
    End Sub

    <Fact>
    Public Sub UserWithoutAccessGetsAReadOnlyScreen()
        Using session As New Session()
            ' A security service built from empty settings is registered, and the screen is then
            ' reopened so that it takes the new service.
            session.Shell.RootWorkItem.Services.Add(Of ISecurityService)(New SecurityService(New Dictionary(Of String, String)))
            session.Fire("CloseYourView", New EventArgs(Of Boolean)(True))
            session.Fire("Merge Utility", EventArgs.Empty)

            Assert.False(session.Find(Of Button)("btnRetrieve").Enabled)
            Assert.True(session.Find(Of TextBox)("txtFromFamily").ReadOnly)
        End Using
    End Sub
End Class
