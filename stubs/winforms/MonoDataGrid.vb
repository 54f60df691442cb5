' Stand-in for faults of Mono's DataGrid, which it has while no data source is set and so no list
' manager: its OnLeave ends the edit of that list manager, its OnMouseDown and its keys move the
' current cell through it, and when the data source becomes Nothing it keeps the old columns and
' edits one of them on entering the grid. Each throws, and Mono then ends the program. This grid
' raises Leave as the framework's does and lets only that fault pass; it empties its columns when
' the data source becomes Nothing, by binding a table without any for a moment; and it ignores mouse
' presses and the grid's keys while it has no data source.
' Compiled by BaseApp.vbproj.
Public Class MonoDataGrid
    Inherits System.Windows.Forms.DataGrid

    Private emptying_ As Boolean

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        Try
            MyBase.OnLeave(e)
        Catch ex As NullReferenceException When DataSource Is Nothing
        End Try
    End Sub

    Protected Overrides Sub OnDataSourceChanged(ByVal e As System.EventArgs)
        If DataSource Is Nothing AndAlso Not emptying_ Then
            emptying_ = True
            DataSource = New System.Data.DataTable()
            DataSource = Nothing
            emptying_ = False
        End If
        MyBase.OnDataSourceChanged(e)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        If DataSource IsNot Nothing Then MyBase.OnMouseDown(e)
    End Sub

    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Return DataSource IsNot Nothing AndAlso MyBase.ProcessDialogKey(keyData)
    End Function

End Class
