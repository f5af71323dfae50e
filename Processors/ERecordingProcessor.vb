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

''' <summary>eRecording: vendors, rejection reasons, packages, and the G2G submission and archive folders.</summary>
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
#Region " Vendors "
    ''' <summary>
    ''' Validation gathers every failure before returning, so the caller sees all problems at once.
    ''' With doValidation False nothing is checked and the vendor is saved as given, apart from the
    ''' trimmed code.
    ''' </summary>
    Public Function SaveEVendor(vendor As EVendor, doValidation As Boolean) As List(Of ValidationItem)
        Dim items As New List(Of ValidationItem)
        Using context = CreateContext()
            ' A null code becomes "" and " abc " becomes "abc", so the blank check and the
            ' duplicate check both work on the stored form.
            Dim code As String = If(vendor.Code, "").Trim()
            If doValidation Then
                If code = "" Then items.Add(New ValidationItem("Code", "The vendor code is required."))
                If String.IsNullOrWhiteSpace(vendor.Name) Then items.Add(New ValidationItem("Name", "The vendor name is required."))
                ' Upper-casing both sides makes "abc" clash with an existing "ABC". Excluding the
                ' vendor's own id lets a vendor be saved again with its unchanged code.
                If context.EVendors.Any(Function(v) v.Code.ToUpper() = code.ToUpper() AndAlso v.EVendorId <> vendor.EVendorId) Then items.Add(New ValidationItem("Code", $"The vendor code {code} is taken."))
                If items.Count > 0 Then Return items
            End If
            ' The trimmed code is written back even when validation was skipped.
            vendor.Code = code
            ' Update marks an entity with an unset store-generated key as new and any other as
            ' modified, so one call covers both insert and edit.
            context.EVendors.Update(vendor)
            context.SaveChanges()
        End Using
        Return items
    End Function

    Public Function DeleteEVendor(eVendorId As Integer) As List(Of ValidationItem)
        Using context = CreateContext()
            ' A vendor that still has packages is kept, and a single item explains why.
            If context.EPackages.Any(Function(p) p.EVendorId = eVendorId) Then Return New List(Of ValidationItem) From {New ValidationItem("EVendorId", "The vendor has packages.")}
            ' ExecuteDelete runs at once in the database without loading the row. An id that
            ' matches nothing deletes nothing and still returns an empty list.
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
            ' The match on the code is exact here, unlike the upper-cased comparison in
            ' SaveEVendor. An unknown code yields "".
            Return If(context.EVendors.Where(Function(v) v.Code = vendorCode).Select(Function(v) v.Name).FirstOrDefault(), "")
        End Using
    End Function

    Public Function IsEVendorCodeValid(vendorCode As String) As Boolean
        Using context = CreateContext()
            Return context.EVendors.Any(Function(v) v.Code = vendorCode)
        End Using
    End Function

    Public Function GetStandardEVendorList() As List(Of StringValueComboBoxItem)
        Using context = CreateContext()
            ' Each standard vendor becomes a combo item with the code as its value and the name as
            ' its text, sorted by name.
            Return context.StandardEVendors.OrderBy(Function(v) v.Name).Select(Function(v) New StringValueComboBoxItem(v.Code, v.Name)).ToList()
        End Using
    End Function
#End Region
#Region " Rejection Reasons "
    Public Function SaveERejectionReason(reason As ERejectionReason, doValidation As Boolean) As List(Of ValidationItem)
        ' The check runs before any context is opened, so an invalid reason never reaches the
        ' database.
        If doValidation AndAlso String.IsNullOrWhiteSpace(reason.Reason) Then Return New List(Of ValidationItem) From {New ValidationItem("Reason", "The reason is required.")}
        Using context = CreateContext()
            context.ERejectionReasons.Update(reason)
            context.SaveChanges()
        End Using
        Return New List(Of ValidationItem)
    End Function

    Public Function DeleteERejectionReason(eRejectionReasonId As Integer) As DeleteModelThatCanBeMadeInactiveResult
        Using context = CreateContext()
            Dim reason = context.ERejectionReasons.Find(eRejectionReasonId)
            ' A missing id is reported through Message, with both Deleted and MadeInactive left
            ' False.
            If reason Is Nothing Then Return New DeleteModelThatCanBeMadeInactiveResult With {.Message = "The reason does not exist."}
            Dim inUse As Boolean = context.EPackageRejections.Any(Function(r) r.ERejectionReasonId = eRejectionReasonId)
            ' A reason referenced by any package rejection is only deactivated so the history
            ' keeps pointing at it. An unused reason is removed outright.
            If inUse Then reason.Active = False Else context.ERejectionReasons.Remove(reason)
            context.SaveChanges()
            ' Deleted and MadeInactive are always opposites once the reason exists. Message is
            ' empty for a real delete.
            Return New DeleteModelThatCanBeMadeInactiveResult With {.Deleted = Not inUse, .MadeInactive = inUse, .Message = If(inUse, "The reason is in use, so it was made inactive.", "")}
        End Using
    End Function

    Public Function GetERejectionReasons(criteria As ERejectionReasonCriteria) As List(Of ERejectionReason)
        ' A null criteria, or one that does not ask for inactive rows, returns active reasons
        ' only.
        Dim all As Boolean = If(criteria?.IncludeInactive, False)
        Using context = CreateContext()
            ' When all is True the Where passes every row; otherwise it keeps only rows with
            ' Active set.
            Return context.ERejectionReasons.Where(Function(r) all OrElse r.Active).OrderBy(Function(r) r.Reason).ToList()
        End Using
    End Function
