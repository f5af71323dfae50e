Imports DocuProCommon.POCO

Namespace Arguments
    Public Class LienTerminationArguments
        ''' <summary>
        ''' Not initialized, so it stays Nothing until a caller assigns a list.
        ''' </summary>
        Public Property Liens As List(Of TitleLien)
        Public Property TerminationDocumentId As Integer?
    End Class
End Namespace
