' Lists source-database change-log entries for a chosen object and lets the user queue selected
' ones as sync tasks. LoadData reads the active templates and their connection settings, runs one
' query per template row against its source database, and fills the SyncData table shown in matrix
' Mtx1. The add-to-task button writes one [$B9010] row per selected entry through the form's own
' data table. It then records each entry in the source's [$B9021] table, so the next LoadData
' leaves it out, and reloads. SyncType "1" selects added ('A') entries and "2" selects updated
' ('U') entries.
Imports Dapper
Imports System.Data.SqlClient
Imports Ti.Utils
Imports boUIExt

<FormExtAttribute("", "同步数据", FormType:="B9021", FormDescription:="同步数据", ObjectCode:="", FormXmlFile:="B9021.xml", SubFolder:="")>
Public NotInheritable Class B9021
    Inherits FormExt

    ' DataTable
    Private ioDt_SyncData As boUIExt.DataTable

    ' UserDataSource
    Private ioUds_ObjCode As boUIExt.UserDataSource
    Private ioUds_ObjName As boUIExt.UserDataSource
    ''' <summary>
    ''' Holds "1" for add and "2" for update; LoadData, GenerateSrcSql and the add-to-task handler
    ''' all branch on it.
    ''' </summary>
    Private ioUds_SyncType As boUIExt.UserDataSource

    Private WithEvents io1_OK As boUIExt.Button
    Private WithEvents io2_Cancel As boUIExt.Button
    Private WithEvents ioBtn1_LoadData As boUIExt.Button
    Private WithEvents ioBtn2_AddToSyncTask As boUIExt.Button
    Private WithEvents ioEdt1_ObjCode As boUIExt.EditText
    Private WithEvents ioEdt2_ObjName As boUIExt.EditText
    Private WithEvents ioMtx1_SyncData As boUIExt.Matrix
    Private WithEvents ioObtn1_SyncTypeAdd As boUIExt.OptionBtn
    Private WithEvents ioObtn2_SyncTypeUpdate As boUIExt.OptionBtn

    ''' <summary>
    ''' Filled with server, database, user and decrypted password; for example "S", "D", "U", "P"
    ''' gives "server=S; database=D; uid=U; pwd=P;".
    ''' </summary>
    Private Const isConnectionStringTemplate As String = "server={0}; database={1}; uid={2}; pwd={3};"

    Private Sub InitializeComponent() Handles MyBase.On_Form_InitializeComponent

        ioDt_SyncData = GetDataTable("SyncData")

        ioUds_ObjCode = GetUserDataSource("ObjCode")
        ioUds_ObjName = GetUserDataSource("ObjName")
        ioUds_SyncType = GetUserDataSource("SyncType")

        io1_OK = GetItemSpecific("1")
        io2_Cancel = GetItemSpecific("2")
        ioBtn1_LoadData = GetItemSpecific("Btn1")
        ioBtn2_AddToSyncTask = GetItemSpecific("Btn2")
        ioEdt1_ObjCode = GetItemSpecific("Edt1")
        ioEdt2_ObjName = GetItemSpecific("Edt2")
        ioMtx1_SyncData = GetItemSpecific("Mtx1")
        ioObtn1_SyncTypeAdd = GetItemSpecific("Obtn1")
        ioObtn2_SyncTypeUpdate = GetItemSpecific("Obtn2")

    End Sub

    ''' <summary>
    ''' Runs only after the form exists, so the matrix and data sources fetched in
    ''' InitializeComponent can be set up.
    ''' </summary>
    Private Sub B9021_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create
        If BeforeAction Then
            Return
        End If

        ioMtx1_SyncData.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
        ioMtx1_SyncData.AutoSelectRow = True
        ioMtx1_SyncData.FillMultiRowsValue = True
        ' Defaults the form to the add mode before any data is loaded.
        ioUds_SyncType.ValueEx = "1"

    End Sub

    Private Sub ioBtn1_LoadData_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn1_LoadData.On_Pressed
        If pVal.BeforeAction Then
            Return
        End If

        ' Every query in LoadData filters on the object code, so nothing is loaded until one is
        ' chosen.
        If String.IsNullOrEmpty(ioUds_ObjCode.ValueEx) Then
            SetStatusBarMessage("B9021", "请先选择需要同步的对象", Nothing, 5, BoStatusBarMessageType.smt_Warning)
            Return
        End If

        LoadData()

    End Sub

    Private Sub ioMtx1_SyncData_On_DoubleClick(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx1_SyncData.On_DoubleClick
        Dim lvSelOld As Object
        Dim lvSelNew As String

        ' Only a double-click on row 0 of column C1 toggles the selection; clicks on data rows
        ' fall through to normal handling.
        If pVal.BeforeAction OrElse pVal.ColUID <> "C1" OrElse pVal.Row <> 0 Then
            Return
        End If

        ' Copies the matrix's current check marks into the data table so the first row's value
        ' read below is up to date.
        ioMtx1_SyncData.FlushToDataSource()
        If ioDt_SyncData.Rows.Count = 0 Then
            Return
        End If

        lvSelOld = ioDt_SyncData.GetValue("Select", 0)
        ' The first row decides for all rows: if row 0 is "Y", every row becomes "N"; otherwise
        ' every row becomes "Y".
        lvSelNew = IIf(lvSelOld = "Y", "N", "Y")

        For liIndex As Integer = 0 To ioDt_SyncData.Rows.Count - 1
            ioDt_SyncData.SetValue("Select", liIndex, lvSelNew)
        Next

        MyForm.FreezeForm(
            Sub()
                ioMtx1_SyncData.LoadFromDataSource()
            End Sub)

    End Sub

    Private Sub ioMtx1_SyncData_On_Sort(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioMtx1_SyncData.On_Sort
        If pVal.BeforeAction Then
            Return
        End If

        ' Writes the matrix back to the data table after a sort, so later reads by row index match
        ' the order the user sees.
        ioMtx1_SyncData.FlushToDataSource()

    End Sub

    Private Sub ioBtn2_AddToSyncTask_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn2_AddToSyncTask.On_Pressed

        If pVal.BeforeAction Then
            Return
        End If

        Dim liCount As Integer = 0
        Dim lsInsertSQL As String = "insert into [$B9010](TempType, TempCode, TempLine, ObjCode, SrcConnCode, TrgtConnCode, EnKeyVals, Action, CreateTime) values "
        Dim lsSQL As String

        Dim lsSrcConnStr As String
        Dim ldtSql As boUIExt.DataTable

        ' Picks up check marks the user changed in the matrix before the rows are scanned.
        ioMtx1_SyncData.FlushToDataSource()

        For liLoop = 0 To ioDt_SyncData.Rows.Count - 1
            ' Moves the current row so that GetValue calls without a row index read this row.
            ioDt_SyncData.Rows.Offset = liLoop

            If ioDt_SyncData.GetValue("Select") <> "Y" Then
                Continue For
            End If

            liCount += 1

            ' Both branches build the same tuple and differ only in the Action value: 'A' when the
            ' type is "1", otherwise 'U'.
            If ioUds_SyncType.ValueEx = "1" Then
                lsInsertSQL &= String.Format("('B9020', '{0}', {1}, '{2}', '{3}', '{4}', '{5}', 'A', getdate()),",
                                            SqlEscape(ioDt_SyncData.GetValue("TempCode")),
                                            CInt(ioDt_SyncData.GetValue("TempLine")),
                                            SqlEscape(ioUds_ObjCode.ValueEx),
                                            SqlEscape(ioDt_SyncData.GetValue("SrcConn")),
                                            SqlEscape(ioDt_SyncData.GetValue("TrgtConn")),
                                            SqlEscape(ioDt_SyncData.GetValue("Code")))
            Else
                lsInsertSQL &= String.Format("('B9020', '{0}', {1}, '{2}', '{3}', '{4}', '{5}', 'U', getdate()),",
                                            SqlEscape(ioDt_SyncData.GetValue("TempCode")),
                                            CInt(ioDt_SyncData.GetValue("TempLine")),
                                            SqlEscape(ioUds_ObjCode.ValueEx),
                                            SqlEscape(ioDt_SyncData.GetValue("SrcConn")),
                                            SqlEscape(ioDt_SyncData.GetValue("TrgtConn")),
                                            SqlEscape(ioDt_SyncData.GetValue("Code")))
            End If
        Next

        ' Nothing has been written yet, so throwing here leaves both databases unchanged.
        If liCount = 0 Then
            Throw New UIException("B9", "B9021", "没有选中行")
        End If

        ' Drops the comma after the last tuple; the check above ensures at least one tuple exists.
        lsInsertSQL = lsInsertSQL.Substring(0, lsInsertSQL.Length - 1)

        ' The form's shared SQL data table runs the batch insert against the current company
        ' database and is cleared afterwards even if the insert fails.
        ldtSql = GetDataTable("B9_Sql")
        Try
            ldtSql.ExecuteQuery(lsInsertSQL)
        Finally
            ldtSql.Clear()
        End Try

        'Sync to source database
        For liLoop = 0 To ioDt_SyncData.Rows.Count - 1
            ' A second pass runs only after the task insert succeeded, marking each selected log
            ' entry as queued in its own source database.
            ioDt_SyncData.Rows.Offset = liLoop

            If ioDt_SyncData.GetValue("Select") <> "Y" Then
                Continue For
            End If

            lsSQL = "insert into [$B9021] (Id, TempCode, TempLine) values (@Id, @TempCode, @TempLine)"
            ' Uses the connection string stored by LoadData for this row, so each row reaches the
            ' source it was read from.
            lsSrcConnStr = CStr(ioDt_SyncData.GetValue("SrcConnStr"))
            Using loSrcConnection = New SqlConnection(lsSrcConnStr)
                ' Dapper passes the values as parameters. The (Id, TempCode, TempLine) triple is
                ' the one GenerateSrcSql's not-exists clause checks.
                loSrcConnection.Execute(lsSQL, New With {
                                        .Id = ioDt_SyncData.GetValue("ObjLogId"),
                                        .TempCode = ioDt_SyncData.GetValue("TempCode"),
                                        .TempLine = ioDt_SyncData.GetValue("TempLine")})
            End Using
        Next

        SetStatusBarMessage("B9021", "添加同步任务成功", Nothing, 5, BoStatusBarMessageType.smt_Success)

        ' Reloads so the entries just marked no longer appear.
        LoadData()

    End Sub

    Private Sub LoadData()

        MyForm.ShowPromptForm("正在查询待同步数据...",
            Sub()
                ' Clears the grid once per load; rows from every template row are then appended to
                ' it.
                ioDt_SyncData.Rows.Clear()

                Dim lsTemplateSQL As String
                lsTemplateSQL = String.Format("
                    select t10.Code, t10.Name, t11.LineId, t10.U_ObjCode, t10.U_SrcConnCode, t11.U_TrgtConnCode, t11.U_AddSQL, t11.U_UpdateSQL, t10.U_MainTable,
                        t10.U_EnKeys, t11.U_UpSyncTime, t12.U_Server SrcServer, t12.U_CompanyDB SrcCompany, t12.U_DbUser SrcUser,
                        t12.U_DbPassword SrcPassword, t13.U_Server TrgtServer, t13.U_CompanyDB TrgtCompany, t13.U_DbUser TrgtUser,
                        t13.U_DbPassword TrgtPassword
                    from [@B9020] t10
                        inner join [@B9021] t11 on t10.Code = t11.Code and (t10.U_AdvanceRule = 'Y' or t11.LineId = 1) and t11.U_TrgtConnType = '1'
                        inner join [@B9010] t12 on t10.U_SrcConnCode = t12.Code
                        inner join [@B9010] t13 on t11.U_TrgtConnCode = t13.Code
                    where t10.U_Status = 'Y' and t10.U_ObjCode = '{0}'
                        {1}
                    union all
                    select t10.Code, t10.Name, t11.LineId, t10.U_ObjCode, t10.U_SrcConnCode, t11.U_TrgtConnCode, t11.U_AddSQL, t11.U_UpdateSQL, t10.U_MainTable,
                        t10.U_EnKeys, t11.U_UpSyncTime, t12.U_Server SrcServer, t12.U_CompanyDB SrcCompany, t12.U_DbUser SrcUser,
                        t12.U_DbPassword SrcPassword, t13.U_Server TrgtServer, t13.U_CompanyDB TrgtCompany, t13.U_DbUser TrgtUser,
                        t13.U_DbPassword TrgtPassword
                    from [@B9020] t10
                        inner join [@B9021] t11 on t10.Code = t11.Code and (t10.U_AdvanceRule = 'Y' or t11.LineId = 1) and t11.U_TrgtConnType = '2'
                        inner join [@B9010] t12 on t10.U_SrcConnCode = t12.Code
                        inner join [@B9031] t14 on t11.U_TrgtConnCode = t14.Code and t14.U_Status = 'Y'
	                    inner join [@B9010] t13 on t14.U_Code = t13.Code
                    where t10.U_Status = 'Y' and t10.U_ObjCode = '{2}'
                        {3}",
                                        SqlEscape(ioUds_ObjCode.ValueEx),
                                        IIf(ioUds_SyncType.ValueEx = "2", "and t11.U_Update = 'Y'", "and t11.U_Add = 'Y'"),
                                        SqlEscape(ioUds_ObjCode.ValueEx),
                                        IIf(ioUds_SyncType.ValueEx = "2", "and t11.U_Update = 'Y'", "and t11.U_Add = 'Y'"))


                Dim ldtSql = GetDataTable("B9_Sql")

                Dim lsSrcConn As String
                Dim lsTrgtConn As String
                Dim lsSrcConnStr As String
                Dim lsSrcSQL As String

                Dim lsExtendSQL As String
                Dim lsEnKeysSQL As String

                Try
                    ldtSql.ExecuteQuery(lsTemplateSQL)

                    For liLoop = 0 To ldtSql.Rows.Count - 1
                        ' Sets the current row, which the GetValue calls without an index below
                        ' depend on.
                        ldtSql.Rows.Offset = liLoop

                        lsSrcConn = ldtSql.GetValue("U_SrcConnCode", liLoop)
                        lsTrgtConn = ldtSql.GetValue("U_TrgtConnCode", liLoop)
                        ' The template's extra SQL is the add script for type "1" and the update
                        ' script otherwise; GenerateSrcSql inserts it into the source query.
                        lsExtendSQL = IIf(ioUds_SyncType.ValueEx = "1", ldtSql.GetValue("U_AddSQL", liLoop), ldtSql.GetValue("U_UpdateSQL", liLoop))
                        lsEnKeysSQL = ldtSql.GetValue("U_EnKeys", liLoop)

                        lsSrcConnStr = String.Format(isConnectionStringTemplate,
                                                    ldtSql.GetValue("SrcServer"),
                                                    ldtSql.GetValue("SrcCompany"),
                                                    ldtSql.GetValue("SrcUser"),
                                                    DESEncryptUtils.Decrypt(ldtSql.GetValue("SrcPassword")))

                        ' Type "1" asks the source for 'A' log entries and type "2" for 'U'
                        ' entries.
                        If ioUds_SyncType.ValueEx = "1" Then
                            lsSrcSQL = GenerateSrcSql("A",
                                                      ldtSql.GetValue("Code", liLoop),
                                                      ldtSql.GetValue("LineId", liLoop),
                                                      lsExtendSQL)
                        ElseIf ioUds_SyncType.ValueEx = "2" Then
                            lsSrcSQL = GenerateSrcSql("U",
                                                      ldtSql.GetValue("Code", liLoop),
                                                      ldtSql.GetValue("LineId", liLoop),
                                                      lsExtendSQL)
                        End If

                        ' Each record the reader returns becomes one grid row, tagged with its
                        ' template code and line, source log Id and source connection string for
                        ' the add-to-task step.
                        Using loSrcConnection = New SqlConnection(lsSrcConnStr)
                            Dim loDataReader = loSrcConnection.ExecuteReader(lsSrcSQL)
                            While loDataReader.Read()
                                ioDt_SyncData.Rows.Add(1, True)
                                ' Numbers grid rows 1, 2, 3… in the order they are added, across
                                ' all template rows.
                                ioDt_SyncData.SetValue("LineId", ioDt_SyncData.Rows.Count)
                                ioDt_SyncData.SetValue("Code", loDataReader.Item("EnKeyVals"))
                                ioDt_SyncData.SetValue("Name", loDataReader.Item("EnKeyVals"))
                                ioDt_SyncData.SetValue("SrcConn", lsSrcConn)
                                ioDt_SyncData.SetValue("TrgtConn", lsTrgtConn)
                                ioDt_SyncData.SetValue("TempCode", ldtSql.GetValue("Code"))
                                ioDt_SyncData.SetValue("TempLine", ldtSql.GetValue("LineId"))
                                ioDt_SyncData.SetValue("ObjLogId", loDataReader.Item("Id"))
                                ioDt_SyncData.SetValue("SrcConnStr", lsSrcConnStr)
                            End While
                        End Using
                    Next
                Finally
                    ldtSql.Clear()
                End Try

                ' Freezes the form while the matrix reloads from the filled data table.
                MyForm.FreezeForm(
                    Sub()
                        ioMtx1_SyncData.LoadFromDataSource()
                    End Sub)
            End Sub)

    End Sub

    Private Function GenerateSrcSql(lsAction As String, lsTemplateCode As String, liTemplateLine As Integer, lsExtendSQL As String) As String
        ' B0_ClearObject is called on #Result first because SELECT INTO fails if that temp table
        ' already exists in the session. The template's extra SQL runs between filling #Result and
        ' the final select, and LoadData reads the Id and EnKeyVals columns from that final
        ' select.
        Return String.Format("
            exec B0_ClearObject N'#Result'
            select t10.Id, t10.ObjType, t10.EnKeyVals, t10.Action, t10.ActionTime
            into #Result
            from [$B9020] t10(nolock)
            where t10.ObjType = '{0}' and t10.Action = '{1}'
                and not exists (select 'A' from [$B9021] t20(nolock) where t10.Id = t20.Id and t20.TempCode = '{2}'
                                                                and t20.TempLine = '{3}')
            {4}
            select t10.* from #Result t10",
                             SqlEscape(ioUds_ObjCode.ValueEx),
                             lsAction,
                             SqlEscape(lsTemplateCode),
                             liTemplateLine,
                             lsExtendSQL)
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal, for example O'Neil
    ''' becomes O''Neil; a null value gives an empty string.
    ''' </summary>
    Private Function SqlEscape(lvValue As Object) As String
        Return Convert.ToString(lvValue).Replace("'", "''")
    End Function

End Class
