Imports DocuProCommon.POCO

Namespace Arguments
    ''' <summary>The liens that the termination document releases.</summary>
    Public Class LienTerminationArguments
        Public Property Liens As List(Of TitleLien)
        Public Property TerminationDocumentId As Integer?
    End Class
End Namespace
