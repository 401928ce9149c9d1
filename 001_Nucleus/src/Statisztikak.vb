' Holds the designer-managed part of a Windows Forms form: the component container that is
' released on disposal, and the controls declared WithEvents so that event handlers elsewhere in
' the class can use Handles clauses on them.
Option Strict Off

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Statisztikak
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Components are released only on an explicit Dispose call, not from the finalizer
            ' path, and only when the container was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' This sits in Finally so the base form is still disposed even if releasing the
            ' components throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents SZ_HO As System.Windows.Forms.MaskedTextBox
    Friend WithEvents DT_KARTYAK3 As System.Windows.Forms.DateTimePicker
    Friend WithEvents RB_KARTYASZAM3 As System.Windows.Forms.RadioButton
    Friend WithEvents CB_OLIG As System.Windows.Forms.CheckBox
    Friend WithEvents RB_COVOLT As System.Windows.Forms.RadioButton
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ELLSZER_HOIG As System.Windows.Forms.MaskedTextBox

End Class
