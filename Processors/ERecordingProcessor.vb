Imports System.IO
Imports System.ServiceModel
Imports DocuProCommon.Arguments
Imports DocuProCommon.Core
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports DocuProCommon.POCO.Lookups
Imports Microsoft.EntityFrameworkCore
Imports Processors.Data

''' <summary>
''' eRecording: vendors, rejection reasons, packages, and the G2G submission and archive folders.
''' </summary>
Partial Public Class ERecordingProcessor
    Inherits ProcessorBase

#Region " Constructor(s) "
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region
#Region " Private Class Members "
    ' Package statuses (e_packages.status_id): 1 new, 2 pending, 3 recorded, 4 rejected.
    Private Const _statusNew As Integer = 1
    Private Const _statusPending As Integer = 2
#End Region
#Region " Vendors "
    Public Function SaveEVendor(vendor As EVendor, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            If doValidation Then
                If String.IsNullOrWhiteSpace(vendor.Code) Then items.Add(New ValidationItem("Code", "The vendor code is required."))
                If String.IsNullOrWhiteSpace(vendor.Name) Then items.Add(New ValidationItem("Name", "The vendor name is required."))
                Dim code As String = If(vendor.Code, "").Trim().ToUpper(), id As Integer = vendor.EVendorId
                If context.EVendors.Any(Function(v) v.Code.ToUpper() = code AndAlso v.EVendorId <> id) Then items.Add(New ValidationItem("Code", $"The vendor code {code} is taken."))
                If items.Count > 0 Then Return items
            End If
            vendor.Code = vendor.Code?.Trim()
            If vendor.EVendorId = 0 Then context.EVendors.Add(vendor) Else context.EVendors.Update(vendor)
            context.SaveChanges()
        End Using
        Return items
    End Function

    Public Function DeleteEVendor(eVendorId As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            If context.EPackages.Any(Function(p) p.EVendorId = eVendorId) Then Return New List(Of ValidationItem) From {New ValidationItem("EVendorId", "The vendor has packages and can't be deleted.")}
            context.EVendors.Where(Function(v) v.EVendorId = eVendorId).ExecuteDelete()
        End Using
        Return New List(Of ValidationItem)
    End Function

    Public Function GetEVendorList() As List(Of EVendor)
        Using context = CreateContext()
            Return context.EVendors.OrderBy(Function(v) v.Name).ToList()
        End Using
    End Function

    Public Function GetEVendorName(vendorCode As String) As String
        Using context = CreateContext()
            Return If(context.EVendors.Where(Function(v) v.Code = vendorCode).Select(Function(v) v.Name).FirstOrDefault(), String.Empty)
        End Using
    End Function

    Public Function IsEVendorCodeValid(vendorCode As String) As Boolean
        Using context = CreateContext()
            Return context.EVendors.Any(Function(v) v.Code = vendorCode)
        End Using
    End Function

    ''' <summary>The known vendors an office may set up (reference data).</summary>
    Public Function GetStandardEVendorList() As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            Return context.StandardEVendors.OrderBy(Function(v) v.Name).Select(Function(v) New StringValueComboBoxItem(v.Code, v.Name)).ToList()
        End Using
    End Function
