Imports vellaLix.Data

Public Class AccountPresenterTests
    Inherits DatabaseTest

    <Fact>
    Public Sub UpdateCommitsAccountsAddedAndRemovedInTheList()
        Dim view = Substitute.For(Of IAccount)()
        Dim presenter As New AccountPresenter(view)
        ' Checks that the constructor handed its own AccountList to the view, so changes made to
        ' that list are what Update commits.
        view.Received().AccountList = presenter.AccountList
        presenter.AccountList.Add(New Account(presenter.uOW))
        presenter.AccountList.Add(New Account(presenter.uOW))
        presenter.Update()
        Assert.Equal(2, New XPCollection(Of Account)(NewUow()).Count)

        Dim again As New AccountPresenter(view)
        Assert.Equal(2, again.AccountList.Count)
        ' With DeleteObjectOnRemove set, Remove also deletes the account in the list's session, so
        ' the next Update commits a delete and leaves 1 of the 2.
        again.AccountList.DeleteObjectOnRemove = True
        again.AccountList.Remove(again.AccountList(0))
        again.Update()
        Assert.Equal(1, New XPCollection(Of Account)(NewUow()).Count)
    End Sub

End Class
