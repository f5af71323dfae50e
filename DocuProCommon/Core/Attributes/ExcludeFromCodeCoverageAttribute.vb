Imports DocuProCommon.Enums

Namespace Core.Attributes
    ''' <summary>
    ''' Marks a member that coverage tools leave out, with the reason why.
    ''' </summary>
    <AttributeUsage(AttributeTargets.All, AllowMultiple:=False, Inherited:=False)>
    Public NotInheritable Class ExcludeFromCodeCoverageAttribute
        Inherits Attribute

        Public Sub New(reason As ExcludeFromCodeCoverageReasons)
            Me.Reason = reason
        End Sub

        Public ReadOnly Property Reason As ExcludeFromCodeCoverageReasons
    End Class
End Namespace
