' Lets the user filter and browse sync records. Filter values live in user data sources bound to
' the form. The Search button turns them into one SQL query over [$B9010], left-joined to the two
' template tables. The rows are copied into the Result data table and loaded into the matrix, and
' the Result column cells are coloured by status. Form creation sets the default filters. Changing
' the template type clears the chosen template code, and the choose-from-list follows the selected
' type.
Imports System.Runtime.CompilerServices
Imports boUIExt

<FormExt("", "查看同步记录", FormType:="B9022", FormDescription:="查看同步记录", ObjectCode:="", FormXmlFile:="B9022.xml", SubFolder:="")>
Public NotInheritable Class B9022 : Inherits FormExt

    ''' <summary>
    ''' Receives a copy of each search's rows. The matrix is loaded from it, and its Result column
    ''' drives the cell colours.
    ''' </summary>
    Private ioDt_Result As DataTable

    Private ioUds_Add As UserDataSource
    Private ioUds_DateFrom As UserDataSource
    Private ioUds_DateTo As UserDataSource
    Private ioUds_Failure As UserDataSource
    Private ioUds_ObjTplCode As UserDataSource
    Private ioUds_ObjTplName As UserDataSource
    Private ioUds_Success As UserDataSource
    Private ioUds_TempType As UserDataSource
    Private ioUds_Update As UserDataSource

    Private WithEvents io2_Cancel As Button
    Private WithEvents ioBtn1_Search As Button
    Private WithEvents ioCbx1_TempType As ComboBox
    Private WithEvents ioChx1_Add As CheckBox
    Private WithEvents ioChx2_Update As CheckBox
    Private WithEvents ioChx3_Success As CheckBox
    Private WithEvents ioChx4_Failure As CheckBox
    Private WithEvents ioEdt1_ObjTplCode As EditText
    Private WithEvents ioMtx1_Result As Matrix

    Private Sub InitializeComponent() Handles MyBase.On_Form_InitializeComponent
        ioDt_Result = GetDataTable("Result")

        ioUds_Add = GetUserDataSource("Add")
        ioUds_DateFrom = GetUserDataSource("DateFrom")
        ioUds_DateTo = GetUserDataSource("DateTo")
        ioUds_Failure = GetUserDataSource("Failure")
        ioUds_ObjTplCode = GetUserDataSource("ObjTplCode")
        ioUds_ObjTplName = GetUserDataSource("ObjTplName")
        ioUds_Success = GetUserDataSource("Success")
        ioUds_TempType = GetUserDataSource("TempType")
        ioUds_Update = GetUserDataSource("Update")

        io2_Cancel = GetItemSpecific("2")
        ioBtn1_Search = GetItemSpecific("Btn1")
        ioCbx1_TempType = GetItemSpecific("Cbx1")
        ioChx1_Add = GetItemSpecific("Chx1")
        ioChx2_Update = GetItemSpecific("Chx2")
        ioChx3_Success = GetItemSpecific("Chx3")
        ioChx4_Failure = GetItemSpecific("Chx4")
        ioEdt1_ObjTplCode = GetItemSpecific("Edt1")
        ioMtx1_Result = GetItemSpecific("Mtx1")
    End Sub

    ''' <summary>
    ''' Runs after creation, so the items exist. Every filter starts checked and both dates default
    ''' to today as yyyyMMdd, so a first search shows only today's records.
    ''' </summary>
    Private Sub B9022_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If Not BeforeAction Then
            ioMtx1_Result.SetSelectionModeEx(BoMatrixSelect.ms_Single, False)
            ioMtx1_Result.AutoSelectRow = True

            ioUds_Success.ValueEx = "Y"
            ioUds_Failure.ValueEx = "Y"
            ioUds_Add.ValueEx = "Y"
            ioUds_Update.ValueEx = "Y"
            ioUds_DateFrom.ValueEx = Today.ToString("yyyyMMdd")
            ioUds_DateTo.ValueEx = Today.ToString("yyyyMMdd")
        End If
    End Sub

    Private Sub ioBtn1_Search_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn1_Search.On_Pressed
        If pVal.BeforeAction = False Then

            ioDt_Result.Rows.Clear()

            ' TempName comes from whichever template table matches TempType and code. # numbers
            ' rows by ascending Id while the final order is Id descending, so the top row carries
            ' the highest number and at most the 1000 highest Ids are returned. The where 1 = 1
            ' lets every filter below be appended as " and ...".
            Dim sqlString As String = "
                select top 1000 row_number() over (order by t10.Id) #, t10.Id, t10.TempType, t10.TempCode, isnull(t11.Name, t12.Name) TempName, t10.TempLine, t10.ObjCode, t10.SrcConnCode,
                    t10.TrgtConnCode, t10.EnKeyVals, t10.Action, convert(nvarchar(30), t10.CreateTime, 121) CreateTime,
                    convert(nvarchar(30), t10.SyncTime, 121) SyncTime, t10.Result, t10.FailedCount, t10.LastErrorCode, t10.LastErrorMessage
                from [$B9010] t10
	                left join [@B9020] t11 on t10.TempType = t11.Object and t10.TempCode = t11.Code
	                left join [@B9050] t12 on t10.TempType = t12.Object and t10.TempCode = t12.Code
                where 1 = 1"

            ' Only the two listed template types filter by TempType. Any other value, including
            ' empty, adds no type filter and also ignores the template code. Quotes in the code
            ' are doubled so the value stays one SQL literal.
            If ioUds_TempType.ValueEx = "B9020" Then
                sqlString &= " and t10.TempType = 'B9020'"
                If Not String.IsNullOrEmpty(ioUds_ObjTplCode.ValueEx) Then
                    sqlString &= " and t10.TempCode = '" & ioUds_ObjTplCode.ValueEx.Replace("'", "''") & "'"
                End If
            ElseIf ioUds_TempType.ValueEx = "B9050" Then
                sqlString &= " and t10.TempType = 'B9050'"
                If Not String.IsNullOrEmpty(ioUds_ObjTplCode.ValueEx) Then
                    sqlString &= " and t10.TempCode = '" & ioUds_ObjTplCode.ValueEx.Replace("'", "''") & "'"
                End If
            End If

            ' Once a status box is cleared, Result 0 is always kept, and the checked boxes add 1
            ' and 2. Example: Success Y and Failure N gives " and (t10.Result = 0 or t10.Result =
            ' 1)".
            If ioUds_Success.ValueEx = "N" OrElse ioUds_Failure.ValueEx = "N" Then
                sqlString &= " and (t10.Result = 0"

                If ioUds_Success.ValueEx = "Y" Then
                    sqlString &= " or t10.Result = 1"
                End If

                If ioUds_Failure.ValueEx = "Y" Then
                    sqlString &= " or t10.Result = 2"
                End If

                sqlString &= ")"
            End If

            ' With Add checked and Update cleared, only Action 'A' rows remain. The reverse keeps
            ' only 'U'.
            If ioUds_Add.ValueEx = "N" OrElse ioUds_Update.ValueEx = "N" Then
                If ioUds_Add.ValueEx = "Y" Then
                    sqlString &= " and t10.Action = 'A'"
                End If
                If ioUds_Update.ValueEx = "Y" Then
                    sqlString &= " and t10.Action = 'U'"
                End If
            End If

            ' datediff by day compares only the calendar day, so both bounds are inclusive. A
            ' record created late on the DateTo day still passes.
            If Not String.IsNullOrEmpty(ioUds_DateFrom.ValueEx) Then
                sqlString &= String.Format(" and datediff(day, '{0}', t10.CreateTime) >= 0", ioUds_DateFrom.ValueEx.Replace("'", "''"))
            End If
            If Not String.IsNullOrEmpty(ioUds_DateTo.ValueEx) Then
                sqlString &= String.Format(" and datediff(day, '{0}', t10.CreateTime) <= 0", ioUds_DateTo.ValueEx.Replace("'", "''"))
            End If

            sqlString &= " order by t10.Id desc"

            ' B9_Sql is a scratch table that is cleared in Finally, so it is emptied even when the
            ' query throws. The results survive because they were copied into ioDt_Result first.
            Dim ldtSql As DataTable = GetDataTable("B9_Sql")
            Try
                ldtSql.ExecuteQuery(sqlString)
                ioDt_Result.CopyFrom(ldtSql)
            Finally
                ldtSql.Clear()
            End Try

            MyForm.FreezeForm(Sub()

                                  ioMtx1_Result.LoadFromDataSource()

                                  ' Matrix rows are 1-based and data table rows are 0-based, hence
                                  ' rowIndex - 1. Result 0 is drawn black, 1 green and 2 red, and
                                  ' other values are left unchanged.
                                  Dim resultColumnIndex As Integer = ioMtx1_Result.Columns("C11").Index
                                  Dim resultValue As String
                                  For rowIndex As Integer = 1 To ioMtx1_Result.VisualRowCount
                                      resultValue = ioDt_Result.GetValueStr("Result", rowIndex - 1)
                                      Select Case resultValue
                                          Case "0"
                                              ioMtx1_Result.CommonSetting.SetCellFontColor(rowIndex, resultColumnIndex, 0)
                                          Case "1"
                                              ioMtx1_Result.CommonSetting.SetCellFontColor(rowIndex, resultColumnIndex, RGB(0, 128, 0))
                                          Case "2"
                                              ioMtx1_Result.CommonSetting.SetCellFontColor(rowIndex, resultColumnIndex, RGB(255, 0, 0))
                                      End Select
                                  Next


                              End Sub)

        End If
    End Sub

    ''' <summary>
    ''' Clears code and name when the type changes, so a template code picked for the previous type
    ''' is not sent with the new TempType filter.
    ''' </summary>
    Private Sub ioCbx1_TempType_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCbx1_TempType.On_ComboSelect
        If pVal.BeforeAction = False Then
            If pVal.ItemChanged = True Then

                ioUds_ObjTplCode.ValueEx = ""
                ioUds_ObjTplName.ValueEx = ""

            End If
        End If
    End Sub

    Private Sub ioEdt1_ObjTplCode_On_ChooseFromList(FormUID As String, pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean) Handles ioEdt1_ObjTplCode.On_ChooseFromList
        If pVal.BeforeAction = True Then
            If pVal.SelectedForm Is Nothing Then

                ' Before the list opens, its object is set to the selected template type, or to
                ' B9020 when no type is chosen, so codes come from the table the search filters
                ' on.
                pVal.ChooseFromList.Code = IIf(String.IsNullOrEmpty(ioUds_TempType.ValueEx), "B9020", ioUds_TempType.ValueEx)

            End If
        End If
    End Sub
End Class
