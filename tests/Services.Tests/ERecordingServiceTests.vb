Imports System.IO
Imports System.ServiceModel
Imports BitMiracle.LibTiff.Classic
Imports DocuProCommon.Arguments
Imports DocuProCommon.Criteria
Imports DocuProCommon.Entities
Imports DocuProCommon.Enums
Imports DocuProCommon.POCO
Imports G2GEndpoint
Imports Processors.Data
Imports Xunit

''' <summary>
''' xUnit runs the test classes of one collection one after another, never at the same time.
''' </summary>
<Collection("Program config")>
Public Class ERecordingServiceTests
    Implements IClassFixture(Of DatabaseFixture)

    Private ReadOnly _db As DatabaseFixture
    Private ReadOnly _service As ERecordingService
    ''' <summary>
    ''' A new test instance per test gives each test its own temporary folder under a fresh Guid.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New(db As DatabaseFixture)
        _db = db
        _service = New ERecordingService(db.ConnectionString)
    End Sub

    ''' <summary>
    ''' Saves a vendor with the given code, then puts the package in straight through the context
    ''' with status 1 and workflow task 7; the returned entity carries the generated ids.
    ''' </summary>
    Private Function _Package(number As String, code As String) As EPackage
        Dim vendor As New EVendor With {.Code = code, .Name = code & " Vendor"}
        _service.SaveEVendor(vendor, True)
        Dim package As New EPackage With {.PackageNumber = number, .EVendorId = vendor.EVendorId, .StatusId = 1, .WorkflowTaskId = 7, .ReceivedDate = Now}
        Using context = _db.CreateContext()
            context.EPackages.Add(package)
            context.SaveChanges()
        End Using
        Return package
    End Function

    <Fact>
    Public Sub VendorsRejectionReasonsAndPackages()
        ' first and second share package number "P-1" under different vendors.
        Dim first = _Package("P-1", "A"), second = _Package("P-1", "B"), third = _Package("P-3", "C")
        ' A vendor with only code "a" is refused on Name and on Code, in that order.
        Assert.Equal({"Name", "Code"}, _service.SaveEVendor(New EVendor With {.Code = "a"}, True).Select(Function(p) p.PropertyName))
        Assert.Contains(_service.GetEVendorList(), Function(v) v.Name = "A Vendor")
        Assert.Equal("A Vendor", _service.GetEVendorName("A"))
        Assert.True(_service.IsEVendorCodeValid("A"))
        ' "SIMP" is in the standard list; the image-naming test below uses it as the vendor.
        Assert.Contains(_service.GetStandardEVendorList(), Function(i) i.Value = "SIMP")
        ' The first vendor has a package, so deleting it returns one message.
        Assert.Single(_service.DeleteEVendor(first.EVendorId))
        Dim spare As New EVendor With {.Code = "V2", .Name = "Two"}
        _service.SaveEVendor(spare, False)
        ' A vendor with no packages is deleted with no messages.
        Assert.Empty(_service.DeleteEVendor(spare.EVendorId))
        ' A reason made only of a space is refused.
        Assert.Single(_service.SaveERejectionReason(New ERejectionReason With {.Reason = " "}, True))
        Dim used As New ERejectionReason With {.Reason = "Missing page"}, unused As New ERejectionReason With {.Reason = "Wrong county"}
        _service.SaveERejectionReason(used, True)
        _service.SaveERejectionReason(unused, True)
        For Each package In {first, second}
            _service.AddEPackageRejection(New EPackageRejectionEntity With {.EPackageId = package.EPackageId, .ERejectionReasonId = used.ERejectionReasonId, .RejectedByUserId = 1})
        Next
        ' A reason used by rejections is made inactive rather than deleted; an unused one is
        ' deleted.
        Assert.True(_service.DeleteERejectionReason(used.ERejectionReasonId).MadeInactive)
        Assert.True(_service.DeleteERejectionReason(unused.ERejectionReasonId).Deleted)
        ' Default criteria leave out inactive reasons, and the only remaining reason is inactive.
        Assert.Empty(_service.GetERejectionReasons(New ERejectionReasonCriteria()))
        Assert.False(_service.GetERejectionReasons(New ERejectionReasonCriteria With {.IncludeInactive = True}).Single().Active)
        ' Rejections are counted by package number, so both "P-1" packages add up to 2.
        Assert.Equal(2, _service.GetRejectionCount("P-1"))
        ' The later package, second, is listed before first.
        Assert.Equal({second.EPackageId, first.EPackageId}, _service.GetPriorPackageListing("P-1").Select(Function(p) p.EPackageId))
        ' Rejecting user 1 resolves to "Administrator".
        Assert.Equal("Administrator", _service.GetRejectedByUser(first.EPackageId))
        Dim pending = _service.GetPendingTaskCount(7)
        _service.UpdatePackageStatus(first.EPackageId, 3)
        ' Setting status 3 takes the package off task 7's pending count.
        Assert.Equal(pending - 1, _service.GetPendingTaskCount(7))
        Using context = _db.CreateContext()
            ' Pages go in out of order; pages 2 and 3 are marked user-added.
            For Each page In {1, 3, 2}
                context.EPackageImages.Add(New EPackageImage With {.EPackageId = third.EPackageId, .DocumentSequence = 1, .PageNumber = page, .ImageType = 1, .UserAdded = page > 1})
            Next
            context.SaveChanges()
        End Using
        Dim pages = Function() _service.GetUserAddedPagesForDocument("P-3", 1, eRecordingImageTypes.Original, third.EVendorId)
        ' The user-added pages come back as a comma list in page order.
        Assert.Equal("2,3", pages())
        _service.RemovePackageImages("P-3", True)
        ' With True, the user-added pages are still there.
        Assert.Equal("2,3", pages())
        _service.RemovePackageImages("P-3", False)
        ' With False, they are gone too.
        Assert.Equal("", pages())
    End Sub

    <Fact>
    Public Sub G2G_PackageConvertedSubmittedAnsweredAndArchived()
        Dim package = Path.Combine(_dir, "in", "pkgA"), archive = Path.Combine(_dir, "archive"), response = Path.Combine(_dir, "out")
        ' Binding to port 0 makes the system pick a free port; the listener stops straight away so
        ' the stub server can take the port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim address = $"http://127.0.0.1:{CType(listener.LocalEndpoint, Net.IPEndPoint).Port}/g2g/"
        listener.Stop()
        ' The package is sent again under the same name: only the images of that run go, so it is accepted again.
        ' The service is made with a connection string, and the test program's config names none.
        For attempt = 1 To 2
            Directory.CreateDirectory(package)
            Using image = Tiff.Open(Path.Combine(package, "page1.tif"), "w")
                ' Width, height, bits per sample and rows per strip are all 8, so the one strip
                ' holds 8 × 8 = 64 bytes.
                For Each tag In {TiffTag.IMAGEWIDTH, TiffTag.IMAGELENGTH, TiffTag.BITSPERSAMPLE, TiffTag.ROWSPERSTRIP}
                    image.SetField(tag, 8)
                Next
                image.WriteEncodedStrip(0, New Byte(63) {}, 64)
            End Using
            File.WriteAllText(Path.Combine(package, "pkgA.xml"), "<PRIA_DOCUMENT/>")
            ' The stub server answers only for the length of one processing call.
            Using New G2GStubServer(address)
                _service.ProcessG2GERecordingPackages(New SubmitG2GPriaPackageArgs With {.SubmissionFolder = Path.Combine(_dir, "in"), .ArchiveFolder = archive, .ResponseFolder = response,
                    .Binding = New BasicHttpBinding(), .EndpointAddress = New EndpointAddress(address)})
            End Using
            ' Accepted: the images are group 4.
            Assert.Contains("<Status>Accepted</Status>", File.ReadAllText(Path.Combine(response, "pkgA_response.xml")))
        Next
        ' After two runs the archive holds one original tiff and one xml but two converted files,
        ' the second with a _1 suffix instead of overwriting the first.
        Assert.Equal({"page1.tif", "page1_g4.tif", "page1_g4_1.tif", "pkgA.xml"}, Directory.GetFiles(Path.Combine(archive, "pkgA")).Select(AddressOf Path.GetFileName).Order(StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub WriteG2GImages_CopiedFromResourcePathNamedForVendorAndInstrument()
        File.WriteAllText(Path.Combine(Directory.CreateDirectory(Path.Combine(_dir, "2026")).FullName, "d1p1.tif"), "page one")
        Using context = _db.CreateContext()
            ' The images are read from resource_path and written to the er_g2g_response_folder
            ' option.
            context.Options.AddRange(New DocuProOption With {.OptionKey = "resource_path", .OptionValue = _dir}, New DocuProOption With {.OptionKey = "er_g2g_response_folder", .OptionValue = Path.Combine(_dir, "out")})
            context.Images.Add(New ImageEntity With {.DocumentId = 41, .PageNumber = 1, .RelativePath = "2026", .FileName = "d1p1.tif"})
            context.SaveChanges()
        End Using
        _service.WriteG2GImagesToResponseFolder(41, "DEED", "SIMP")
        ' The file is named vendor, instrument, then a four-digit page number, and its content is
        ' copied unchanged.
        Assert.Equal("page one", File.ReadAllText(Path.Combine(_dir, "out", "SIMP_DEED_0001.tif")))
    End Sub

    <Fact>
    Public Sub Cleanup_OldFilesDeletedNewKept()
        ' Each folder gets a new file and one dated ten days back; the archive file sits in a
        ' package subfolder.
        For Each folder In {Path.Combine(_dir, "a", "pkg"), Path.Combine(_dir, "r")}
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "new.tif"), "")
            File.WriteAllText(Path.Combine(folder, "old.tif"), "")
            File.SetLastWriteTime(Path.Combine(folder, "old.tif"), Now.AddDays(-10))
        Next
        _service.CleanupG2GERecordingArchiveFiles(5, Path.Combine(_dir, "a"), Path.Combine(_dir, "r"))
        ' With a limit of 5 days, both old files go, including the one in the subfolder, and both
        ' new ones stay.
        Assert.Equal({"new.tif", "new.tif"}, Directory.GetFiles(_dir, "*", SearchOption.AllDirectories).Select(AddressOf Path.GetFileName))
    End Sub
End Class
