' Drives the maintenance form for records in the @B9050 table. Initialization binds one table data
' source, three user data sources and the screen items to fields. The transaction-type combo
' chooses the visible pane, swaps the source and target captions, sets the card-type user data
' sources, and looks up source and target object codes in table B9051. SetItemEnabled makes the
' filter SQL box editable only when the custom-filter flag is "Y". It runs after form creation,
' after a record loads and after the checkbox is pressed.
Imports boUIExt

<FormExt("Sam Lee", "内部交易模版", FormType:="B9050", FormDescription:="内部交易模版", ObjectCode:="B9050", FormXmlFile:="B9050.xml", SubFolder:="")>
Public NotInheritable Class B9050
    Inherits FormExt
    Private ioDbds_B9050 As DBDataSource
    Private ioUds_FolderDS As UserDataSource
    ''' <summary>
    ''' Holds "C" or "S". HandleTransType sets it only for transaction types 10–29, so for types
    ''' 30–39 it keeps whatever an earlier selection left.
    ''' </summary>
    Private ioUds_SrcCardTyp As UserDataSource
    Private ioUds_TrgtCardTy As UserDataSource

#Region "Form Creation"
    Private WithEvents ioCbx2_TransType As ComboBox
    Private WithEvents ioCbx3_TrgtConnType As ComboBox
    Private WithEvents ioCbx4_SrcConnCode As ComboBox
    Private WithEvents ioCbx5_TrgtConnCode As ComboBox
    Private WithEvents ioChx1_CusFilter As CheckBox
    Private WithEvents ioEdt1_Code As EditText
    Private WithEvents ioEdt11_TrgtLocCode As EditText
    Private WithEvents ioEdt12_TrgtBinCode As EditText
    Private WithEvents ioEdt2_Name As EditText
    Private WithEvents ioEdt7_SrcCardCode As EditText
    Private WithEvents ioEdt8_TrgtCardCode As EditText
    Private WithEvents ioEdte1_FilterSQL As EditText
    Private WithEvents ioFld1_General As Folder
    Private WithEvents ioStt12_SrcCardCode As StaticText
    Private WithEvents ioStt13_TrgtCardCode As StaticText
    Private WithEvents ioStt19_TrgtLocCode As StaticText
    Private WithEvents ioStt20_TrgtBinCode As StaticText

    Public Sub New()

    End Sub

    Private Sub InitializeComponent() Handles MyBase.On_Form_InitializeComponent
        ioDbds_B9050 = GetDBDataSource("@B9050")
        ioUds_FolderDS = GetUserDataSource("FolderDS")
        ioUds_SrcCardTyp = GetUserDataSource("SrcCardTyp")
        ioUds_TrgtCardTy = GetUserDataSource("TrgtCardTy")

        ioCbx2_TransType = GetItemSpecific("Cbx2")
        ioCbx3_TrgtConnType = GetItemSpecific("Cbx3")
        ioCbx4_SrcConnCode = GetItemSpecific("Cbx4")
        ioCbx5_TrgtConnCode = GetItemSpecific("Cbx5")
        ioChx1_CusFilter = GetItemSpecific("Chx1")
        ioEdt1_Code = GetItemSpecific("Edt1")
        ioEdt11_TrgtLocCode = GetItemSpecific("Edt11")
        ioEdt12_TrgtBinCode = GetItemSpecific("Edt12")
        ioEdt2_Name = GetItemSpecific("Edt2")
        ioEdt7_SrcCardCode = GetItemSpecific("Edt7")
        ioEdt8_TrgtCardCode = GetItemSpecific("Edt8")
        ioEdte1_FilterSQL = GetItemSpecific("Edte1")
        ioFld1_General = GetItemSpecific("Fld1")
        ioStt12_SrcCardCode = GetItemSpecific("Stt12")
        ioStt13_TrgtCardCode = GetItemSpecific("Stt13")
        ioStt19_TrgtLocCode = GetItemSpecific("Stt19")
        ioStt20_TrgtBinCode = GetItemSpecific("Stt20")

    End Sub
#End Region

    Private Sub B9050_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_Create

        If Not BeforeAction Then
            SetItemEnabled()
        End If
    End Sub

#Region "On_Form_ModeChange"
    ''' <summary>
    ''' Add mode hides every type pane until a type is picked, and defaults status to "Y" and target
    ''' connection type to "1". It then reloads the target connection combo's values.
    ''' </summary>
    Private Sub B9050_On_Form_ModeChange(BeforeAction As Boolean, Mode As BoFormMode, ByRef BubbleEvent As Boolean) Handles MyBase.On_Form_ModeChange
        If Not BeforeAction Then
            Select Case Mode
                Case BoFormMode.fm_ADD_MODE
                    MyForm.PaneLevel = 0
                    ioDbds_B9050.SetValue("U_Status", "Y")
                    ioDbds_B9050.SetValue("U_TrgtConnType", "1")
                    ioCbx5_TrgtConnCode.ValidValues.Reload(True)
                Case BoFormMode.fm_FIND_MODE
                    MyForm.PaneLevel = 0
            End Select
        End If
    End Sub