#End Region
#Region " Packages "
    Public Sub AddEPackageRejection(eRejection As EPackageRejectionEntity)
        ' An unset date (Date.MinValue) is replaced by the local time of the call.
        If eRejection.RejectionDate = Date.MinValue Then eRejection.RejectionDate = Now
        Using context = CreateContext()
            context.EPackageRejections.Add(eRejection)
            context.SaveChanges()
        End Using
    End Sub

    Public Function GetRejectionCount(priorPackageNumber As String) As Integer
        Using context = CreateContext()
            ' The join counts rejections over every submission that shares the package number, not
            ' just the latest one.
            Return (From r In context.EPackageRejections Join p In context.EPackages On r.EPackageId Equals p.EPackageId Where p.PackageNumber = priorPackageNumber Select r).Count()
        End Using
    End Function

    ' A package rejected and sent again keeps its number: its submissions, newest first.
    Public Function GetPriorPackageListing(priorPackageNumber As String) As List(Of PriorPackage)
        Using context = CreateContext()
            Return context.EPackages.Where(Function(p) p.PackageNumber = priorPackageNumber).OrderByDescending(Function(p) p.ReceivedDate).
                Select(Function(p) New PriorPackage With {.EPackageId = p.EPackageId, .PackageNumber = p.PackageNumber, .ReceivedDate = p.ReceivedDate, .StatusId = p.StatusId}).ToList()
        End Using
    End Function

    Public Function GetRejectedByUser(ePackageId As Integer) As String
        Using context = CreateContext()
            ' The newest rejection wins, and the higher rejection id breaks a tie on date. A
            ' rejection whose user row is absent drops out of the join.
            Dim user = (From r In context.EPackageRejections Join u In context.Users On r.RejectedByUserId Equals u.UserId
                        Where r.EPackageId = ePackageId Order By r.RejectionDate Descending, r.EPackageRejectionId Descending Select u).FirstOrDefault()
            ' Prefers FullName, then UserName, then "" when there is no rejection or both names
            ' are null.
            Return If(If(user?.FullName, user?.UserName), "")
        End Using
    End Function

    Public Sub UpdatePackageStatus(ePackageId As Integer, statusId As Integer)
        Using context = CreateContext()
            ' ExecuteUpdate writes immediately. An unknown package id changes nothing and raises
            ' no error.
            context.EPackages.Where(Function(p) p.EPackageId = ePackageId).ExecuteUpdate(Sub(s) s.SetProperty(Function(p) p.StatusId, statusId))
        End Using
    End Sub

    Public Sub RemovePackageImages(ePackageNumber As String, ignoreNewPackages As Boolean)
        Using context = CreateContext()
            ' With ignoreNewPackages set, images of submissions whose status is 1 are left alone.
            ' Every other submission sharing the number loses its images.
            Dim images = (From i In context.EPackageImages Join p In context.EPackages On i.EPackageId Equals p.EPackageId
                          Where p.PackageNumber = ePackageNumber AndAlso Not (ignoreNewPackages AndAlso p.StatusId = 1) Select i).ToList()
            ' Files are deleted before the rows. If a File.Delete throws, SaveChanges is never
            ' reached and all the rows stay.
            images.ForEach(Sub(i) If Not String.IsNullOrEmpty(i.FilePath) Then File.Delete(i.FilePath))
            context.EPackageImages.RemoveRange(images)
            context.SaveChanges()
        End Using
    End Sub

    ' The page numbers the office added, comma separated.
    Public Function GetUserAddedPagesForDocument(packageNumber As String, documentSequence As Integer, imageType As eRecordingImageTypes, eVendorId As Integer) As String
        Using context = CreateContext()
            ' Compares ImageType as the integer value of the enum. Pages 2 and 5 give "2,5", and
            ' no match gives "".
            Return String.Join(",", (From i In context.EPackageImages Join p In context.EPackages On i.EPackageId Equals p.EPackageId
                                     Where p.PackageNumber = packageNumber AndAlso p.EVendorId = eVendorId AndAlso i.DocumentSequence = documentSequence AndAlso i.ImageType = CInt(imageType) AndAlso i.UserAdded
                                     Order By i.PageNumber Select i.PageNumber).ToList())
        End Using
    End Function

    Public Function GetPendingTaskCount(workflowTaskId As Integer) As Integer
        Using context = CreateContext()
            Return context.EPackages.Count(Function(p) p.WorkflowTaskId = workflowTaskId AndAlso p.StatusId <= 2) ' 1 new, 2 pending, 3 recorded, 4 rejected
        End Using
    End Function
