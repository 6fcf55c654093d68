<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestBundles
    ' Writes a bundle folder of two codes, three plug-ins and module type 7, and returns its path.
    Friend Function MakeBundleFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Dim bundle = <bundle>
                         <code id="1" file="a.dsp" major="3" minor="2" patch="1">
                             <plugin id="10" name="Gain" description="Sets the level" taskByLooping="true" loopsPerTask="4" minimumLoopCount="1" defaultLoopCount="2" maximumLoopCount="40000"><%= Memory(10, 2) %></plugin>
                             <plugin id="11" name="Mix" description="Mixes two inputs" taskByLooping="false" loopsPerTask="1" minimumLoopCount="1" defaultLoopCount="1" maximumLoopCount="500"><%= Memory(20, 0) %></plugin>
                         </code>
                         <code id="2" file="b.dsp" major="1" minor="0" patch="9">
                             <plugin id="20" name="Echo" description="Repeats the input" taskByLooping="true" loopsPerTask="2" minimumLoopCount="2" defaultLoopCount="2" maximumLoopCount="8"><%= Memory(5, 5) %></plugin>
                         </code>
                         <module type="7" X="100" Y="200" GlobalX="300" GlobalY="400"/>
                     </bundle>
        bundle.Save(Path.Combine(folder, "bundle.xml"))
        Return folder
    End Function

    ' X, Y, GlobalX and GlobalY: a fixed length of 1, 2, 3 and 4 times the one given, modulo 0 to 3, offset 0 to 6, xyLink on X only.
    Private Function Memory(ByVal fixedLength As Integer, ByVal lengthPerLoop As Integer) As IEnumerable(Of XElement)
        Return {"X", "Y", "GlobalX", "GlobalY"}.Select(Function(space, i) <memory space=<%= space %> fixedLength=<%= fixedLength * (i + 1) %> lengthPerLoop=<%= lengthPerLoop %> modulo=<%= i %> offset=<%= 2 * i %> xyLink=<%= i = 0 %>/>)
    End Function
End Module
