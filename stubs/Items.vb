' Stand-in for boUIExt's form items (buttons, edits, combos, checkboxes, folders, matrices, ActiveX); they hold no value of their own but through their binding.
Imports System.Xml.Linq
Imports StandIn

Namespace boUIExt

    Public Delegate Sub ItemEventHandler(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean)

    ''' <summary>A binding to a DB data source field, a user data source or a data table column.</summary>
    Public Class Binding
        Friend Form As Form
        Friend Table As String = ""
        Friend [Alias] As String = ""
        Friend DataTableUid As String = ""
        Friend ValOn As String = "Y"
        Friend ValOff As String = "N"
        Friend ValidValues As ValidValues
        Friend CflUid As String = ""
        Friend CflMap As String = ""
        Friend Caption As String = ""
        Friend Own As String = ""

        Friend Sub Read(loXml As XElement)
            Dim loSpecific = If(loXml.Element("specific"), loXml)
            Dim loBind = loSpecific.Element("databind")
            If loBind IsNot Nothing Then
                Table = If(loBind.Attribute("table")?.Value, "")
                [Alias] = If(loBind.Attribute("alias")?.Value, "")
                DataTableUid = If(loBind.Attribute("datatable")?.Value, "")
            End If
            ValOn = If(loSpecific.Attribute("val_on")?.Value, "Y")
            ValOff = If(loSpecific.Attribute("val_off")?.Value, "N")
            CflUid = If(loSpecific.Attribute("ChooseFromListUID")?.Value, "")
            CflMap = If(loSpecific.Attribute("cflmap")?.Value, "")
            Caption = If(loSpecific.Attribute("caption")?.Value, If(loXml.Attribute("title")?.Value, ""))
            ValidValues = New ValidValues(Form, loSpecific)
        End Sub

        Friend ReadOnly Property IsUser As Boolean
            Get
                Return [Alias] <> "" AndAlso Table = "" AndAlso DataTableUid = ""
            End Get
        End Property

        ''' <summary>The bound value at the source's current offset.</summary>
        Friend Property BoundValue As String
            Get
                If IsUser Then Return Form.UserSources([Alias]).ValueEx
                If Table <> "" Then Return Form.DBSource(Table).GetValue([Alias])
                Return Own
            End Get
            Set(value As String)
                If IsUser Then
                    Form.UserSources([Alias]).ValueEx = value
                ElseIf Table <> "" Then
                    Form.DBSource(Table).SetValue([Alias], value)
                Else
                    Own = value
                End If
            End Set
        End Property
    End Class

    Public Class ValidValue
        Public Property Value As String
        Public Property Description As String
    End Class

    Public Class ValidValues
        Private ReadOnly ioForm As Form
        Private ReadOnly isQuery As String
        Friend ReadOnly Values As New List(Of ValidValue)

        Friend Sub New(loForm As Form, loSpecific As XElement)
            ioForm = loForm
            isQuery = If(loSpecific.Attribute("query")?.Value, "")
            For Each loValue In loSpecific.Descendants("ValidValue")
                Values.Add(New ValidValue With {.Value = loValue.Attribute("value").Value, .Description = loValue.Attribute("description").Value})
            Next
            If isQuery <> "" Then Reload(True)
        End Sub

        ''' <summary>Refills the values from the combo's query (first column value, second description).</summary>
        Public Sub Reload(lbForce As Boolean)
            If isQuery = "" Then Return
            Values.Clear()
            For Each loRow In Host.RunSql(Settings.CompanyDB, isQuery).Rows
                Values.Add(New ValidValue With {.Value = Convert.ToString(loRow(0)), .Description = Convert.ToString(loRow(1))})
            Next
        End Sub
    End Class

    Public Class Item
        Inherits Binding
        Public Property UniqueID As String
        Friend TypeNumber As Integer
        Friend FromPane, ToPane As Integer
        Friend Visible As Boolean = True
        Friend Editable As Boolean = True

        Public Event On_Pressed As ItemEventHandler
        Public Event On_ComboSelect As ItemEventHandler
        Public Event On_DoubleClick As ItemEventHandler
        Public Event On_Sort As ItemEventHandler
        Public Event On_ChooseFromList(FormUID As String, pVal As ChooseFromListEvent, ByRef BubbleEvent As Boolean)
        Public Event On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean)

        Public ReadOnly Property Item As Item
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The lnModes argument is ignored here, so the visible or editable setting holds in every
        ''' form mode; only ama_Visible is told apart, and every other attribute sets Editable.
        ''' </summary>
        Public Sub SetAutoManagedAttribute(lnAttr As BoAutoManagedAttr, lnModes As Integer, lnBehavior As BoModeVisualBehavior)
            If lnAttr = BoAutoManagedAttr.ama_Visible Then
                Visible = lnBehavior = BoModeVisualBehavior.mvb_True
            Else
                Editable = lnBehavior = BoModeVisualBehavior.mvb_True
            End If
        End Sub

        ''' <summary>
        ''' The click type is ignored: every click reaches Host.Press as the same plain press, with
        ''' no row and column 0.
        ''' </summary>
        Public Sub Click(Optional lnType As BoCellClickType = BoCellClickType.ct_Regular)
            Host.Press(Form, Me, Nothing, 0)
        End Sub

        ''' <summary>Raises one item event; False when a handler cancelled it or threw (shown on the status bar).</summary>
        Friend Function Raise(lsKind As String, loEvent As ItemEvent) As Boolean
            Dim lbBubble = True
            loEvent.ItemUID = UniqueID
            If Not Host.Guard(Sub()
                                  Select Case lsKind
                                      Case "Pressed" : RaiseEvent On_Pressed(Form.UniqueID, loEvent, lbBubble)
                                      Case "ComboSelect" : RaiseEvent On_ComboSelect(Form.UniqueID, loEvent, lbBubble)
                                      Case "DoubleClick" : RaiseEvent On_DoubleClick(Form.UniqueID, loEvent, lbBubble)
                                      Case "Sort" : RaiseEvent On_Sort(Form.UniqueID, loEvent, lbBubble)
                                      Case "ChooseFromList" : RaiseEvent On_ChooseFromList(Form.UniqueID, loEvent, lbBubble)
                                  End Select
                              End Sub) Then Return False
            If Not lbBubble Then Host.Print("[cancelled] " & lsKind & " " & UniqueID)
            Return lbBubble
        End Function

        Friend Function RaiseRowAdd(lbBefore As Boolean, lnStart As Integer, lnCount As Integer) As Boolean
            Dim lbBubble = True
            If Not Host.Guard(Sub() RaiseEvent On_RowAdd(lbBefore, Form.UniqueID, UniqueID, lnStart, lnCount, lbBubble)) Then Return False
            If Not lbBubble Then Host.Print("[cancelled] RowAdd " & UniqueID)
            Return lbBubble
        End Function
    End Class

    Public Class Button
        Inherits Item
    End Class

    Public Class StaticText
        Inherits Item
        Public Shadows Property Caption As String
            Get
                Return MyBase.Caption
            End Get
            Set(value As String)
                MyBase.Caption = value
            End Set
        End Property
    End Class

    Public Class EditText
        Inherits Item
        Public Property Value As String
            Get
                Return BoundValue
            End Get
            Set(value As String)
                BoundValue = value
            End Set
        End Property
    End Class

    Public Class ComboBox
        Inherits Item
        Public Shadows ReadOnly Property ValidValues As ValidValues
            Get
                Return MyBase.ValidValues
            End Get
        End Property
        Public ReadOnly Property Selected As ValidValue
            Get
                Dim lsValue = BoundValue
                Return If(MyBase.ValidValues.Values.FirstOrDefault(Function(v) v.Value = lsValue), New ValidValue With {.Value = lsValue, .Description = ""})
            End Get
        End Property
    End Class

    Public Class CheckBox
        Inherits Item
        Public ReadOnly Property Checked As Boolean
            Get
                Return BoundValue = ValOn
            End Get
        End Property
    End Class

    Public Class OptionBtn
        Inherits Item
    End Class

    Public Class Folder
        Inherits Item
        Friend Pane As Integer
        Public ReadOnly Property Selected As Boolean
            Get
                Return BoundValue = ValOn
            End Get
        End Property
    End Class

    Public Class ActiveX
        Inherits Item
        Public ReadOnly Property [Object] As New EXGRIDLib.Grid
    End Class

    Public Class MatrixColumn
        Inherits Binding
        Public Property UniqueID As String
        Public Property Index As Integer
        Friend TypeNumber As Integer
    End Class

    Public Class MatrixColumns
        Inherits List(Of MatrixColumn)
        Default Public Overloads ReadOnly Property Item(lsUid As String) As MatrixColumn
            Get
                Return Me.First(Function(c) c.UniqueID = lsUid)
            End Get
        End Property
    End Class

    Public Class CommonSetting
        Friend ReadOnly FontColors As New Dictionary(Of String, Integer)
        Public Sub SetCellFontColor(lnRow As Integer, lnCol As Integer, lnColor As Integer)
            FontColors(lnRow & ":" & lnCol) = lnColor
        End Sub
    End Class

    ''' <summary>A matrix keeps its own rows; the data source is read and written only when the code asks.</summary>
    Public Class Matrix
        Inherits Item
        Public ReadOnly Property Columns As New MatrixColumns
        Public ReadOnly Property CommonSetting As New CommonSetting
        Friend ReadOnly Rows As New List(Of Dictionary(Of String, String))
        Friend SelectedRow As Integer = -1
        Public Property CanAddRow As Boolean
        Public Property CanDeleteRow As Boolean
        Public Property AutoSelectRow As Boolean
        Public Property FillMultiRowsValue As Boolean

        ''' <summary>
        ''' Empty in this stub, so no selection mode is kept; the matrix only ever tracks the single
        ''' row held in SelectedRow.
        ''' </summary>
        Public Sub SetSelectionModeEx(lnMode As BoMatrixSelect, lbFlag As Boolean)
        End Sub

        Public ReadOnly Property VisualRowCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Private ReadOnly Property Bound As IEnumerable(Of MatrixColumn)
            Get
                Return Columns.Where(Function(c) c.Table <> "" OrElse c.DataTableUid <> "")
            End Get
        End Property

        Private Function SourceCount() As Integer
            Dim loCol = Bound.First()
            Return If(loCol.DataTableUid <> "", Form.DataTables(loCol.DataTableUid).Rows.Count, Form.DBSource(loCol.Table).Size)
        End Function

        Private Function SourceOffset() As Integer
            Dim loCol = Bound.First()
            Return If(loCol.DataTableUid <> "", Form.DataTables(loCol.DataTableUid).Rows.Offset, Form.DBSource(loCol.Table).Offset)
        End Function

        Private Function SourceGet(loCol As MatrixColumn, lnIndex As Integer) As String
            If loCol.DataTableUid <> "" Then Return Form.DataTables(loCol.DataTableUid).GetValueStr(loCol.Alias, lnIndex)
            Return Form.DBSource(loCol.Table).GetValue(loCol.Alias, lnIndex)
        End Function

        Private Sub SourceSet(loCol As MatrixColumn, lnIndex As Integer, lsValue As String)
            If loCol.DataTableUid <> "" Then
                Form.DataTables(loCol.DataTableUid).SetValue(loCol.Alias, lnIndex, lsValue)
            Else
                Form.DBSource(loCol.Table).SetValue(loCol.Alias, lnIndex, lsValue)
            End If
        End Sub

        Public Sub LoadFromDataSource()
            Rows.Clear()
            CommonSetting.FontColors.Clear()
            For i = 0 To SourceCount() - 1
                Rows.Add(New Dictionary(Of String, String))
                CopyRow(i, i + 1, True)
            Next
        End Sub

        ''' <summary>Resizes the source to the matrix rows and writes every bound cell into it.</summary>
        Public Sub FlushToDataSource()
            Dim loCol = Bound.First()
            If loCol.DataTableUid <> "" Then
                Dim loTable = Form.DataTables(loCol.DataTableUid)
                While loTable.Rows.Count > Rows.Count : loTable.Data.RemoveAt(loTable.Data.Count - 1) : End While
                While loTable.Rows.Count < Rows.Count : loTable.Data.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)) : End While
            Else
                Dim loSource = Form.DBSource(loCol.Table)
                While loSource.Size > Rows.Count : loSource.Records.RemoveAt(loSource.Size - 1) : End While
                While loSource.Size < Rows.Count : loSource.Records.Add(New Dictionary(Of String, String)) : End While
            End If
            For i = 0 To Rows.Count - 1
                CopyRow(i, i + 1, False)
            Next
        End Sub

        Public Sub SetLineData(lnRow As Integer)
            CopyRow(SourceOffset(), lnRow, True)
        End Sub

        Public Sub GetLineData(lnRow As Integer)
            CopyRow(SourceOffset(), lnRow, False)
        End Sub

        Private Sub CopyRow(lnIndex As Integer, lnRow As Integer, lbToMatrix As Boolean)
            For Each loCol In Bound
                If lbToMatrix Then
                    Rows(lnRow - 1)(loCol.UniqueID) = SourceGet(loCol, lnIndex)
                Else
                    SourceSet(loCol, lnIndex, GetValue(loCol.UniqueID, lnRow))
                End If
            Next
        End Sub

        Public Function GetValue(lsCol As String, lnRow As Integer) As String
            Return If(Rows(lnRow - 1).GetValueOrDefault(lsCol), "")
        End Function

        ''' <summary>
        ''' Only one row can be selected in this stub and lnOrder is ignored, so this gives
        ''' SelectedRow when it lies past lnStart and -1 otherwise; a second call from that row
        ''' always gives -1.
        ''' </summary>
        Public Function GetNextSelectedRow(Optional lnStart As Integer = 0, Optional lnOrder As BoOrderType = BoOrderType.ot_SelectionOrder) As Integer
            Return If(SelectedRow > lnStart, SelectedRow, -1)
        End Function

        ''' <summary>Moves the selected row one place and renumbers the given field in row order, an edit of the form's data.</summary>
        Public Sub MoveSelectedRow(lnType As BoMatrixSelectedRowMoveType, lsField As String)
            Dim lnTo = If(lnType = BoMatrixSelectedRowMoveType.mrmt_Up, SelectedRow - 1, SelectedRow + 1)
            If SelectedRow < 1 OrElse lnTo < 1 OrElse lnTo > Rows.Count Then Return
            Dim loRow = Rows(SelectedRow - 1)
            Rows.RemoveAt(SelectedRow - 1)
            Rows.Insert(lnTo - 1, loRow)
            SelectedRow = lnTo
            Dim loCol = Columns.FirstOrDefault(Function(c) c.Alias = lsField)
            For i = 0 To Rows.Count - 1
                If loCol IsNot Nothing Then Rows(i)(loCol.UniqueID) = CStr(i + 1)
            Next
            Host.Touched(Form, Me)
        End Sub
    End Class

End Namespace
