' Stand-in for the maker's UI framework boUIExt: forms, items, data sources, data tables, CFLs and solutions, driven by StandIn.Host.
Imports System.Xml.Linq
Imports StandIn

Namespace boUIExt

    Public Enum BoFormMode
        fm_FIND_MODE = 0
        fm_OK_MODE = 1
        fm_UPDATE_MODE = 2
        fm_ADD_MODE = 3
    End Enum
    Public Enum BoObjectType
        oBusinessPartners = 2
        oItems = 4
        oInvoices = 13
        oOrders = 17
    End Enum
    Public Enum BoAutoManagedAttr
        ama_Visible
        ama_Editable
    End Enum
    Public Enum BoModeVisualBehavior
        mvb_False
        mvb_True
    End Enum
    Public Enum BoCellClickType
        ct_Regular
    End Enum
    Public Enum BoMessageTime
        bmt_Short
    End Enum
    Public Enum BoStatusBarMessageType
        smt_None
        smt_Warning
        smt_Error
        smt_Success
    End Enum
    Public Enum BoMatrixSelect
        ms_None
        ms_Single
    End Enum
    Public Enum BoMatrixSelectedRowMoveType
        mrmt_Up
        mrmt_Down
    End Enum
    Public Enum BoOrderType
        ot_SelectionOrder
    End Enum
    Public Enum BoCoreObjectType
        ct_FunctionItem
        cot_TableDefinitions
    End Enum
    Public Enum BoArrayOffset
        go_Current
        ao_EndWith1
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class FormExtAttribute
        Inherits Attribute
        Public Property FormType As String
        Public Property FormDescription As String
        Public Property ObjectCode As String
        Public Property FormXmlFile As String
        Public Property SubFolder As String
        Public Sub New(lsAuthor As String, lsDescription As String)
        End Sub
    End Class

    Public Class UIException
        Inherits Exception
        Public Sub New(lsMessage As String)
            MyBase.New(lsMessage)
        End Sub
        Public Sub New(lsModule As String, lsForm As String, lsMessage As String)
            MyBase.New(lsMessage)
        End Sub
    End Class

    Public Class FormCreationParams
    End Class

    Public Class BusinessObjectInfo
        Public Property BeforeAction As Boolean
    End Class

    Public Class ItemEvent
        Public Property ItemUID As String
        Public Property ColUID As String
        Public Property Row As Integer
        Public Property BeforeAction As Boolean
        Public Property ItemChanged As Boolean
    End Class

    Public Class ChooseFromListEvent
        Inherits ItemEvent
        Public Property ChooseFromList As ChooseFromList
        Public Property SelectedObjects As DataTable
        Public Property SelectedForm As Object
        Public Property FirstAffectRow As Integer
        Public Property AffectsRowCount As Integer
        Friend ioListed As DataTable
        ''' <summary>Hands the list's rows to the client instead of its object's records.</summary>
        Public Sub SetSelectedObjects(loTable As DataTable, lbShow As Boolean)
            ioListed = loTable
        End Sub
    End Class

    Public Class ParamRelation
        Public Property Value As String
    End Class

    Public Class ChooseFromList
        Public Property UniqueID As String
        Public Property Code As String
        Public Property ParamRelations As New List(Of ParamRelation)
        Public Sub ReturnTableStructure(loTable As DataTable)
            loTable.Rows.Clear()
        End Sub
    End Class

    Public Class MenuItem
        Public Property UID As String
    End Class

    Public Class UserDataSource
        Public Property UID As String
        Public Property ValueEx As String = ""
    End Class

    Public Class DBDataSource
        Public ReadOnly Property TableName As String
        Friend ReadOnly Fields As New List(Of String)
        Friend ReadOnly Records As New List(Of Dictionary(Of String, String))
        Public Property Offset As Integer

        Friend Sub New(lsTable As String, loFields As IEnumerable(Of String))
            TableName = lsTable
            Fields.AddRange(loFields)
        End Sub

        Public ReadOnly Property Size As Integer
            Get
                Return Records.Count
            End Get
        End Property

        Public Function GetValue(lsField As String, Optional lnOffset As Integer = -1) As String
            If lnOffset < 0 Then lnOffset = Offset
            If Not Fields.Contains(lsField) Then Throw New ArgumentException("Invalid field " & lsField)
            If lnOffset >= Records.Count Then Return ""
            Return If(Records(lnOffset).GetValueOrDefault(lsField), "")
        End Function

        Public Sub SetValue(lsField As String, loValue As Object)
            SetValue(lsField, Offset, loValue)
        End Sub

        Public Sub SetValue(lsField As String, lnOffset As Integer, loValue As Object)
            If Not Fields.Contains(lsField) Then Throw New ArgumentException("Invalid field " & lsField)
            Records(lnOffset)(lsField) = Convert.ToString(loValue)
        End Sub

        Public Sub Clear()
            Records.Clear()
            Offset = 0
        End Sub

        ''' <summary>Inserts an empty record and moves the offset onto it.</summary>
        Public Sub InsertRecord(lnIndex As Integer, Optional lbAfter As Boolean = False)
            Records.Insert(lnIndex, New Dictionary(Of String, String))
            Offset = lnIndex
        End Sub
    End Class

    Public Class DataRows
        Private ReadOnly ioTable As DataTable
        Public Property Offset As Integer
        Friend Sub New(loTable As DataTable)
            ioTable = loTable
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return ioTable.Data.Count
            End Get
        End Property
        ''' <summary>Appends rows and moves the offset onto the last of them.</summary>
        Public Sub Add(Optional lnCount As Integer = 1, Optional lbDefault As Boolean = False)
            For i = 1 To lnCount
                ioTable.Data.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            Next
            Offset = Count - 1
        End Sub
        Public Sub Clear()
            ioTable.Data.Clear()
            Offset = 0
        End Sub
    End Class

    Public Class DataTable
        Public Property UniqueID As String
        Friend ReadOnly Columns As New List(Of String)
        Friend ReadOnly Data As New List(Of Dictionary(Of String, Object))
        Public ReadOnly Property Rows As DataRows

        Public Sub New(lsUid As String)
            UniqueID = lsUid
            Rows = New DataRows(Me)
        End Sub

        ''' <summary>Runs the SQL on the company database; the result replaces columns and rows.</summary>
        Public Sub ExecuteQuery(lsSql As String)
            Dim loResult = Host.RunSql(Settings.CompanyDB, lsSql)
            Clear()
            Columns.AddRange(loResult.Columns)
            For Each loRow In loResult.Rows
                Rows.Add(1)
                For c = 0 To Columns.Count - 1
                    Data(Rows.Offset)(Columns(c)) = If(IsDBNull(loRow(c)), "", loRow(c))
                Next
            Next
            Rows.Offset = 0
        End Sub

        Private Function ColumnName(loCol As Object) As String
            If TypeOf loCol Is Integer Then Return Columns(CInt(loCol))
            Dim lsCol = Columns.FirstOrDefault(Function(c) c.Equals(CStr(loCol), StringComparison.OrdinalIgnoreCase))
            If lsCol Is Nothing Then Throw New ArgumentException("Invalid column " & CStr(loCol))
            Return lsCol
        End Function

        ''' <summary>A row that does not exist reads as empty.</summary>
        Public Function GetValue(loCol As Object, Optional lnRow As Integer = -1) As Object
            Dim lsCol = ColumnName(loCol)
            If lnRow < 0 Then lnRow = Rows.Offset
            If lnRow >= Data.Count Then Return ""
            Return If(Data(lnRow).GetValueOrDefault(lsCol), "")
        End Function

        Public Function GetValueStr(loCol As Object, lnRow As Integer) As String
            Return Convert.ToString(GetValue(loCol, lnRow))
        End Function

        Public Sub SetValue(loCol As Object, loValue As Object)
            SetValue(loCol, Rows.Offset, loValue)
        End Sub

        Public Sub SetValue(loCol As Object, lnRow As Integer, loValue As Object)
            Data(lnRow)(ColumnName(loCol)) = loValue
        End Sub

        Public Sub Clear()
            Columns.Clear()
            Rows.Clear()
        End Sub

        Public Sub CopyFrom(loSource As DataTable)
            Clear()
            Columns.AddRange(loSource.Columns)
            For Each loRow In loSource.Data
                Data.Add(New Dictionary(Of String, Object)(loRow, StringComparer.OrdinalIgnoreCase))
            Next
        End Sub
    End Class

    Public Class CoreDAG
        Friend ReadOnly ioRows As New List(Of XElement)
        Public ReadOnly Property RowCount As Integer
            Get
                Return ioRows.Count
            End Get
        End Property
        Public Function GetValue(lsField As String, lnRow As Integer) As String
            Return If(ioRows(lnRow).Attribute(lsField)?.Value, "")
        End Function
    End Class

    Public Class CoreObject
        Friend ReadOnly ioXml As XElement
        Friend Sub New(loXml As XElement)
            ioXml = loXml
        End Sub
        Public Function GetValue(lnOffset As BoArrayOffset, lsField As String, lnIndex As Integer) As String
            Return If(ioXml.Attribute(lsField)?.Value, "")
        End Function
        Public Function GetDAG(lnOffset As BoArrayOffset) As CoreDAG
            Dim loDag As New CoreDAG
            loDag.ioRows.AddRange(ioXml.Elements("Row"))
            Return loDag
        End Function
    End Class

    Public Class CoreObjects
        Private ReadOnly ioXml As XElement
        Friend Sub New(loXml As XElement)
            ioXml = loXml
        End Sub
        Private Shared Function ElementName(lnType As BoCoreObjectType) As String
            Return If(lnType = BoCoreObjectType.ct_FunctionItem, "FunctionItem", "TableDefinition")
        End Function
        Public Function GetItems(lnType As BoCoreObjectType) As CoreObject()
            Return ioXml.Elements(ElementName(lnType)).Select(Function(x) New CoreObject(x)).ToArray()
        End Function
        Public Function GetItem(lnType As BoCoreObjectType, lsCode As String) As CoreObject
            Return GetItems(lnType).FirstOrDefault(Function(o) o.GetValue(BoArrayOffset.go_Current, "Code", 0) = lsCode)
        End Function
    End Class

    Public Class Solution
        Public ReadOnly Property CoreObjects As CoreObjects
        Friend Sub New(loXml As XElement)
            CoreObjects = New CoreObjects(loXml)
        End Sub
    End Class

    Public Class Solutions
        Inherits List(Of Solution)
        Public Shared ReadOnly Property Current As New Solutions
    End Class

End Namespace
