Namespace Enums
    ''' <summary>
    ''' The kind of item an event log entry is about.
    ''' </summary>
    Public Enum EventItemTypes
        General
        Document
        Receipt
        User
        Customer
        Title
    End Enum
End Namespace
