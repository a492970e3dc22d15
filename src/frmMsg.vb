Option Compare Text

''' <summary>
''' Asks what to do with a duplicate voucher. OK comes back with UserChoice "Skip" or "Add";
''' ApplyToAllVch asks that the same answer be used for later duplicates.
''' </summary>
Public Class frmMsg
    Private m_UserChoice As String = "Skip"

    Public WriteOnly Property lblCaption As String
        Set(value As String)
            lblMessage.Text = value
        End Set
    End Property

    Public WriteOnly Property frmName As String
        Set(value As String)
            Me.Text = value
        End Set
    End Property

    Public ReadOnly Property ApplyToAllVch As Boolean
        Get
            Return chkApplyToAll.Checked
        End Get
    End Property

    Public ReadOnly Property UserChoice As String
        Get
            Return m_UserChoice
        End Get
    End Property

    Private Sub cmdSkip_Click(sender As Object, e As EventArgs) Handles cmdSkip.Click
        m_UserChoice = "Skip"
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub cmdAdd_Click(sender As Object, e As EventArgs) Handles cmdAdd.Click
        m_UserChoice = "Add"
        Me.DialogResult = DialogResult.OK
    End Sub
End Class
