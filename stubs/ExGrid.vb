' Stand-in for the ActiveX tree grid EXGRIDLib: columns, tree items with handles, and check states that raise CellStateChanged.
Namespace EXGRIDLib

    Public Enum AlignmentEnum
        LeftAlignment
        CenterAlignment
    End Enum
    Public Enum FilterTypeEnum
        exAll
        exCheck
    End Enum
    Public Enum EditTypeEnum
        EditType
        CheckValueType
    End Enum

    Public Class Editor
        Public Property EditType As EditTypeEnum
    End Class

    Public Class Column
        Public Property Key As String = ""
        Public Property LevelKey As String
        Public Property Caption As String
        Public Property HTMLCaption As String
        Public Property AllowDragging As Boolean
        Public Property AllowSort As Boolean
        Public Property Alignment As AlignmentEnum
        Public Property HeaderAlignment As AlignmentEnum
        Public Property FilterType As FilterTypeEnum
        Public Property DisplayFilterButton As Boolean
        Public ReadOnly Property Editor As New Editor
        Public Property Index As Integer
    End Class

    Public Class Columns
        Friend ReadOnly List As New List(Of Column)
        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
        ''' <summary>A column by its index or its key.</summary>
        Public Function Item(loIndex As Object) As Column
            If TypeOf loIndex Is String Then Return List.First(Function(c) c.Key = CStr(loIndex))
            Return List(CInt(loIndex))
        End Function
        Public Function Add(loCaption As Object) As Column
            Dim loColumn As New Column With {.Caption = Convert.ToString(loCaption), .Index = List.Count}
            List.Add(loColumn)
            Return loColumn
        End Function
        Public Sub Remove(loIndex As Object)
            List.Remove(Item(loIndex))
            For i = 0 To List.Count - 1
                List(i).Index = i
            Next
        End Sub
    End Class

    Friend Class GridItem
        Friend Handle As Integer
        Friend Caption As String
        Friend ReadOnly Children As New List(Of GridItem)
        Friend ReadOnly States As New Dictionary(Of Column, Integer)
    End Class

    Public Class Items
        Private ReadOnly ioGrid As Grid
        Friend ReadOnly Roots As New List(Of GridItem)
        Friend ReadOnly ByHandle As New Dictionary(Of Integer, GridItem)
        Private inLastHandle As Integer

        Friend Sub New(loGrid As Grid)
            ioGrid = loGrid
        End Sub

        ''' <summary>Setting a state raises CellStateChanged when it changes, as a user's tick does.</summary>
        Public Property CellState(lnItem As Integer, loIndex As Object) As Integer
            Get
                Return ByHandle(lnItem).States.GetValueOrDefault(ioGrid.Columns.Item(loIndex))
            End Get
            Set(value As Integer)
                Dim loColumn = ioGrid.Columns.Item(loIndex)
                If CellState(lnItem, loIndex) = value Then Return
                ByHandle(lnItem).States(loColumn) = value
                ioGrid.OnCellStateChanged(lnItem, loColumn.Index)
            End Set
        End Property

        Public Function ItemChild(lnItem As Integer) As Integer
            Return If(ByHandle(lnItem).Children.FirstOrDefault()?.Handle, 0)
        End Function

        Public Function NextSiblingItem(lnItem As Integer) As Integer
            For Each loItem In ByHandle.Values.Prepend(New GridItem With {.Handle = 0})
                Dim loList = If(loItem.Handle = 0, Roots, loItem.Children)
                Dim lnIdx = loList.FindIndex(Function(i) i.Handle = lnItem)
                If lnIdx >= 0 Then Return If(lnIdx + 1 < loList.Count, loList(lnIdx + 1).Handle, 0)
            Next
            Return 0
        End Function

        Public Function AddItem(lnParent As Integer, lsCaption As String) As Integer
            inLastHandle += 1
            Dim loItem As New GridItem With {.Handle = inLastHandle, .Caption = lsCaption}
            If lnParent = 0 Then Roots.Add(loItem) Else ByHandle(lnParent).Children.Add(loItem)
            ByHandle(loItem.Handle) = loItem
            Return loItem.Handle
        End Function

        Public Sub Clear()
            Roots.Clear()
            ByHandle.Clear()
        End Sub
    End Class

    Public Class Grid
        Public Event CellStateChanged(Item As Integer, ColIndex As Integer)
        Public Event SelectionChanged()
        Public ReadOnly Property Columns As New Columns
        Public ReadOnly Property Items As Items

        Public Sub New()
            Items = New Items(Me)
        End Sub

        Friend Sub OnCellStateChanged(lnItem As Integer, lnColumn As Integer)
            RaiseEvent CellStateChanged(lnItem, lnColumn)
        End Sub

        Public Sub OnSelectionChanged()
            RaiseEvent SelectionChanged()
        End Sub

        ''' <summary>
        ''' Empty here, as are EndUpdate and Refresh, so nothing is batched or repainted; in the
        ''' ActiveX grid BeginUpdate and EndUpdate suspend and resume painting while items are
        ''' added.
        ''' </summary>
        Public Sub BeginUpdate()
        End Sub

        Public Sub EndUpdate()
        End Sub

        Public Sub Refresh()
        End Sub

        ''' <summary>Prints the columns, then the tree with each item's handle, caption and states.</summary>
        Public Sub Print(loPrint As Action(Of String))
            loPrint("    columns: " & String.Join(" | ", Columns.List.Select(Function(c) c.Index & " " & c.Key)))
            PrintItems(Items.Roots, "    ", loPrint)
        End Sub

        Private Sub PrintItems(loItems As List(Of GridItem), lsIndent As String, loPrint As Action(Of String))
            For Each loItem In loItems
                loPrint(String.Format("{0}{1} {2} [{3}]", lsIndent, loItem.Handle, loItem.Caption, String.Join(" ", Columns.List.Skip(1).Select(Function(c) loItem.States.GetValueOrDefault(c)))))
                PrintItems(loItem.Children, lsIndent & "  ", loPrint)
            Next
        End Sub
    End Class

