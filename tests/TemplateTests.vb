Imports StandIn
Imports Xunit

''' <summary>Start, object groups, the load-object dialog and templates.</summary>
Public Class TemplateTests
    Inherits HostTest

    ''' <summary>
    ''' The cast throws if the item is not a static text.
    ''' </summary>
    Private Function Caption(lsUid As String) As String
        Return CType(Form.GetItem(lsUid), boUIExt.StaticText).Caption
    End Function

    <Fact>
    Public Sub StartFindsTheFormsAndReadiesTheDatabaseAndSolution()
        ' Start registers the seven form types.
        Assert.Equal({"B9020", "B9021", "B9022", "B9030", "B9031", "B9040", "B9050"}, Host.FormTypes.Keys.OrderBy(Function(k) k))
        Assert.Empty(Sql(Settings.CompanyDB, "select * from [$B9010]").Rows)
        ' Four rows are expected in the B9051 table definition's data.
        Assert.Equal(4, boUIExt.Solutions.Current(0).CoreObjects.GetItem(boUIExt.BoCoreObjectType.cot_TableDefinitions, "B9051").GetDAG(boUIExt.BoArrayOffset.ao_EndWith1).RowCount)
        ' The select fails on the column, not on the table, which the count query below reads
        ' without error.
        Dim ex = Assert.Throws(Of Data.SqlClient.SqlException)(Sub() Sql(Settings.CompanyDB, "select Nothing from [@B9010]"))
        Assert.Contains("Nothing", ex.Message)
        Assert.Equal({"0"}, Column(Settings.CompanyDB, "select count(*) from [@B9010]"))
    End Sub

    <Fact>
    Public Sub GroupRowsStartActiveAndTheGroupIsSavedAndFound()
        AddConnection("C1", "C1")
        AddConnection("C2", "C2")
        Run("open B9030", "type Edt1 G1", "type Edt2 Group", "menu 1292", "cfl Mtx1 C1 1 """" C1 C2")
        ' Rows added by one multi-select pick both start active.
        Assert.Equal({"Y", "Y"}, {Matrix().GetValue("C2", 1), Matrix().GetValue("C2", 2)})
        Run("press 1", "menu 1281", "type Edt1 G1", "press 1")
        Assert.Equal(boUIExt.BoFormMode.fm_OK_MODE, Form.Mode)
        Assert.Equal({"C1|Y", "C2|Y"}, Enumerable.Range(1, 2).Select(Function(r) Matrix().GetValue("C1", r) & "|" & Matrix().GetValue("C2", r)))
        Run("choose Mtx1 C2 2 N", "press 1")
        ' Each row's status is saved separately, in LineId order.
        Assert.Equal({"Y", "N"}, Column(Settings.CompanyDB, "select U_Status from [@B9031] where Code = 'G1' order by LineId"))
    End Sub

    <Fact>
    Public Sub LoadObjectDialogConfirmsOnlyWithConnectionAndObject()
        Run("open B9031", "press Btn1")
        ' The dialog checks the connection first, then the object, and Confirm stays N after each
        ' refusal.
        Assert.Equal("[Error] 连接不能为空", Status())
        Run("type Edt1 C1", "press Btn1")
        Assert.Equal("[Error] 对象不能为空", Status())
        Assert.Equal("N", Uds("Confirm"))
        ' The reference is kept because confirming closes the form and removes it from Host.Forms.
        Dim loDialog = Form
        Run("type Edt3 2", "press Btn1")
        Assert.DoesNotContain(loDialog, Host.Forms)
        Assert.Equal("Y", loDialog.UserSources("Confirm").ValueEx)
        Run("open B9031", "press 2")
        ' Cancelling with button 2 leaves Confirm at N.
        Assert.EndsWith("Confirm=N", Printed.ToString().TrimEnd())
    End Sub

    <Fact>
    Public Sub TemplateStartsActiveWithActiveRows()
        Run("open B9040")
        Assert.Equal("Y", Field("@B9040", "U_Status"))
        Run("menu 1292", "menu 1292")
        Assert.Equal({"Y", "Y"}, {Matrix().GetValue("C2", 1), Matrix().GetValue("C2", 2)})
    End Sub

    <Fact>
    Public Sub UpAndDownMoveTheSelectedRow()
        Run("open B9040", "menu 1292", "menu 1292", "menu 1292", "type Mtx1 C1 1 A", "type Mtx1 C1 2 B", "type Mtx1 C1 3 C")
        ' Joins the row number in C0 with the code in C1 for every visible row, so a move shows up
        ' as codes swapping places.
        Dim loOrder = Function() String.Join(",", Enumerable.Range(1, Matrix().VisualRowCount).Select(Function(r) Matrix().GetValue("C0", r) & Matrix().GetValue("C1", r)))
        Run("press Btn2")
        ' With no row selected, the down button changes nothing.
        Assert.Equal("1A,2B,3C", loOrder())
        Run("select Mtx1 1", "press Btn2")
        Assert.Equal("1B,2A,3C", loOrder())
        Run("select Mtx1 3", "press Btn2", "press Btn1")
        ' Down on the last row does nothing, and Btn1 then moves row 3 up one place.
        Assert.Equal("1B,2C,3A", loOrder())
        Run("type Mtx1 C1 3 """"", "press Btn2")
        Assert.Equal("1B,2C,3", loOrder())
        Run("type Edt1 T1", "press 1", "menu 1281", "type Edt1 T1", "press 1", "select Mtx1 1", "press Btn2", "press 1")
        ' LineId follows the matrix order after the move, so the saved rows are renumbered rather
        ' than keeping their old ids.
        Assert.Equal({"1C", "2B", "3"}, Column(Settings.CompanyDB, "select LineId || U_TplCode from [@B9041] order by LineId"))
    End Sub

    <Fact>
    Public Sub TradeTemplateOpensOnPaneZeroWithTheConnections()
        AddConnection("C1", "C1")
        Run("open B9050")
        Assert.Equal({"0", "Y", "1"}, {Form.PaneLevel.ToString(), Field("@B9050", "U_Status"), Field("@B9050", "U_TrgtConnType")})
        ' The target combo is filled from the existing connections.
        Assert.Equal({"C1"}, CType(Form.GetItem("Cbx5"), boUIExt.ComboBox).ValidValues.Values.Select(Function(v) v.Value))
        ' The custom filter editor stays locked until Chx1 is ticked.
        Assert.False(Form.GetItem("Edte1").Editable)
    End Sub

    <Fact>
    Public Sub TradeTypeSetsNamePaneCaptionsAndObjectCodes()
        Run("open B9050", "type Edt2 Mine", "choose Cbx2 20")
        ' Trade type 20 moves to pane 20, sets the captions and card types, and fills both object
        ' codes. A typed Name is kept.
        Assert.Equal({"Mine", "20", "采购供应商", "销售客户", "销售仓库", "S", "C", "22", "17"},
                     {Field("@B9050", "Name"), Form.PaneLevel.ToString(), Caption("Stt12"), Caption("Stt13"), Caption("Stt19"), Uds("SrcCardTyp"), Uds("TrgtCardTy"), Field("@B9050", "U_SrcObjCode"), Field("@B9050", "U_TrgtObjCode")})
        Run("type Edt2 """"", "choose Cbx2 10")
        ' With Name empty, choosing trade type 10 fills Name with that type's description.
        Assert.Equal({"销售订单-采购订单", "销售客户", "采购库位", "C"}, {Field("@B9050", "Name"), Caption("Stt12"), Caption("Stt20"), Uds("SrcCardTyp")})
        Run("choose Cbx2 30")
        Assert.Equal({"销售客户", "目标仓库", "67"}, {Caption("Stt12"), Caption("Stt19"), Field("@B9050", "U_SrcObjCode")})
        ' Blanking U_Memo on the last B9051 row makes the source object code lookup for type 30
        ' fail.
        boUIExt.Solutions.Current(0).CoreObjects.GetItem(boUIExt.BoCoreObjectType.cot_TableDefinitions, "B9051").ioXml.Elements("Row").Last().SetAttributeValue("U_Memo", "")
        Run("choose Cbx2 10", "choose Cbx2 30")
        Assert.Equal("[Error] 无法获取源对象代码", Status())
        ' The failed lookup still lets the pane switch to 30.
        Assert.Equal({"30", "22"}, {Form.PaneLevel.ToString(), Field("@B9050", "U_TrgtObjCode")})
    End Sub

    <Fact>
    Public Sub CustomFilterEditableOnlyWhileTickedAndReplayedOnLoad()
        Run("open B9050", "type Edt1 X", "choose Cbx2 11", "press Chx1")
        Assert.True(Form.GetItem("Edte1").Editable)
        Run("press 1", "menu 1281")
        ' Find mode returns to pane 0.
        Assert.Equal(0, Form.PaneLevel)
        Run("type Edt1 X", "press 1")
        ' Loading the found record replays trade type 11, restoring its pane and captions and
        ' keeping the filter editor unlocked.
        Assert.Equal({"11", "采购仓库", "True"}, {Form.PaneLevel.ToString(), Caption("Stt19"), Form.GetItem("Edte1").Editable.ToString()})
        Run("press Chx1")
        Assert.False(Form.GetItem("Edte1").Editable)
    End Sub
End Class
