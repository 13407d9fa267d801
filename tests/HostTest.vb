Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports StandIn
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Starts the add-on under the host stand-in with its own SQL port, data folder and schema folder.</summary>
Public MustInherit Class HostTest
    ''' <summary>
    ''' Collects everything the host writes to Host.Out during this test;
    ''' TemplateTypeEmptiesCodeAndPicksTheList searches it for the "list ..." lines.
    ''' </summary>
    Protected ReadOnly Printed As New StringWriter

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets a fresh port, data folder and
    ''' captured output before Host.Start loads the add-on from the B9010.Program assembly.
    ''' </summary>
    Public Sub New()
        ' Port 0 makes the OS pick a free loopback port. It is read into Settings.SqlPort and the
        ' listener is stopped again, so the port is free when Host.Start runs.
        Dim loProbe As New TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        Settings.SqlPort = CType(loProbe.LocalEndpoint, IPEndPoint).Port
        loProbe.Stop()
        ' A new GUID folder under the temp path means no test sees files left by an earlier one;
        ' the schema folder is created inside it before the host starts.
        Settings.DataFolder = Path.Combine(Path.GetTempPath(), "b9010-tests", Guid.NewGuid().ToString("N"))
        Settings.SchemaFolder = Path.Combine(Settings.DataFolder, "xsd")
        Directory.CreateDirectory(Settings.SchemaFolder)
        ' Out and StatusBar are shared host state, so they are reset here. That way Printed and
        ' Status() only reflect this test's commands.
        Host.Out = Printed
        Host.StatusBar = ""
        Host.Start(GetType(B9010.Program).Assembly)
    End Sub

    ''' <summary>
    ''' Each string is one host script command such as "open B9021" or "press Btn1", executed in the
    ''' given order.
    ''' </summary>
    Protected Sub Run(ParamArray loLines As String())
        For Each lsLine In loLines
            Host.Execute(lsLine)
        Next
    End Sub

    Protected Function Sql(lsDatabase As String, lsSql As String) As SqlResult
        Return Host.RunSql(lsDatabase, lsSql)
    End Function

    Protected Function Column(lsDatabase As String, lsSql As String) As List(Of String)
        ' Keeps only the first column of each result row, as text.
        Return Sql(lsDatabase, lsSql).Rows.Select(Function(r) Convert.ToString(r(0))).ToList()
    End Function

    Protected ReadOnly Property Form As boUIExt.Form
        Get
            Return Host.Active
        End Get
    End Property

    Protected Function Field(lsTable As String, lsField As String, Optional lnRow As Integer = 0) As String
        ' Reads from the active form's DB data source; row 0 by default.
        Return Form.DBSource(lsTable).GetValue(lsField, lnRow)
    End Function

    Protected Function Uds(lsUid As String) As String
        Return Form.UserSources(lsUid).ValueEx
    End Function

    Protected Function Matrix(Optional lsUid As String = "Mtx1") As boUIExt.Matrix
        Return CType(Form.GetItem(lsUid), boUIExt.Matrix)
    End Function

    Protected Function Grid() As EXGRIDLib.Grid
        Return CType(Form.GetItem("Atx1"), boUIExt.ActiveX).Object
    End Function

    ''' <summary>A connection row; the password is DES-encrypted with the stand-in's key as the add-on stores it.</summary>
    Protected Sub AddConnection(lsCode As String, lsDatabase As String, Optional lsProxy As String = "proxy")
        ' The fixed plaintext is DES-encrypted with the same value as key and IV, then stored as
        ' base64 in U_DbPassword.
        Using loDes = DES.Create()
            Dim loData = Encoding.UTF8.GetBytes("secret")
            Dim lsPassword = Convert.ToBase64String(loDes.CreateEncryptor(Ti.Utils.DESEncryptUtils.Key, Ti.Utils.DESEncryptUtils.Key).TransformFinalBlock(loData, 0, loData.Length))
            Sql(Settings.CompanyDB, String.Format("insert into [@B9010] (Code, Name, U_Server, U_CompanyDB, U_DbUser, U_DbPassword, U_ProxyAddr) values ('{0}', 'Name {0}', '127.0.0.1,{1}', '{2}', 'sa', '{3}', '{4}')",
                                                  lsCode, Settings.SqlPort, lsDatabase, lsPassword, lsProxy))
        End Using
    End Sub

    Protected Sub WriteSchema(lsName As String, lsBody As String)
        ' Wraps lsBody in a BOM/BO xs:all skeleton and writes it to lsName.xsd in the schema
        ' folder.
        File.WriteAllText(Path.Combine(Settings.SchemaFolder, lsName & ".xsd"), "<?xml version=""1.0"" encoding=""UTF-16""?><schema xmlns=""http://www.w3.org/2001/XMLSchema"">" &
                          "<element name=""BOM""><complexType><sequence><element name=""BO""><complexType><all>" & lsBody & "</all></complexType></element></sequence></complexType></element></schema>")
    End Sub

    Protected Function Status() As String
        Return Host.StatusBar
    End Function
End Class
