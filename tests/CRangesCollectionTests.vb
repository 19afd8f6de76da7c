''' <summary>
''' "all" becomes the single range (0, -1). Of "1-3,5,x,0,4-2,2-3-4" only 1-3 and 5-5 stay: x is no
''' number, 0 is below page 1, 4-2 runs backwards and 2-3-4 has three bounds. Intersection gives the
''' overlap or Nothing, and (0, -1) against 1-5 yields 1-5, because a last page of -1 takes the
''' other range's last.
''' </summary>
Public Class CRangesCollectionTests
    <Fact>
    Public Sub AddReadsAllPagesAndRangesAndLeavesOutTheRest()
        Dim oAll As New CRangesCollection
        oAll.Add("all")
        Assert.Equal(1, oAll.GetItemsQuantity())
        Assert.Equal({0, -1}, {oAll.GeItem(0).m_nFirst, oAll.GeItem(0).m_nLast})

        Dim oList As New CRangesCollection
        oList.Add("1-3,5,x,0,4-2,2-3-4")
        Assert.Equal(2, oList.GetItemsQuantity())
        Assert.Equal({1, 3, 3}, {oList.GeItem(0).m_nFirst, oList.GeItem(0).m_nLast, oList.GeItem(0).Length()})
        Assert.Equal({5, 5}, {oList.GeItem(1).m_nFirst, oList.GeItem(1).m_nLast})

        Dim oNone As New CRangesCollection
        oNone.Add("first")
        Assert.Equal(0, oNone.GetItemsQuantity())
    End Sub

    <Fact>
    Public Sub IntersectionWithGivesTheOverlapOrNothing()
        Dim oOverlap As CRange = New CRange(3, 9).IntersectionWith(New CRange(1, 5))
        Assert.Equal({3, 5}, {oOverlap.m_nFirst, oOverlap.m_nLast})
        Assert.Null(New CRange(6, 9).IntersectionWith(New CRange(1, 5)))
        Dim oAll As CRange = New CRange(0, -1).IntersectionWith(New CRange(1, 5))
        Assert.Equal({1, 5, 5}, {oAll.m_nFirst, oAll.m_nLast, oAll.Length()})
    End Sub
End Class
