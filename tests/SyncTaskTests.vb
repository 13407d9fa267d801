Imports StandIn
Imports Xunit

''' <summary>B9020 sync task.</summary>
Public Class SyncTaskTests
    Inherits HostTest

    Private Const Partner As String = "<element name=""AdmInfo""><complexType><all><element name=""Object"" type=""string""/></all></complexType></element>" &
        "<element name=""OCRD""><complexType><all><element name=""CardCode"" type=""string""/><element name=""CardName"" type=""string""/></all></complexType></element>" &
        "<element name=""CRD1""><complexType><sequence><element name=""row""><complexType><all><element name=""Address"" type=""string""/></all></complexType></element></sequence></complexType></element>" &
        "<element><complexType><all><element name=""Loose"" type=""string""/></all></complexType></element>" &
        "<element name=""""><complexType><all><element name=""Blank""/></all></complexType></element>" &
        "<element name=""AdmInfoExtra"" type=""string""/>"

    ''' <summary>Adds task 2 (object 2, source SRC, target TGT) through the form and finds it again.</summary>
    Private Sub SaveTask()
        AddConnection("SRC", "SRC1")
        AddConnection("TGT", "TGT1")
        WriteSchema("2", Partner)
        ' Each step depends on the ones before it: the connections and the schema exist before the
        ' form opens, and picking object 2 on a fresh form also fills Code with 2. That is why the
        ' find step types 2 into Edt1.
        Run("open B9020", "cfl Edt5 """" 2", "cfl Edt3 """" SRC", "cfl Edt20 """" TGT", "press 1", "menu 1281", "type Edt1 2", "press 1")
    End Sub

    ''' <summary>
    ''' Returns the handle of the first tree item with this caption. LINQ First throws if no item
    ''' matches, so a misspelled name fails the test rather than ticking the wrong node.
    ''' </summary>
    Private Function Node(lsName As String) As Integer
        Return Grid().Items.ByHandle.Values.First(Function(i) i.Caption = lsName).Handle
    End Function

    ''' <summary>
    ''' Column 1 is the add tick and column 2 the update tick, after the Name column.
    ''' OkRefusesAnEmptyTargetAndWritesOneTickRowPerLeaf ties them to actions A and U.
    ''' </summary>
    Private Function State(lsName As String, lnColumn As Integer) As Integer
        Return Grid().Items.CellState(Node(lsName), lnColumn)
    End Function

    Private Function B9022Row(lsName As String) As Integer
        Return Enumerable.Range(0, Form.DBSource("@B9022").Size).First(Function(i) Field("@B9022", "U_Name", i) = lsName)
    End Function

    <Fact>
    Public Sub OpensInAddModeWithOneTargetLine()
        Run("open B9020")
        Assert.Equal(boUIExt.BoFormMode.fm_ADD_MODE, Form.Mode)
        Assert.Equal(1, Form.PaneLevel)
        Assert.Equal("Y", Field("@B9020", "U_Status"))
        Assert.Equal("N", Field("@B9020", "U_AdvanceRule"))
        Assert.Equal(1, Form.DBSource("@B9021").Size)
        ' The single default target line has type 1, Add on and Update off.
        Assert.Equal({"1", "Y", "N"}, {Field("@B9021", "U_TrgtConnType"), Field("@B9021", "U_Add"), Field("@B9021", "U_Update")})
        ' The line key is a GUID. LoadPropertiesWalksTheSchemaIntoTheTree shows it reused in the
        ' tree's tick column keys, so each target line gets its own pair of columns.
        Assert.True(Guid.TryParse(Field("@B9021", "U_LineKey"), Nothing))
        Assert.Equal(1, Matrix().VisualRowCount)
        ' The tree stays empty until properties are loaded with Btn1.
        Assert.Empty(Grid().Items.ByHandle)
    End Sub

    <Fact>
    Public Sub SyncObjectListFiltersTypeOneItemsAndDefaultsCodeAndName()
        Run("open B9020", "cfl Edt5 1")
        ' Opening the object list with argument 1 leaves only type-one objects in the data table,
        ' so 17 is the only code offered.
        Assert.Equal({"17"}, Form.DataTables("B9_SyncObject").Data.Select(Function(r) CStr(r("Code"))))
        Run("cfl Edt5 1 17")
        ' Choosing 17 fills the object's name, main table and key field, and also defaults Code
        ' and Name while they are empty.
        Assert.Equal({"17", "销售订单", "ORDR", "DocEntry", "17", "销售订单"},
                     {Field("@B9020", "U_ObjCode"), Field("@B9020", "U_ObjName"), Field("@B9020", "U_MainTable"), Field("@B9020", "U_EnKeys"), Field("@B9020", "Code"), Field("@B9020", "Name")})
        Run("cfl Edt5 """" 2")
        ' Once Code and Name hold values, choosing another object changes only U_ObjCode and
        ' leaves the earlier Code and Name in place.
        Assert.Equal({"2", "17", "销售订单"}, {Field("@B9020", "U_ObjCode"), Field("@B9020", "Code"), Field("@B9020", "Name")})
    End Sub

    <Fact>
    Public Sub ConnectionListsFollowTheTargetType()
        AddConnection("SRC", "SRC1")
        Run("open B9020", "cfl Edt3 """" SRC", "cfl Edt20 """" SRC")
        Assert.Equal({"SRC", "Name SRC", "SRC", "Name SRC"}, {Field("@B9020", "U_SrcConnCode"), Uds("SrcConnNam"), Field("@B9021", "U_TrgtConnCode"), Uds("TrgtConnNa")})
        ' Switching the target type on Cbx8 clears the target connection and its name, because the
        ' old code belongs to a different list.
        Run("choose Cbx8 2")
        Assert.Equal({"", ""}, {Field("@B9021", "U_TrgtConnCode"), Uds("TrgtConnNa")})
        Run("cfl Edt20 """"")
        ' With target type 2, the Edt20 picker opens the B9030 list instead of the connection
        ' list.
        Assert.Contains("list B9030", Printed.ToString())
    End Sub

    <Fact>
    Public Sub LoadPropertiesRefusesWithoutSourceOrObject()
        AddConnection("SRC", "SRC1")
        Run("open B9020", "press Btn1")
        ' The checks run in order: the source connection is checked first, then the object.
        Assert.Equal("[Error] 请先设置源连接", Status())
        Run("cfl Edt3 """" SRC", "press Btn1")
        Assert.Equal("[Error] 请先设置对象", Status())
        Run("cfl Edt5 """" 4", "press Btn1")
        ' An object that passes both checks but has an unknown type gets as far as loading, and
        ' the loader's error text reaches the status bar.
        Assert.Contains("Invalid object type: 4", Status())
    End Sub

    <Fact>
    Public Sub LoadPropertiesWalksTheSchemaIntoTheTree()
        SaveTask()
        Run("press Btn1")
        ' Loading properties counts as an edit, so a found task moves to update mode.
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, Form.Mode)
        ' Rows are written depth first under the BOM and BO roots. Unnamed and blank-named
        ' wrappers add no row of their own, but their children still appear.
        Assert.Equal({"BOM", "BO", "AdmInfo", "Object", "OCRD", "CardCode", "CardName", "CRD1", "Address", "Loose", "Blank", "AdmInfoExtra"},
                     Enumerable.Range(0, Form.DBSource("@B9022").Size).Select(Function(i) Field("@B9022", "U_Name", i)))
        ' The metadata flag covers AdmInfo, its child Object and AdmInfoExtra, but not an ordinary
        ' table such as OCRD.
        Assert.Equal({"Y", "Y", "N", "Y"}, {"AdmInfo", "Object", "OCRD", "AdmInfoExtra"}.Select(Function(n) Field("@B9022", "U_MetaData", B9022Row(n))))
        ' The XPath keeps the sequence's row element even though row gets no tree node of its own.
        Assert.Equal("/BOM/BO/CRD1/row/Address", Field("@B9022", "U_XPath", B9022Row("Address")))
        Assert.Equal(Field("@B9022", "U_NodeKey", B9022Row("CRD1")), Field("@B9022", "U_FNodeKey", B9022Row("Address")))
        ' Children of a nameless wrapper hang directly off BO.
        Assert.Equal(Field("@B9022", "U_NodeKey", B9022Row("BO")), Field("@B9022", "U_FNodeKey", B9022Row("Loose")))
        Dim lsLineKey = Field("@B9021", "U_LineKey")
        Assert.Equal({"Name", "D_A_" & lsLineKey, "D_U_" & lsLineKey}, Grid().Columns.List.Select(Function(c) c.Key))
        ' The visual tree nests items by the same parent keys, so Address sits under CRD1.
        Assert.Equal(Node("CRD1"), Grid().Items.ByHandle.Values.First(Function(i) i.Children.Any(Function(c) c.Caption = "Address")).Handle)
    End Sub

    <Fact>
    Public Sub UdoCodeLoadsThroughTheGeneralService()
        AddConnection("SRC", "SRC1")
        ' A UDO code has its schema read through the general service. The QueryParams section is
        ' then flagged like AdmInfo.
        WriteSchema("B9040", "<element name=""QueryParams""><complexType><all><element name=""Code""/></all></complexType></element><element name=""B9040""/>")
        Run("open B9020", "cfl Edt3 """" SRC", "cfl Edt5 """" B9040", "press Btn1")
        Assert.Equal({"BOM", "BO", "QueryParams", "Code", "B9040"}, Enumerable.Range(0, Form.DBSource("@B9022").Size).Select(Function(i) Field("@B9022", "U_Name", i)))
        ' Row 2 is QueryParams, the first node after BOM and BO.
        Assert.Equal("Y", Field("@B9022", "U_MetaData", 2))
    End Sub

    <Fact>
    Public Sub TickSpreadsToChildrenAndMetadataStaysTicked()
        SaveTask()
        Run("press Btn1", "press 1")
        Assert.Equal(boUIExt.BoFormMode.fm_OK_MODE, Form.Mode)
        ' The arguments are the node handle, the column and the new state. Ticking OCRD in the add
        ' column ticks its children in that column only.
        Run("tick Atx1 " & Node("OCRD") & " 1 1")
        Assert.Equal({1, 1, 0}, {State("CardCode", 1), State("CardName", 1), State("CardCode", 2)})
        Assert.Equal(boUIExt.BoFormMode.fm_UPDATE_MODE, Form.Mode)
        ' Metadata nodes refuse to be unticked in either direction of the round trip, so they stay
        ' at 1.
        Run("tick Atx1 " & Node("AdmInfo") & " 2 1", "tick Atx1 " & Node("AdmInfo") & " 2 0", "tick Atx1 " & Node("Object") & " 2 0")
        Assert.Equal({1, 1}, {State("AdmInfo", 2), State("Object", 2)})
        ' Unticking a parent clears the same column on its children.
        Run("tick Atx1 " & Node("OCRD") & " 1 0")
        Assert.Equal(0, State("CardName", 1))
    End Sub

    <Fact>
    Public Sub AdvancedRulesAddRowsWithDefaultsOnlyWhileOn()
        ' While advanced rules are off, adding a row is cancelled, so the matrix keeps its single
        ' line.
        Run("open B9020", "menu 1292")
        Assert.Equal(1, Matrix().VisualRowCount)
        Assert.Contains("[cancelled] RowAdd Mtx1", Printed.ToString())
        ' Chx4 turns advanced rules on and moves the form to pane 2, where rows may be added.
        Run("press Chx4")
        Assert.Equal(2, Form.PaneLevel)
        Run("choose Mtx1 C1 1 2", "menu 1292", "menu 1292")
        ' Rows added after row 1 is set to type 2 also carry type 2.
        Assert.Equal({"2", "2", "2"}, Enumerable.Range(1, 3).Select(Function(r) Matrix().GetValue("C1", r)))
        ' A new row defaults to Add on and Update off.
        Assert.Equal({"Y", "N"}, {Matrix().GetValue("C3", 3), Matrix().GetValue("C5", 3)})
        ' Each added row gets its own line key.
        Assert.Equal(3, Enumerable.Range(1, 3).Select(Function(r) Matrix().GetValue("C7", r)).Distinct().Count())
        Run("type Mtx1 C4 2 sql2", "press Chx4")
        ' Turning advanced rules off returns to pane 1 but keeps all three lines in @B9021,
        ' together with SQL typed into the matrix.
        Assert.Equal({1, 3}, {Form.PaneLevel, Form.DBSource("@B9021").Size})
        Assert.Equal("sql2", Field("@B9021", "U_AddSQL", 1))
    End Sub

    <Fact>
    Public Sub RuleLinesSavedWithOwnColumnsAfterReopening()
        SaveTask()
        AddConnection("TGT2", "TGT2")
        Run("press Chx4", "menu 1292", "cfl Mtx1 C2 2 """" TGT2", "press 1", "menu 1281", "type Edt1 2", "press 1")
        ' Each rule line is saved with its own target connection, in LineId order.
        Assert.Equal({"TGT", "TGT2"}, Column(Settings.CompanyDB, "select U_TrgtConnCode from [@B9021] order by LineId"))
        ' Five columns means Name plus one add/update pair for each of the two target lines.
        Assert.Equal(5, Grid().Columns.Count)
        ' A task saved with advanced rules on reopens on pane 2.
        Assert.Equal(2, Form.PaneLevel)
    End Sub

    <Fact>
    Public Sub RuleMatrixCellsFollowTheRowType()
        AddConnection("C1", "C1")
        AddConnection("C2", "C2")
        Run("open B9020", "press Chx4", "dbl Mtx1 C4 1")
        ' The SQL cells need an object first, because the template is built from the object's
        ' table and key.
        Assert.Equal("[Warning] 请先选择同步对象", Status())
        ' Picking two connections fills row 1 and the row below it. Row 2's type becomes 1 even
        ' though it was set to 2 just before.
        Run("menu 1292", "choose Mtx1 C1 2 2", "cfl Mtx1 C2 1 """" C1 C2")
        Assert.Equal({"C1", "C2", "1"}, {Matrix().GetValue("C2", 1), Matrix().GetValue("C2", 2), Matrix().GetValue("C1", 2)})
        Run("choose Mtx1 C1 1 2")
        ' Changing a row's type clears that row's connection.
        Assert.Equal({"2", ""}, {Matrix().GetValue("C1", 1), Matrix().GetValue("C2", 1)})
        Run("cfl Mtx1 C2 1 """"")
        Assert.Contains("list B9030", Printed.ToString())
        Run("choose Mtx1 C1 1 1", "cfl Mtx1 C2 1 """"")
        ' Only the most recent list line is checked, since earlier picks in this test also printed
        ' list lines.
        Assert.StartsWith("list B9010", Printed.ToString().Split(vbLf).Last(Function(l) l.StartsWith("list ")))
        Run("cfl Edt5 """" 2", "dbl Mtx1 C4 2", "dbl Mtx1 C6 2")
        ' Once object 2 is set, double-clicking the add SQL cell inserts the delete template.
        Assert.StartsWith("delete t10", Matrix().GetValue("C4", 2))
        Assert.Equal("", Matrix().GetValue("C6", 2))
    End Sub

    <Fact>
    Public Sub SqlCheckboxesInsertTheTemplateAndShowThePicker()
        Run("open B9020", "cfl Edt5 """" 2", "press Chx6")
        ' The template joins #Result to the object's main table on its key field. It ends in where
        ' 1 = 0, so it selects nothing until edited.
        Assert.Equal("delete t10" & vbCrLf & "from #Result t10" & vbCrLf & vbTab & "inner join OCRD t11 on t10.EnKeyVals = t11.CardCode" & vbCrLf & "where 1 = 0", Field("@B9021", "U_AddSQL"))
        Assert.True(Form.GetItem("Btn2").Visible)
        ' Btn2 belongs to the add SQL and Btn3 to the update SQL; each shows only while its
        ' checkbox is ticked.
        Assert.False(Form.GetItem("Btn3").Visible)
        Run("type Edte3 custom", "press Chx7", "press Chx6", "dbl Edte5")
        ' Ticking Chx7 keeps text already typed into the update SQL instead of replacing it with
        ' the template.
        Assert.Equal("custom", Field("@B9021", "U_UpdateSQL"))
        Assert.False(Form.GetItem("Btn2").Visible)
        ' Double-clicking the update SQL editor is cancelled.
        Assert.Contains("[cancelled] DoubleClick Edte5", Printed.ToString())
    End Sub

    <Fact>
    Public Sub OkRefusesAnEmptyTargetAndWritesOneTickRowPerLeaf()
        SaveTask()
        Run("menu 1282", "cfl Edt5 """" 2", "type Edt1 T2", "press 1")
        ' Saving a new task with no target connection is refused with an error in the status bar.
        Assert.Equal("[Error] 目标链接不能为空", Status())
        ' The refused save leaves no row behind.
        Assert.Empty(Column(Settings.CompanyDB, "select Code from [@B9020] where Code = 'T2'"))
        Run("menu 1281", "type Edt1 2", "press 1", "press Btn1")
        Run("tick Atx1 " & Node("OCRD") & " 1 1", "tick Atx1 " & Node("Address") & " 2 1", "press 1")
        Dim loKeys = {"CardCode", "CardName", "Address"}.Select(Function(n) Field("@B9022", "U_NodeKey", B9022Row(n))).ToList()
        ' Only leaves get rows, so OCRD itself has none. Each row joins its action letter, from
        ' the ticked column, to the node key.
        Assert.Equal({"A" & loKeys(0), "A" & loKeys(1), "U" & loKeys(2)}, Column(Settings.CompanyDB, "select U_Action || U_NodeKey from [@B9023] where U_Select = 'Y' order by LineId"))
    End Sub

    <Fact>
    Public Sub FindRestoresNamesAndTicksAndOkKeepsThem()
        SaveTask()
        Run("press Btn1")
        Run("tick Atx1 " & Node("OCRD") & " 1 1", "press 1", "menu 1281", "type Edt1 2", "press 1")
        ' Finding the task looks the connection names up again from their codes.
        Assert.Equal({"Name SRC", "Name TGT"}, {Uds("SrcConnNam"), Uds("TrgtConnNa")})
        ' Ticks come back from the saved rows exactly as they were set.
        Assert.Equal({1, 1, 0}, {State("CardCode", 1), State("CardName", 1), State("CardCode", 2)})
        Dim loBefore = Column(Settings.CompanyDB, "select U_NodeKey from [@B9023] order by LineId")
        Run("press 1")
        Assert.Equal(2, loBefore.Count)
        ' Saving again without edits writes the same rows in the same order.
        Assert.Equal(loBefore, Column(Settings.CompanyDB, "select U_NodeKey from [@B9023] order by LineId"))
        ' The add SQL button stays hidden after reopening, since no add SQL was turned on.
        Assert.False(Form.GetItem("Btn2").Visible)
    End Sub
End Class
