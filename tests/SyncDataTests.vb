Imports StandIn
Imports Xunit

''' <summary>B9021 sync data and B9022 sync records.</summary>
Public Class SyncDataTests
    Inherits HostTest

    ''' <summary>Task 2 for object 2 from SRC1 to TGT (Add ticked, Update on a second line to the group G1), and change-log rows in SRC1.</summary>
    Private Sub Fixture(Optional lsLineSql As String = "")
        ' Three connections exist, but only SRC is the task's source. SRC1 gets object-2 adds
        ' C1–C3 as log ids 1–3, an object-4 row I1, and an update C4. The object-2 add X1 in
        ' OTHER1 must never appear.
        AddConnection("SRC", "SRC1")
        AddConnection("TGT", "TGT1")
        AddConnection("OTHER", "OTHER1")
        Sql("SRC1", "insert into [$B9020] (ObjType, EnKeyVals, Action, ActionTime) values ('2', 'C1', 'A', getdate()), ('2', 'C2', 'A', getdate()), ('2', 'C3', 'A', getdate()), ('4', 'I1', 'A', getdate()), ('2', 'C4', 'U', getdate())")
        Sql("OTHER1", "insert into [$B9020] (ObjType, EnKeyVals, Action, ActionTime) values ('2', 'X1', 'A', getdate())")
        ' Builds group G1, whose first line points at TGT.
        Run("open B9030", "type Edt1 G1", "menu 1292", "cfl Mtx1 C1 1 """" TGT", "press 1", "close")
        ' Builds template B9020 code 2 (object 2, SRC to TGT, with the optional line SQL). A
        ' second line sends to G1, with C3 set to N and C5 set to Y.
        Run("open B9020", "cfl Edt5 """" 2", "cfl Edt3 """" SRC", "cfl Edt20 """" TGT", "type Edte5 """ & lsLineSql & """", "press Chx4", "menu 1292",
            "choose Mtx1 C1 2 2", "cfl Mtx1 C2 2 """" G1", "type Mtx1 C3 2 N", "type Mtx1 C5 2 Y", "press 1", "close")
    End Sub

    Private Function Listed() As List(Of String)
        ' Matrix rows are 1-based. Each row reads as code/target, from columns C2 and C5.
        Return Enumerable.Range(1, Matrix().VisualRowCount).Select(Function(r) Matrix().GetValue("C2", r) & "/" & Matrix().GetValue("C5", r)).ToList()
    End Function

    <Fact>
    Public Sub OpensWithSyncTypeAdd()
        Run("open B9021")
        Assert.Equal(boUIExt.BoFormMode.fm_OK_MODE, Form.Mode)
        Assert.Equal("1", Uds("SyncType"))
        Assert.True(Matrix().AutoSelectRow)
    End Sub

    <Fact>
    Public Sub LoadListsUnmarkedLogRowsOfTheObjectAndAction()
        Fixture()
        ' Loading without an object gives a warning and leaves the matrix empty.
        Run("open B9021", "press Btn1")
        Assert.Equal("[Warning] 请先选择需要同步的对象", Status())
        Assert.Equal(0, Matrix().VisualRowCount)
        Run("type Edt1 2", "press Btn1")
        ' Only SRC1's object-2 add rows are listed, in log-id order. C4 (an update), I1 (object 4)
        ' and X1 (another database) are left out.
        Assert.Equal({"C1/TGT", "C2/TGT", "C3/TGT"}, Listed())
        Assert.Equal({"1", "2", "3"}, Enumerable.Range(0, 3).Select(Function(r) Form.DataTables("SyncData").GetValueStr("ObjLogId", r)))
        Run("press Obtn2", "press Btn1")
        Assert.Equal({"C4/G1"}, Listed())
        Assert.Equal("2", Matrix().GetValue("C7", 1))
    End Sub

    <Fact>
    Public Sub LineSqlDeletesFromTheResult()
        ' The line SQL runs against #Result after it is filled, so C2 is removed before display.
        Fixture("delete t10 from #Result t10 inner join [$B9020] t11 on t10.Id = t11.Id where t11.EnKeyVals = 'C2'")
        Run("open B9021", "type Edt1 2", "press Btn1")
        Assert.Equal({"C1/TGT", "C3/TGT"}, Listed())
    End Sub

    <Fact>
    Public Sub HeaderDoubleClickTicksOrUnticksAll()
        Fixture()
        ' Double-clicking the header (row 0) of the tick column ticks every row.
        Run("open B9021", "type Edt1 2", "press Btn1", "dbl Mtx1 C1 0")
        Assert.Equal({"Y", "Y", "Y"}, Enumerable.Range(1, 3).Select(Function(r) Matrix().GetValue("C1", r)))
        Run("dbl Mtx1 C1 1", "dbl Mtx1 C1 0")
        ' The data table's Select column follows the matrix ticks.
        Assert.Equal({"N", "N", "N"}, Enumerable.Range(0, 3).Select(Function(r) Form.DataTables("SyncData").GetValueStr("Select", r)))
    End Sub

    <Fact>
    Public Sub SortKeepsTheDataTableInStep()
        Fixture()
        Sql("SRC1", "insert into [$B9020] (ObjType, EnKeyVals, Action, ActionTime) values ('2', '100', 'A', getdate()), ('2', '20', 'A', getdate())")
        ' Two sorts give descending text order. "C3" > "C2" > "C1" > "20" > "100", since 'C' > '2'
        ' > '1'.
        Run("open B9021", "type Edt1 2", "press Btn1", "sort Mtx1 C2", "sort Mtx1 C2")
        Assert.Equal({"C3", "C2", "C1", "20", "100"}, Enumerable.Range(0, 5).Select(Function(r) Form.DataTables("SyncData").GetValueStr("Code", r)))
        ' Log id 3 moved to row 0 together with C3, so data-table rows still match matrix rows.
        Assert.Equal("3", Form.DataTables("SyncData").GetValueStr("ObjLogId", 0))
    End Sub

    <Fact>
    Public Sub AddToSyncTaskQueuesAndMarksTickedRows()
        Fixture()
        Run("open B9021", "type Edt1 2", "press Btn1", "press Btn2")
        Assert.Equal("[Error] 没有选中行", Status())
        Run("press Mtx1 C1 1", "press Mtx1 C1 3", "press Btn2")
        Assert.Equal("[Success] 添加同步任务成功", Status())
        Assert.Equal({"B9020|2|1|2|SRC|TGT|C1|A", "B9020|2|1|2|SRC|TGT|C3|A"},
                     Column(Settings.CompanyDB, "select TempType || '|' || TempCode || '|' || TempLine || '|' || ObjCode || '|' || SrcConnCode || '|' || TrgtConnCode || '|' || EnKeyVals || '|' || Action from [$B9010] order by Id"))
        Assert.Equal({"1|2|1", "3|2|1"}, Column("SRC1", "select Id || '|' || TempCode || '|' || TempLine from [$B9021] order by Id"))
        Assert.Equal({"C2/TGT"}, Listed())
    End Sub

    <Fact>
    Public Sub RecordsOpenWithAllBoxesAndToday()
        Run("open B9022")
        ' DateFrom and DateTo hold dates as yyyyMMdd.
        Dim lsToday = Today.ToString("yyyyMMdd")
        Assert.Equal({"Y", "Y", "Y", "Y", lsToday, lsToday}, {"Success", "Failure", "Add", "Update", "DateFrom", "DateTo"}.Select(Function(u) Uds(u)))
    End Sub

    <Fact>
    Public Sub SearchFiltersAndColoursTheResult()
        Fixture()
        ' Queues C1–C3, then adds a B9050 update U1 and an old B9020 row. C1 gets Result 1 and C2
        ' gets Result 2.
        Run("open B9021", "type Edt1 2", "press Btn1", "dbl Mtx1 C1 0", "press Btn2", "close")
        Sql(Settings.CompanyDB, "insert into [$B9010] (TempType, TempCode, TempLine, EnKeyVals, Action, CreateTime) values ('B9050', 'X', 1, 'U1', 'U', getdate()), ('B9020', '2', 1, 'OLD', 'A', '2000-01-01 10:00:00')")
        Sql(Settings.CompanyDB, "update [$B9010] set Result = 1 where EnKeyVals = 'C1'")
        Sql(Settings.CompanyDB, "update [$B9010] set Result = 2 where EnKeyVals = 'C2'")
        Run("open B9022", "press Btn1")
        Dim loShown = Function() Enumerable.Range(1, Matrix().VisualRowCount).Select(Function(r) Matrix().GetValue("C9", r)).ToList()
        ' By default only today's rows are shown, newest first; OLD falls outside the date range.
        Assert.Equal({"U1", "C3", "C2", "C1"}, loShown())
        ' Column 11 is coloured by Result: C3 (none) stays 0, C2 (Result 2) is red, C1 (Result 1)
        ' is green.
        Assert.Equal({0, RGB(255, 0, 0), RGB(0, 128, 0)}, {2, 3, 4}.Select(Function(r) Matrix().CommonSetting.FontColors(r & ":11")))
        Assert.Equal("业务伙伴", Matrix().GetValue("C4", 2))
        ' Template type B9020 drops U1. Adding code X then matches nothing, because U1 is still
        ' excluded by type.
        Run("choose Cbx1 B9020", "press Btn1")
        Assert.Equal({"C3", "C2", "C1"}, loShown())
        Run("type Edt1 X", "press Btn1")
        Assert.Empty(loShown())
        ' With the type cleared, unticking Chx3 drops C1, the Result 1 row.
        Run("choose Cbx1 """"", "press Chx3", "press Btn1")
        Assert.Equal({"U1", "C3", "C2"}, loShown())
        ' Chx4 alone unticked drops C2, the Result 2 row.
        Run("press Chx3", "press Chx4", "press Btn1")
        Assert.Equal({"U1", "C3", "C1"}, loShown())
        ' Chx2 unticked drops U1, the update row.
        Run("press Chx4", "press Chx2", "press Btn1")
        Assert.Equal({"C3", "C2", "C1"}, loShown())
        Run("press Chx1", "press Btn1")
        Assert.Equal({"U1", "C3", "C2", "C1"}, loShown())
        ' A start date of 20000101 brings OLD in, making five rows; an end date of the same day
        ' then leaves only OLD.
        Run("type Edt2 20000101", "press Btn1")
        Assert.Equal(5, Matrix().VisualRowCount)
        Run("type Edt3 20000101", "press Btn1")
        Assert.Equal({"OLD"}, loShown())
    End Sub

    <Fact>
    Public Sub TemplateTypeEmptiesCodeAndPicksTheList()
        Run("open B9022", "cfl Edt1 """"")
        Assert.Contains("list B9020", Printed.ToString())
        ' Choosing template type B9050 clears the picked code and name and switches the list to
        ' B9050.
        Run("type Edt1 T", "type Edt4 N", "choose Cbx1 B9050", "cfl Edt1 """"")
        Assert.Equal({"", ""}, {Uds("ObjTplCode"), Uds("ObjTplName")})
        Assert.Contains("list B9050", Printed.ToString())
    End Sub
End Class
