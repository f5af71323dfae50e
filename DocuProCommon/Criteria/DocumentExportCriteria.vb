Namespace Criteria
    Public Class DocumentExportCriteria
        ''' <summary>
        ''' Not initialized, so Nothing until set; the dates and DepartmentId are nullable and may
        ''' each be left unset.
        ''' </summary>
        Public Property DocumentIds As List(Of Integer)
        Public Property StartDate As Date?
        Public Property EndDate As Date?
        Public Property DepartmentId As Integer?
        Public Property IsForNDRINExport As Boolean
    End Class
End Namespace
