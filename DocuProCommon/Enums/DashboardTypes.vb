Namespace Enums
    Public Enum DashboardTypes
        County = 1
        ''' <summary>
        ''' The brackets let the keyword Public serve as a member name.
        ''' </summary>
        [Public] = 2
        User = 3
    End Enum
End Namespace
