' Provides email operations by handing the work to an email processor and a utilities processor,
' each created on first use. Both constructors store an optional connection string and wrap
' processor creation in Lazy objects, so no processor exists until a method reads its Value. A
' blank connection string makes each processor use its parameterless constructor. Address
' validation goes to the email processor, while the form setup method reads a series of stored
' options through the utilities processor and packs them into one initialization object.
Imports DocuProCommon
Public Class EmailService
    Private _emailProcessor As Lazy(Of Processors.EmailProcessor)
    Private _utilitiesProcessor As Lazy(Of Processors.UtilitiesProcessor)
    ''' <summary>
    ''' Stays empty when the parameterless constructor is used, which sends both loaders down their
    ''' parameterless path.
    ''' </summary>
    Private ReadOnly _connectionString As String = String.Empty
    ''' <remarks>Creates an EmailService instance with the default ConnectionStringName setting from the application's app.config file</remarks>
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.OncePassed)>
    Public Sub New()
        _InitializeProcessors()
    End Sub
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.OncePassed)>
    Public Sub New(connectionString As String)
        ' The loader lambdas read this field only when a processor is first needed, not when the
        ' Lazy objects are created.
        _connectionString = connectionString
        _InitializeProcessors()
    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.OncePassed)>
    Private Sub _InitializeProcessors()
        ' With the default Lazy mode, each processor is built at most once, even if several
        ' threads read Value at the same moment.
        _emailProcessor = New Lazy(Of Processors.EmailProcessor)(Function() _LoadEmailProcessor())
        _utilitiesProcessor = New Lazy(Of Processors.UtilitiesProcessor)(Function() _LoadUtilitiesProcessor())
    End Sub

    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.OncePassed)>
    Private Function _LoadEmailProcessor() As Processors.EmailProcessor
        ' Null, empty and whitespace-only values such as "  " all count as having no connection
        ' string.
        Return If(String.IsNullOrWhiteSpace(_connectionString), New Processors.EmailProcessor(), New Processors.EmailProcessor(_connectionString))
    End Function
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.OncePassed)>
    Private Function _LoadUtilitiesProcessor() As Processors.UtilitiesProcessor
        Return If(String.IsNullOrWhiteSpace(_connectionString), New Processors.UtilitiesProcessor(), New Processors.UtilitiesProcessor(_connectionString))
    End Function

    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.UnderDevelopment)>
    Public Function AreAnyEmailAddressesInvalid(emailAddresses As List(Of String)) As Boolean
        ' The null check runs before the next line reads Value, which is where the email processor
        ' is first created.
        Core.Argument.IsNotNull(emailAddresses, "emailAddresses")
        Return _emailProcessor.Value.AreAnyEmailAddressesInvalid(emailAddresses)
    End Function

    ''' <param name="userId"></param>
    <Core.Attributes.ExcludeFromCodeCoverage(Enums.ExcludeFromCodeCoverageReasons.OncePassed)>
    Public Function GetEmailSearchResultsFormInitializationInfo(userId As Integer) As Object
        Dim initInfo As New DocuProCommon.Email.InitializationInfo.EmailSearchResultImagesInitializationInfo

        ' The port is read as text here and turned into a number below.
        Dim emailPortStr As String = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_port"})

        ' The body, subject, disclaimer and use_email_disclaimer options are read with no UserId
        ' set, while every other option in this method passes userId.
        initInfo.DefaultEmailBody = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.OptionKey = "email_default_body"})
        initInfo.DefaultEmailSubject = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.OptionKey = "email_default_subject"})
        initInfo.EmailDisclaimer = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.OptionKey = "email_disclaimer"})
        initInfo.EmailFromAddress = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_address"})
        initInfo.EmailFromName = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_name"})
        initInfo.EmailPassword = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_pass"})
        ' Val parses a leading number and returns a Double, so "587" gives 587, and "abc" or "-25"
        ' give 0. CInt then rounds fractions, so "25.6" gives 26.
        initInfo.EmailPort = CInt(If(Val(emailPortStr) > 0, Val(emailPortStr), 0))
        ' The flag options use GetBooleanOption instead of GetOption.
        initInfo.EmailRequiresAuthorization = _utilitiesProcessor.Value.GetBooleanOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_auth"})
        initInfo.EmailServer = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_server"})
        initInfo.EmailsIncludeDisclaimer = _utilitiesProcessor.Value.GetBooleanOption(New DocuProCommon.Criteria.OptionCriteria() With {.OptionKey = "use_email_disclaimer"})
        initInfo.EmailUsingSSL = _utilitiesProcessor.Value.GetBooleanOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_ssl"})
        initInfo.EmailUsername = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_user"})
        initInfo.FormState = _utilitiesProcessor.Value.GetOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_document_search_results_form_state"})
        initInfo.SendEmailConfirmations = _utilitiesProcessor.Value.GetBooleanOption(New DocuProCommon.Criteria.OptionCriteria() With {.UserId = userId, .OptionKey = "email_confirm"})

        ' The result is typed as Object, so callers must cast it back to
        ' EmailSearchResultImagesInitializationInfo to read its fields.
        Return initInfo
    End Function
End Class
