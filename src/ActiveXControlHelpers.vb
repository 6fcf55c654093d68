' Helpers that let a Windows Forms control behave as an ActiveX control in a COM container.
Module ActiveXControlHelpers

    ' The system colors in the order of their OLE color index; index 25 is not used.
    Private ReadOnly systemColors() As KnownColor = {KnownColor.ScrollBar, KnownColor.Desktop, KnownColor.ActiveCaption,
        KnownColor.InactiveCaption, KnownColor.Menu, KnownColor.Window, KnownColor.WindowFrame, KnownColor.MenuText,
        KnownColor.WindowText, KnownColor.ActiveCaptionText, KnownColor.ActiveBorder, KnownColor.InactiveBorder,
        KnownColor.AppWorkspace, KnownColor.Highlight, KnownColor.HighlightText, KnownColor.Control, KnownColor.ControlDark,
        KnownColor.GrayText, KnownColor.ControlText, KnownColor.InactiveCaptionText, KnownColor.ControlLightLight,
        KnownColor.ControlDarkDark, KnownColor.ControlLight, KnownColor.InfoText, KnownColor.Info, 0, KnownColor.HotTrack,
        KnownColor.GradientActiveCaption, KnownColor.GradientInactiveCaption, KnownColor.MenuHighlight, KnownColor.MenuBar}

    ' Colors cross COM as OLE color integers: 0x00BBGGRR, or 0x800000nn for the system color of index nn.
    Friend Function GetOleColorFromColor(ByVal color As Color) As Integer
        Dim index = Array.IndexOf(systemColors, color.ToKnownColor())
        If color.IsSystemColor AndAlso index >= 0 Then Return &H80000000 Or index
        GetOleColorFromColor = ColorTranslator.ToOle(color)
    End Function

    Friend Function GetColorFromOleColor(ByVal oleColor As Integer) As Color
        If oleColor < 0 Then Return Color.FromKnownColor(systemColors(oleColor And &HFF))
        GetColorFromOleColor = ColorTranslator.FromOle(oleColor)
    End Function

    ' Tells the control's container that the control has lost focus. Windows Forms raises the control's Leave and
    ' validation itself when focus moves inside the container; when focus leaves for a window outside it, the container
    ' still names the control as its active one and raises nothing, so they run here.
    Friend Sub HandleFocus(ByVal control As BundleManager)
        If control.Parent Is Nothing Then Return
        If control.Parent.GetContainerControl().ActiveControl Is control Then control.ValidationHandler(control, EventArgs.Empty)
    End Sub

    ' Hooks the handler to the LostFocus of the control and of each control inside it.
    Friend Sub WireUpHandlers(ByVal control As Control, ByVal handler As EventHandler)
        AddHandler control.LostFocus, handler
        For Each child As Control In control.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

End Module
