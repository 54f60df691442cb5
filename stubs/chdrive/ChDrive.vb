' Stand-in for Microsoft.VisualBasic's ChDrive, which throws on this machine. A machine without
' drive letters has no drive to change to, so it does nothing. Compiled by BaseApp.vbproj; its
' name shadows the runtime's for the program's own calls.
Module DriveStandIn

    Sub ChDrive(ByVal Drive As String)
    End Sub

End Module
