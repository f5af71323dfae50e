Namespace Enums
    Public Enum MenuItemTypes
        ''' <summary>
        ''' Implicit values start at 0: None is the default, and the others follow declaration
        ''' order.
        ''' </summary>
        None
        DocumentEntry
        DocumentSearch
        Receipting
        Reports
        Scanning
        Workflow
        ERecording
        Customers
        Utilities
    End Enum
End Namespace
