Imports System.ServiceModel

' The G2G endpoint's contract: a package (PRIA XML, G4 images) in, the answer (XML) out.
<ServiceContract(Namespace:="urn:docupro:g2g")>
Public Interface IG2GEndpoint
    <OperationContract>
    Function SubmitPackage(packageId As String, packageXml As String, imageNames As String(), images As Byte()()) As String
End Interface
