' Exposes a SlotPluginAllocation to COM clients by forwarding each call to the single instance
' that Initialize creates. Initialize must run first, because every other method uses that field.
' Only Add turns an exception into a False result and a message in lastError; the other methods
' let exceptions reach the caller.
Imports System.Runtime.InteropServices
Imports PluginBundleLib

<Microsoft.VisualBasic.ComClass(SlotAllocation.ClassId, SlotAllocation.InterfaceId, SlotAllocation.EventsId)> _
Public Class SlotAllocation

    Public Const ClassId As String = "301cd6a0-5f80-452d-9a17-bb91e9501749"
    Public Const InterfaceId As String = "a3e332e2-198c-4c17-a418-d7cc416a0adf"
    Public Const EventsId As String = "dfb90445-8e92-4e54-bfa8-d48d1372a2c5"

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Until Initialize runs, this returns Nothing rather than an empty string.
    ''' </summary>
    Public ReadOnly Property LastErrorMessage() As String
        Get
            LastErrorMessage = lastError
        End Get
    End Property

    ''' <summary>
    ''' Each call replaces any earlier allocation object and clears the last error message.
    ''' </summary>
    Public Sub Initialize(ByVal bundleFolder As String, ByVal moduleType As Integer)
        allocation = New SlotPluginAllocation(bundleFolder, moduleType)
        lastError = ""
    End Sub

    Public Function Add(ByVal allocationId As Integer, ByVal pluginId As Integer, ByVal loopCount As Integer) As Boolean
        ' lastError is not cleared when a call succeeds, so a message can outlive the failed call
        ' that set it.
        Add = False

        Try
            allocation.Add(allocationId, pluginId, loopCount)
            Add = True
        Catch ex As Exception
            lastError = "Error adding allocation:" & ex.Message
        End Try
    End Function

    Public Sub Delete(ByVal allocationId As Integer)
        allocation.Delete(allocationId)
    End Sub

    Public Sub DeleteAll()
        allocation.DeleteAll()
    End Sub

    Public Sub ResetGetNext()
        allocation.ResetGetNext()
    End Sub

    Public Function HasNext() As Boolean
        HasNext = allocation.HasNext()
    End Function

    Public Function GetNext() As Integer
        GetNext = allocation.GetNext()
    End Function

    ''' <summary>
    ''' percentUsage is an Object passed by reference, so COM callers get whatever value the
    ''' allocation writes into it.
    ''' </summary>
    Public Function GetUtilization(ByRef percentUsage As Object) As Boolean
        GetUtilization = allocation.GetUtilization(percentUsage)
    End Function

    Private allocation As SlotPluginAllocation
    Private lastError As String

End Class
