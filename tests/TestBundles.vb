<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestBundles
    ' Writes a bundle folder of two codes, a plug-in in each, and module type 7; returns its path.
    Friend Function MakeBundleFolder() As String
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim bundle = <bundle>
                         <code id="1" file="a.dsp" major="3" minor="2" patch="1">
                             <plugin id="10" name="Gain" description="Level" taskByLooping="true" loopsPerTask="4" maximumLoopCount="40000"><%= Memory(10, 2) %></plugin>
                         </code>
                         <code id="2" file="b.dsp">
                             <plugin id="20" name="Echo" description="Repeats" loopsPerTask="1" minimumLoopCount="2" maximumLoopCount="8"><%= Memory(5, 5) %></plugin>
                         </code>
                         <module type="7" X="100" Y="200" GlobalX="300" GlobalY="400"/>
                     </bundle>
        bundle.Save(Path.Combine(folder, "bundle.xml"))
        Return folder
    End Function

    ' X, Y, GlobalX, GlobalY: fixed length 1 to 4 times the one given, modulo 0 to 3, offset 0 to 6, xyLink on X.
    Private Function Memory(ByVal fixedLength As Integer, ByVal lengthPerLoop As Integer) As IEnumerable(Of XElement)
        Return {"X", "Y", "GlobalX", "GlobalY"}.Select(Function(space, i) <memory space=<%= space %> fixedLength=<%= fixedLength * (i + 1) %> lengthPerLoop=<%= lengthPerLoop %> modulo=<%= i %> offset=<%= 2 * i %> xyLink=<%= i = 0 %>/>)
    End Function
End Module
