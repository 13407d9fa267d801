' Stand-in for the ERP client that hosts the add-on: it opens forms from their XML, plays the user's typed commands and prints what the forms show.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports boUIExt

Namespace StandIn

    Public Class SqlResult
        Public ReadOnly Columns As New List(Of String)
        Public ReadOnly Rows As New List(Of Object())
    End Class

    Public Class Host
        Public Shared Out As TextWriter = Console.Out
        Public Shared ReadOnly FormTypes As New Dictionary(Of String, Type)
        Public Shared ReadOnly Forms As New List(Of Form)
        Public Shared StatusBar As String = ""
        Private Shared inFormCount As Integer
        Private Shared isSortKey As String

        ''' <summary>Starts the add-on and plays the commands typed on standard input.</summary>
        Public Shared Sub Run(loAddOn As Assembly)
            Start(loAddOn)
            Dim lsLine = Console.ReadLine()
            While lsLine IsNot Nothing
                Execute(lsLine)
                lsLine = Console.ReadLine()
            End While
        End Sub

        ''' <summary>Finds the add-on's forms, readies the company database and the solution data.</summary>
        Public Shared Sub Start(loAddOn As Assembly)
            SqlServer.Start()
            RunSql(Settings.CompanyDB, "select 1")
            Solutions.Current.Clear()
            Solutions.Current.Add(New Solution(XElement.Load(Path.Combine(AppContext.BaseDirectory, "solution.xml"))))
            FormTypes.Clear()
            Forms.Clear()
            For Each loType In loAddOn.GetTypes()
                Dim loAttr = loType.GetCustomAttribute(Of FormExtAttribute)()
                If loAttr IsNot Nothing Then FormTypes(loAttr.FormType) = loType
            Next
        End Sub

        Public Shared ReadOnly Property Active As Form
            Get
                Return Forms.LastOrDefault()
            End Get
        End Property

        Public Shared Sub Print(lsText As String)
            Out.WriteLine(lsText)
        End Sub

        Public Shared Sub Message(lsType As String, lsText As String)
            StatusBar = String.Format("[{0}] {1}", lsType, lsText)
            Print(StatusBar)
        End Sub

        ''' <summary>Runs a handler; an exception is shown on the status bar and cancels (False).</summary>
        Friend Shared Function Guard(loRaise As Action) As Boolean
            Try
                loRaise()
                Return True
            Catch ex As Exception
                ShowError(ex)
                Return False
            End Try
        End Function

        Public Shared Sub ShowError(ex As Exception)
            If TypeOf ex Is TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            Message("Error", ex.Message)
        End Sub

        ''' <summary>Runs SQL through System.Data.SqlClient with values as @p0, @p1, ...; the first result set is kept.</summary>
        Public Shared Function RunSql(lsDatabase As String, lsSql As String, ParamArray loValues As Object()) As SqlResult
            Dim loResult As New SqlResult
            Using loConn As New SqlConnection(Settings.ConnectionString(lsDatabase))
                loConn.Open()
                Using loCmd As New SqlCommand(lsSql, loConn)
                    For i = 0 To loValues.Length - 1
                        loCmd.Parameters.AddWithValue("@p" & i, If(loValues(i), ""))
                    Next
                    Using loReader = loCmd.ExecuteReader()
                        For c = 0 To loReader.FieldCount - 1
                            loResult.Columns.Add(loReader.GetName(c))
                        Next
                        While loReader.Read()
                            Dim loRow(loReader.FieldCount - 1) As Object
                            loReader.GetValues(loRow)
                            loResult.Rows.Add(loRow)
                        End While
                    End Using
                End Using
            End Using
            Return loResult
        End Function

        ''' <summary>Splits a command line into words; "a b" is one word and "" inside quotes is a quote.</summary>
        Public Shared Function Words(lsLine As String) As List(Of String)
            Dim loWords As New List(Of String)
            For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(lsLine, """((?:[^""]|"""")*)""|\S+")
                loWords.Add(If(m.Groups(1).Success, m.Groups(1).Value.Replace("""""", """"), m.Value))
            Next
            Return loWords
        End Function

        Public Shared Sub Execute(lsLine As String)
            Dim w = Words(lsLine)
            If w.Count = 0 Then Return
            Try
                Dim loForm = Active
                Select Case w(0).ToLower()
                    Case "open" : OpenForm(w(1))
                    Case "show" : Show(loForm)
                    Case "close" : CloseForm(loForm)
                    Case "menu" : Menu(loForm, w(1))
                    Case "sql"
                        Dim loParts = lsLine.Trim().Split(" "c, 3)
                        PrintRows(RunSql(loParts(1), loParts(2)))
                    Case Else
                        Dim loItem = loForm.GetItem(w(1))
                        Dim lsCol As String = Nothing
                        Dim lnRow = 0
                        Dim lnNext = 2
                        If TypeOf loItem Is Matrix AndAlso w.Count > 3 Then
                            lsCol = w(2) : lnRow = CInt(w(3)) : lnNext = 4
                        End If
                        Dim lsArg = If(w.Count > lnNext, w(lnNext), "")
                        Select Case w(0).ToLower()
                            Case "type" : SetValue(loForm, loItem, lsCol, lnRow, lsArg)
                            Case "choose" : Choose(loForm, loItem, lsCol, lnRow, lsArg)
                            Case "press" : Press(loForm, loItem, lsCol, lnRow)
                            Case "dbl" : RaiseBeforeAndAfter(loItem, "DoubleClick", New ItemEvent With {.ColUID = lsCol, .Row = lnRow}, Nothing)
                            Case "cfl" : ChooseFromList(loForm, loItem, lsCol, lnRow, lsArg, w.Skip(lnNext + 1).ToList())
                            Case "select" : CType(loItem, Matrix).SelectedRow = CInt(w(2))
                            Case "sort" : Sort(CType(loItem, Matrix), w(2))
                            Case "tick"
                                Dim loGrid = CType(loItem, ActiveX).Object
                                Dim lnCol = If(IsNumeric(w(3)), CInt(w(3)), loGrid.Columns.Item(w(3)).Index)
                                loGrid.Items.CellState(CInt(w(2)), lnCol) = CInt(w(4))
                            Case Else : Print("unknown command: " & w(0))
                        End Select
                End Select
            Catch ex As Exception
                ShowError(ex)
            End Try
        End Sub

        Public Shared Function OpenForm(lsFormType As String) As Form
            Dim loType = FormTypes(lsFormType)
            Dim loAttr = loType.GetCustomAttribute(Of FormExtAttribute)()
            Dim loExt = CType(Activator.CreateInstance(loType), FormExt)
            inFormCount += 1
            Dim loXml = XElement.Load(Path.Combine(AppContext.BaseDirectory, loAttr.SubFolder, loAttr.FormXmlFile))
            Dim loForm As New Form(loExt, lsFormType & "_" & inFormCount, loAttr.ObjectCode, loXml)
            loExt.MyForm = loForm
            If Not loExt.Fire("Init", True) OrElse Not loExt.Fire("Create", True) Then Return Nothing
            Forms.Add(loForm)
            loExt.Fire("Create", False)
            SetMode(loForm, If(loAttr.ObjectCode <> "", BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE))
            Print("opened " & loForm.UniqueID)
            Return loForm
        End Function

        ''' <summary>
        ''' Removes the form without raising any close or unload event, whereas the client raises
        ''' et_FORM_CLOSE and et_FORM_UNLOAD for a closing form.
        ''' </summary>
        Public Shared Sub CloseForm(loForm As Form)
            Forms.Remove(loForm)
            Print("closed " & loForm.UniqueID & ": " & String.Join(", ", loForm.UserSources.Values.Select(Function(u) u.UID & "=" & u.ValueEx)))
        End Sub

        Private Shared Function DBMatrices(loForm As Form) As IEnumerable(Of Matrix)
            Return loForm.Items.OfType(Of Matrix)().Where(Function(m) m.Columns.Any(Function(c) c.Table <> ""))
        End Function

        Friend Shared Sub SetMode(loForm As Form, lnMode As BoFormMode)
            If Not loForm.Ext.Fire("ModeChange", True, lnMode) Then Return
            loForm.imMode = lnMode
            If lnMode = BoFormMode.fm_ADD_MODE OrElse lnMode = BoFormMode.fm_FIND_MODE Then
                For i = 0 To loForm.DBSources.Count - 1
                    loForm.DBSources(i).Clear()
                    If i = 0 Then loForm.DBSources(i).InsertRecord(0)
                Next
                For Each loMatrix In DBMatrices(loForm)
                    loMatrix.LoadFromDataSource()
                Next
            End If
            loForm.Ext.Fire("ModeChange", False, lnMode)
        End Sub

        ''' <summary>An edit of data bound to a DB data source turns OK mode into Update mode.</summary>
        Friend Shared Sub Touched(loForm As Form, loBinding As Binding)
            If loForm.imMode = BoFormMode.fm_OK_MODE AndAlso (loBinding.Table <> "" OrElse TypeOf loBinding Is Matrix) Then SetMode(loForm, BoFormMode.fm_UPDATE_MODE)
        End Sub

        Private Shared Function BindingOf(loItem As Item, lsCol As String) As Binding
            Return If(lsCol Is Nothing, loItem, CType(loItem, Matrix).Columns(lsCol))
        End Function

        Private Shared Function GetValue(loItem As Item, lsCol As String, lnRow As Integer) As String
            Return If(lsCol Is Nothing, loItem.BoundValue, CType(loItem, Matrix).GetValue(lsCol, lnRow))
        End Function

        Private Shared Sub SetValue(loForm As Form, loItem As Item, lsCol As String, lnRow As Integer, lsValue As String)
            If lsCol Is Nothing Then
                loItem.BoundValue = lsValue
            Else
                CType(loItem, Matrix).Rows(lnRow - 1)(lsCol) = lsValue
            End If
            Touched(loForm, BindingOf(loItem, lsCol))
        End Sub

        ''' <summary>Raises the before event, runs the action between, then the after event.</summary>
        Private Shared Function RaiseBeforeAndAfter(loItem As Item, lsKind As String, loEvent As ItemEvent, loAction As Func(Of Boolean)) As Boolean
            loEvent.BeforeAction = True
            If Not loItem.Raise(lsKind, loEvent) Then Return False
            If loAction IsNot Nothing AndAlso Not loAction() Then Return False
            loEvent.BeforeAction = False
            loItem.Raise(lsKind, loEvent)
            Return True
        End Function

        Private Shared Sub Choose(loForm As Form, loItem As Item, lsCol As String, lnRow As Integer, lsValue As String)
            If Not BindingOf(loItem, lsCol).ValidValues.Values.Any(Function(v) v.Value = lsValue) Then
                Message("Error", "Invalid value: " & lsValue)
                Return
            End If
            Dim loEvent As New ItemEvent With {.ColUID = lsCol, .Row = lnRow, .ItemChanged = GetValue(loItem, lsCol, lnRow) <> lsValue}
            RaiseBeforeAndAfter(loItem, "ComboSelect", loEvent, Function()
                                                                    SetValue(loForm, loItem, lsCol, lnRow, lsValue)
                                                                    Return True
                                                                End Function)
        End Sub

        Friend Shared Sub Press(loForm As Form, loItem As Item, lsCol As String, lnRow As Integer)
            RaiseBeforeAndAfter(loItem, "Pressed", New ItemEvent With {.ColUID = lsCol, .Row = lnRow},
                                Function()
                                    If lsCol IsNot Nothing OrElse TypeOf loItem Is CheckBox Then
                                        Dim loBinding = BindingOf(loItem, lsCol)
                                        SetValue(loForm, loItem, lsCol, lnRow, If(GetValue(loItem, lsCol, lnRow) = loBinding.ValOn, loBinding.ValOff, loBinding.ValOn))
                                    ElseIf TypeOf loItem Is OptionBtn Then
                                        SetValue(loForm, loItem, Nothing, 0, loItem.ValOn)
                                    ElseIf TypeOf loItem Is Folder Then
                                        loItem.BoundValue = loItem.ValOn
                                        loForm.PaneLevel = CType(loItem, Folder).Pane
                                    ElseIf loItem.UniqueID = "2" Then
                                        ' Button 2 closes the form at once here, even in Update
                                        ' mode, where the client first warns that unsaved data
                                        ' will be lost.
                                        CloseForm(loForm)
                                        Return False
                                    ElseIf loItem.UniqueID = "1" AndAlso loForm.ObjectCode <> "" Then
                                        Return RecordAction(loForm)
                                    End If
                                    Return True
                                End Function)
        End Sub

        ''' <summary>Button 1 of a UDO form: add, update or find the record.</summary>
        Private Shared Function RecordAction(loForm As Form) As Boolean
            Dim loHeader = loForm.DBSources(0)
            Dim lsCode = loHeader.GetValue("Code", 0)
            Select Case loForm.imMode
                Case BoFormMode.fm_ADD_MODE, BoFormMode.fm_UPDATE_MODE
                    For Each loMatrix In DBMatrices(loForm)
                        loMatrix.FlushToDataSource()
                    Next
                    For i = 0 To loForm.DBSources.Count - 1
                        Dim loSource = loForm.DBSources(i)
                        ' Records are written straight into the tables with SQL, and an update
                        ' deletes the rows with the Code and inserts them again, unlike the
                        ' client, which saves a UDO through the object rather than by raw SQL.
                        If loForm.imMode = BoFormMode.fm_UPDATE_MODE OrElse i > 0 Then RunSql(Settings.CompanyDB, String.Format("delete from [{0}] where Code = @p0", loSource.TableName), lsCode)
                        For r = 0 To loSource.Size - 1
                            Dim loValues = loSource.Fields.Select(Function(f) CObj(loSource.GetValue(f, r))).ToArray()
                            loValues(loSource.Fields.IndexOf("Code")) = lsCode
                            loValues(loSource.Fields.IndexOf("Object")) = loForm.ObjectCode
                            If i > 0 Then loValues(loSource.Fields.IndexOf("LineId")) = r + 1
                            RunSql(Settings.CompanyDB, String.Format("insert into [{0}] ([{1}]) values ({2})", loSource.TableName, String.Join("], [", loSource.Fields),
                                                                     String.Join(", ", loSource.Fields.Select(Function(f, n) "@p" & n))), loValues)
                        Next
                    Next
                    Message("Success", "Operation completed successfully")
                    SetMode(loForm, If(loForm.imMode = BoFormMode.fm_ADD_MODE, BoFormMode.fm_ADD_MODE, BoFormMode.fm_OK_MODE))
                Case BoFormMode.fm_FIND_MODE
                    If Not loForm.Ext.Fire("DataLoad", True) Then Return False
                    For i = 0 To loForm.DBSources.Count - 1
                        Dim loSource = loForm.DBSources(i)
                        ' Find matches only an exact Code, whereas the client's Find mode searches
                        ' by the fields that were filled in, accepts * as a wildcard and lists the
                        ' records when several match.
                        Dim loResult = RunSql(Settings.CompanyDB, String.Format("select * from [{0}] where Code = @p0{1}", loSource.TableName, If(i > 0, " order by LineId", "")), lsCode)
                        If i = 0 AndAlso loResult.Rows.Count = 0 Then
                            Message("Error", "No matching records found")
                            Return False
                        End If
                        loSource.Clear()
                        For Each loRow In loResult.Rows
                            loSource.InsertRecord(loSource.Size)
                            For c = 0 To loResult.Columns.Count - 1
                                loSource.SetValue(loResult.Columns(c), If(IsDBNull(loRow(c)), "", loRow(c)))
                            Next
                        Next
                        loSource.Offset = 0
                    Next
                    For Each loMatrix In DBMatrices(loForm)
                        loMatrix.LoadFromDataSource()
                    Next
                    SetMode(loForm, BoFormMode.fm_OK_MODE)
                    loForm.Ext.Fire("DataLoad", False)
            End Select
            Return True
        End Function

        Private Shared Sub Menu(loForm As Form, lsMenu As String)
            Select Case lsMenu
                Case "1281" : SetMode(loForm, BoFormMode.fm_FIND_MODE)
                Case "1282" : SetMode(loForm, BoFormMode.fm_ADD_MODE)
                Case "1292" : AddRows(loForm, loForm.Items.OfType(Of Matrix)().First(Function(m) m.CanAddRow), 1)
                Case "1293"
                    Dim loMatrix = loForm.Items.OfType(Of Matrix)().First(Function(m) m.CanDeleteRow)
                    If loMatrix.SelectedRow < 1 Then Return
                    loMatrix.Rows.RemoveAt(loMatrix.SelectedRow - 1)
                    loMatrix.SelectedRow = -1
                    Touched(loForm, loMatrix)
            End Select
        End Sub

        ''' <summary>Adds rows at the end of the matrix, numbering its LineId column; RowAdd comes before and after.</summary>
        Private Shared Function AddRows(loForm As Form, loMatrix As Matrix, lnCount As Integer) As Boolean
            Dim lnStart = loMatrix.Rows.Count + 1
            If Not loMatrix.RaiseRowAdd(True, lnStart, lnCount) Then Return False
            Dim loLineCol = loMatrix.Columns.FirstOrDefault(Function(c) c.Alias = "LineId")
            For r = lnStart To lnStart + lnCount - 1
                loMatrix.Rows.Add(New Dictionary(Of String, String))
                If loLineCol IsNot Nothing Then loMatrix.Rows(r - 1)(loLineCol.UniqueID) = CStr(r)
            Next
            Touched(loForm, loMatrix)
            loMatrix.RaiseRowAdd(False, lnStart, lnCount)
            Return True
        End Function

        Private Shared Sub Sort(loMatrix As Matrix, lsCol As String)
            Dim lbNumeric = loMatrix.Rows.All(Function(r) IsNumeric(r.GetValueOrDefault(lsCol)))
            Dim loKey = Function(r As Dictionary(Of String, String)) As IComparable
                            Dim lsValue = If(r.GetValueOrDefault(lsCol), "")
                            Return If(lbNumeric, CType(CDbl(lsValue), IComparable), lsValue)
                        End Function
            RaiseBeforeAndAfter(loMatrix, "Sort", New ItemEvent With {.ColUID = lsCol},
                                Function()
                                    Dim loSorted = If(isSortKey = lsCol, loMatrix.Rows.OrderByDescending(loKey), loMatrix.Rows.OrderBy(loKey)).ToList()
                                    isSortKey = If(isSortKey = lsCol, Nothing, lsCol)
                                    loMatrix.Rows.Clear()
                                    loMatrix.Rows.AddRange(loSorted)
                                    Return True
                                End Function)
        End Sub

        ''' <summary>Opens a CFL with the typed filter, lists it and picks the rows whose Code is given.</summary>
        Private Shared Sub ChooseFromList(loForm As Form, loItem As Item, lsCol As String, lnRow As Integer, lsFilter As String, loPicks As List(Of String))
            Dim loBinding = BindingOf(loItem, lsCol)
            Dim loCfl = loForm.Cfls(loBinding.CflUid)
            loCfl.ParamRelations.Clear()
            loCfl.ParamRelations.Add(New ParamRelation With {.Value = lsFilter})
            Dim loEvent As New ChooseFromListEvent With {.ChooseFromList = loCfl, .ColUID = lsCol, .Row = lnRow, .BeforeAction = True}
            If Not loItem.Raise("ChooseFromList", loEvent) Then Return
            Dim loList = loEvent.ioListed
            If loList Is Nothing Then
                loList = New DataTable(loCfl.Code)
                ' Without a list from the handler, the records come from the UDO table by a prefix
                ' match on Code; this query applies no conditions set on the list object, whereas
                ' the client's list applies them.
                Dim loResult = RunSql(Settings.CompanyDB, String.Format("select Code, Name from [@{0}] where Code like @p0 order by Code", loCfl.Code), lsFilter & "%")
                loList.Columns.AddRange(loResult.Columns)
                For Each loRow In loResult.Rows
                    loList.Rows.Add(1)
                    loList.SetValue("Code", loRow(0))
                    loList.SetValue("Name", loRow(1))
                Next
            End If
            Print("list " & loCfl.Code & ": " & String.Join("; ", loList.Data.Select(Function(r) r("Code") & " " & r("Name"))))
            If loPicks.Count = 0 Then Return
            Dim loPicked As New DataTable("Picked")
            loPicked.Columns.AddRange(loList.Columns)
            For Each lsPick In loPicks
                Dim loRow = loList.Data.FirstOrDefault(Function(r) Convert.ToString(r("Code")) = lsPick)
                If loRow Is Nothing Then
                    Message("Error", "Not in the list: " & lsPick)
                    Return
                End If
                loPicked.Data.Add(loRow)
            Next
            For i = 0 To loPicked.Rows.Count - 1
                Dim loMatrix = TryCast(loItem, Matrix)
                If loMatrix IsNot Nothing AndAlso lnRow + i > loMatrix.Rows.Count AndAlso Not AddRows(loForm, loMatrix, 1) Then Return
                For Each lsPair In loBinding.CflMap.Split(","c, StringSplitOptions.RemoveEmptyEntries)
                    Dim loMap = lsPair.Split(":"c)
                    Dim lsValue = loPicked.GetValueStr(loMap(0), i)
                    If loMatrix IsNot Nothing Then
                        loMatrix.Rows(lnRow + i - 1)(loMatrix.Columns.First(Function(c) c.Alias = loMap(1)).UniqueID) = lsValue
                    ElseIf loForm.UserSources.ContainsKey(loMap(1)) Then
                        loForm.UserSources(loMap(1)).ValueEx = lsValue
                    Else
                        loForm.DBSource(loItem.Table).SetValue(loMap(1), lsValue)
                    End If
                Next
                If loMatrix Is Nothing Then Exit For
            Next
            Touched(loForm, loBinding)
            loEvent.BeforeAction = False
            loEvent.SelectedObjects = loPicked
            loEvent.FirstAffectRow = lnRow
            loEvent.AffectsRowCount = loPicked.Rows.Count
            loItem.Raise("ChooseFromList", loEvent)
        End Sub

        Private Shared Sub PrintRows(loResult As SqlResult)
            If loResult.Columns.Count = 0 Then Print("(done)") : Return
            Print(String.Join(" | ", loResult.Columns))
            For Each loRow In loResult.Rows
                Print(String.Join(" | ", loRow.Select(Function(v) Convert.ToString(v))))
            Next
            Print(String.Format("({0} rows)", loResult.Rows.Count))
        End Sub

        Public Shared Sub Show(loForm As Form)
            Print(String.Format("form {0} mode={1} pane={2} frozen={3} hint={4}", loForm.UniqueID, loForm.imMode, loForm.PaneLevel, loForm.FreezeCount, loForm.HintText))
            For Each loItem In loForm.Items
                Dim lsState = If(loItem.Visible, "", " hidden") & If(loItem.Editable, "", " readonly") & If(loItem.Caption = "", "", " caption=" & loItem.Caption)
                If TypeOf loItem Is Matrix Then
                    Dim loMatrix = CType(loItem, Matrix)
                    Print(String.Format("  {0} matrix rows={1} selected={2}{3}", loItem.UniqueID, loMatrix.Rows.Count, loMatrix.SelectedRow, lsState))
                    For r = 1 To loMatrix.Rows.Count
                        Dim lnRow = r
                        Print(String.Format("    {0}: {1}", r, String.Join(" | ", loMatrix.Columns.Select(Function(c) c.UniqueID & "=" & loMatrix.GetValue(c.UniqueID, lnRow) &
                            If(loMatrix.CommonSetting.FontColors.ContainsKey(lnRow & ":" & c.Index), "{color " & loMatrix.CommonSetting.FontColors(lnRow & ":" & c.Index) & "}", "")))))
                    Next
                ElseIf TypeOf loItem Is ActiveX Then
                    Print(String.Format("  {0} grid{1}", loItem.UniqueID, lsState))
                    CType(loItem, ActiveX).Object.Print(AddressOf Print)
                Else
                    Dim lsValue = ""
                    If loItem.Alias <> "" Then lsValue = " = " & loItem.BoundValue
                    Print(String.Format("  {0} {1}{2}{3}", loItem.UniqueID, loItem.GetType().Name, lsValue, lsState))
                End If
            Next
            For Each loSource In loForm.DBSources
                Print(String.Format("  {0} offset={1} size={2}", loSource.TableName, loSource.Offset, loSource.Size))
                For r = 0 To loSource.Size - 1
                    Print(String.Format("    {0}: {1}", r, String.Join(" | ", loSource.Records(r).Where(Function(kv) kv.Value <> "").Select(Function(kv) kv.Key & "=" & kv.Value))))
                Next
            Next
            Print("  uds: " & String.Join(", ", loForm.UserSources.Values.Select(Function(u) u.UID & "=" & u.ValueEx)))
            For Each loTable In loForm.DataTables.Values
                Print(String.Format("  table {0} rows={1}", loTable.UniqueID, loTable.Rows.Count))
                For Each loRow In loTable.Data
                    Print("    " & String.Join(" | ", loTable.Columns.Select(Function(c) c & "=" & Convert.ToString(loRow.GetValueOrDefault(c)))))
                Next
            Next
            Print("  status: " & StatusBar)
        End Sub

    End Class

End Namespace
