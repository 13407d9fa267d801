' Handles the task form's events and helpers. Pressing the load button reads the proxy address of
' the source connection from @B9010 and fetches the object's XSD through DIProxyUtils.Run. That
' XSD is walked recursively into @B9022 rows and the tree cache. Ticking a D_ grid cell updates
' ioPropertyActionMapping for leaves and copies the state to child items. The advanced-rule matrix
' handlers keep @B9021 line defaults, target types and SQL templates in step. The column-key
' format "D_<A|U>_<LineKey>" ties AddDynamicColumnsToGrid, GetColKey, GetLineKey and GetAction
' together.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports DIProxy.Wrapper

Partial Public NotInheritable Class B9020

    Private Sub ioBtn1_LoadObjectProperties_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn1_LoadObjectProperties.On_Pressed
        If Not pVal.BeforeAction Then
            Dim lsProxyAddr As String = Nothing
            Dim lsProxyPool As String = Nothing
            Dim loSysCnn = MyBase.GetDataTable("B9_Sql")
            Try
                ' Single quotes in the source connection code are doubled so the value stays
                ' inside the SQL string literal.
                loSysCnn.ExecuteQuery(String.Format("select t10.U_ProxyAddr, t10.U_ProxyPool from [@B9010] t10 where t10.Code = '{0}'", _
                                                   Replace(ioDbds_B9020.GetValue("U_SrcConnCode", 0), "'", "''")))
                lsProxyAddr = loSysCnn.GetValue("U_ProxyAddr")
                lsProxyPool = loSysCnn.GetValue("U_ProxyPool")
            Finally
                ' The shared "B9_Sql" table is cleared whether or not the query succeeds.
                loSysCnn.Clear()
            End Try

            ' An empty proxy address covers both a missing @B9010 row and a row with no address.
            If String.IsNullOrEmpty(lsProxyAddr) Then
                Throw New boUIExt.UIException("B9", "B9020", "请先设置源连接")
            End If

            Dim lsObjCode As String = ioDbds_B9020.GetValue("U_ObjCode")
            If String.IsNullOrEmpty(lsObjCode) Then
                Throw New boUIExt.UIException("B9", "B9020", "请先设置对象")
            End If

            Dim loObjType As boUIExt.BoObjectType

            Try
                MyForm.Hint("B9020", String.Format("正在读取对象 ""{0}-{1}"" 的属性", lsObjCode, ioDbds_B9020.GetValue("U_ObjName")))
                MyForm.Freeze(True)
                ibExGridTreeLoading = True

                ' The property rows, the tree and the mapping are all emptied because new nodes
                ' get fresh GUID keys, which old mapping entries would never match.
                ioDbds_B9022.Clear()
                ioExGridTree_Properties.ResetTree()

                '清空矩阵
                ioPropertyActionMapping.Clear()

                ' The callback receives the proxied company object; every tree update inside it
                ' runs before Run returns, within the frozen form.
                DIProxyUtils.Run(lsProxyAddr, lsProxyPool, Sub(loCompany As IProxyCompany)
                                                               loCompany.XmlExportType = SAPbobsCOM.BoXmlExportTypes.xet_ExportImportMode

                                                               ' Any code that parses as a BoObjectType name or
                                                               ' integer uses the business-object schema. Any other
                                                               ' code is passed to GetGeneralService as a service
                                                               ' name, and its GeneralData schema is used instead.
                                                               If [Enum].TryParse(Of boUIExt.BoObjectType)(lsObjCode, loObjType) Then
                                                                   '获取XSD Schema
                                                                   LoadSystemObjectFromXsdString(loCompany.GetBusinessObjectXmlSchema(loObjType))
                                                               Else
                                                                   Dim loMdService As SAPbobsCOM.GeneralService = loCompany.GetCompanyService.GetGeneralService(lsObjCode)
                                                                   Dim loMdData As SAPbobsCOM.GeneralData = loMdService.GetDataInterface(SAPbobsCOM.GeneralServiceDataInterfaces.gsGeneralData)
                                                                   LoadSystemObjectFromXsdString(loMdData.GetXMLSchema)
                                                               End If

                                                               LoadTreeLeaf(Nothing, True)
                                                               ioExGridTree_Properties.ExpandAll(0, True)
                                                               ioExGridTree_Properties.SelectItem(0)
                                                               ' Node keys are new, so @B9023 must be rewritten on
                                                               ' the next OK even if no cell is clicked.
                                                               ibExGridTreeCellStateChanged = True
                                                           End Sub, Nothing, False)

                ' Moving from OK to update mode makes the form treat the reloaded properties as an
                ' unsaved change.
                If MyForm.Mode = boUIExt.BoFormMode.fm_OK_MODE Then
                    MyForm.Mode = boUIExt.BoFormMode.fm_UPDATE_MODE
                End If
            Finally
                ibExGridTreeLoading = False
                MyForm.Freeze(False)
                MyForm.HintClose()
            End Try
        End If
    End Sub

    Private Sub ioChx4_AdvanceRule_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioChx4_AdvanceRule.On_Pressed
        If Not pVal.BeforeAction Then
            ' Turning the advance rule off flushes matrix edits into @B9021 and sets Offset 0, so
            ' the single-line fields show the first line. Turning it on reloads the matrix from
            ' the data source.
            If Not ioChx4_AdvanceRule.Checked Then
                ioMtx1_AdvanceRule.FlushToDataSource()
                ioDbds_B9021.Offset = 0
            Else
                MyForm.FreezeForm(Sub()
                                      ioMtx1_AdvanceRule.LoadFromDataSource()
                                  End Sub)
            End If
            SetItemEnabled()
        End If
    End Sub

    Private Sub ioCbx8_TrgtConnType_On_ComboSelect(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCbx8_TrgtConnType.On_ComboSelect
        ' The connection code belongs to the list chosen by the type, so both the code and its
        ' displayed name are cleared when the type changes.
        If Not pVal.BeforeAction AndAlso pVal.ItemChanged Then
            ioDbds_B9021.SetValue("U_TrgtConnCode", "")
            ioUds_TrgtConnNa.ValueEx = ""
        End If
    End Sub


    Private Sub ioEdt5_ObjCode_On_ChooseFromList(ByVal FormUID As String, ByVal pVal As boUIExt.ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioEdt5_ObjCode.On_ChooseFromList
        ' Before the list opens with nothing selected, SetSyncObjectCfl fills it. After a choice,
        ' the record's Code and Name default to the object code and name, but only when they are
        ' empty.
        If pVal.BeforeAction Then
            If pVal.SelectedObjects Is Nothing Then
                SetSyncObjectCfl(pVal)
            End If
        Else
            If Not pVal.SelectedObjects Is Nothing Then
                Dim lsObjCode As String = ioEdt5_ObjCode.Value
                If String.IsNullOrEmpty(ioDbds_B9020.GetValue("Code")) Then
                    ioDbds_B9020.SetValue("Code", lsObjCode)
                End If

                If String.IsNullOrEmpty(ioDbds_B9020.GetValue("Name")) Then
                    ioDbds_B9020.SetValue("Name", ioEdt6_ObjName.Value)
                End If
            End If
        End If
    End Sub

    Private Sub ioEdt20_TrgtConnCode_On_ChooseFromList(ByVal FormUID As String, ByVal pVal As boUIExt.ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioEdt20_TrgtConnCode.On_ChooseFromList
        If pVal.BeforeAction Then
            If pVal.SelectedForm Is Nothing Then
                ' Type "2" opens list B9030; every other type, including empty, opens B9010.
                If ioDbds_B9021.GetValue("U_TrgtConnType") = "2" Then
                    pVal.ChooseFromList.Code = "B9030"
                Else
                    pVal.ChooseFromList.Code = "B9010"
                End If
            End If
        End If
    End Sub

    Private Sub ioFld1_General_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioFld1_General.On_Pressed
        If Not pVal.BeforeAction Then
            SetItemEnabled()
        End If
    End Sub

    Private Sub ioExGridTree_Properties_SelectionChanged() Handles ioExGridTree_Properties.SelectionChanged
        If ibExGridTreeLoading Then
            Return
        End If
    End Sub

    ''' <summary>
    ''' Only checkbox columns whose key starts with "D_" are handled; other columns are ignored.
    ''' </summary>
    Private Sub ioExGridTree_Properties_CellStateChanged(ByVal Item As Integer, ByVal ColIndex As Integer) Handles ioExGridTree_Properties.CellStateChanged
        If ibExGridTreeLoading Then
            Return
        End If

        Dim lsColKey As String = ioExGridTree_Properties.ExGrid.Columns.Item(ColIndex).Key
        If lsColKey.StartsWith("D_") Then

            Dim llState As Integer = ioExGridTree_Properties.ExGrid.Items.CellState(Item, ColIndex)
            '尝试修改不可选择的节点的状态
            If llState = 0 And ioDbds_B9022.GetValue("U_MetaData", ioExGridTree_Properties.GetOffset(Item)) = "Y" Then
                ioExGridTree_Properties.ExGrid.Items.CellState(Item, ColIndex) = 1
                Return
            End If

            '存储!!叶子节点!!状态
            If ioExGridTree_Properties.ExGrid.Items.ItemChild(Item) = 0 Then
                ' The grid item is mapped to its node key and then to the cached item data to get
                ' the NodeKey stored in @B9023.
                Dim loItemData As System.ExGridTreeItemData = ioExGridTree_Properties.NodeKeyItemDataMapping.Item(ioExGridTree_Properties.ItemNodeKeyMapping.Item(Item))
                SetPropertyActionMappingItem(lsColKey, loItemData.NodeKey, llState > 0)
            End If

            ' Walks the first child and its following siblings, giving every direct child the
            ' parent's new state.
            With ioExGridTree_Properties.ExGrid.Items
                Dim lnItem As Integer = .ItemChild(Item)
                Do While lnItem <> 0
                    .CellState(lnItem, ColIndex) = llState
                    lnItem = .NextSiblingItem(lnItem)
                Loop
            End With

            ibExGridTreeCellStateChanged = True

            If MyForm.Mode = boUIExt.BoFormMode.fm_OK_MODE Then
                MyForm.Mode = boUIExt.BoFormMode.fm_UPDATE_MODE
            End If
        End If
    End Sub

    '加载树的叶子节点，最后一个参数用于自动选中所有子节点
    Private Sub LoadTreeLeaf(ByVal lsFNodeKey As String, Optional ByVal lbAutoSelectAllNode As Boolean = False)
        ' For each tree item built, the callback ticks the cell in every D_ column whose mapping
        ' entry for that node is True; all other cells keep their default state.
        Dim loGrid As EXGRIDLib.Grid = ioExGridTree_Properties.ExGrid
        ioExGridTree_Properties.LoadTreeLeaf(lsFNodeKey, Sub(lsNodeKey, llItem)
                                                             '取Mapping表中的值，初始化Grid
                                                             For Each lsKey In ioPropertyActionMapping.Keys
                                                                 If bo.str.StartsWith(lsKey, "D_") AndAlso GetPropertyActionMappingItem(lsKey, lsNodeKey) Then
                                                                     loGrid.Items.CellState(llItem, lsKey) = 1
                                                                 End If
                                                             Next
                                                         End Sub, "Root")
    End Sub

    ''' <summary>
    ''' Runs only while the General folder is selected. The advance rule chooses pane 2 or 1, and in
    ''' pane 1 each SQL picker button is shown only when its enable checkbox is ticked.
    ''' </summary>
    Private Sub SetItemEnabled()
        If ioFld1_General.Selected Then
            If ioDbds_B9020.GetValue("U_AdvanceRule", 0) = "Y" Then
                MyForm.PaneLevel = 2
            Else
                MyForm.PaneLevel = 1
                If ioChx6_EnAddSQL.Checked Then
                    ioBtn2_AddSQLCfl.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Visible, -1, boUIExt.BoModeVisualBehavior.mvb_True)
                Else
                    ioBtn2_AddSQLCfl.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Visible, -1, boUIExt.BoModeVisualBehavior.mvb_False)
                End If
                If ioChx7_EnUpdateSQL.Checked Then
                    ioBtn3_UpdateSQLCfl.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Visible, -1, boUIExt.BoModeVisualBehavior.mvb_True)
                Else
                    ioBtn3_UpdateSQLCfl.Item.SetAutoManagedAttribute(boUIExt.BoAutoManagedAttr.ama_Visible, -1, boUIExt.BoModeVisualBehavior.mvb_False)
                End If
            End If
        End If
    End Sub

    Private Sub LoadSystemObjectFromXsdString(ByVal lsXsdString As String)
        ' Only the encoding declaration text changes; the string itself is parsed in memory by
        ' LoadXml.
        lsXsdString = lsXsdString.Replace("encoding=""UTF-16""", "encoding=""UTF-8""")

        Dim loDoc As New XmlDocument
        loDoc.LoadXml(lsXsdString)

        ' Each schema element starts at parent "Root" with an empty path, so every XPath built
        ' below begins with "/".
        For Each loElement In loDoc.GetElementsByTagName("schema")
            AddPropertyToDbdsB9022(loElement, "Root", "")
        Next
    End Sub

    ''' <summary>
    ''' Non-element nodes and elements without a non-empty name add no row; their children attach to
    ''' the same parent. An element named "row" adds no row either but extends the path. For
    ''' example, BOM, then BO, then AdmInfo gives /BOM/BO/AdmInfo, and Documents/row/DocEntry gives
    ''' a DocEntry child of Documents with XPath /BOM/BO/Documents/row/DocEntry.
    ''' </summary>
    Private Sub AddPropertyToDbdsB9022(ByVal loElement As XmlElement, ByVal lsFNodeKey As String, ByVal lsParentXPath As String)
        If loElement.Name <> "element" Then
            '非元素，不添加节点
            AddChildrenPropertiesToDbdsB9022(loElement, lsFNodeKey, lsParentXPath)
        Else '元素节点
            If loElement.Attributes("name") Is Nothing Then
                '未定义Name属性，不添加节点
                AddChildrenPropertiesToDbdsB9022(loElement, lsFNodeKey, lsParentXPath)
            Else
                Dim lsName As String = loElement.Attributes("name").Value
                If String.IsNullOrEmpty(lsName) Then
                    '空名称属性，不添加节点
                    AddChildrenPropertiesToDbdsB9022(loElement, lsFNodeKey, lsParentXPath)
                Else
                    Dim lsXPath As String = String.Format("{0}/{1}", lsParentXPath, lsName)
                    If lsName = "row" Then
                        AddChildrenPropertiesToDbdsB9022(loElement, lsFNodeKey, lsXPath)
                    Else
                        Dim lsNodeKey As String = System.Guid.NewGuid.ToString
                        Dim lsType As String = loElement.Attributes("type")?.Value
                        '放置默认类型
                        If lsType = Nothing Then
                            lsType = "object"
                        End If

                        '检查节点是否允许选择
                        Dim lsMetaData As String = "N"
                        ' StartsWith also matches every descendant, so whole AdmInfo and
                        ' QueryParams subtrees are flagged as metadata.
                        If lsXPath.StartsWith("/BOM/BO/AdmInfo") OrElse lsXPath.StartsWith("/BOM/BO/QueryParams") Then
                            lsMetaData = "Y"
                        End If

                        ioDbds_B9022.InsertRecord(ioDbds_B9022.Size, True)
                        ioDbds_B9022.SetValue("U_NodeKey", lsNodeKey)
                        ioDbds_B9022.SetValue("U_FNodeKey", lsFNodeKey)
                        ioDbds_B9022.SetValue("U_Name", lsName)
                        ioDbds_B9022.SetValue("U_Type", lsType)
                        ioDbds_B9022.SetValue("U_XPath", lsXPath)
                        ioDbds_B9022.SetValue("U_MetaData", lsMetaData)

                        ioExGridTree_Properties.CacheItemData(lsNodeKey, _
                                                              lsFNodeKey, _
                                                              ioDbds_B9022.Offset, _
                                                              lsName, _
                                                              lsName,
                                                              Nothing, False, "Root")
                        ' The new node key becomes the parent of this element's children, which
                        ' builds the tree depth first.
                        AddChildrenPropertiesToDbdsB9022(loElement, lsNodeKey, lsXPath)
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub AddChildrenPropertiesToDbdsB9022(ByVal loElement As XmlElement, ByVal lsNodeKey As String, ByVal lsXPath As String)
        If Not loElement.ChildNodes Is Nothing AndAlso loElement.ChildNodes.Count > 0 Then
            For Each loChildElement As XmlElement In loElement.ChildNodes
                AddPropertyToDbdsB9022(loChildElement, lsNodeKey, lsXPath)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Columns are rebuilt from scratch. For a line with key k1 and target code C01, it adds
    ''' "D_A_k1", captioned with C01, and "D_U_k1", captioned 更新. Lines without a target code get no
    ''' columns.
    ''' </summary>
    Private Sub AddDynamicColumnsToGrid()
        Dim loGrid As EXGRIDLib.Grid = ioExGridTree_Properties.ExGrid
        Dim loColumn As EXGRIDLib.Column

        Try
            loGrid.BeginUpdate()
            ' Columns are removed from the end backwards, so removing one does not shift the
            ' indexes still to be visited.
            For lnColumnIdx As Integer = loGrid.Columns.Count - 1 To 0 Step -1
                loColumn = loGrid.Columns.Item(lnColumnIdx)
                If loColumn.Key.StartsWith("D_") Then
                    loGrid.Columns.Remove(lnColumnIdx)
                End If
            Next

            Dim lsAdvRule As String = ioDbds_B9020.GetValue("U_AdvanceRule", 0)
            For lnLineIdx = 0 To ioDbds_B9021.Size - 1
                If lnLineIdx > 0 AndAlso lsAdvRule <> "Y" Then
                    Continue For
                End If

                Dim lsTrgtConnCode As String = ioDbds_B9021.GetValue("U_TrgtConnCode", lnLineIdx)
                If String.IsNullOrEmpty(lsTrgtConnCode) Then
                    Continue For
                End If

                Dim lsLineKey As String = ioDbds_B9021.GetValue("U_LineKey", lnLineIdx)
                If String.IsNullOrEmpty(lsLineKey) Then
                    ' The generated GUID is used only for the column keys; it is not written back
                    ' to @B9021.
                    lsLineKey = System.Guid.NewGuid.ToString
                End If

                '增加一列
                loColumn = loGrid.Columns.Add(Nothing)

                With loColumn
                    .Key = String.Format("D_A_{0}", lsLineKey)
                    .LevelKey = lsLineKey
                    .AllowDragging = False
                    .AllowSort = False
                    .Alignment = EXGRIDLib.AlignmentEnum.CenterAlignment
                    .HTMLCaption = String.Format("添加 <r>连接:<b>{0}</b>", lsTrgtConnCode)
                    .FilterType = EXGRIDLib.FilterTypeEnum.exCheck
                    .DisplayFilterButton = True

                    With .Editor
                        .EditType = EXGRIDLib.EditTypeEnum.CheckValueType
                    End With
                End With

                '增加一列
                loColumn = loGrid.Columns.Add("更新")

                With loColumn
                    .Key = String.Format("D_U_{0}", lsLineKey)
                    .LevelKey = lsLineKey
                    .AllowDragging = False
                    .AllowSort = False
                    .Alignment = EXGRIDLib.AlignmentEnum.CenterAlignment
                    .HeaderAlignment = EXGRIDLib.AlignmentEnum.CenterAlignment
                    .FilterType = EXGRIDLib.FilterTypeEnum.exCheck
                    .DisplayFilterButton = True

                    With .Editor
                        .EditType = EXGRIDLib.EditTypeEnum.CheckValueType
                    End With
                End With
            Next
        Finally
            ' EndUpdate and Refresh run even when adding a column throws, so the grid is not left
            ' in update mode.
            loGrid.EndUpdate()
            loGrid.Refresh()
        End Try
    End Sub

    Private Sub ioChx6_EnAddSQL_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioChx6_EnAddSQL.On_Pressed
        If Not pVal.BeforeAction Then
            ' Ticking fills an empty Add SQL box with the template and clicks the picker button.
            ' Unticking only changes button visibility through SetItemEnabled.
            If ioChx6_EnAddSQL.Checked Then
                If String.IsNullOrEmpty(ioEdte5_AddSQL.Value) Then
                    ioEdte5_AddSQL.Value = GenerateTemplateSQL()
                End If
                ioBtn2_AddSQLCfl.Item.Click(boUIExt.BoCellClickType.ct_Regular)
            End If

            SetItemEnabled()
        End If
    End Sub

    Private Sub ioChx7_EnUpdateSQL_On_Pressed(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioChx7_EnUpdateSQL.On_Pressed
        If Not pVal.BeforeAction Then
            If ioChx7_EnUpdateSQL.Checked Then
                If String.IsNullOrEmpty(ioEdte3_UpdateSQL.Value) Then
                    ioEdte3_UpdateSQL.Value = GenerateTemplateSQL()
                End If
                ioBtn3_UpdateSQLCfl.Item.Click(boUIExt.BoCellClickType.ct_Regular)
            End If

            SetItemEnabled()
        End If
    End Sub


    Private Sub ioEdte5_AddSQL_On_DoubleClick(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioEdte5_AddSQL.On_DoubleClick
        If pVal.BeforeAction Then
            ' Cancelling before the action suppresses the item's default double-click behaviour.
            BubbleEvent = False
        End If
    End Sub

    Private Sub ioEdte3_UpdateSQL_On_DoubleClick(FormUID As String, pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioEdte3_UpdateSQL.On_DoubleClick
        If pVal.BeforeAction Then
            BubbleEvent = False
        End If
    End Sub

    ''' <summary>
    ''' Before the add, rows are refused unless the advance rule is "Y". After the add, each new row
    ''' copies the target type of the row above, or "1" on the first row. For example, StartRow 3
    ''' and RowCount 2 read type from data index 1, which is matrix row 2, then set data indexes 2
    ''' and 3 for matrix rows 3 and 4.
    ''' </summary>
    Private Sub ioMtx1_AdvanceRule_On_RowAdd(ByVal BeforeAction As Boolean, ByVal FormUID As String, ByVal ItemUID As String, ByVal StartRow As Integer, ByVal RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx1_AdvanceRule.On_RowAdd
        If BeforeAction Then
            If ioDbds_B9020.GetValue("U_AdvanceRule", 0) <> "Y" Then
                BubbleEvent = False
                Return
            End If
        Else
            ' Flushing first puts the new rows into @B9021 so their offsets exist before SetValue.
            ioMtx1_AdvanceRule.FlushToDataSource()

            Dim lsTrgtConnType As String
            If StartRow > 1 Then
                lsTrgtConnType = ioDbds_B9021.GetValue("U_TrgtConnType", StartRow - 2)
            Else
                lsTrgtConnType = "1"
            End If

            For lnIdx As Integer = StartRow To StartRow + RowCount - 1
                ioDbds_B9021.Offset = lnIdx - 1
                ioDbds_B9021.SetValue("U_TrgtConnType", lsTrgtConnType)
                ioDbds_B9021.SetValue("U_Add", "Y")
                ioDbds_B9021.SetValue("U_Update", "N")
                ioDbds_B9021.SetValue("U_LineKey", System.Guid.NewGuid.ToString)
                ioMtx1_AdvanceRule.SetLineData(lnIdx)
            Next
        End If
    End Sub

    Private Sub ioMtx1_AdvanceRule_On_DoubleClick(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx1_AdvanceRule.On_DoubleClick
        ' Matrix rows are 1-based and data source offsets 0-based, hence Row - 1. Column C4 fills
        ' an empty U_AddSQL when Add is "Y", and C6 fills an empty U_UpdateSQL when Update is "Y".
        ' Both need an object code, because the template reads the header's main table and key
        ' columns.
        If pVal.BeforeAction AndAlso pVal.Row > 0 Then
            If pVal.ColUID = "C4" Then
                ioDbds_B9021.Offset = pVal.Row - 1
                ioMtx1_AdvanceRule.GetLineData(pVal.Row)

                If ioDbds_B9021.GetValue("U_Add") = "Y" Then
                    If String.IsNullOrEmpty(ioDbds_B9021.GetValue("U_AddSQL")) Then
                        If String.IsNullOrEmpty(ioEdt5_ObjCode.Value) Then
                            SetStatusBarMessage("B9020", "请先选择同步对象", Nothing, boUIExt.BoMessageTime.bmt_Short, boUIExt.BoStatusBarMessageType.smt_Warning)
                            Return
                        End If
                        ioDbds_B9021.SetValue("U_AddSQL", GenerateTemplateSQL())
                        ioMtx1_AdvanceRule.SetLineData(pVal.Row)
                    End If
                End If
            ElseIf pVal.ColUID = "C6" Then
                ioDbds_B9021.Offset = pVal.Row - 1
                ioMtx1_AdvanceRule.GetLineData(pVal.Row)

                If ioDbds_B9021.GetValue("U_Update") = "Y" Then
                    If String.IsNullOrEmpty(ioDbds_B9021.GetValue("U_UpdateSQL")) Then
                        If String.IsNullOrEmpty(ioEdt5_ObjCode.Value) Then
                            SetStatusBarMessage("B9020", "请先选择同步对象", Nothing, boUIExt.BoMessageTime.bmt_Short, boUIExt.BoStatusBarMessageType.smt_Warning)
                            Return
                        End If
                        ioDbds_B9021.SetValue("U_UpdateSQL", GenerateTemplateSQL())
                        ioMtx1_AdvanceRule.SetLineData(pVal.Row)
                    End If
                End If

            End If
        End If
    End Sub


    Private Sub ioMtx1_AdvanceRule_On_ComboSelect(ByVal FormUID As String, ByVal pVal As boUIExt.ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx1_AdvanceRule.On_ComboSelect
        ' Any combo change on a row, whatever its column, clears that row's target connection
        ' code.
        If pVal.BeforeAction AndAlso pVal.ItemChanged Then
            ioDbds_B9021.Offset = pVal.Row - 1
            ioMtx1_AdvanceRule.GetLineData(pVal.Row)

            ioDbds_B9021.SetValue("U_TrgtConnCode", "")
            ioMtx1_AdvanceRule.SetLineData(pVal.Row)
        End If
    End Sub

    Private Sub ioMtx1_AdvanceRule_On_ChooseFromList(ByVal FormUID As String, ByVal pVal As boUIExt.ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioMtx1_AdvanceRule.On_ChooseFromList
        If pVal.BeforeAction AndAlso pVal.SelectedForm Is Nothing AndAlso pVal.ColUID = "C2" Then
            ioDbds_B9021.Offset = pVal.Row - 1
            ioMtx1_AdvanceRule.GetLineData(pVal.Row)
            ' Type "2" opens list B9030; all other types open B9010.
            If ioDbds_B9021.GetValue("U_TrgtConnType", pVal.Row - 1) = "2" Then
                pVal.ChooseFromList.Code = "B9030"
            Else
                pVal.ChooseFromList.Code = "B9010"
            End If
        End If

        ' After a multi-row pick, rows after FirstAffectRow get the type of pVal.Row. For example,
        ' FirstAffectRow 2 and AffectsRowCount 3 update rows 3 and 4.
        If Not pVal.BeforeAction AndAlso pVal.AffectsRowCount > 0 AndAlso pVal.ColUID = "C2" Then
            ioMtx1_AdvanceRule.FlushToDataSource()
            Dim lsTrgtConnType As String = ioDbds_B9021.GetValue("U_TrgtConnType", pVal.Row - 1)
            For lnIdx As Integer = pVal.FirstAffectRow + 1 To pVal.FirstAffectRow + pVal.AffectsRowCount - 1
                ioDbds_B9021.Offset = lnIdx - 1
                ioDbds_B9021.SetValue("U_TrgtConnType", lsTrgtConnType)
                ioMtx1_AdvanceRule.SetLineData(lnIdx)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the object list from the function items of every current solution whose U_Type is
    ''' "1". When a first parameter value is given, items are kept only if their Code contains it,
    ''' ignoring case, so "abc" matches "XABCY". Rows are numbered from 1 in LineId.
    ''' </summary>
    Private Sub SetSyncObjectCfl(pVal As boUIExt.ChooseFromListEvent)
        Dim loProxyCfl As boUIExt.DataTable = MyBase.GetDataTable("B9_SyncObject")
        pVal.ChooseFromList.ReturnTableStructure(loProxyCfl)

        Dim lsParamCode As String = ""
        If pVal.ChooseFromList.ParamRelations.Count >= 1 Then
            lsParamCode = pVal.ChooseFromList.ParamRelations.Item(0).Value
        End If

        '检查功能项
        Dim lsValue As String
        Dim loSln As boUIExt.Solution

        Dim loFuncItmArr As New ArrayList()
        For lnIdx = 0 To boUIExt.Solutions.Current.Count - 1
            loSln = boUIExt.Solutions.Current.Item(lnIdx)
            If loSln.CoreObjects Is Nothing Then
                Continue For
            End If

            Dim loCoreObjects As boUIExt.CoreObject() = loSln.CoreObjects.GetItems(boUIExt.BoCoreObjectType.ct_FunctionItem)
            For Each loCoreObject As boUIExt.CoreObject In loCoreObjects
                loFuncItmArr.Add(loCoreObject)
            Next
        Next

        ' An exception while reading one item's values skips only the rest of that item; the loop
        ' goes on with the next.
        If Not loFuncItmArr Is Nothing Then
            For Each loFuncItm As boUIExt.CoreObject In loFuncItmArr
                If loFuncItm Is Nothing Then
                    Continue For
                End If

                '检查插入类型是否为表头
                If loFuncItm.GetValue(boUIExt.BoArrayOffset.go_Current, "U_Type", 0) <> "1" Then
                    Continue For
                End If

                Try
                    lsValue = loFuncItm.GetValue(boUIExt.BoArrayOffset.go_Current, "Code", 0)
                    If Not String.IsNullOrEmpty(lsValue) Then
                        If String.IsNullOrEmpty(lsParamCode) OrElse lsValue.ToUpper.Contains(lsParamCode.ToUpper) Then
                            loProxyCfl.Rows.Add(1)
                            loProxyCfl.Rows.Offset = loProxyCfl.Rows.Count - 1
                            loProxyCfl.SetValue("LineId", loProxyCfl.Rows.Count.ToString)
                            loProxyCfl.SetValue("Code", lsValue)

                            lsValue = loFuncItm.GetValue(boUIExt.BoArrayOffset.go_Current, "Name", 0)
                            loProxyCfl.SetValue("Name", lsValue)

                            lsValue = loFuncItm.GetValue(boUIExt.BoArrayOffset.go_Current, "U_IsSys", 0)
                            loProxyCfl.SetValue("System", lsValue)

                            lsValue = loFuncItm.GetValue(boUIExt.BoArrayOffset.go_Current, "U_MainTbl", 0)
                            loProxyCfl.SetValue("MainTable", lsValue)


                            lsValue = loFuncItm.GetValue(boUIExt.BoArrayOffset.go_Current, "U_EnKeys", 0)
                            loProxyCfl.SetValue("EnKeys", lsValue)
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next
        End If

        '设置CFL
        pVal.SetSelectedObjects(loProxyCfl, True)
    End Sub

    ''' <summary>
    ''' Empty keys are ignored. A node entry is created or overwritten, and the inner dictionary is
    ''' created on the first entry for a column key.
    ''' </summary>
    Private Sub SetPropertyActionMappingItem(ByVal lsColKey As String, ByVal lsNodeKey As String, ByVal lbSelect As Boolean)
        If String.IsNullOrEmpty(lsColKey) Then
            Return
        End If

        If String.IsNullOrEmpty(lsNodeKey) Then
            Return
        End If

        Dim ldicPropertyMapping As Generic.Dictionary(Of String, Boolean) = Nothing

        If ioPropertyActionMapping.TryGetValue(lsColKey, ldicPropertyMapping) Then
            If ldicPropertyMapping.ContainsKey(lsNodeKey) Then
                ldicPropertyMapping.Item(lsNodeKey) = lbSelect
            Else
                ldicPropertyMapping.Add(lsNodeKey, lbSelect)
            End If
        Else
            ldicPropertyMapping = New Generic.Dictionary(Of String, Boolean)
            ldicPropertyMapping.Add(lsNodeKey, lbSelect)
            ioPropertyActionMapping.Add(lsColKey, ldicPropertyMapping)
        End If
    End Sub

    ''' <summary>
    ''' Returns False when either key is empty, the column is unknown, or the node has no entry for
    ''' that column.
    ''' </summary>
    Private Function GetPropertyActionMappingItem(ByVal lsColKey As String, ByVal lsNodeKey As String) As Boolean
        If String.IsNullOrEmpty(lsColKey) Then
            Return False
        End If

        If String.IsNullOrEmpty(lsNodeKey) Then
            Return False
        End If

        If Not ioPropertyActionMapping.ContainsKey(lsColKey) Then
            Return False
        End If

        If Not ioPropertyActionMapping(lsColKey).ContainsKey(lsNodeKey) Then
            Return False
        End If

        Return ioPropertyActionMapping(lsColKey)(lsNodeKey)
    End Function

    ''' <summary>
    ''' For example, line key "k1" with action "U" gives "D_U_k1"; an empty line key or any action
    ''' other than A or U gives Nothing.
    ''' </summary>
    Private Function GetColKey(ByVal lsLineKey As String, ByVal lsAction As String)
        If String.IsNullOrEmpty(lsLineKey) Then
            Return Nothing
        End If

        If lsAction <> "A" AndAlso lsAction <> "U" Then
            Return Nothing
        End If

        Return String.Format("D_{0}_{1}", lsAction, lsLineKey)
    End Function

    ''' <summary>
    ''' Assumes the "D_X_" prefix: "D_A_k1" gives "k1".
    ''' </summary>
    Private Function GetLineKey(ByVal lsColKey As String) As String
        Return lsColKey.Substring(4)
    End Function

    ''' <summary>
    ''' Takes the character after "D_": "D_U_k1" gives "U".
    ''' </summary>
    Private Function GetAction(ByVal lsColKey As String) As String
        Return lsColKey.Substring(2, 1)
    End Function

    ''' <summary>
    ''' The template joins #Result to the header's main table on its key column and ends with "where
    ''' 1 = 0", so it deletes nothing until edited. For example, main table T1 and key Key1 give
    ''' "inner join T1 t11 on t10.EnKeyVals = t11.Key1".
    ''' </summary>
    Private Function GenerateTemplateSQL() As String
        Return String.Format("delete t10" & vbCrLf & _
                             "from #Result t10" & vbCrLf & _
                             vbTab & "inner join {0} t11 on t10.EnKeyVals = t11.{1}" & vbCrLf & _
                             "where 1 = 0", _
                             ioDbds_B9020.GetValue("U_MainTable"), _
                             ioDbds_B9020.GetValue("U_EnKeys"))
    End Function

End Class
