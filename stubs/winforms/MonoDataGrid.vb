' Stand-in for a fault of Mono's DataGrid: its OnLeave ends the edit of its list manager, which it
' has not while no data source is set, so leaving an empty grid throws, and Mono then ends the
' program. This grid raises Leave as the framework's does and lets only that fault pass.
' Compiled by BaseApp.vbproj.
Public Class MonoDataGrid
    Inherits System.Windows.Forms.DataGrid

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        Try
            MyBase.OnLeave(e)
        Catch ex As NullReferenceException When DataSource Is Nothing
        End Try
    End Sub

End Class
