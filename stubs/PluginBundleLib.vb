' Stand-in for the plug-in bundle library (PluginBundleLib), which no registry serves. It reads a folder of
' bundles, every *.xml file in it one bundle, laid out as in example/bundles/sample.xml; a number left out is 0.
Imports System.IO

Namespace PluginBundleLib

    Public Class BundleCollection
        Private ReadOnly bundles As New List(Of XElement)

        Public Sub New(ByVal folder As String)
            If Not Directory.Exists(folder) Then Throw New DirectoryNotFoundException("No bundle folder " & folder)
            For Each file In Directory.GetFiles(folder, "*.xml")
                bundles.Add(XElement.Load(file))
            Next
        End Sub

        ' The plugin, code or module element whose key attribute has the value given; throws when there is none.
        Friend Function Find(ByVal kind As String, ByVal key As String, ByVal value As Integer) As XElement
            Find = bundles.Descendants(kind).FirstOrDefault(Function(e) CInt(e.Attribute(key)) = value)
            If Find Is Nothing Then Throw New ArgumentException("Unknown " & kind & " " & key & " " & value)
        End Function

        Public Function GetFileName(ByVal pluginId As Integer) As String
            GetFileName = Find("plugin", "id", pluginId).Parent.@file
        End Function

        Public Function GetCodeId(ByVal pluginId As Integer) As Integer
            GetCodeId = CInt(Find("plugin", "id", pluginId).Parent.@id)
        End Function

        Public Sub GetCodeVersion(ByVal codeId As Integer, ByRef major As Integer, ByRef minor As Integer, ByRef patch As Integer)
            Dim c = Find("code", "id", codeId)
            major = CInt(c.@major)
            minor = CInt(c.@minor)
            patch = CInt(c.@patch)
        End Sub

        Public Function GetPluginDescriptions() As DataTable
            Dim table As New DataTable("PluginDescriptions")
            For Each column In {"PluginId", "CodeId", "Name", "Description"}
                table.Columns.Add(column, If(column.EndsWith("Id"), GetType(Integer), GetType(String)))
            Next
            For Each p In bundles.Descendants("plugin")
                table.Rows.Add(CInt(p.@id), CInt(p.Parent.@id), p.@name, p.@description)
            Next
            GetPluginDescriptions = table
        End Function

        Public Sub GetPluginAttributes(ByVal pluginId As Integer, ByRef taskByLooping As Boolean, ByRef loopsPerTask As Integer,
                                       ByRef minimumLoopCount As Integer, ByRef defaultLoopCount As Integer, ByRef maximumLoopCount As Long)
            Dim p = Find("plugin", "id", pluginId)
            taskByLooping = p.@taskByLooping = "true"
            loopsPerTask = CInt(p.@loopsPerTask)
            minimumLoopCount = CInt(p.@minimumLoopCount)
            defaultLoopCount = CInt(p.@defaultLoopCount)
            maximumLoopCount = CLng(p.@maximumLoopCount)
        End Sub

        ' Length = fixed length + length per loop × loop count; modulo, offset and xyLink as the bundle gives them.
        Friend Function MemoryUsage(ByVal pluginId As Integer, ByVal space As String, ByVal loopCount As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean) As Integer
            Dim m = Find("plugin", "id", pluginId).Elements("memory").First(Function(e) e.@space = space)
            modulo = CInt(m.@modulo)
            offset = CInt(m.@offset)
            xyLink = m.@xyLink = "true"
            MemoryUsage = CInt(m.@fixedLength) + CInt(m.@lengthPerLoop) * loopCount
        End Function

        Public Sub GetPluginXMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean)
            length = MemoryUsage(pluginId, "X", loopCount, modulo, offset, xyLink)
        End Sub

        Public Sub GetPluginYMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean)
            length = MemoryUsage(pluginId, "Y", loopCount, modulo, offset, xyLink)
        End Sub

        Public Sub GetPluginGlobalXMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean)
            length = MemoryUsage(pluginId, "GlobalX", loopCount, modulo, offset, xyLink)
        End Sub

        Public Sub GetPluginGlobalYMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean)
            length = MemoryUsage(pluginId, "GlobalY", loopCount, modulo, offset, xyLink)
        End Sub
    End Class

    Public Class SlotPluginAllocation
        Private Shared ReadOnly spaces() As String = {"X", "Y", "GlobalX", "GlobalY"}
        Private ReadOnly bundles As BundleCollection
        Private ReadOnly moduleSizes As XElement
        ' Each allocation as {allocationId, pluginId, loopCount}, in the order they were added.
        Private ReadOnly allocations As New List(Of Integer())
        Private position As Integer

        Public Sub New(ByVal folder As String, ByVal moduleType As Integer)
            bundles = New BundleCollection(folder)
            moduleSizes = bundles.Find("module", "type", moduleType)
        End Sub

        Public Sub Add(ByVal allocationId As Integer, ByVal pluginId As Integer, ByVal loopCount As Integer)
            If allocations.Any(Function(a) a(0) = allocationId) Then Throw New ArgumentException("Allocation id " & allocationId & " is in use")
            Dim p = bundles.Find("plugin", "id", pluginId)
            If loopCount < CInt(p.@minimumLoopCount) OrElse loopCount > CLng(p.@maximumLoopCount) Then
                Throw New ArgumentException("Loop count " & loopCount & " outside " & p.@minimumLoopCount & ".." & p.@maximumLoopCount)
            End If
            allocations.Add({allocationId, pluginId, loopCount})
        End Sub

        Public Sub Delete(ByVal allocationId As Integer)
            If allocations.RemoveAll(Function(a) a(0) = allocationId) = 0 Then Throw New ArgumentException("Allocation id " & allocationId & " is not allocated")
        End Sub

        Public Sub DeleteAll()
            allocations.Clear()
        End Sub

        Public Sub ResetGetNext()
            position = 0
        End Sub

        Public Function HasNext() As Boolean
            HasNext = position < allocations.Count
        End Function

        Public Function GetNext() As Integer
            If Not HasNext() Then Throw New InvalidOperationException("No allocation left")
            GetNext = allocations(position)(0)
            position += 1
        End Function

        ' Fills percentUsage with the percentage of each memory space (X, Y, GlobalX, GlobalY) of the module that
        ' the allocations use; False when any is over 100.
        Public Function GetUtilization(ByRef percentUsage As Object) As Boolean
            Dim usage(3) As Double
            For i = 0 To 3
                Dim used = 0
                For Each a In allocations
                    used += bundles.MemoryUsage(a(1), spaces(i), a(2), 0, 0, False)
                Next
                usage(i) = 100.0 * used / CInt(moduleSizes.Attribute(spaces(i)))
            Next
            percentUsage = usage
            GetUtilization = usage.All(Function(u) u <= 100)
        End Function
    End Class

End Namespace
