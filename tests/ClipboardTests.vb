Imports ZalvaRen.Cimera.Common
Imports ZalvaRen.Cimera.UI

''' <summary>
''' The client clipboard on the items of a server of its own (ItemsFixture); the items added by
''' ID are looked up through Session.Query.
''' </summary>
Public Class ClipboardTests
    Implements IClassFixture(Of ItemsFixture)

    Private ReadOnly mzItems As ItemsFixture

    Public Sub New(ByVal rzItems As ItemsFixture)
        mzItems = rzItems
    End Sub

    <Fact>
    Public Sub ClipboardHoldsItemsAddedByIdOrAsObjects()
        Dim zErr As New ErrorInfo
        Dim strFirst As String = mzItems.NewItem(mzItems.CableType, "Clip first").ObjectID
        Dim zSecond As CIObject = mzItems.NewItem(mzItems.CableType, "Clip second")
        Dim strThird As String = mzItems.NewItem(mzItems.CableType, "Clip third").ObjectID
        Dim zClipboard As New CimeraClipboard(mzItems.Admin)

        ' Items added by ID are fetched from the server, each once.
        Assert.Equal(0, zClipboard.Add(strFirst, zErr))
        Assert.Equal(0, zClipboard.Add(New KeyList(strFirst & "," & strThird), zErr))
        Assert.Equal(0, zClipboard.Add("CI:999999", zErr))
        Assert.Equal(2, zClipboard.Count)
        Assert.Equal("Clip third", zClipboard.GetCIObject(strThird).Fields("FLD:A$CINAME").Value)

        ' Objects are added as given.
        zClipboard.Add(zSecond)
        Dim zMore As New LiveObjects
        zMore.Add(mzItems.NewItem(mzItems.CableType, "Clip fourth"))
        zClipboard.Add(zMore)
        Assert.Equal(4, zClipboard.Count)
        Assert.Equal(zSecond.ObjectID, zClipboard.GetCIObject(3).ObjectID)
        Assert.Equal(4, zClipboard.GetCIObjects().Count)

        zClipboard.EmptyClipboard()
        Assert.Equal(0, zClipboard.Count)
    End Sub

End Class
