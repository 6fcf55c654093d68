Imports PluginBundleInteropControl

' The BundleManager wrappers over a bundle folder, called as a COM client calls them.
Public Class BundleManagerTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test gets its own manager over a
    ''' freshly written bundle folder.
    ''' </summary>
    Private ReadOnly manager As New BundleManager()

    Public Sub New()
        Assert.True(manager.Initialize(MakeBundleFolder()))
    End Sub

    <Fact>
    Public Sub InitializeOpensTheFolderThatGetFileNameReads()
        Dim codeId As Integer
        ' In MakeBundleFolder, plug-in 20 sits under code 2, whose file is b.dsp, so codeId comes
        ' back as 2.
        Assert.Equal("b.dsp", manager.GetFileName(20, codeId))
        Assert.Equal(2, codeId)
        ' A missing folder is not reported as False: the DirectoryNotFoundException reaches the
        ' caller.
        Assert.Throws(Of DirectoryNotFoundException)(Function() manager.Initialize(Path.Combine(Path.GetTempPath(), "no such bundles")))
    End Sub

    <Fact>
    Public Sub GetCodeVersionFillsTheNumbers()
        Dim major, minor, patch As Integer
        Assert.True(manager.GetCodeVersion(1, major, minor, patch))
        ' Code 1 carries major 3, minor 2, patch 1 in the test bundle.
        Assert.Equal({3, 2, 1}, {major, minor, patch})
    End Sub

    <Fact>
    Public Sub GetPluginDescriptionsGivesARecordPerPlugin()
        Dim rs = manager.GetPluginDescriptions()
        Dim read As New List(Of String)
        Do Until rs.EOF
            read.Add(rs.Fields("PluginId").Value & " " & rs.Fields("Name").Value & ": " & rs.Fields("Description").Value)
            rs.MoveNext()
        Loop
        ' Records follow the plug-ins' order in the bundle.
        Assert.Equal({"10 Gain: Level", "20 Echo: Repeats"}, read)
    End Sub

    <Fact>
    Public Sub GetPluginAttributesCapsTheLoopCountAt32767()
        Dim taskByLooping As Boolean, loopsPerTask, maximumLoopCount As Integer
        ' Plug-in 10's maximumLoopCount of 40000 is expected back as 32767, the largest Short.
        Assert.True(manager.GetPluginAttributes(10, taskByLooping, loopsPerTask, maximumLoopCount))
        Assert.Equal((True, 4, 32767), (taskByLooping, loopsPerTask, maximumLoopCount))
        ' Plug-in 20 has no taskByLooping attribute, so it reads as False; its maximum of 8 fits
        ' and passes through unchanged.
        Assert.True(manager.GetPluginAttributes(20, taskByLooping, loopsPerTask, maximumLoopCount))
        Assert.Equal((False, 1, 8), (taskByLooping, loopsPerTask, maximumLoopCount))
    End Sub

    <Fact>
    Public Sub MemoryUsageGrowsWithTheLoopCount()
        Dim length, modulo, offset As Integer, xyLink As Boolean
        Assert.True(manager.GetPluginXMemoryUsage(10, 3, length, modulo, offset, xyLink))
        ' Plug-in 10 is Memory(10, 2), so X at 3 loops has length 10 + 2 × 3 = 16; Y, GlobalX and
        ' GlobalY have fixed lengths 20, 30 and 40, giving 26, 36 and 46, with modulo i and offset
        ' 2i.
        Assert.Equal((16, 0, 0, True), (length, modulo, offset, xyLink))
        Assert.True(manager.GetPluginYMemoryUsage(10, 3, length, modulo, offset, xyLink))
        Assert.Equal((26, 1, 2, False), (length, modulo, offset, xyLink))
        Assert.True(manager.GetPluginGlobalXMemoryUsage(10, 3, length, modulo, offset, xyLink))
        Assert.Equal((36, 2, 4, False), (length, modulo, offset, xyLink))
        Assert.True(manager.GetPluginGlobalYMemoryUsage(10, 3, length, modulo, offset, xyLink))
        Assert.Equal((46, 3, 6, False), (length, modulo, offset, xyLink))
    End Sub

    <Fact>
    Public Sub AnUnknownPluginFailsWithTheReason()
        ' codeId starts at 5 so the test can show that a failed GetFileName leaves it untouched.
        Dim codeId = 5, major, minor, patch, loopsPerTask, length As Integer, taskByLooping As Boolean
        Assert.Equal("", manager.GetFileName(99, codeId))
        Assert.Equal(5, codeId)
        Assert.Contains("99", manager.LastErrorMessage)
        Assert.False(manager.GetCodeVersion(99, major, minor, patch))
        ' A failed GetCodeVersion sets all three numbers to -1.
        Assert.Equal({-1, -1, -1}, {major, minor, patch})
        Assert.StartsWith("Error getting version", manager.LastErrorMessage)
        ' VB copies a literal given for a ByRef parameter into a temporary, so the literal
        ' arguments here and below are allowed.
        Assert.False(manager.GetPluginAttributes(99, taskByLooping, loopsPerTask, 0))
        Assert.StartsWith("Error in GetPluginAttributes", manager.LastErrorMessage)
        Assert.False(manager.GetPluginXMemoryUsage(99, 1, length, 0, 0, False))
        Assert.StartsWith("Error in GetPluginXMemoryUsage", manager.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub WrappersFailBeforeInitialize()
        Dim fresh As New BundleManager()
        ' Before Initialize, GetPluginDescriptions returns Nothing and sets an error message
        ' instead of throwing.
        Assert.Null(fresh.GetPluginDescriptions())
        Assert.StartsWith("Error in GetPluginDescriptions", fresh.LastErrorMessage)
        Assert.False(fresh.GetCodeVersion(1, 0, 0, 0))
        Assert.StartsWith("Error getting version", fresh.LastErrorMessage)
    End Sub
End Class
