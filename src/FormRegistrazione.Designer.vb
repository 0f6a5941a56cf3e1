Partial Class FormRegistrazione
    Inherits Form

    Private ReadOnly txtNome As New TextBox()
    Private ReadOnly txtCognome As New TextBox()
    Private ReadOnly txtEmail As New TextBox()
    Private ReadOnly txtAzienda As New TextBox()
    Private ReadOnly txtCellulare As New TextBox()
    Private ReadOnly chkPrivacy As New CheckBox()
    Private ReadOnly chkGdpr As New CheckBox()
    Private ReadOnly chkMarketing As New CheckBox()
    Private ReadOnly btnRegistra As New Button()
    Private ReadOnly btnAnnulla As New Button()
    Private ReadOnly lblEsito As New Label()

End Class
