' Binds a form to the @B9030 and @B9031 data sources, a user data source, four system menus and
' its items, then lets the matrix add and delete rows. Each newly added matrix row gets U_Status
' set to "Y" by writing it into @B9031 and copying it back to the matrix line.
Imports boBase.boDIWork
Imports boUIExt
Imports boUIExt.UIShortcuts
Imports Interop

<FormExt("Chris Sample", "同步对象", FormType:="B9030", FormDescription:="同步对象", ObjectCode:="B9030", FormXmlFile:="B9030.xml", SubFolder:="")>
Public NotInheritable Class B9030
    Inherits FormExt


    '定义控件
#Region "定义控件"
    Private ioDbds_B9030 As DBDataSource
    ''' <summary>
    ''' The row-add handler writes this source at the same positions as the matrix lines.
    ''' </summary>
    Private ioDbds_B9031 As DBDataSource
    Private ioUds_FolderDS As UserDataSource

    Private WithEvents ioMnSys_1281 As MenuItem
    Private WithEvents ioMnSys_1282 As MenuItem
    Private WithEvents ioMnSys_1292 As MenuItem
    Private WithEvents ioMnSys_1293 As MenuItem

    Private WithEvents io1_OK As Button
    Private WithEvents io2_Cancel As Button
    Private WithEvents ioEdt1_Code As EditText
    Private WithEvents ioEdt2_Name As EditText
    Private WithEvents ioFld1_ObjectTree As Folder
    Private WithEvents ioMtx1_Connections As Matrix
#End Region

    Private Sub InitializeComponent() Handles Me.On_Form_InitializeComponent
        ioDbds_B9030 = GetDBDataSource("@B9030")
        ioDbds_B9031 = GetDBDataSource("@B9031")

        ioUds_FolderDS = GetUserDataSource("FolderDS")

        ioMnSys_1281 = MyForm.LinkSystemMenu("1281")
        ioMnSys_1282 = MyForm.LinkSystemMenu("1282")
        ioMnSys_1292 = MyForm.LinkSystemMenu("1292")
        ioMnSys_1293 = MyForm.LinkSystemMenu("1293")

        io1_OK = GetItemSpecific("1")
        io2_Cancel = GetItemSpecific("2")
        ioEdt1_Code = GetItemSpecific("Edt1")
        ioEdt2_Name = GetItemSpecific("Edt2")
        ioFld1_ObjectTree = GetItemSpecific("Fld1")
        ioMtx1_Connections = GetItemSpecific("Mtx1")

    End Sub

    ''' <summary>
    ''' Only the after-action pass runs, once the form and its items exist.
    ''' </summary>
    Private Sub B9030_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If Not BeforeAction Then

            '设置Matrix可以增加删除行
            ioMtx1_Connections.CanAddRow = True
            ioMtx1_Connections.CanDeleteRow = True

        End If
    End Sub

    Private Sub ioMtx1_Connections_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx1_Connections.On_RowAdd
        If Not BeforeAction Then

            ' Flushing first puts the new rows and any pending edits into @B9031, so the offsets
            ' below point to real rows.
            ioMtx1_Connections.FlushToDataSource()

            For i = StartRow - 1 To StartRow + RowCount - 2
                ioDbds_B9031.Offset = i
                ioDbds_B9031.SetValue("U_Status", i, "Y")

                ' Copies the updated row back so the matrix shows "Y".
                ioMtx1_Connections.SetLineData(i + 1)
            Next

        End If
    End Sub

End Class
