Imports System.Windows.Forms

Partial Class FrmRadio
    Inherits Form

    Private cboModel As New ComboBox
    Private cboProtokol As New ComboBox
    Private cboPort As New ComboBox
    Private cboBaud As New ComboBox
    Private cboStop As New ComboBox
    Private cboPoll As New ComboBox
    Private txtCiv As New TextBox
    Private lblCiv As New Label
    Private lblHasil As New Label
    Private chkDtr As New CheckBox
    Private chkRts As New CheckBox
    Private chkIkut As New CheckBox
    Private chkQsy As New CheckBox
    Private btnTest As New Button

End Class
