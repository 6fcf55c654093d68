Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports PluginBundleInteropControl

' BundleManager as an ActiveX control in its container, here a Form under xvfb.
Public Class ControlTests
    ''' <summary>
    ''' The focus, click and message-box handlers all append to this per-test log, which the asserts
    ''' then compare.
    ''' </summary>
    Private ReadOnly log As New List(Of String)

    ''' <summary>
    ''' This pumps the message queue a few times so that focus and activation messages posted by
    ''' Show and Focus are handled before the asserts run.
    ''' </summary>
    Private Shared Sub Settle()
        For i = 1 To 5
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    ' A shown container holding a TextBox and a BundleManager whose focus events go to the log.
    Private Function Host(ByVal form As Form) As BundleManager
        ' Top 40 keeps the control clear of the TextBox at the origin. The TextBox is added first,
        ' so it is Controls(0) in the focus test.
        Host = New BundleManager() With {.Top = 40}
        AddHandler Host.Enter, Sub() log.Add("Enter")
        AddHandler Host.Leave, Sub() log.Add("Leave")
        AddHandler Host.Validating, Sub() log.Add("Validating")
        AddHandler Host.Validated, Sub() log.Add("Validated")
        form.Controls.Add(New TextBox())
        form.Controls.Add(Host)
        form.Show()
        Settle()
    End Function

    Private Shared Sub CallRegistrationFunction(ByVal attribute As Type)
        ' This finds the one static non-public method of BundleManager marked with the attribute
        ' and invokes it with the type, as the registration tool would. Single throws if there is
        ' none or more than one.
        GetType(BundleManager).GetMethods(BindingFlags.Static Or BindingFlags.NonPublic).Single(Function(m) m.IsDefined(attribute, False)).Invoke(Nothing, {GetType(BundleManager)})
    End Sub

    <Fact>
    Public Sub RegistrationAddsAndRemovesTheControlKeys()
        ' The key is the braced form of the GUID, the "B" format that ComRegistration uses.
        Dim clsid = "CLSID\{" & BundleManager.ClassId & "}\"
        CallRegistrationFunction(GetType(ComRegisterFunctionAttribute))
        Assert.NotNull(Registry.ClassesRoot.OpenSubKey(clsid & "Control"))
        ' 131457 is 0x20181, that is &H1 + &H80 + &H100 + &H20000, written as a decimal string.
        Assert.Equal("131457", Registry.ClassesRoot.OpenSubKey(clsid & "MiscStatus").GetValue(""))
        CallRegistrationFunction(GetType(ComUnregisterFunctionAttribute))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(clsid & "Control"))
        Assert.Null(Registry.ClassesRoot.OpenSubKey(clsid & "MiscStatus"))
    End Sub

    <Fact>
    Public Sub ColorsCrossAsOleColors()
        Dim control As New BundleManager()
        ' In 0x00BBGGRR, &H123456 means red 0x56, green 0x34 and blue 0x12.
        control.BackgroundColor = &H123456
        Assert.Equal(&H123456, control.BackgroundColor)
        Assert.Equal(Color.FromArgb(&H56, &H34, &H12).ToArgb(), control.BackColor.ToArgb())
        ' &H80000005 is the system color of index 5, which is Window in the OLE index table.
        control.ForegroundColor = &H80000005
        Assert.Equal(&H80000005, control.ForegroundColor)
        Assert.Equal(SystemColors.Window, control.ForeColor)
    End Sub

    <Fact>
    Public Sub ABackgroundImageIsRefusedWithAMessage()
        Dim control As New BundleManager()
        ' Setting the image opens a message window that blocks the setter. This Windows Forms
        ' timer runs on the message loop that window pumps, so it can log the title of each open
        ' form and close it.
        Using closer As New Timer() With {.Interval = 100}
            AddHandler closer.Tick, Sub()
                                        For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                                            log.Add(box.Text)
                                            box.Close()
                                        Next
                                    End Sub
            closer.Start()
            control.BackgroundImage = New Bitmap(1, 1)
        End Using
        Assert.NotEmpty(log)
        ' After the refusal, the image is not kept.
        Assert.Null(control.BackgroundImage)
    End Sub

    <Fact>
    Public Sub ClickAndDblClickReachTheComEvents()
        Dim control As New BundleManager()
        AddHandler control.Click, Sub() log.Add("Click")
        AddHandler control.DblClick, Sub() log.Add("DblClick")
        For Each handler In {"OnClick", "OnDoubleClick"}
            ' OnClick and OnDoubleClick are protected, so reflection raises them. The test expects
            ' each one to reach the Click and DblClick handlers, in that order.
            GetType(Control).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, {EventArgs.Empty})
        Next
        Assert.Equal({"Click", "DblClick"}, log)
    End Sub

    <Fact>
    Public Sub LostFocusRunsLeaveAndValidationOnceWhereverFocusGoes()
        Using form As New Form(), other As New Form()
            Dim control = Host(form)
            ' Focus moves first to the sibling TextBox, where Windows Forms raises Leave and
            ' validation itself, then to another form, where HandleFocus has to raise them. Either
            ' way, each event must appear exactly once.
            For Each moveFocus As Action In {Sub() form.Controls(0).Focus(), Sub() other.Show()}
                control.Select()
                Settle()
                log.Clear()
                moveFocus()
                Settle()
                Assert.Equal({"Leave", "Validating", "Validated"}, log)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AChildLosingFocusRunsValidationAndACancelKeepsFocus()
        Using form As New Form(), other As New Form()
            Dim control = Host(form)
            Dim inner As New TextBox()
            control.Controls.Add(inner)
            ' Focus is inside a child, so the child's LostFocus, hooked by WireUpHandlers, is what
            ' must run the control's validation.
            inner.Focus()
            Settle()
            log.Clear()
            other.Show()
            Settle()
            Assert.Equal({"Leave", "Validating", "Validated"}, log)
            ' This cancelling handler stays attached for the rest of the test, so Validated can no
            ' longer follow Validating.
            AddHandler control.Validating, Sub(sender, e) e.Cancel = True
            inner.Focus()
            Settle()
            log.Clear()
            other.Focus()
            Settle()
            Assert.DoesNotContain("Validated", log)
            Assert.True(inner.Focused)
            ' Once the child is removed, the control itself holds focus; the cancel still stops
            ' Validated, leaving only Leave and Validating.
            control.Controls.Clear()
            control.Select()
            Settle()
            log.Clear()
            other.Focus()
            Settle()
            Assert.Equal({"Leave", "Validating"}, log)
        End Using
    End Sub

    <Fact>
    Public Sub FocusRaisesEnterAndADestroyedWindowDisposesTheControl()
        Using form As New Form()
            Dim control = Host(form)
            control.Focus()
            Settle()
            Assert.Contains("Enter", log)
            ' DestroyHandle is called through reflection, as when the container destroys the
            ' control's window; the control is then expected to be disposed.
            GetType(Control).GetMethod("DestroyHandle", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, Nothing)
            Settle()
            Assert.True(control.IsDisposed)
        End Using
    End Sub
End Class
