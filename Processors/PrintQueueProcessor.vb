Imports System.Data
Imports System.Globalization
Imports System.Linq.Expressions
Imports System.Text.RegularExpressions
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.POCO
Imports Microsoft.EntityFrameworkCore

Partial Public Class PrintQueueProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Print Queues "
    ' The newest, with its items.
    Public Function GetOpenPrintQueueEntity(userId As Integer, workstation As String) As PrintQueueEntity
        Using context = CreateContext()
            ' The items come along, and AsNoTracking leaves the whole graph detached. Ordering by
            ' CreatedDate descending before FirstOrDefault picks the newest open queue for that
            ' user and workstation.
            Return context.PrintQueues.Include(Function(q) q.Items).AsNoTracking().OrderByDescending(Function(q) q.CreatedDate).
                FirstOrDefault(Function(q) q.UserId = userId AndAlso q.Workstation = workstation AndAlso q.IsOpen)
        End Using
    End Function

    Public Function GetPrintQueue(printQueueId As Long) As PrintQueueEntity
        Using context = CreateContext()
            ' The queue comes with its items, or Nothing when no queue has the id.
            Return context.PrintQueues.Include(Function(q) q.Items).AsNoTracking().FirstOrDefault(Function(q) q.PrintQueueId = printQueueId)
        End Using
    End Function

    ''' <summary>A filter left Nothing selects all.</summary>
    Public Function GetPrintQueues(criteria As PrintQueueCriteria) As List(Of PrintQueue)
        Using context = CreateContext()
            ' The projection reads only the queue columns, so the items are never loaded. For
            ' example, IsOpen True with UserId and Workstation left Nothing gives every open
            ' queue, newest first.
            Return context.PrintQueues.Where(Function(q) (criteria.UserId Is Nothing OrElse q.UserId = criteria.UserId.Value) AndAlso
                    (criteria.Workstation Is Nothing OrElse q.Workstation = criteria.Workstation) AndAlso
                    (criteria.IsOpen Is Nothing OrElse q.IsOpen = criteria.IsOpen.Value)).
                OrderByDescending(Function(q) q.CreatedDate).Select(Function(q) New PrintQueue With {
                    .PrintQueueId = q.PrintQueueId, .UserId = q.UserId, .Workstation = q.Workstation, .IsPublic = q.IsPublic,
                    .CustomerName = q.CustomerName, .CreatedDate = q.CreatedDate, .IsOpen = q.IsOpen}).ToList()
        End Using
    End Function

    ' With its items.
    Public Sub SavePrintQueueEntity(printQueueEntity As PrintQueueEntity)
        ' An id of 0 marks a new queue. CreatedDate is stamped only then, so saving the queue
        ' again never moves it. Now is local time.
        If printQueueEntity.PrintQueueId = 0 Then printQueueEntity.CreatedDate = Now
        ' Update walks the graph: the queue and items with id 0 are inserted, and the others are
        ' updated. An item taken out of the list is not deleted here.
        _Save(printQueueEntity)
    End Sub

    ' Its items stay as they are.
    Public Sub UpdatePrintQueueEntity(printItem As PrintQueueEntity)
        Using context = CreateContext()
            ' Setting the entry state writes every column of the queue row, so the entity should
            ' come from a loaded copy, or CreatedDate and the other fields are overwritten.
            context.Entry(printItem).State = EntityState.Modified
            context.SaveChanges()
        End Using
    End Sub

    ' What a listed queue may change.
    Public Sub UpdatePrintQueue(printItem As PrintQueue)
        Using context = CreateContext()
            ' One UPDATE statement writes only CustomerName and IsOpen without loading the row. An
            ' unknown id changes nothing.
            context.PrintQueues.Where(Function(q) q.PrintQueueId = printItem.PrintQueueId).
                ExecuteUpdate(Sub(s) s.SetProperty(Function(q) q.CustomerName, printItem.CustomerName).SetProperty(Function(q) q.IsOpen, printItem.IsOpen))
        End Using
    End Sub

    Public Sub DeletePrintQueue(printQueueId As Long)
        Using context = CreateContext()
            ' The items go first so that none of them outlives its queue.
            context.PrintQueueItems.Where(Function(i) i.PrintQueueId = printQueueId).ExecuteDelete()
            context.PrintQueues.Where(Function(q) q.PrintQueueId = printQueueId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Print Queue Items "
    Public Function GetPrintQueueItems(printQueueId As Long) As List(Of PrintQueueItemEntity)
        ' Items are ordered by id.
        Return _Items(Function(i) i.PrintQueueId = printQueueId)
    End Function

    Public Function GetPrintQueueItemsRelatedToDocument(documentId As Integer) As List(Of PrintQueueItemEntity)
        Return _Items(Function(i) i.DocumentId = documentId)
    End Function

    Public Sub UpdatePrintQueueItem(printQueueItemEntity As PrintQueueItemEntity)
        ' An item with id 0 is inserted, and any other item has all its columns updated.
        _Save(printQueueItemEntity)
    End Sub

    Public Sub DeletePrintQueueItem(printQueueItem As PrintQueueItemEntity)
        Using context = CreateContext()
            ' Only the item's id is used, and the row is deleted without being loaded.
            context.PrintQueueItems.Where(Function(i) i.PrintQueueItemId = printQueueItem.PrintQueueItemId).ExecuteDelete()
        End Using
    End Sub
#End Region
#Region " Fees "
    ' The active fee items of the fee structure that the public printing department gives the public
    ' printing instrument (both options), with P the pages of one copy (other codes 0), times the copies.
    Public Function CalculatePublicPrintingFeesForPrintJob(args As CalculatePublicPrintingFeeArgs) As Decimal
        ' The two global options are read through a UtilitiesProcessor on this processor's
        ' connection string.
        Dim utilities As New UtilitiesProcessor(ConnectionString)
        Dim departmentId, instrumentId As Integer
        ' If either option is missing or not an integer, the fee is 0.
        If Not Integer.TryParse(utilities.GetGlobalOption("public_printing_department"), departmentId) OrElse
           Not Integer.TryParse(utilities.GetGlobalOption("public_printing_instrument"), instrumentId) Then Return 0D
        Using context = CreateContext()
            ' The interpolated ids become query parameters, and the alias "Value" is the column
            ' name that SqlQuery reads a scalar from. Blank formulas are left out.
            Dim formulas = context.Database.SqlQuery(Of String)($"SELECT f.formula AS ""Value"" FROM fee_items f JOIN department_instruments d ON d.fee_structure_id = f.fee_structure_id WHERE d.department_id = {departmentId} AND d.instrument_id = {instrumentId} AND f.is_active AND f.formula <> ''").ToList()
            ' DataTable.Compute works out a formula's arithmetic, such as "1 + (P - 1) * 0.5".
            Dim perCopy As Decimal = formulas.Sum(Function(f) Convert.ToDecimal(New DataTable().Compute(
                Regex.Replace(f, "[A-Za-z_]\w*", Function(m) If(m.Value.ToUpperInvariant() = "P", $"({args.Pages})", "0")), Nothing), CultureInfo.InvariantCulture))
            ' Every identifier in a formula is replaced: P by the page count in brackets, and any
            ' other name by 0. With 3 pages, "1 + (P - 1) * 0.5" gives 2, and for 4 copies the fee
            ' is 8.00. Math.Round uses banker's rounding, so a half cent goes to the even cent.
            Return Math.Round(perCopy * args.Copies, 2)
        End Using
    End Function

    Public Function GetPrintQueueTotal(printQueueId As Long) As Decimal
        Using context = CreateContext()
            ' The sum covers every item's Fee in the queue.
            Return context.PrintQueueItems.Where(Function(i) i.PrintQueueId = printQueueId).Sum(Function(i) i.Fee)
        End Using
    End Function
#End Region
#Region " Private Methods "
    Private Function _Items(filter As Expression(Of Func(Of PrintQueueItemEntity, Boolean))) As List(Of PrintQueueItemEntity)
        Using context = CreateContext()
            ' The filter is an Expression, so it is turned into SQL instead of running over rows
            ' in memory.
            Return context.PrintQueueItems.AsNoTracking().Where(filter).OrderBy(Function(i) i.PrintQueueItemId).ToList()
        End Using
    End Function

    Private Sub _Save(entity As Object)
        Using context = CreateContext()
            ' Update inserts an entity whose generated key is 0 and updates one that has a key,
            ' including entities it reaches.
            context.Update(entity)
            context.SaveChanges()
        End Using
    End Sub
#End Region
End Class
