Imports DocuProCommon.Enums

Namespace Criteria
    Public Class PartyCriteria
        ''' <summary>
        ''' Created empty, so it is never Nothing on a new instance; PartyType is nullable.
        ''' </summary>
        Public Property DocumentIds As New List(Of Integer)
        Public Property PartyType As PartyTypes?
        Public Property OnlyPrimary As Boolean
        Public Property ExcludePrimary As Boolean
        Public Property Deliminate As Boolean
        ''' <summary>
        ''' Defaults to a comma; it goes with the Deliminate flag, which defaults to False.
        ''' </summary>
        Public Property DeliminateChar As String = ","
    End Class
End Namespace
