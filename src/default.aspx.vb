Imports AddEmailLib

Public Class WebForm1
    Inherits System.Web.UI.Page

    Protected WithEvents textSmtpServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents textSmtpPort As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkSmtpSSL As System.Web.UI.WebControls.CheckBox
    Protected WithEvents textSmtpUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents textSmtpPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkSmtpSPA As System.Web.UI.WebControls.CheckBox
    Protected WithEvents textSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents validator1 As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents labelStatus As System.Web.UI.WebControls.Label
    Protected WithEvents buttonSend As System.Web.UI.WebControls.Button
    Protected WithEvents textFrom As System.Web.UI.WebControls.TextBox
    Protected WithEvents textTo As System.Web.UI.WebControls.TextBox
    Protected WithEvents textMessage As System.Web.UI.WebControls.TextBox

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    Private Sub buttonSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles buttonSend.Click
        ' Clear any error from an earlier attempt so only this send's outcome is shown.
        validator1.ErrorMessage = ""
        validator1.IsValid = True

        labelStatus.Text = ""

        Try
            Dim smtp As SmtpMailClass
            ' A new component is created on every click, so no settings carry over between sends.
            smtp = New SmtpMailClass()

            smtp.SmtpServer = textSmtpServer.Text
            ' Parse throws on empty or non-numeric text, or a value outside the Int32 range. The
            ' catch below reports it, and nothing is sent.
            smtp.SmtpPort = Int32.Parse(textSmtpPort.Text)
            ' SSL and SPA are only switched on when checked. Otherwise the new object's own
            ' setting stays.
            If (chkSmtpSSL.Checked) Then
                smtp.SmtpSSL = True
            End If
            smtp.SmtpUsername = textSmtpUsername.Text
            smtp.SmtpPassword = textSmtpPassword.Text
            If (chkSmtpSPA.Checked) Then
                smtp.SmtpSPA = True
            End If

            Dim dwError As Int32
            Dim bstrErrMsg As String

            dwError = smtp.SimpleSend( _
                textFrom.Text, _
                textTo.Text, _
                textSubject.Text, _
                textMessage.Text, _
                bstrErrMsg _
            )

            ' Zero is treated as success. Any other code is shown with the text left in
            ' bstrErrMsg, e.g. "Error 5. " followed by that text.
            If (0 = dwError) Then
                labelStatus.Text = "Sent successfully."
            Else
                labelStatus.Text = "Error " + dwError.ToString() + ". " + bstrErrMsg
            End If
        Catch ex As Exception
            ' Exceptions are reported through the validator, not the status label, which stays
            ' empty.
            validator1.ErrorMessage = ex.Message
            validator1.IsValid = False
        End Try

    End Sub

End Class
