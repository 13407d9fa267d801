' Edits one task record spread over four tables: a header, target-connection lines, a schema
' property tree, and selected property/action/line triples. Creating the form builds the grid-tree
' wrapper over the ActiveX item. Switching to add mode resets the header and line defaults.
' Loading a record rebuilds the dynamic action columns and the tree from @B9022, then restores
' ticks from @B9023 into ioPropertyActionMapping. Before OK is processed, @B9023 is rewritten from
' that mapping, but only when ibExGridTreeCellStateChanged is set. The mapping and the two flags
' are shared with the handlers in the other partial file.
Option Strict Off
Option Explicit On

<boUIExt.FormExt("Lin Zhao", "任务", FormType:="B9020", FormDescription:="任务", ObjectCode:="B9020", FormXmlFile:="B9020.xml", SubFolder:="")>
Partial Public NotInheritable Class B9020
    Inherits boUIExt.FormExt

#Region "【表单定义对象】"

#Region "{表单界面对象定义}"
    Private ioDbds_B9020 As boUIExt.DBDataSource
    Private ioDbds_B9021 As boUIExt.DBDataSource
    Private ioDbds_B9022 As boUIExt.DBDataSource
    Private ioDbds_B9023 As boUIExt.DBDataSource
    Private ioDt_InputF As boUIExt.DataTable
    Private ioDt_Mapping As boUIExt.DataTable
    Private ioDt_OutputF As boUIExt.DataTable
    Private ioUds_FolderDS As boUIExt.UserDataSource
    Private ioUds_SrcConnNam As boUIExt.UserDataSource
    Private ioUds_TrgtConnNa As boUIExt.UserDataSource
#End Region

#Region "{菜单界面对象定义}"
    Private WithEvents ioMnSys_1287 As boUIExt.MenuItem
#End Region

#Region "{页面元素对象定义}"
    Private WithEvents io1_OK As boUIExt.Button
    Private WithEvents io2_Cancel As boUIExt.Button
    Private WithEvents ioAtx1_Properties As boUIExt.ActiveX
    Private WithEvents ioBtn1_LoadObjectProperties As boUIExt.Button
    Private WithEvents ioBtn2_AddSQLCfl As boUIExt.Button
    Private WithEvents ioBtn3_UpdateSQLCfl As boUIExt.Button
    Private WithEvents ioCbx1_Status As boUIExt.ComboBox
    Private WithEvents ioCbx8_TrgtConnType As boUIExt.ComboBox
    Private WithEvents ioChx1_Add As boUIExt.CheckBox
    Private WithEvents ioChx2_Update As boUIExt.CheckBox
    Private WithEvents ioChx4_AdvanceRule As boUIExt.CheckBox
    Private WithEvents ioChx6_EnAddSQL As boUIExt.CheckBox
    Private WithEvents ioChx7_EnUpdateSQL As boUIExt.CheckBox
    Private WithEvents ioEdt1_Code As boUIExt.EditText
    Private WithEvents ioEdt2_Name As boUIExt.EditText
    Private WithEvents ioEdt20_TrgtConnCode As boUIExt.EditText
    Private WithEvents ioEdt22_U_MainTable As boUIExt.EditText
    Private WithEvents ioEdt3_SrcConnCode As boUIExt.EditText
    Private WithEvents ioEdt5_ObjCode As boUIExt.EditText
    Private WithEvents ioEdt6_ObjName As boUIExt.EditText
    Private WithEvents ioEdte3_UpdateSQL As boUIExt.EditText
    Private WithEvents ioEdte5_AddSQL As boUIExt.EditText
    Private WithEvents ioFld1_General As boUIExt.Folder
    Private WithEvents ioFld2_AdvancedRule As boUIExt.Folder
    Private WithEvents ioMtx1_AdvanceRule As boUIExt.Matrix
    Private WithEvents ioExGridTree_Properties As System.ExGridTree
    Private ibExGridTreeLoading As Boolean = False
    Private ibExGridTreeCellStateChanged As Boolean = False
#End Region

