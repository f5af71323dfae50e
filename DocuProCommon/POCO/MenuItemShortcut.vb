Imports DocuProCommon.Enums

Namespace POCO
    ''' <summary>
    ''' A menu shortcut, and the security key a user needs to use it.
    ''' </summary>
    Public Class MenuItemShortcut
        Public Property MenuItemShortcutId As Integer
        Public Property Description As String
        Public Property MenuItemType As MenuItemTypes
        Public Property SecurityKey As String
    End Class
End Namespace
