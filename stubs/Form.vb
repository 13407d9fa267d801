' Stand-in for boUIExt's Form and FormExt: a form read from its XML file, holding items, data sources and data tables in memory.
Imports System.Xml.Linq
Imports StandIn

Namespace boUIExt

    Public Class Form
        Public Property UniqueID As String
        Friend Ext As FormExt
        Friend ObjectCode As String
        Friend ReadOnly Items As New List(Of Item)
        Friend ReadOnly DBSources As New List(Of DBDataSource)
        Friend ReadOnly UserSources As New Dictionary(Of String, UserDataSource)
        Friend ReadOnly DataTables As New Dictionary(Of String, DataTable)
        Friend ReadOnly Cfls As New Dictionary(Of String, ChooseFromList)
        Friend imMode As BoFormMode
        Friend HintText As String = ""
        Friend FreezeCount As Integer
        Public Property PaneLevel As Integer

        Friend Sub New(loExt As FormExt, lsUid As String, lsObjectCode As String, loXml As XElement)
            Ext = loExt
            UniqueID = lsUid
            ObjectCode = lsObjectCode
            Dim loForm = loXml.Descendants("form").First()
            PaneLevel = CInt(If(loForm.Attribute("pane")?.Value, "0"))
            For Each loSource In loForm.Descendants("dbdatasources").Descendants("datasource")
                Dim lsTable = loSource.Attribute("tablename").Value
                DBSources.Add(New DBDataSource(lsTable, Host.RunSql(Settings.CompanyDB, String.Format("select * from [{0}] where 1 = 0", lsTable)).Columns))
            Next
            For Each loSource In loForm.Descendants("userdatasources").Descendants("datasource")
                Dim lsSourceUid = loSource.Attribute("uid").Value
                UserSources(lsSourceUid) = New UserDataSource With {.UID = lsSourceUid}
            Next
            For Each loSource In loForm.Descendants("DataTable")
                Dim loTable As New DataTable(loSource.Attribute("Uid").Value)
                loTable.Columns.AddRange(loSource.Descendants("Column").Select(Function(c) c.Attribute("Uid").Value))
                DataTables(loTable.UniqueID) = loTable
            Next
            For Each loCfl In loForm.Descendants("ChooseFromList")
                Cfls(loCfl.Attribute("UniqueID").Value) = New ChooseFromList With {.UniqueID = loCfl.Attribute("UniqueID").Value, .Code = loCfl.Attribute("ObjectType").Value}
            Next
            For Each loXmlItem In loForm.Descendants("item")
                Dim lnType = CInt(loXmlItem.Attribute("type").Value)
                Dim loItem As Item
                Select Case lnType
                    Case 4 : loItem = New Button
                    Case 8 : loItem = New StaticText
                    Case 16, 118 : loItem = New EditText
                    Case 99 : loItem = New Folder
                    Case 102 : loItem = New ActiveX
                    Case 113 : loItem = New ComboBox
                    Case 121 : loItem = New CheckBox
                    Case 122 : loItem = New OptionBtn
                    Case 127 : loItem = New Matrix
                    Case Else : loItem = New Item
                End Select
                loItem.Form = Me
                loItem.UniqueID = loXmlItem.Attribute("uid").Value
                loItem.TypeNumber = lnType
                loItem.FromPane = CInt(If(loXmlItem.Attribute("from_pane")?.Value, "0"))
                loItem.ToPane = CInt(If(loXmlItem.Attribute("to_pane")?.Value, "0"))
                loItem.Visible = loXmlItem.Attribute("visible")?.Value <> "0"
                loItem.Read(loXmlItem)
                If TypeOf loItem Is Folder Then
                    CType(loItem, Folder).Pane = CInt(If(loXmlItem.Element("specific").Attribute("pane")?.Value, "0"))
                    If loXmlItem.Element("specific").Attribute("selected")?.Value = "1" Then loItem.BoundValue = loItem.ValOn
                End If
                If TypeOf loItem Is Matrix Then
                    For Each loXmlCol In loXmlItem.Descendants("column")
                        Dim loCol As New MatrixColumn With {.Form = Me, .UniqueID = loXmlCol.Attribute("uid").Value, .TypeNumber = CInt(loXmlCol.Attribute("type").Value)}
                        loCol.Read(loXmlCol)
                        loCol.Index = CType(loItem, Matrix).Columns.Count
                        CType(loItem, Matrix).Columns.Add(loCol)
                    Next
                End If
                Items.Add(loItem)
            Next
        End Sub

        Friend Function GetItem(lsUid As String) As Item
            Dim loItem = Items.FirstOrDefault(Function(i) i.UniqueID = lsUid)
            If loItem Is Nothing Then Throw New ArgumentException("Item - The item is not found: " & lsUid)
            Return loItem
        End Function

        Friend Function DBSource(lsTable As String) As DBDataSource
            Dim loSource = DBSources.FirstOrDefault(Function(d) d.TableName = lsTable)
            If loSource Is Nothing Then Throw New ArgumentException("Data source not found: " & lsTable)
            Return loSource
        End Function

        Public Property Mode As BoFormMode
            Get
                Return imMode
            End Get
            Set(value As BoFormMode)
                Host.SetMode(Me, value)
            End Set
        End Property

        Public ReadOnly Property Solution As Solution
            Get
                Return Solutions.Current(0)
            End Get
        End Property

        Public Function LinkSystemMenu(lsUid As String) As MenuItem
            Return New MenuItem With {.UID = lsUid}
        End Function

        Public Sub FreezeForm(loAction As Action)
            Freeze(True)
            Try
                loAction()
            Finally
                Freeze(False)
            End Try
        End Sub

        Public Sub Freeze(lbFreeze As Boolean)
            FreezeCount += If(lbFreeze, 1, -1)
        End Sub

        Public Sub Hint(lsId As String, lsText As String)
            HintText = lsText
            Host.Print("[hint] " & lsText)
        End Sub

        Public Sub HintClose()
            HintText = ""
        End Sub

        Public Sub ShowPromptForm(lsText As String, loAction As Action)
            Host.Print("[prompt] " & lsText)
            loAction()
        End Sub

        Public Function GetNameByCode(lsTable As String, lsCodeField As String, lsNameField As String, lsCode As String) As String
            Dim loRows = Host.RunSql(Settings.CompanyDB, String.Format("select [{0}] from [{1}] where [{2}] = @p0", lsNameField, lsTable, lsCodeField), lsCode).Rows
            Return If(loRows.Count = 0, "", Convert.ToString(loRows(0)(0)))
        End Function

        Public Sub Close()
            Host.CloseForm(Me)
        End Sub
    End Class

    Public Class FormExt
        Public Event On_Form_InitializeComponent()
        Public Event On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean)
        Public Event On_Form_ModeChange(BeforeAction As Boolean, Mode As BoFormMode, ByRef BubbleEvent As Boolean)
        Public Event On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean)

        Public Property MyForm As Form

        Public Function GetItemSpecific(lsUid As String) As Object
            Return MyForm.GetItem(lsUid)
        End Function

        Public Function GetDBDataSource(lsTable As String) As DBDataSource
            Return MyForm.DBSource(lsTable)
        End Function

        Public Function GetDataTable(lsUid As String) As DataTable
            Return MyForm.DataTables(lsUid)
        End Function

        Public Function GetUserDataSource(lsUid As String) As UserDataSource
            Return MyForm.UserSources(lsUid)
        End Function

        Public Sub SetStatusBarMessage(lsId As String, lsText As String, loError As Object, lnTime As Integer, lnType As BoStatusBarMessageType)
            Host.Message(lnType.ToString().Substring(4), lsText)
        End Sub

        ''' <summary>Raises a form event; False when a handler cancelled it or threw (shown on the status bar).</summary>
        Friend Function Fire(lsKind As String, lbBefore As Boolean, Optional lnMode As BoFormMode = 0) As Boolean
            Dim lbBubble = True
            Return Host.Guard(Sub()
                                  Select Case lsKind
                                      Case "Init" : RaiseEvent On_Form_InitializeComponent()
                                      Case "Create" : RaiseEvent On_Form_Create(lbBefore, New FormCreationParams, lbBubble)
                                      Case "ModeChange" : RaiseEvent On_Form_ModeChange(lbBefore, lnMode, lbBubble)
                                      Case "DataLoad" : RaiseEvent On_FormData_Load(New BusinessObjectInfo With {.BeforeAction = lbBefore}, lbBubble)
                                  End Select
                              End Sub) AndAlso lbBubble
        End Function
    End Class

End Namespace
