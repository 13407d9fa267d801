Imports System.Data.SqlClient
Imports boBase.boDIWork
Imports boUIExt
Imports boUIExt.UIShortcuts
Imports Dapper
Imports Interop


''' <summary>
''' Registers the dialog under form type B9031 and builds its layout from B9031.xml; no object code
''' is bound to it.
''' </summary>
<FormExt("", "加载Sbo对象", FormType:="B9031", FormDescription:="加载Sbo对象", ObjectCode:="", FormXmlFile:="B9031.xml", SubFolder:="")>
Public NotInheritable Class B9031
    Inherits FormExt


#Region "定义控件"
    Private ioUds_ChkFields As UserDataSource
    ''' <summary>
    ''' Holds the dialog's result flag, which is "N" from creation and becomes "Y" only after a
    ''' successful OK.
    ''' </summary>
    Private ioUds_Confirm As UserDataSource
    Private ioUds_ConnCode As UserDataSource
    Private ioUds_ConnName As UserDataSource
    Private ioUds_ConnType As UserDataSource
    Private ioUds_KeyFields As UserDataSource
    Private ioUds_MainTable As UserDataSource
    Private ioUds_ObjCode As UserDataSource
    Private ioUds_ObjName As UserDataSource
    Private ioUds_ObjType As UserDataSource

    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on the OK handler can bind to its press
    ''' event.
    ''' </summary>
    Private WithEvents ioBtn1_OK As Button
    Private WithEvents ioEdt5_MainTable As EditText
    Private WithEvents ioEdt6_KeyFields As EditText
    Private WithEvents ioEdt7_ChkFields As EditText
#End Region

    Private Sub InitializeComponent() Handles Me.On_Form_InitializeComponent


        ioUds_ChkFields = GetUserDataSource("ChkFields")
        ioUds_Confirm = GetUserDataSource("Confirm")
        ioUds_ConnCode = GetUserDataSource("ConnCode")
        ioUds_ConnName = GetUserDataSource("ConnName")
        ioUds_ConnType = GetUserDataSource("ConnType")
        ioUds_KeyFields = GetUserDataSource("KeyFields")
        ioUds_MainTable = GetUserDataSource("MainTable")
        ioUds_ObjCode = GetUserDataSource("ObjCode")
        ioUds_ObjName = GetUserDataSource("ObjName")
        ioUds_ObjType = GetUserDataSource("ObjType")


        ioBtn1_OK = GetItemSpecific("Btn1")
        ioEdt5_MainTable = GetItemSpecific("Edt5")
        ioEdt6_KeyFields = GetItemSpecific("Edt6")
        ioEdt7_ChkFields = GetItemSpecific("Edt7")

    End Sub

    ''' <summary>
    ''' Only the after-phase of creation does anything, so the before-phase call leaves the flag
    ''' untouched.
    ''' </summary>
    Private Sub B9031_On_Form_Create(BeforeAction As Boolean, CreationParam As FormCreationParams, ByRef BubbleEvent As Boolean) Handles Me.On_Form_Create
        If Not BeforeAction Then
            ' Confirm stays "N" unless OK passes both checks, so any other way of closing leaves
            ' it "N".
            ioUds_Confirm.ValueEx = "N"
        End If
    End Sub

    ''' <summary>
    ''' Work happens only in the after-phase, and a missing connection is reported before a missing
    ''' object.
    ''' </summary>
    Private Sub ioBtn1_OK_On_Pressed(FormUID As String, pVal As ItemEvent, ByRef BubbleEvent As Boolean) Handles ioBtn1_OK.On_Pressed
        If Not pVal.BeforeAction Then
            ' A thrown UIException stops before Close, so the dialog stays open and Confirm stays
            ' "N".
            If String.IsNullOrEmpty(ioUds_ConnCode.ValueEx) Then
                ' IsNullOrEmpty rejects a null or empty value, but a value made only of spaces
                ' passes.
                Throw New UIException("B9", "B9", "连接不能为空")
            End If
            If String.IsNullOrEmpty(ioUds_ObjCode.ValueEx) Then
                Throw New UIException("B9", "B9", "对象不能为空")
            End If

            ' This is the only place Confirm becomes "Y", and only once a connection and an object
            ' are both set.
            ioUds_Confirm.ValueEx = "Y"

            ' The flag is already "Y" by the time the form closes.
            MyForm.Close()
        End If
    End Sub

End Class