#End Region

#Region "On_FormData_Load"
    ''' <summary>
    ''' A loaded record recomputes its pane, captions and object codes from the stored type. This
    ''' throws if B9051 has no usable row for that type.
    ''' </summary>
    Private Sub B9050_On_FormData_Load(pVal As BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles MyBase.On_FormData_Load
        If Not pVal.BeforeAction Then
            HandleTransType()
            SetItemEnabled()
        End If
    End Sub
#End Region

#Region "UI Events"
    Private Sub ioCbx2_TransType_On_ComboSelect(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioCbx2_TransType.On_ComboSelect
        If Not pVal.BeforeAction Then
            If pVal.ItemChanged Then
                ' The name is filled from the type description only when it is empty outside find
                ' mode, so a typed name survives. HandleTransType still runs in find mode.
                If MyForm.Mode <> BoFormMode.fm_FIND_MODE Then

                    If String.IsNullOrEmpty(ioDbds_B9050.GetValue("Name")) Then
                        ioDbds_B9050.SetValue("Name", ioCbx2_TransType.Selected.Description)
                    End If
                End If

                HandleTransType()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs after the press, so U_CusFilter already holds the new checkbox value.
    ''' </summary>
    Private Sub ioChx1_CusFilter_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioChx1_CusFilter.On_Pressed
        If Not pVal.BeforeAction Then
            SetItemEnabled()
        End If
    End Sub

#End Region

    Private Sub HandleTransType()
        Dim pane As Integer
        ' A missing or non-numeric value leaves pane at 0. For example, "21" gives pane 21, which
        ' falls in 20–29: the source becomes the supplier side with types "S" and "C".
        Integer.TryParse(ioCbx2_TransType.Selected.Value, pane)
        MyForm.PaneLevel = pane

        If pane >= 10 AndAlso pane <= 19 Then
            ioStt12_SrcCardCode.Caption = "销售客户"
            ioStt13_TrgtCardCode.Caption = "采购供应商"
            ioUds_SrcCardTyp.ValueEx = "C"
            ioUds_TrgtCardTy.ValueEx = "S"

            ioStt19_TrgtLocCode.Caption = "采购仓库"
            ioStt20_TrgtBinCode.Caption = "采购库位"

        ElseIf pane >= 20 AndAlso pane <= 29 Then
            ioStt12_SrcCardCode.Caption = "采购供应商"
            ioStt13_TrgtCardCode.Caption = "销售客户"
            ioUds_SrcCardTyp.ValueEx = "S"
            ioUds_TrgtCardTy.ValueEx = "C"

            ioStt19_TrgtLocCode.Caption = "销售仓库"
            ioStt20_TrgtBinCode.Caption = "销售库位"
        ElseIf pane >= 30 AndAlso pane <= 39 Then
            ioStt19_TrgtLocCode.Caption = "目标仓库"
            ioStt20_TrgtBinCode.Caption = "目标库位"
        End If

        ''from,to
        Dim memo, srcObjCode, trgtObjCode As String
        Dim rcDag As CoreDAG = MyForm.Solution.CoreObjects.GetItem(BoCoreObjectType.cot_TableDefinitions, "B9051") _
            .GetDAG(BoArrayOffset.ao_EndWith1)

        srcObjCode = String.Empty
        trgtObjCode = String.Empty
        ' No early exit. A later matching row with a valid memo overrides an earlier one, and a
        ' malformed one does not clear it.
        For i As Integer = 0 To rcDag.RowCount - 1
            If rcDag.GetValue("U_Value", i) = pane.ToString() Then
                ' The memo must hold exactly two comma-separated parts, e.g. "X,Y" gives source
                ' "X" and target "Y". Any other shape leaves srcObjCode and trgtObjCode empty.
                memo = rcDag.GetValue("U_Memo", i)
                If Not String.IsNullOrEmpty(memo) Then
                    Dim memoParts = memo.Split(","c)
                    If memoParts.Count = 2 Then
                        srcObjCode = memoParts(0)
                        trgtObjCode = memoParts(1)
                    End If
                End If
            End If
        Next

        ' The throw comes after the pane and captions have already changed, but before the object
        ' codes are written, so the stored codes keep their previous values.
        If String.IsNullOrEmpty(srcObjCode) Then
            Throw New UIException("无法获取源对象代码")
        End If
        If String.IsNullOrEmpty(trgtObjCode) Then
            Throw New UIException("无法获取目标对象代码")
        End If

        ioDbds_B9050.SetValue("U_SrcObjCode", srcObjCode)
        ioDbds_B9050.SetValue("U_TrgtObjCode", trgtObjCode)
    End Sub

    Private Sub SetItemEnabled()
        ' Any value other than exactly "Y", including empty, makes the filter SQL box read-only.
        If ioDbds_B9050.GetValue("U_CusFilter") = "Y" Then
            ioEdte1_FilterSQL.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_True)
        Else
            ioEdte1_FilterSQL.Item.SetAutoManagedAttribute(BoAutoManagedAttr.ama_Editable, -1, BoModeVisualBehavior.mvb_False)
        End If
    End Sub
End Class
