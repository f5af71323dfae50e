Namespace ExportClasses.FeeStructures
    ''' <summary>
    ''' Export form of FeeInput that keeps Code and Name, without FeeInputId or CustomFieldId.
    ''' </summary>
    Public Class FeeInputExport
        Public Property Code As String
        Public Property Name As String
    End Class
End Namespace
