' Maintains a sync template made of a header in @B9040 and ordered lines in @B9041, shown in the
' matrix. New headers and newly added matrix rows get U_Status Y. The Up and Down buttons reorder
' the selected line by LineId, and Down refuses to move past the last filled line.
Imports System.Runtime.CompilerServices
Imports Ti.utils
Imports boUIExt

<FormExt("Jamie Ford", "同步模板", FormType:="B9040", FormDescription:="同步模板", ObjectCode:="B9040", FormXmlFile:="B9040.xml", SubFolder:="")>
Public NotInheritable Class B9040 : Inherits FormExt

    Private ioDbds_B9040 As DBDataSource
    Private ioDbds_B9041 As DBDataSource
    Private ioUds_FolderDS As UserDataSource

    Private WithEvents ioMnSys_1292 As MenuItem
    Private WithEvents ioMnSys_1293 As MenuItem

    Private WithEvents ioBtn1_Up As Button
    Private WithEvents ioBtn2_Down As Button
    Private WithEvents ioCbx1_Status As ComboBox
    Private WithEvents ioEdt1_Code As EditText
    Private WithEvents ioEdt2_Name As EditText
    Private WithEvents ioMtx1_ObjectTemplates As Matrix

    Private Sub InitializeComponent() Handles MyBase.On_Form_InitializeComponent
        ioDbds_B9040 = GetDBDataSource("@B9040")
        ioDbds_B9041 = GetDBDataSource("@B9041")
        ioUds_FolderDS = GetUserDataSource("FolderDS")

        ioMnSys_1292 = MyForm.LinkSystemMenu("1292")
        ioMnSys_1293 = MyForm.LinkSystemMenu("1293")

        ioBtn1_Up = GetItemSpecific("Btn1")
        ioBtn2_Down = GetItemSpecific("Btn2")
        ioCbx1_Status = GetItemSpecific("Cbx1")
        ioEdt1_Code = GetItemSpecific("Edt1")
        ioEdt2_Name = GetItemSpecific("Edt2")
        ioMtx1_ObjectTemplates = GetItemSpecific("Mtx1")
    End Sub

    Private Sub B9040_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If Not BeforeAction Then

            ioMtx1_ObjectTemplates.CanAddRow = True
            ioMtx1_ObjectTemplates.CanDeleteRow = True
        End If
    End Sub

    Private Sub B9040_On_Form_ModeChange(BeforeAction As Boolean, Mode As BoFormMode, ByRef BubbleEvent As Boolean) Handles Me.On_Form_ModeChange
        If Not BeforeAction Then
            Select Case Mode
                Case BoFormMode.fm_ADD_MODE

                    ' Only add mode sets this default, so loaded records keep their stored status.
                    ioDbds_B9040.SetValue("U_Status", "Y")
            End Select
        End If
    End Sub

    Private Sub ioBtn1_Up_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn1_Up.On_Pressed
        If pVal.BeforeAction = False Then

            ioMtx1_ObjectTemplates.MoveSelectedRow(BoMatrixSelectedRowMoveType.mrmt_Up, "LineId")

        End If
    End Sub

    Private Sub ioBtn2_Down_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn2_Down.On_Pressed
        If pVal.BeforeAction = False Then

            Dim selectedRowIndex As Integer = ioMtx1_ObjectTemplates.GetNextSelectedRow(0, BoOrderType.ot_SelectionOrder)

            ' Cancels when nothing is selected, the last visible row is selected, or the next
            ' row's C1 is empty. Example: with 5 visible rows, selecting row 5 fails because 5 >
            ' 4.
            If selectedRowIndex < 1 OrElse _
                selectedRowIndex > ioMtx1_ObjectTemplates.VisualRowCount - 1 OrElse _
                String.IsNullOrEmpty(ioMtx1_ObjectTemplates.GetValue("C1", selectedRowIndex + 1)) Then
                BubbleEvent = False
                Exit Sub
            End If

            ioMtx1_ObjectTemplates.MoveSelectedRow(BoMatrixSelectedRowMoveType.mrmt_Down, "LineId")

        End If
    End Sub

    Private Sub ioMtx1_ObjectTemplates_On_RowAdd(BeforeAction As Boolean, FormUID As String, ItemUID As String, StartRow As Integer, RowCount As Integer, ByRef BubbleEvent As Boolean) Handles ioMtx1_ObjectTemplates.On_RowAdd
        If BeforeAction = False Then

            ' Flushes first so the new rows exist in @B9041. StartRow is 1-based, so StartRow 3
            ' with RowCount 2 sets offsets 2 and 3, and SetLineData writes them back to matrix
            ' rows 3 and 4.
            ioMtx1_ObjectTemplates.FlushToDataSource()

            For i As Integer = StartRow - 1 To StartRow + RowCount - 2

                ioDbds_B9041.Offset = i

                ioDbds_B9041.SetValue("U_Status", i, "Y")

                ioMtx1_ObjectTemplates.SetLineData(i + 1)

            Next
        End If
    End Sub
End Class
