' Plays a COM client's part: hosts a BundleManager on a Form, reads the bundle folder given as the first
' argument through it, then allocates plug-ins to module type 1 through SlotAllocation made with CreateObject.
Module Program
    Sub Main(ByVal args() As String)
        Dim manager As New PluginBundleInteropControl.BundleManager()
        Dim host As New Form()
        ' Placing the manager in a Form gives it the parent container that an ActiveX control has
        ' in its host; args(0) must be supplied, or the index throws before anything is read.
        host.Controls.Add(manager)
        manager.Initialize(args(0))

        ' The result is a Recordset already positioned on its first record, so the loop starts
        ' there and reads each field by name until EOF.
        Dim rs = manager.GetPluginDescriptions()
        Do Until rs.EOF
            Console.WriteLine("Plug-in {0} of code {1}, {2}: {3}", rs.Fields("PluginId").Value, rs.Fields("CodeId").Value, rs.Fields("Name").Value, rs.Fields("Description").Value)
            rs.MoveNext()
        Loop

        Dim codeId, major, minor, patch, loopsPerTask, maximumLoopCount, length, modulo, offset As Integer
        Dim taskByLooping, xyLink As Boolean
        ' Arguments are evaluated left to right, so codeId is printed only after GetFileName has
        ' filled it through its ByRef parameter.
        Console.WriteLine("Plug-in 100 is in {0} of code {1}", manager.GetFileName(100, codeId), codeId)
        manager.GetCodeVersion(codeId, major, minor, patch)
        Console.WriteLine("Code {0} is version {1}.{2}.{3}", codeId, major, minor, patch)
        manager.GetPluginAttributes(100, taskByLooping, loopsPerTask, maximumLoopCount)
        Console.WriteLine("Plug-in 100: taskByLooping {0}, loopsPerTask {1}, maximumLoopCount {2}", taskByLooping, loopsPerTask, maximumLoopCount)
        Console.WriteLine("Plug-in 101 at 3 loops uses (length, modulo, offset, xyLink):")
        ' Each memory call overwrites the same four ByRef variables, so each result is printed
        ' before the next call.
        manager.GetPluginXMemoryUsage(101, 3, length, modulo, offset, xyLink)
        Console.WriteLine("  X {0}, {1}, {2}, {3}", length, modulo, offset, xyLink)
        manager.GetPluginYMemoryUsage(101, 3, length, modulo, offset, xyLink)
        Console.WriteLine("  Y {0}, {1}, {2}, {3}", length, modulo, offset, xyLink)
        manager.GetPluginGlobalXMemoryUsage(101, 3, length, modulo, offset, xyLink)
        Console.WriteLine("  GlobalX {0}, {1}, {2}, {3}", length, modulo, offset, xyLink)
        manager.GetPluginGlobalYMemoryUsage(101, 3, length, modulo, offset, xyLink)
        Console.WriteLine("  GlobalY {0}, {1}, {2}, {3}", length, modulo, offset, xyLink)
        ' For an id found in no bundle, the name comes back empty and the reason waits in
        ' LastErrorMessage, read here after the failed call.
        Console.WriteLine("Plug-in 999: '{0}', {1}", manager.GetFileName(999, codeId), manager.LastErrorMessage)

        ' CreateObject resolves the ProgID through its COM registration, and every call on slots
        ' is late bound.
        Dim slots = CreateObject("PluginBundleInteropControl.SlotAllocation")
        slots.Initialize(args(0), 1)
        slots.Add(1, 100, 20)
        slots.Add(2, 101, 4)
        slots.Add(3, 200, 8)
        ' Add reports a refusal by returning False rather than throwing, and keeps the reason in
        ' LastErrorMessage.
        If Not slots.Add(4, 200, 100) Then Console.WriteLine(slots.LastErrorMessage)
        slots.ResetGetNext()
        Do While slots.HasNext()
            Console.WriteLine("Allocation {0}", slots.GetNext())
        Loop
        ' percentUsage is an Object passed ByRef so that the late-bound call can replace it with a
        ' Double array in X, Y, GlobalX, GlobalY order.
        Dim percentUsage As Object = Nothing
        Dim fits = slots.GetUtilization(percentUsage)
        Console.WriteLine("Use of X, Y, GlobalX, GlobalY in %: {0}; fits: {1}", String.Join(", ", DirectCast(percentUsage, Double())), fits)
    End Sub
End Module
