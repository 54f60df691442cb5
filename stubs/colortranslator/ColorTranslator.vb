' Stand-in for System.Drawing.ColorTranslator.FromOle: Mono's reads every value as blue-green-red,
' so a system colour such as &H80000005 (the window colour) comes out black. Here a value with the
' high bit set is a system colour index, as OLE defines it. Compiled by BaseApp.vbproj; only the
' member the program calls.
Namespace Global.System.Drawing

    Public NotInheritable Class ColorTranslator
        ' system colour indexes 0 to 30
        Private Shared ReadOnly SystemColorsByIndex As KnownColor() = { _
            KnownColor.ScrollBar, KnownColor.Desktop, KnownColor.ActiveCaption, KnownColor.InactiveCaption, _
            KnownColor.Menu, KnownColor.Window, KnownColor.WindowFrame, KnownColor.MenuText, _
            KnownColor.WindowText, KnownColor.ActiveCaptionText, KnownColor.ActiveBorder, KnownColor.InactiveBorder, _
            KnownColor.AppWorkspace, KnownColor.Highlight, KnownColor.HighlightText, KnownColor.Control, _
            KnownColor.ControlDark, KnownColor.GrayText, KnownColor.ControlText, KnownColor.InactiveCaptionText, _
            KnownColor.ControlLightLight, KnownColor.ControlDarkDark, KnownColor.ControlLight, KnownColor.InfoText, _
            KnownColor.Info, CType(0, KnownColor), KnownColor.HotTrack, KnownColor.GradientActiveCaption, _
            KnownColor.GradientInactiveCaption, KnownColor.MenuHighlight, KnownColor.MenuBar}

        Public Shared Function FromOle(ByVal oleColor As Integer) As Color
            Dim index As Integer = oleColor And &HFFFFFF
            If (oleColor And &H80000000) <> 0 AndAlso index < SystemColorsByIndex.Length Then
                Return Color.FromKnownColor(SystemColorsByIndex(index))
            End If
            Return Color.FromArgb(oleColor And &HFF, (oleColor >> 8) And &HFF, (oleColor >> 16) And &HFF)
        End Function
    End Class

End Namespace
