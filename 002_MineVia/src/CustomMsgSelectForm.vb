Public Class CustomMsgSelectForm
    ''' <summary>
    ''' Main form through which every send and input-box write goes.
    ''' </summary>
    Dim f As Manager_Main_Form
    Public Sub New(ByVal f As Manager_Main_Form)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.f = f
        ' Mono's grid loses the rows that Load fills in behind its new-row line: rows are added
        ' with the navigator's Add new button instead.
        TblMessagesDataGridView.AllowUserToAddRows = False

    End Sub


    Private Sub TblMessagesBindingNavigatorSaveItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TblMessagesBindingNavigatorSaveItem.Click
        ' Validate and EndEdit commit the cell being edited; without them Update misses it.
        Me.Validate()
        Me.TblMessagesBindingSource.EndEdit()
        Me.TblMessagesTableAdapter.Update(Me.FBFBServerDataSet.tblMessages)
    End Sub

    Private Sub CustomMsgSelectForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.TblMessagesTableAdapter.Fill(Me.FBFBServerDataSet.tblMessages)

    End Sub

    ''' <summary>
    ''' A left click on a row's header sends the row by its Type, and any other button copies its
    ''' Text into the main form's input box.
    ''' </summary>
    Private Sub TblMessagesDataGridView_RowHeaderMouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles TblMessagesDataGridView.RowHeaderMouseClick
        Dim o As Object
        Dim cmdRes As Boolean, cmdCom As Object, cmdOp As Object
        Dim typeString As String
        Dim params As Object
        Dim iParamNo As Integer
        Dim dparam As String

        ' Cells follow the grid's column order: 0 Text, 1 Title, 2 Type, 3 params.
        o = TblMessagesDataGridView.Rows(e.RowIndex).Cells(0).Value
        If e.Button = Windows.Forms.MouseButtons.Left Then
            cmdRes = False
            If cmdRes = True Then
                f.InputTextBox.Text = CStr(o)
                Return
            End If


            With TblMessagesDataGridView
                cmdCom = .Rows(e.RowIndex).Cells(1).Value
                cmdOp = .Rows(e.RowIndex).Cells(2).Value
                params = .Rows(e.RowIndex).Cells(3).Value
            End With
            ' A null Type or params cell is taken as an empty one.
            If cmdOp Is DBNull.Value Then cmdOp = ""
            If params Is DBNull.Value Then params = ""

            Select Case cmdOp
                Case "Msg_Blue" ' blue screen
                    f.TxBlueScreenMsg("Operation.Message", "Operation.Message", CStr(o), "", True)
                Case "Msg_Custom"
                    ' Only "Welcome" and "See You" send anything; other params do nothing.
                    Select Case params
                        Case "Welcome"
                            f.Send_String("<Server_Message Type=""2"" Op=""Operation.WelcomeIntro"" />", True)
                            f.ButtonActionPrintOut("Welcome", Nothing)
                        Case "See You"
                            f.Send_String("<Server_Message Type=""2"" Op=""Operation.SeeYouBye"" />", True)
                            f.ButtonActionPrintOut("SeeYouBye", Nothing)
                    End Select
                Case "Msg_Confirm"
                    f.TxBlueScreenMsg("Operation.ConfirmMessage", "OperationConfirmMessage", CStr(o), "", True)

                Case "Q_Y/N"
                    f.TxBlueScreenMsg("Operation.Ask.YN", "AskYN", CStr(o), "", True)
                Case "Q_Combo"
                    typeString = ""
                    iParamNo = 1
                    ' params is a semicolon list; "Yes; No" becomes Op1="Yes" Op2="No" with a
                    ' trailing space.
                    For Each dparam In params.Split(";")
                        dparam = dparam.Trim
                        typeString &= "Op" & iParamNo & "=""" & dparam & """ "
                        iParamNo = iParamNo + 1
                    Next
                    f.TxBlueScreenMsg("Operation.Ask.Combo", "AskCombo", CStr(o), typeString, True)

                Case "Q_Text"
                    f.TxBlueScreenMsg("Operation.Ask.Text", "AskText", CStr(o), "", True)
                Case "Link_Up" ' Up door
                    f.HandleUpDownButton(CStr(o), "TT")
                Case "Link" ' link
                    f.HandleUpDownButton(CStr(o), CStr(params))
                Case "Cmd" ' command
                    ' For commands the Title cell is the command name.
                    f.HandleCmdButton(CStr(cmdCom), CStr(params))
                Case "UnAvMsg"
                    Utils.ShowMessageBoxAtPointer("שורה זו ניתן רק לערוך" & vbCrLf & "לשימוש הודעת העדרות")


                Case Else
                    ' A Type not listed, or none, is told to the operator.
                    Utils.ShowMessageBoxAtPointer(cmdOp & " not recognized.")
            End Select
        Else
            f.InputTextBox.Text = CStr(o)
            Return
        End If

    End Sub

    ' Mono's grid never raises RowHeaderMouseClick: there a click on a row header is handed on here.
    Private Sub TblMessagesDataGridView_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TblMessagesDataGridView.MouseClick
        Dim hit As DataGridView.HitTestInfo = TblMessagesDataGridView.HitTest(e.X, e.Y)
        If hit.Type = DataGridViewHitTestType.RowHeader AndAlso System.Type.GetType("Mono.Runtime") IsNot Nothing Then
            TblMessagesDataGridView_RowHeaderMouseClick(sender, New DataGridViewCellMouseEventArgs(-1, hit.RowIndex, e.X, e.Y, e))
        End If
    End Sub

End Class