#Region "{表单用户对象定义}"
    ''' <summary>
    ''' The outer key is a grid column key "D_&lt;Action&gt;_&lt;LineKey&gt;", with action A or U.
    ''' The inner key is a node key, and the value is whether that node is ticked. For example,
    ''' ("D_A_k1", nodeX) = True means node nodeX is selected for the Add action of line k1.
    ''' </summary>
    Private ioPropertyActionMapping As New Generic.Dictionary(Of String, Generic.Dictionary(Of String, Boolean))
#End Region
#End Region

    Public Sub New()
        MyBase.New()
        ' InitializeComponent runs on its own base event, so every item field is bound before the
        ' Form_Create handler uses ioAtx1_Properties.
        AddHandler MyBase.On_Form_InitializeComponent, AddressOf InitializeComponent
        AddHandler MyBase.On_Form_Create, AddressOf B9020_On_Form_Create
    End Sub

    Private Sub InitializeComponent()

#Region "【表单对象声明】"

#Region "{表单界面对象声明}"
        ioDbds_B9020 = MyBase.GetDBDataSource("@B9020")
        ioDbds_B9021 = MyBase.GetDBDataSource("@B9021")
        ioDbds_B9022 = MyBase.GetDBDataSource("@B9022")
        ioDbds_B9023 = MyBase.GetDBDataSource("@B9023")
        ioDt_InputF = MyBase.GetDataTable("InputF")
        ioDt_Mapping = MyBase.GetDataTable("Mapping")
        ioDt_OutputF = MyBase.GetDataTable("OutputF")
        ioUds_FolderDS = MyBase.GetUserDataSource("FolderDS")
        ioUds_SrcConnNam = MyBase.GetUserDataSource("SrcConnNam")
        ioUds_TrgtConnNa = MyBase.GetUserDataSource("TrgtConnNa")
#End Region

#Region "{菜单界面对象声明}"
        ioMnSys_1287 = MyForm.LinkSystemMenu("1287")
#End Region

#Region "{页面元素对象声明}"
        io1_OK = MyBase.GetItemSpecific("1")
        io2_Cancel = MyBase.GetItemSpecific("2")
        ioAtx1_Properties = MyBase.GetItemSpecific("Atx1")
        ioBtn1_LoadObjectProperties = MyBase.GetItemSpecific("Btn1")
        ioBtn2_AddSQLCfl = MyBase.GetItemSpecific("Btn2")
        ioBtn3_UpdateSQLCfl = MyBase.GetItemSpecific("Btn3")
        ioCbx1_Status = MyBase.GetItemSpecific("Cbx1")
        ioCbx8_TrgtConnType = MyBase.GetItemSpecific("Cbx8")
        ioChx1_Add = MyBase.GetItemSpecific("Chx1")
        ioChx2_Update = MyBase.GetItemSpecific("Chx2")
        ioChx4_AdvanceRule = MyBase.GetItemSpecific("Chx4")
        ioChx6_EnAddSQL = MyBase.GetItemSpecific("Chx6")
        ioChx7_EnUpdateSQL = MyBase.GetItemSpecific("Chx7")
        ioEdt1_Code = MyBase.GetItemSpecific("Edt1")
        ioEdt2_Name = MyBase.GetItemSpecific("Edt2")
        ioEdt20_TrgtConnCode = MyBase.GetItemSpecific("Edt20")
        ioEdt22_U_MainTable = MyBase.GetItemSpecific("Edt22")
        ioEdt3_SrcConnCode = MyBase.GetItemSpecific("Edt3")
        ioEdt5_ObjCode = MyBase.GetItemSpecific("Edt5")
        ioEdt6_ObjName = MyBase.GetItemSpecific("Edt6")
        ioEdte3_UpdateSQL = MyBase.GetItemSpecific("Edte3")
        ioEdte5_AddSQL = MyBase.GetItemSpecific("Edte5")
        ioFld1_General = MyBase.GetItemSpecific("Fld1")
        ioFld2_AdvancedRule = MyBase.GetItemSpecific("Fld2")
        ioMtx1_AdvanceRule = MyBase.GetItemSpecific("Mtx1")
#End Region

#End Region

    End Sub

#Region "【表单事件对象定义】"

    ''' <summary>
    ''' Works only after the base action, when the ActiveX item exists; every later call on
    ''' ioExGridTree_Properties depends on this wrapper.
    ''' </summary>
    Private Sub B9020_On_Form_Create(ByVal BeforeAction As Boolean, ByVal CreationParam As boUIExt.FormCreationParams, ByRef BubbleEvent As Boolean)
        If Not BeforeAction Then
            ioExGridTree_Properties = New System.ExGridTree(ioAtx1_Properties, "属性")
            ioMtx1_AdvanceRule.CanAddRow = True
            ioMtx1_AdvanceRule.CanDeleteRow = True
        End If
    End Sub

    ''' <summary>
    ''' Resets defaults on entering add mode and clears the connection names on entering find mode.
    ''' In every case it finishes by reapplying pane and button visibility.
    ''' </summary>
    Private Sub B9020_On_Form_ModeChange(ByVal BeforeAction As Boolean, ByVal Mode As boUIExt.BoFormMode, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_ModeChange
        If Not BeforeAction Then
            Select Case Mode
                Case boUIExt.BoFormMode.fm_ADD_MODE
                    ioDbds_B9020.SetValue("U_Status", "Y")
                    ioDbds_B9020.SetValue("U_AdvanceRule", "N")

                    ioDbds_B9021.Clear()
                    ioDbds_B9021.InsertRecord(0, True)
                    ioDbds_B9021.SetValue("U_Add", "Y")
                    ioDbds_B9021.SetValue("U_Update", "N")
                    ioDbds_B9021.SetValue("U_TrgtConnType", "1")
                    ' A fresh GUID gives the line a key for its D_A_ and D_U_ grid columns.
                    ioDbds_B9021.SetValue("U_LineKey", System.Guid.NewGuid.ToString)

                    ' The new line has no U_TrgtConnCode, so AddDynamicColumnsToGrid skips it and
                    ' the grid is left with no D_ columns. The tree is emptied as well.
                    MyForm.FreezeForm(Sub()
                                          ioMtx1_AdvanceRule.LoadFromDataSource()
                                          ioPropertyActionMapping.Clear()
                                          AddDynamicColumnsToGrid()
                                          ioExGridTree_Properties.ResetTree()
                                      End Sub)

                    ioUds_SrcConnNam.ValueEx = String.Empty
                    ioUds_TrgtConnNa.ValueEx = String.Empty

                '切换为查找模式
                Case boUIExt.BoFormMode.fm_FIND_MODE
                    ioUds_SrcConnNam.ValueEx = String.Empty
                    ioUds_TrgtConnNa.ValueEx = String.Empty
            End Select

            SetItemEnabled()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds names, columns, the tree and the tick mapping from the loaded record; the order
    ''' matters because the columns must exist before LoadTreeLeaf ticks cells by column key.
    ''' </summary>
    Private Sub B9020_On_FormData_Load(ByVal pVal As boUIExt.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If Not pVal.BeforeAction Then
            ioUds_SrcConnNam.ValueEx = MyForm.GetNameByCode("@B9010", "Code", "Name", ioDbds_B9020.GetValue("U_SrcConnCode"))
            If ioDbds_B9020.GetValue("U_AdvanceRule") <> "Y" Then
                ioUds_TrgtConnNa.ValueEx = MyForm.GetNameByCode("@B9010", "Code", "Name", ioDbds_B9021.GetValue("U_TrgtConnCode"))
                ioDbds_B9021.Offset = 0
            End If

            Try
                MyForm.Hint("B9020", "正在加载数据...")
                MyForm.Freeze(True)
                ibExGridTreeLoading = True

                ' The mapping is cleared before the columns are rebuilt, so entries from the
                ' previously loaded record cannot tick cells of this one.
                ioPropertyActionMapping.Clear()
                AddDynamicColumnsToGrid()

                ioExGridTree_Properties.ResetTree()
                ' Each @B9022 row is cached with its offset, which CellStateChanged later uses to
                ' read U_MetaData for a grid item.
                For loopI As Integer = 0 To ioDbds_B9022.Size - 1
                    ioDbds_B9022.Offset = loopI

                    ioExGridTree_Properties.CacheItemData(ioDbds_B9022.GetValue("U_NodeKey"), _
                                                      ioDbds_B9022.GetValue("U_FNodeKey"), _
                                                      ioDbds_B9022.Offset, _
                                                      ioDbds_B9022.GetValue("U_Name"), _
                                                      ioDbds_B9022.GetValue("U_Name"),
                                                      Nothing, False, "Root")
                Next

                ' GetColKey returns Nothing for an empty line key or an action other than A or U,
                ' and SetPropertyActionMappingItem then ignores that @B9023 row.
                For loopI As Integer = 0 To ioDbds_B9023.Size - 1
                    ioDbds_B9023.Offset = loopI

                    SetPropertyActionMappingItem(GetColKey(ioDbds_B9023.GetValue("U_LineKey"), ioDbds_B9023.GetValue("U_Action")), _
                                                 ioDbds_B9023.GetValue("U_NodeKey"), _
                                                 ioDbds_B9023.GetValue("U_Select") = "Y")
                Next

                LoadTreeLeaf(Nothing, False)
                ioExGridTree_Properties.ExpandAll(0, True)
                ioExGridTree_Properties.SelectItem(0)
                ' Loading only reproduces saved state, so the flag is cleared and a save without
                ' edits leaves @B9023 as it is.
                ibExGridTreeCellStateChanged = False
            Finally
                ' The Finally block clears the flag, unfreezes the form and closes the hint even
                ' if loading throws.
                ibExGridTreeLoading = False
                MyForm.Freeze(False)
                MyForm.HintClose()
            End Try

            SetItemEnabled()
        End If
    End Sub

    Private Sub io1_OK_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles io1_OK.On_Pressed
        If pVal.BeforeAction Then
            ' Without an advance rule, the single line is edited through header-level fields bound
            ' to @B9021, so the matrix is reloaded from the data source before saving.
            If Not ioChx4_AdvanceRule.Checked Then
                ioMtx1_AdvanceRule.LoadFromDataSource()
            End If

            If MyForm.Mode <> boUIExt.BoFormMode.fm_FIND_MODE Then
                If String.IsNullOrEmpty(ioDbds_B9021.GetValue("U_TrgtConnCode", 0)) Then
                    Throw New boUIExt.UIException("B9", "B9020", "目标链接不能为空")
                End If
            End If

            ' @B9023 is rebuilt in full from the mapping, and only True entries become rows. For
            ' example, key "D_U_k1" with nodes n1=True and n2=False yields one row: LineKey k1,
            ' Action U, NodeKey n1, Select Y.
            If ibExGridTreeCellStateChanged Then
                ioDbds_B9023.Clear()
                For Each kvp As Generic.KeyValuePair(Of String, Generic.Dictionary(Of String, Boolean)) In ioPropertyActionMapping
                    Dim lsKey As String = kvp.Key
                    Dim ldicPropertyMapping As Generic.Dictionary(Of String, Boolean) = kvp.Value
                    Dim lsLineKey As String = GetLineKey(lsKey)
                    Dim lsAction As String = GetAction(lsKey)

                    For Each kvpNode In ldicPropertyMapping
                        If Not kvpNode.Value Then
                            Continue For
                        End If

                        ioDbds_B9023.InsertRecord(ioDbds_B9023.Size, True)
                        ioDbds_B9023.SetValue("U_LineKey", lsLineKey)
                        ioDbds_B9023.SetValue("U_Action", lsAction)
                        ioDbds_B9023.SetValue("U_NodeKey", kvpNode.Key)
                        ioDbds_B9023.SetValue("U_Select", "Y")
                    Next
                Next
            End If
        End If
    End Sub

#End Region

End Class
