Imports DocuProCommon.Criteria
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore

Partial Public Class UserProcessor
#Region " Selection "
    ''' <summary>The active users by name, only those whose prints are tracked when asked, after an "All Users" item (0) when asked.</summary>
    Public Function GetUsersForSelection(criteria As UserCriteria) As List(Of StandardComboBoxItem)
        Dim onlyTracking As Boolean = criteria.OnlyTrackingPrintsUsers
        Using context = CreateContext()
            Dim items = context.Database.SqlQuery(Of StandardComboBoxItem)($"
                SELECT user_id AS value, coalesce(full_name, user_name) AS display FROM users
                WHERE active AND (NOT {onlyTracking} OR track_prints) ORDER BY 2").ToList()
            If criteria.IncludeAllUserEntry Then items.Insert(0, New StandardComboBoxItem(0, "All Users"))
            Return items
        End Using
    End Function
#End Region
End Class