#End Region
#Region " Rejection Reasons "
    Public Function SaveERejectionReason(reason As ERejectionReason, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        If doValidation AndAlso String.IsNullOrWhiteSpace(reason.Reason) Then
            items.Add(New ValidationItem("Reason", "The rejection reason is required."))
            Return items
        End If
        Using context = CreateContext()
            If reason.ERejectionReasonId = 0 Then context.ERejectionReasons.Add(reason) Else context.ERejectionReasons.Update(reason)
            context.SaveChanges()
        End Using
        Return items
    End Function

    ''' <summary>A reason that a rejection names is made inactive instead.</summary>
    Public Function DeleteERejectionReason(eRejectionReasonId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        Using context = CreateContext()
            Dim reason = context.ERejectionReasons.Find(eRejectionReasonId)
            If reason Is Nothing Then Return New DeleteModelThatCanBeMadeInactiveResult With {.Message = "The rejection reason does not exist."}
            Dim result As New DeleteModelThatCanBeMadeInactiveResult
            If context.EPackageRejections.Any(Function(r) r.ERejectionReasonId = eRejectionReasonId) Then
                reason.Active = False
                result.MadeInactive = True
                result.Message = "The rejection reason is in use, so it was made inactive."
            Else
                context.ERejectionReasons.Remove(reason)
                result.Deleted = True
            End If
            context.SaveChanges()
            Return result
        End Using
    End Function

    Public Function GetERejectionReasons(criteria As ERejectionReasonCriteria) As List(Of ERejectionReason)
        Dim all As Boolean = criteria IsNot Nothing AndAlso criteria.IncludeInactive
        Using context = CreateContext()
            Return context.ERejectionReasons.Where(Function(r) all OrElse r.Active).OrderBy(Function(r) r.Reason).ToList()
        End Using
    End Function
#End Region
#Region " Packages "
    Public Sub AddEPackageRejection(eRejection As EPackageRejectionEntity)
        If eRejection.RejectionDate = DateTime.MinValue Then eRejection.RejectionDate = Now
        Using context = CreateContext()
            context.EPackageRejections.Add(eRejection)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>Rejections of the prior package and of those it resubmitted in turn.</summary>
    Public Function GetRejectionCount(priorPackageNumber As String) As Integer
        Using context = CreateContext()
            Dim ids = _GetPackageChain(context, priorPackageNumber).Select(Function(p) p.EPackageId).ToList()
            Return context.EPackageRejections.Count(Function(r) ids.Contains(r.EPackageId))
        End Using
    End Function

    ''' <summary>The prior package and those it resubmitted in turn, newest first.</summary>
    Public Function GetPriorPackageListing(priorPackageNumber As String) As List(Of PriorPackage)
        Using context = CreateContext()
            Return _GetPackageChain(context, priorPackageNumber).OrderByDescending(Function(p) p.ReceivedDate).
                Select(Function(p) New PriorPackage With {.EPackageId = p.EPackageId, .PackageNumber = p.PackageNumber, .ReceivedDate = p.ReceivedDate, .StatusId = p.StatusId}).ToList()
        End Using
    End Function

    ''' <summary>The name of who made the package's latest rejection; empty when none.</summary>
    Public Function GetRejectedByUser(ePackageId As Integer) As String
        Using context = CreateContext()
            Dim user = (From r In context.EPackageRejections Join u In context.Users On r.RejectedByUserId Equals u.UserId
                        Where r.EPackageId = ePackageId Order By r.RejectionDate Descending, r.EPackageRejectionId Descending Select u).FirstOrDefault()
            Return If(user Is Nothing, String.Empty, If(String.IsNullOrWhiteSpace(user.FullName), user.UserName, user.FullName))
        End Using
    End Function

    Public Sub UpdatePackageStatus(ePackageId As Integer, statusId As Integer)
        Using context = CreateContext()
            context.EPackages.Where(Function(p) p.EPackageId = ePackageId).ExecuteUpdate(Sub(s) s.SetProperty(Function(p) p.StatusId, statusId))
        End Using
    End Sub

    ''' <summary>Deletes the pages (rows and files) of the packages with that number, new ones kept when asked.</summary>
    Public Sub RemovePackageImages(ePackageNumber As String, ignoreNewPackages As Boolean)
        Using context = CreateContext()
            Dim images = (From i In context.EPackageImages Join p In context.EPackages On i.EPackageId Equals p.EPackageId
                          Where p.PackageNumber = ePackageNumber AndAlso Not (ignoreNewPackages AndAlso p.StatusId = _statusNew) Select i).ToList()
            For Each image In images.Where(Function(i) Not String.IsNullOrEmpty(i.FilePath))
                File.Delete(image.FilePath)
            Next
            context.EPackageImages.RemoveRange(images)
            context.SaveChanges()
        End Using
    End Sub

    ''' <summary>The page numbers the office added to a package document, comma separated.</summary>
    Public Function GetUserAddedPagesForDocument(packageNumber As String, documentSequence As Integer, imageType As eRecordingImageTypes, eVendorId As Integer) As String
        Dim type As Integer = imageType
        Using context = CreateContext()
            Return String.Join(",", (From i In context.EPackageImages Join p In context.EPackages On i.EPackageId Equals p.EPackageId
                                     Where p.PackageNumber = packageNumber AndAlso p.EVendorId = eVendorId AndAlso i.DocumentSequence = documentSequence AndAlso i.ImageType = type AndAlso i.UserAdded
                                     Select i.PageNumber).Distinct().OrderBy(Function(n) n).ToList())
        End Using
    End Function

    ''' <summary>Packages at the workflow task that are still new or pending.</summary>
    Public Function GetPendingTaskCount(workflowTaskId As Integer) As Integer
        Using context = CreateContext()
            Return context.EPackages.Count(Function(p) p.WorkflowTaskId = workflowTaskId AndAlso (p.StatusId = _statusNew OrElse p.StatusId = _statusPending))
        End Using
    End Function
#End Region
#Region " G2G Files "
    ''' <summary>
    ''' Each package folder, oldest first: its PRIA XML and the G4 images already in its archive
    ''' folder go to the endpoint, the answer is written as "(package)_response.xml", and the rest of
    ''' the package moves to its archive folder. A failed call leaves the package for the next run.
    ''' </summary>
    Public Sub ProcessG2GERecordingPackages(args As SubmitG2GPriaPackageArgs)
        Directory.CreateDirectory(args.ResponseFolder)
        Dim factory As New ChannelFactory(Of IG2GEndpoint)(args.Binding, args.EndpointAddress)
        Try
            Dim endpoint As IG2GEndpoint = factory.CreateChannel()
            For Each package In New DirectoryInfo(args.SubmissionFolder).GetDirectories().OrderBy(Function(d) d.CreationTime)
                Dim archive As String = Path.Combine(args.ArchiveFolder, package.Name)
                Dim xmlFile = package.GetFiles("*.xml").OrderBy(Function(f) f.Name).FirstOrDefault()
                Dim images As String() = If(Directory.Exists(archive), Directory.GetFiles(archive, "*.tif*").Order().ToArray(), {})
                Dim answer As String = endpoint.SubmitPackage(package.Name, If(xmlFile Is Nothing, "", File.ReadAllText(xmlFile.FullName)),
                    images.Select(Function(f) Path.GetFileName(f)).ToArray(), images.Select(Function(f) File.ReadAllBytes(f)).ToArray())
                File.WriteAllText(Path.Combine(args.ResponseFolder, package.Name & "_response.xml"), answer)
                Directory.CreateDirectory(archive)
                For Each fileInfo In package.GetFiles()
                    fileInfo.MoveTo(Path.Combine(archive, fileInfo.Name), True)
                Next
                package.Delete(True)
            Next
            DirectCast(endpoint, ICommunicationObject).Close()
            factory.Close()
        Catch
            factory.Abort()
            Throw
        End Try
    End Sub

    ''' <summary>Copies the images' files into the folder as (vendor)_(instrument)_(page).</summary>
    Public Sub WriteG2GImagesToResponseFolder(images As List(Of ImageInfo), resourcePath As String, eRecordingResponseFolder As String, instrumentCode As String, vendorCode As String)
        Directory.CreateDirectory(eRecordingResponseFolder)
        For Each image In images
            Dim source As String = Path.Combine(resourcePath, image.FilePath)
            File.Copy(source, Path.Combine(eRecordingResponseFolder, $"{vendorCode}_{instrumentCode}_{image.PageNumber:D4}{Path.GetExtension(source)}"), True)
        Next
    End Sub

    ''' <summary>Deletes files last written more than that many days ago, in both folders and below.</summary>
    Public Sub CleanupG2GERecordingArchiveFiles(daysToKeepFiles As Integer, archivedSubmissionFolder As String, responseFolder As String)
        Dim cutoff As DateTime = Now.AddDays(-daysToKeepFiles)
        For Each folder In {archivedSubmissionFolder, responseFolder}.Where(Function(f) Directory.Exists(f))
            For Each fileInfo In New DirectoryInfo(folder).GetFiles("*", SearchOption.AllDirectories).Where(Function(f) f.LastWriteTime < cutoff)
                fileInfo.Delete()
            Next
        Next
    End Sub
#End Region
#Region " Private Methods "
    ''' <summary>The packages with that number, the ones they resubmitted, and so on back.</summary>
    Private Function _GetPackageChain(context As DocuProContext, packageNumber As String) As List(Of EPackage)
        Dim chain As New List(Of EPackage), seen As New HashSet(Of String)
        Dim number As String = packageNumber
        While Not String.IsNullOrWhiteSpace(number) AndAlso seen.Add(number)
            Dim current As String = number
            Dim packages = context.EPackages.Where(Function(p) p.PackageNumber = current).ToList()
            chain.AddRange(packages)
            number = packages.Select(Function(p) p.PriorPackageNumber).FirstOrDefault(Function(n) n IsNot Nothing)
        End While
        Return chain
    End Function
#End Region
End Class
