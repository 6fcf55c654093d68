' SlotAllocation made and called as a COM client does, late bound.
Public Class SlotAllocationTests
    Private ReadOnly folder As String = MakeBundleFolder()
    ''' <summary>
    ''' The object is made through its ProgID, so the class must be registered with COM; every call
    ''' below is late bound.
    ''' </summary>
    Private ReadOnly slots As Object = CreateObject("PluginBundleInteropControl.SlotAllocation")

    Public Sub New()
        ' Module type 7 in the test bundle has sizes X 100, Y 200, GlobalX 300 and GlobalY 400.
        slots.Initialize(folder, 7)
    End Sub

    Private Function Walk() As List(Of Integer)
        Walk = New List(Of Integer)
        slots.ResetGetNext()
        Do While slots.HasNext()
            Walk.Add(slots.GetNext())
        Loop
    End Function

    <Fact>
    Public Sub AddPlacesPluginsAndARefusalKeepsTheReason()
        Assert.True(slots.Add(1, 10, 3))
        Assert.False(slots.Add(1, 20, 2))
        Assert.Contains("in use", slots.LastErrorMessage)
        Assert.False(slots.Add(2, 99, 1))
        Assert.Contains("99", slots.LastErrorMessage)
        Assert.False(slots.Add(2, 20, 9))
        ' Plug-in 20 allows loop counts from 2 to 8, so 9 is refused.
        Assert.Contains("outside 2..8", slots.LastErrorMessage)
        Assert.Equal({1}, Walk())
        ' Initializing again empties the allocations and clears LastErrorMessage.
        slots.Initialize(folder, 7)
        Assert.Equal("", slots.LastErrorMessage)
        Assert.Empty(Walk())
    End Sub

    <Fact>
    Public Sub DeleteAndDeleteAllRemoveAllocations()
        slots.Add(1, 10, 1)
        slots.Add(2, 10, 1)
        slots.Add(3, 20, 2)
        slots.Delete(2)
        Assert.Equal({1, 3}, Walk())
        Assert.Throws(Of ArgumentException)(Sub() slots.Delete(2))
        slots.DeleteAll()
        Assert.Empty(Walk())
    End Sub

    <Fact>
    Public Sub GetNextWalksTheIdsInTheOrderAdded()
        slots.Add(30, 20, 2)
        slots.Add(10, 10, 1)
        Assert.Equal({30, 10}, Walk())
        ' Once the walk is past the end, GetNext throws instead of returning False.
        Assert.Throws(Of InvalidOperationException)(Function() slots.GetNext())
    End Sub

    <Fact>
    Public Sub GetUtilizationGivesThePercentOfEachSpace()
        Dim percentUsage As Object = Nothing
        slots.Add(1, 10, 3)
        slots.Add(2, 20, 2)
        Assert.True(slots.GetUtilization(percentUsage))
        ' Plug-in 10 at 3 loops uses 16, 26, 36, 46, and plug-in 20 at 2 loops uses 15, 20, 25,
        ' 30. The sums 31, 46, 61, 76 over 100, 200, 300, 400 give 31%, 23%, 61/3% and 19%.
        Assert.Equal({31.0, 23.0, 61 / 3, 19.0}, percentUsage)
        ' 100 loops add 10 + 2 × 100 = 210 to X, so X goes far past 100% and GetUtilization
        ' returns False.
        slots.Add(3, 10, 100)
        Assert.False(slots.GetUtilization(percentUsage))
    End Sub
End Class
