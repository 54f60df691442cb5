' Stand-in for a fault of Mono's CheckBox: setting Checked raises CheckedChanged but not
' CheckStateChanged, which the framework raises too and the program handles. Here Checked is set
' through CheckState, which raises both. Compiled by BaseApp.vbproj.
Public Class MonoCheckBox
    Inherits System.Windows.Forms.CheckBox

    Public Shadows Property Checked() As Boolean
        Get
            Return MyBase.Checked
        End Get
        Set(ByVal value As Boolean)
            CheckState = If(value, CheckState.Checked, CheckState.Unchecked)
        End Set
    End Property

End Class
