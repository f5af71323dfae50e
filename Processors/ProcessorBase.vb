Imports System.Configuration
Imports Processors.Data

''' <summary>
''' What every processor shares: where its connection string comes from, and a fresh context for
''' each unit of work. Neither constructor opens a connection.
''' </summary>
Public MustInherit Class ProcessorBase
#Region " Constructor(s) "
    ''' <summary>
    ''' Reads the connection string that the calling program's app.config names in the appSetting
    ''' ConnectionStringName, when it is first needed.
    ''' </summary>
    Protected Sub New()
    End Sub

    Protected Sub New(connectionString As String)
        _connectionString = connectionString
    End Sub
#End Region
#Region " Private Class Members "
    Private _connectionString As String
#End Region
#Region " Protected Members "
    Protected ReadOnly Property ConnectionString As String
        Get
            If _connectionString Is Nothing Then _connectionString = _ConnectionStringFromConfig()
            Return _connectionString
        End Get
    End Property

    Protected Function CreateContext() As DocuProContext
        Return New DocuProContext(ConnectionString)
    End Function
#End Region
#Region " Private Methods "
    Private Shared Function _ConnectionStringFromConfig() As String
        Dim name As String = ConfigurationManager.AppSettings("ConnectionStringName")
        If String.IsNullOrWhiteSpace(name) Then Throw New ConfigurationErrorsException("The appSetting ConnectionStringName is not set.")
        Dim setting As ConnectionStringSettings = ConfigurationManager.ConnectionStrings(name)
        If setting Is Nothing Then Throw New ConfigurationErrorsException($"No connection string is named {name}.")
        Return setting.ConnectionString
    End Function
#End Region
End Class
