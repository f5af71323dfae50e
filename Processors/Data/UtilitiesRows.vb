' Stored rows that only the processors see: no service passes them, so they are not common types.
Namespace Data
    ''' <summary>
    ''' A key and value pair. DepartmentProcessor deletes rows whose OptionKey is
    ''' public_printing_department and whose OptionValue is a department id written as text.
    ''' </summary>
    Public Class DocuProOption
        Public Property OptionId As Integer
        Public Property OptionKey As String
        Public Property OptionValue As String
        Public Property UserId As Integer?
    End Class

    ''' <summary>
    ''' Role, SecurityKey, ExportProfile, ServerInfo and Registrar are keyed by convention on their
    ''' type-name-plus-Id properties.
    ''' </summary>
    Public Class Role
        Public Property RoleId As Integer
        Public Property Name As String
    End Class

    ''' <summary>
    ''' No id here: the context keys it on UserId and RoleId together, and keys RoleSecurityKey on
    ''' RoleId and SecurityKeyId the same way.
    ''' </summary>
    Public Class UserRole
        Public Property UserId As Integer
        Public Property RoleId As Integer
    End Class

    Public Class SecurityKey
        Public Property SecurityKeyId As Integer
        Public Property KeyName As String
        Public Property Description As String
    End Class

    Public Class RoleSecurityKey
        Public Property RoleId As Integer
        Public Property SecurityKeyId As Integer
    End Class

    Public Class ExportProfile
        Public Property ExportProfileId As Integer
        Public Property Name As String
        Public Property WorkstationName As String
        Public Property Settings As String
    End Class

    ''' <summary>
    ''' Keyed on Name, so a workstation's name must be unique, and changing the name means a
    ''' different row.
    ''' </summary>
    Public Class Workstation
        Public Property Name As String
        Public Property DocuProVersion As String
        Public Property LastUpdated As DateTime
    End Class

    Public Class ServerInfo
        Public Property ServerInfoId As Integer
        Public Property ServerName As String
        Public Property InstallPath As String
        Public Property DocuProVersion As String
        Public Property LastUpdated As DateTime
    End Class

    ''' <summary>
    ''' Keyed on ZoomType together with Workstation, which holds a name as a plain string rather
    ''' than a reference to the Workstation class.
    ''' </summary>
    Public Class DefaultZoom
        Public Property ZoomType As Integer
        Public Property Workstation As String
        Public Property Zoom As String
    End Class

    Public Class Registrar
        Public Property RegistrarId As Integer
        Public Property Name As String
        Public Property StartDate As DateTime
        Public Property EndDate As DateTime?
    End Class

    ''' <summary>
    ''' Keyed on ModuleKey, giving one license key per module.
    ''' </summary>
    Public Class License
        Public Property ModuleKey As String
        Public Property LicenseKey As String
    End Class
End Namespace
