' A page range: m_nFirst..m_nLast, 1-based. The range (0, -1) stands for all pages, and a last
' page of -1 means "to the end".
Class CRange
    Public m_nFirst As Int32
    Public m_nLast As Int32

    Public Sub New(ByVal nFirst As Int32, ByVal nLast As Int32)
        m_nFirst = nFirst
        m_nLast = nLast
    End Sub
    '--------------------------------------------------------------------------------
    Public Function Length() As Int32
        Return m_nLast - m_nFirst + 1
    End Function
    '--------------------------------------------------------------------------------
    ' The overlap of the two ranges, or Nothing where they do not overlap.
    Public Function IntersectionWith(ByVal oRange As CRange) As CRange
        Dim nFirst As Int32 = Math.Max(m_nFirst, oRange.m_nFirst)
        Dim nLast As Int32 = Math.Min(m_nLast, oRange.m_nLast)
        If -1 = m_nLast Then nLast = oRange.m_nLast
        If -1 = oRange.m_nLast Then nLast = m_nLast
        If nFirst > nLast Then
            Return Nothing
        End If
        Return New CRange(nFirst, nLast)
    End Function
End Class

' The ranges of -prange: "all", or a list of pages and page ranges such as "1-3,5".
Class CRangesCollection
    Private m_Ranges As New ArrayList()

    ' An item that is not a page or a page range is left out.
    Public Sub Add(ByVal sRanges As String)
        For Each sItem As String In sRanges.Split(","c)
            Dim sBounds As String() = sItem.Split("-"c)
            Dim nFirst As Int32 = 0
            Dim nLast As Int32 = 0
            If "all" = sItem.Trim.ToLower Then
                m_Ranges.Add(New CRange(0, -1))
            ElseIf sBounds.Length <= 2 AndAlso Int32.TryParse(sBounds(0), nFirst) AndAlso Int32.TryParse(sBounds(sBounds.Length - 1), nLast) _
                AndAlso 1 <= nFirst AndAlso nFirst <= nLast Then
                m_Ranges.Add(New CRange(nFirst, nLast))
            End If
        Next
    End Sub
    '--------------------------------------------------------------------------------
    Public Function GetItemsQuantity() As Int32
        Return m_Ranges.Count
    End Function
    '--------------------------------------------------------------------------------
    Public Function GeItem(ByVal nIndex As Int32) As CRange
        Return m_Ranges(nIndex)
    End Function
End Class
