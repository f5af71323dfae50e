Namespace Criteria
    ''' <summary>
    ''' Selects an option by key, for one user when UserId is set, else office-wide.
    ''' </summary>
    Public Class OptionCriteria
        Public Sub New()
        End Sub

        Public Sub New(optionKey As String)
            Me.OptionKey = optionKey
        End Sub

        Public Sub New(optionKey As String, userId As Integer?)
            Me.OptionKey = optionKey
            Me.UserId = userId
        End Sub

        Public Property OptionKey As String
        Public Property OptionValue As String
        Public Property UserId As Integer?
        ''' <summary>What a boolean option reads as when it is not set.</summary>
        Public Property DefaultBooleanValue As Boolean
    End Class
End Namespace
