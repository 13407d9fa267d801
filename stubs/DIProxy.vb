' Stand-in for the DI API proxy (DIProxy.Wrapper) and the SAPbobsCOM members the add-on calls: schemas are read from XSD files in Settings.SchemaFolder.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace SAPbobsCOM

    Public Enum BoXmlExportTypes
        xet_AllNodes
        xet_ExportImportMode
    End Enum

    Public Enum GeneralServiceDataInterfaces
        gsGeneralData
    End Enum

    Public Class GeneralData
        Friend isFile As String
        Public Function GetXMLSchema() As String
            Return File.ReadAllText(isFile)
        End Function
    End Class

    Public Class GeneralService
        Friend isFile As String
        Public Function GetDataInterface(lnType As GeneralServiceDataInterfaces) As GeneralData
            Return New GeneralData With {.isFile = isFile}
        End Function
    End Class

    Public Class CompanyService
        ''' <summary>A UDO's service; its schema is the file named after the UDO code.</summary>
        Public Function GetGeneralService(lsCode As String) As GeneralService
            Dim lsFile = Path.Combine(StandIn.Settings.SchemaFolder, lsCode & ".xsd")
            If Not File.Exists(lsFile) Then Throw New COMException("Invalid UDO code: " & lsCode)
            Return New GeneralService With {.isFile = lsFile}
        End Function
    End Class

End Namespace

Namespace DIProxy.Wrapper

    Public Interface IProxyCompany
        Property XmlExportType As SAPbobsCOM.BoXmlExportTypes
        Function GetBusinessObjectXmlSchema(lnType As Integer) As String
        Function GetCompanyService() As SAPbobsCOM.CompanyService
    End Interface

    Public Class ProxyCompany
        Implements IProxyCompany
        Public Property XmlExportType As SAPbobsCOM.BoXmlExportTypes Implements IProxyCompany.XmlExportType

        ''' <summary>
        ''' Reads the schema from the file named after the type in Settings.SchemaFolder and ignores
        ''' XmlExportType, unlike the DI API, whose schema comes from the connected company and
        ''' follows the export type.
        ''' </summary>
        Public Function GetBusinessObjectXmlSchema(lnType As Integer) As String Implements IProxyCompany.GetBusinessObjectXmlSchema
            Dim lsFile = Path.Combine(StandIn.Settings.SchemaFolder, lnType & ".xsd")
            If Not File.Exists(lsFile) Then Throw New COMException("Invalid object type: " & lnType)
            Return File.ReadAllText(lsFile)
        End Function

        Public Function GetCompanyService() As SAPbobsCOM.CompanyService Implements IProxyCompany.GetCompanyService
            Return New SAPbobsCOM.CompanyService
        End Function
    End Class

    Public Class DIProxyUtils
        Public Shared Sub Run(lsAddress As String, lsPool As String, loAction As Action(Of IProxyCompany), loState As Object, lbAsync As Boolean)
            If String.IsNullOrEmpty(lsAddress) Then Throw New ArgumentException("Proxy address is empty")
            loAction(New ProxyCompany)
        End Sub
    End Class

End Namespace
