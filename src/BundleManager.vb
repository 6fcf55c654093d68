Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports PluginBundleInteropControl.ActiveXControlHelpers
Imports PluginBundleLib
Imports System.Security.Permissions


<Microsoft.VisualBasic.ComClass(BundleManager.ClassId, BundleManager.InterfaceId, BundleManager.EventsId)> _
Public Class BundleManager
    Inherits System.Windows.Forms.UserControl


#Region "Interop Infrastructure"
#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "c43d612b-cb48-45d6-9c34-2436a3f92eab"
    Public Const InterfaceId As String = "780f4a27-d75b-4a56-922a-3755c92a67d8"
    Public Const EventsId As String = "36858fab-ae07-45cd-8ac5-0236b398830d"

    ' These routines perform the additional COM registration needed by ActiveX controls.
    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComRegisterFunction()> _
    Private Shared Sub Register(ByVal t As Type)
        ComRegistration.RegisterControl(t)
    End Sub

    <EditorBrowsable(EditorBrowsableState.Never)> _
    <ComUnregisterFunction()> _
    Private Shared Sub Unregister(ByVal t As Type)
        ComRegistration.UnregisterControl(t)
    End Sub
#End Region

    ' A creatable COM class must have a Public Sub New() 
    ' with no parameters, otherwise, the class will not be 
    ' registered in the COM registry and cannot be created 
    ' via CreateObject.
    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        OnCreateControl()
    End Sub

    ' This class exposes the following events to COM.
    Public Event Click()
    Public Event DblClick()

    Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        RaiseEvent Click()
    End Sub

    Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        RaiseEvent DblClick()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' This is redeclared so it is one of this class's own public members, which ComClass exposes
    ''' on the COM interface.
    ''' </summary>
    Public Shadows Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Visible = Value
        End Set
    End Property

    Public Shadows Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Public Shadows Property ForegroundColor() As Integer
        Get
            ' Colors cross COM as OLE color integers and are converted in both directions.
            Return GetOleColorFromColor(MyBase.ForeColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.ForeColor = GetColorFromOleColor(Value)
        End Set
    End Property

    Public Shadows Property BackgroundColor() As Integer
        Get
            Return GetOleColorFromColor(MyBase.BackColor)
        End Get
        Set(ByVal Value As Integer)
            MyBase.BackColor = GetColorFromOleColor(Value)
        End Set
    End Property

    ' A background image is not supported; setting one shows a message instead.
    Public Overrides Property BackgroundImage() As System.Drawing.Image
        Get
            ' The getter always returns Nothing, and the setter always clears the base image,
            ' whatever value is passed.
            Return Nothing
        End Get
        Set(ByVal Value As System.Drawing.Image)
            If Not (Value Is Nothing) Then
                MsgBox("Setting the background image of an Interop UserControl " _
                    + "is not supported, please use a PictureBox instead.",  _
                    MsgBoxStyle.Information)
            End If
            MyBase.BackgroundImage = Nothing
        End Set
    End Property

    Public Overrides Sub Refresh()
        MyBase.Refresh()
    End Sub

#End Region

#End Region

    ' Handles the LostFocus event of the control to inform the Container.
    Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles Me.LostFocus
        ' Notify the container of this control that this 
        ' control has lost focus.
        ActiveXControlHelpers.HandleFocus(Me)
    End Sub

    ''' <summary>
    '''     Raises the Enter event when the control receives the focus or one of its
    '''     children is clicked, and disposes the control when its window is destroyed.
    ''' </summary>
    ''' <param name="m">The Windows Message</param>
    <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.UnmanagedCode)> _
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' WndProc methods receive all messages sent to your control.

        Const WM_SETFOCUS As Integer = 7
        Const WM_PARENTNOTIFY As Integer = 528
        Const WM_LBUTTONDOWN As Integer = 513
        Const WM_RBUTTONDOWN As Integer = 516

        ' Focus set on the control itself raises Enter on the base class directly.
        If m.Msg = WM_SETFOCUS Then
            MyBase.OnEnter(New System.EventArgs())
        ElseIf (m.Msg = WM_PARENTNOTIFY AndAlso _
                ((m.WParam.ToInt32() = WM_LBUTTONDOWN) OrElse _
                 (m.WParam.ToInt32() = WM_RBUTTONDOWN))) Then
            ' Detect attempt to activate the control using the Mouse.
            If Not ContainsFocus Then
                ' A mouse click on a child raises Enter only when focus is not already inside this
                ' control, so Enter is not raised again while the control is active.
                OnEnter(New EventArgs())
            End If
        ElseIf m.Msg = 2 AndAlso Not IsDisposed AndAlso Not Disposing AndAlso Not RecreatingHandle Then
            ' A windows message of 2 indicates that the control is being destroyed.
            Dispose()
        End If

        ' Call the base function ...
        MyBase.WndProc(m)
    End Sub

    ' Wires the validation handler to each control added to this control.
    Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs) _
        Handles Me.ControlAdded
        WireUpHandlers(e.Control, New EventHandler(AddressOf Me.ValidationHandler))
    End Sub

    ''' <summary>
    ''' This is attached to every child control as it is added, so it runs whenever a child loses
    ''' focus.
    ''' </summary>
    Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)
        ' If an UserControl has children, it loses its focus when the focus is set to one
        ' of its children. We don't want to fire Enter and Leave events in such situations.
        If ContainsFocus Then Return

        ' Fire leave since we know focus is going to leave the UserControl
        OnLeave(e)

        ' Fire CausesValidation Events
        If CausesValidation = True Then
            Dim args = New CancelEventArgs()
            OnValidating(args)
            ' Re-activate a UserControl if focus transition cancelled in OnValidating
            If args.Cancel AndAlso Not (ActiveControl Is Nothing) Then
                ' If validation is cancelled, focus returns to the active child and Validated is
                ' not raised.
                ActiveControl.Focus()
            ElseIf Not args.Cancel Then
                OnValidated(e)
            End If
        End If
    End Sub

#Region "Function Wrappers"
    ''' <summary>
    ''' This holds the message of the most recent failure only. A successful call never clears it,
    ''' so it may describe an earlier call. It is Nothing until the first failure.
    ''' </summary>
    Public ReadOnly Property LastErrorMessage() As String
        Get
            LastErrorMessage = lastError
        End Get
    End Property

    ''' <summary>
    ''' Until this runs, bundles is Nothing, and every wrapper below fails into lastError.
    ''' Exceptions from the BundleCollection constructor are not caught here, so they reach the
    ''' caller instead of producing a False result.
    ''' </summary>
    Public Function Initialize(ByRef bundleFolder As String) As Boolean
        bundles = New BundleCollection(bundleFolder)
        Initialize = True
    End Function

    ''' <summary>
    ''' The file name and codeId are read in separate Try blocks, so one failing does not stop the
    ''' other. If the file name fails, an empty string is returned. If the codeId lookup fails,
    ''' codeId keeps the value the caller passed in.
    ''' </summary>
    Public Function GetFileName(ByVal pluginId As Integer, ByRef codeId As Integer) As String
        Try
            GetFileName = bundles.GetFileName(pluginId)
        Catch ex As Exception
            GetFileName = ""
            lastError = "Error getting filename - " & ex.Message
        End Try

        Try
            codeId = bundles.GetCodeId(pluginId)
        Catch ex As Exception
            lastError = "Error getting codeId - " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' On failure all three version numbers are set to -1, so a caller can spot the failure from
    ''' the outputs as well as from the return value.
    ''' </summary>
    Public Function GetCodeVersion(ByVal codeId As Integer, ByRef majorVersion As Integer, ByRef minorVersion As Integer, ByRef patchVersion As Integer) As Boolean
        GetCodeVersion = False

        Try
            bundles.GetCodeVersion(codeId, majorVersion, minorVersion, patchVersion)
            GetCodeVersion = True
        Catch ex As Exception
            majorVersion = -1
            minorVersion = -1
            patchVersion = -1
            lastError = "Error getting version - " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The DataTable is converted to an ADODB Recordset for COM callers. On failure the function
    ''' returns Nothing, and the reason is left in LastErrorMessage.
    ''' </summary>
    Public Function GetPluginDescriptions() As ADODB.Recordset
        Dim dt As DataTable

        Try
            dt = bundles.GetPluginDescriptions()
            GetPluginDescriptions = Ds2Rs.Ds2Rs.DataTableToRecordSet(dt)
        Catch ex As Exception
            lastError = "Error in GetPluginDescriptions - " & ex.Message
        End Try
    End Function

    Public Function GetPluginAttributes(ByVal pluginId As Integer, ByRef taskByLooping As Boolean, ByRef loopsPerTask As Integer, ByRef maximumLoopCount As Integer) As Boolean
        Dim uncappedMaximum As Long
        Dim dontcare, dontcareToo As Integer
        Try
            ' The two Integer outputs between loopsPerTask and the limit are thrown away. Only
            ' taskByLooping, loopsPerTask and the capped limit reach the caller.
            bundles.GetPluginAttributes(pluginId, taskByLooping, loopsPerTask, dontcare, dontcareToo, uncappedMaximum)
            ' Values above Short.MaxValue are capped, so callers never get more than 32767. For
            ' example, a library value of 40000 comes back as 32767, and 500 passes through
            ' unchanged.
            If uncappedMaximum > Short.MaxValue Then
                maximumLoopCount = Short.MaxValue
            Else
                maximumLoopCount = CInt(uncappedMaximum)
            End If

            GetPluginAttributes = True
        Catch ex As Exception
            GetPluginAttributes = False
            lastError = "Error in GetPluginAttributes - " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The X, Y, global X and global Y variants share one pattern: the library fills the ByRef
    ''' outputs, and a False result with lastError set marks a failure.
    ''' </summary>
    Public Function GetPluginXMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean) As Boolean
        Try
            bundles.GetPluginXMemoryUsage(pluginId, loopCount, length, modulo, offset, xyLink)
            GetPluginXMemoryUsage = True
        Catch ex As Exception
            GetPluginXMemoryUsage = False
            lastError = "Error in GetPluginXMemoryUsage - " & ex.Message
        End Try
    End Function
    Public Function GetPluginYMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean) As Boolean
        Try
            bundles.GetPluginYMemoryUsage(pluginId, loopCount, length, modulo, offset, xyLink)
            GetPluginYMemoryUsage = True
        Catch ex As Exception
            GetPluginYMemoryUsage = False
            lastError = "Error in GetPluginYMemoryUsage - " & ex.Message
        End Try
    End Function

    Public Function GetPluginGlobalXMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean) As Boolean
        Try
            bundles.GetPluginGlobalXMemoryUsage(pluginId, loopCount, length, modulo, offset, xyLink)
            GetPluginGlobalXMemoryUsage = True
        Catch ex As Exception
            GetPluginGlobalXMemoryUsage = False
            lastError = "Error in GetPluginGlobalXMemoryUsage - " & ex.Message
        End Try
    End Function
    Public Function GetPluginGlobalYMemoryUsage(ByVal pluginId As Integer, ByVal loopCount As Integer, ByRef length As Integer, ByRef modulo As Integer, ByRef offset As Integer, ByRef xyLink As Boolean) As Boolean
        Try
            bundles.GetPluginGlobalYMemoryUsage(pluginId, loopCount, length, modulo, offset, xyLink)
            GetPluginGlobalYMemoryUsage = True
        Catch ex As Exception
            GetPluginGlobalYMemoryUsage = False
            lastError = "Error in GetPluginGlobalYMemoryUsage - " & ex.Message
        End Try
    End Function

#End Region

    Private bundles As BundleCollection
    Private lastError As String
End Class
