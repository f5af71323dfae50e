Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

' Stand-in until the merge: the users area's UserProcessor holds this member.
Partial Public Class UserProcessor
    Public Function GetUsersForSelection(criteria As UserCriteria) As List(Of StandardComboBoxItem)
        Dim onlyTracking As Boolean = criteria.OnlyTrackingPrintsUsers
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"SELECT user_id AS value, coalesce(full_name, user_name) AS display FROM users
WHERE active AND (track_prints OR NOT {onlyTracking}) ORDER BY 2").ToList()
            If criteria.IncludeAllUserEntry Then items.Insert(0, New StandardComboBoxItem(0, "All Users"))
            Return items
        End Using
    End Function
End Class