End Namespace

Namespace System

    Public Class ExGridTreeItemData
        Public Property NodeKey As String
        Public Property FNodeKey As String
        Public Property Offset As Integer
        Public Property Name As String
        Public Property Caption As String
        Public Property Tag As Object
        Public Property Item As Integer
    End Class

    ''' <summary>A tree over an EXGRIDLib grid: nodes are cached by key with their parent's key, then loaded under a parent.</summary>
    Public Class ExGridTree
        Public Event SelectionChanged()
        Public Event CellStateChanged(Item As Integer, ColIndex As Integer)
        Public ReadOnly Property ExGrid As EXGRIDLib.Grid
        Public ReadOnly Property NodeKeyItemDataMapping As New Generic.Dictionary(Of String, ExGridTreeItemData)
        Public ReadOnly Property ItemNodeKeyMapping As New Generic.Dictionary(Of Integer, String)

        Public Sub New(loActiveX As boUIExt.ActiveX, lsNameCaption As String)
            ExGrid = loActiveX.Object
            ExGrid.Columns.Add(lsNameCaption).Key = "Name"
            AddHandler ExGrid.CellStateChanged, Sub(lnItem, lnColumn) RaiseEvent CellStateChanged(lnItem, lnColumn)
            AddHandler ExGrid.SelectionChanged, Sub() RaiseEvent SelectionChanged()
        End Sub

        Public Sub CacheItemData(lsNodeKey As String, lsFNodeKey As String, lnOffset As Integer, lsName As String, lsCaption As String, loTag As Object, lbExpanded As Boolean, lsRootKey As String)
            NodeKeyItemDataMapping(lsNodeKey) = New ExGridTreeItemData With {.NodeKey = lsNodeKey, .FNodeKey = If(String.IsNullOrEmpty(lsFNodeKey), lsRootKey, lsFNodeKey),
                .Offset = lnOffset, .Name = lsName, .Caption = lsCaption, .Tag = loTag}
        End Sub

        ''' <summary>Adds the cached children of a parent (the root when empty) and their own, calling back for each.</summary>
        Public Sub LoadTreeLeaf(lsFNodeKey As String, loCallback As Action(Of String, Integer), lsRootKey As String)
            Dim lsParent = If(String.IsNullOrEmpty(lsFNodeKey), lsRootKey, lsFNodeKey)
            Dim lnParent = If(lsParent = lsRootKey, 0, NodeKeyItemDataMapping(lsParent).Item)
            For Each loData In NodeKeyItemDataMapping.Values.Where(Function(d) d.FNodeKey = lsParent).ToList()
                loData.Item = ExGrid.Items.AddItem(lnParent, loData.Caption)
                ItemNodeKeyMapping(loData.Item) = loData.NodeKey
                loCallback(loData.NodeKey, loData.Item)
                LoadTreeLeaf(loData.NodeKey, loCallback, lsRootKey)
            Next
        End Sub

        Public Sub ResetTree()
            ExGrid.Items.Clear()
            NodeKeyItemDataMapping.Clear()
            ItemNodeKeyMapping.Clear()
        End Sub

        Public Sub ExpandAll(lnItem As Integer, lbExpand As Boolean)
        End Sub

        Public Sub SelectItem(lnIndex As Integer)
            ExGrid.OnSelectionChanged()
        End Sub

        Public Function GetOffset(lnItem As Integer) As Integer
            Return NodeKeyItemDataMapping(ItemNodeKeyMapping(lnItem)).Offset
        End Function
    End Class

End Namespace