#End Region
#Region " G2G Files "
    Public Sub ProcessG2GERecordingPackages(args As SubmitG2GPriaPackageArgs)
        ' Creating the response folder first makes sure every answer below has somewhere to be
        ' written.
        Directory.CreateDirectory(args.ResponseFolder)
        ' One channel serves the whole run. The Finally aborts the factory on every path,
        ' including when a package throws partway through the loop.
        Dim factory As New ChannelFactory(Of IG2GEndpoint)(args.Binding, args.EndpointAddress)
        Try
            Dim endpoint As IG2GEndpoint = factory.CreateChannel()
            ' Each subfolder of the submission folder is one package, sent oldest first by
            ' creation time.
            For Each package In New DirectoryInfo(args.SubmissionFolder).GetDirectories().OrderBy(Function(d) d.CreationTime)
                ' CreateDirectory returns the existing folder when this package name was archived
                ' before.
                Dim archive As String = Directory.CreateDirectory(Path.Combine(args.ArchiveFolder, package.Name)).FullName
                ' Only the first XML file's text is sent. A package with no XML sends Nothing.
                Dim xml = package.GetFiles("*.xml").Select(Function(f) File.ReadAllText(f.FullName)).FirstOrDefault()
                ' Sends the archived G4 copies found for each TIFF, not the originals. Names whose
                ' copy is absent are dropped, and the rest are sorted by path.
                Dim images As String() = package.GetFiles("*.tif*").Select(Function(f) _ArchivedG4Copy(archive, f)).Where(AddressOf File.Exists).Order().ToArray()
                ' The names and contents arrays are built from the same sorted array, so item n of
                ' each describes the same page.
                Dim answer As String = endpoint.SubmitPackage(package.Name, xml, images.Select(AddressOf Path.GetFileName).ToArray(), images.Select(AddressOf File.ReadAllBytes).ToArray())
                ' Package "P100" is answered in "P100_response.xml", which replaces any earlier
                ' answer for that name.
                File.WriteAllText(Path.Combine(args.ResponseFolder, package.Name & "_response.xml"), answer)
                For Each item In package.GetFiles()
                    ' Overwriting lets a resubmitted package replace files of the same name in its
                    ' archive folder.
                    item.MoveTo(Path.Combine(archive, item.Name), True)
                Next
                ' The folder is only removed after a successful submit and archive. A package
                ' whose submit throws stays put and is picked up by the next run.
                package.Delete(True)
            Next
            factory.Close()
        Finally
            factory.Abort()
        End Try
    End Sub

    Public Sub WriteG2GImagesToResponseFolder(images As List(Of ImageInfo), resourcePath As String, eRecordingResponseFolder As String, instrumentCode As String, vendorCode As String)
        Directory.CreateDirectory(eRecordingResponseFolder)
        For Each image In images
            ' Vendor "V1", instrument "DEED" and page 3 of a .tif give "V1_DEED_0003.tif"; :D4
            ' pads the page to four digits. An existing file of that name is replaced.
            File.Copy(image.FullPath, Path.Combine(eRecordingResponseFolder, $"{vendorCode}_{instrumentCode}_{image.PageNumber:D4}{Path.GetExtension(image.FullPath)}"), True)
        Next
    End Sub

    Public Sub CleanupG2GERecordingArchiveFiles(daysToKeepFiles As Integer, archivedSubmissionFolder As String, responseFolder As String)
        ' A folder that does not exist is skipped rather than raising an error.
        For Each folder In {archivedSubmissionFolder, responseFolder}.Where(AddressOf Directory.Exists)
            ' Searches subfolders too. With 30 days to keep, any file last written more than 30
            ' days before the check is deleted, while folders themselves remain.
            For Each item In New DirectoryInfo(folder).GetFiles("*", SearchOption.AllDirectories).Where(Function(f) f.LastWriteTime < Now.AddDays(-daysToKeepFiles))
                item.Delete()
            Next
        Next
    End Sub

    ' The G4 copy of an original that this run archived: the service moves it to the first free name of
    ' "page1_g4.tif", "page1_g4_1.tif", "page1_g4_1_2.tif", ..., so it is the last one of them present.
    Private Shared Function _ArchivedG4Copy(archive As String, original As FileInfo) As String
        ' For "page1.tif" the search starts at "page1_g4.tif". The returned name may not exist,
        ' which the caller filters out with File.Exists.
        Dim copy As String = Path.Combine(archive, Path.GetFileNameWithoutExtension(original.Name) & "_g4" & original.Extension)
        Dim counter = 1
        Do
            ' Step by step: if "page1_g4_1.tif" is absent, "page1_g4.tif" is returned. If it
            ' exists, the next test is "page1_g4_1_2.tif", and so on.
            Dim nextCopy As String = $"{copy.Replace(original.Extension, String.Empty)}_{counter}{original.Extension}"
            If Not File.Exists(nextCopy) Then Return copy
            copy = nextCopy
            counter += 1
        Loop
    End Function
#End Region
End Class
