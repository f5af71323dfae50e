Namespace Core
    ''' <summary>
    ''' Guard clauses used by the services. Each throws an ArgumentException that names the argument.
    ''' </summary>
    Public NotInheritable Class Argument
        ''' <summary>
        ''' Private, so the class cannot be instantiated; callers use only its Shared guards.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' ArgumentNullException derives from ArgumentException, so a catch of the base type also
        ''' catches it.
        ''' </summary>
        Public Shared Sub IsNotNull(value As Object, argumentName As String)
            If value Is Nothing Then Throw New ArgumentNullException(argumentName, $"{argumentName} must not be Nothing.")
        End Sub

        ''' <summary>
        ''' Nothing, an empty string and whitespace-only text all fail.
        ''' </summary>
        Public Shared Sub IsNotNullOrWhiteSpace(value As String, argumentName As String)
            If String.IsNullOrWhiteSpace(value) Then Throw New ArgumentException($"{argumentName} must not be empty.", argumentName)
        End Sub

        ''' <summary>
        ''' IsNumeric also accepts numeric strings, so "0" and "-3" fail while "2.5" passes; Nothing
        ''' is rejected before CDec runs.
        ''' </summary>
        Public Shared Sub IsNumericAndGreaterThanZero(value As Object, argumentName As String)
            If value Is Nothing OrElse Not IsNumeric(value) OrElse CDec(value) <= 0 Then
                Throw New ArgumentException($"{argumentName} must be a number greater than zero.", argumentName)
            End If
        End Sub

        ''' <summary>
        ''' The whitespace check runs first, so an empty string gets the "must not be empty"
        ''' message, not the numeric one.
        ''' </summary>
        Public Shared Sub IsNumericStringNotNullAndGreaterThanZero(value As String, argumentName As String)
            IsNotNullOrWhiteSpace(value, argumentName)
            IsNumericAndGreaterThanZero(value, argumentName)
        End Sub
    End Class
End Namespace
