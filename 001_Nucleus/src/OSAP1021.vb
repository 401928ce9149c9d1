' Declares the designer-managed part of a Windows Forms form: Label and MaskedTextBox fields, plus
' a read-only reference to the shared NucleusApplication instance. The controls are WithEvents
' fields, so handlers elsewhere in the class can attach to them with Handles clauses, and
' assigning a new control to a field moves those handlers to it.
Imports telroZo.Nucleus
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class OSAP1021
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Labels only display text, so these _OSSZ fields carry output that the user cannot edit.
    ''' </summary>
    Friend WithEvents FECA304L_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA303L_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA302L_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA301L_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA305F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA304F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA303F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA302F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA408N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA407N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA406N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA405N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA404N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA403N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA402N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA401N_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA408F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA407F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA406F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA405F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA404F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA403F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA402F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents FECA401F_OSSZ As System.Windows.Forms.Label
    Friend WithEvents Label51 As System.Windows.Forms.Label
    Friend WithEvents Label52 As System.Windows.Forms.Label
    ''' <summary>
    ''' A MaskedTextBox checks each typed character against its Mask property, which limits what can
    ''' be entered here.
    ''' </summary>
    Friend WithEvents FECA225 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents FECA224 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label50 As System.Windows.Forms.Label
    Friend WithEvents Label49 As System.Windows.Forms.Label
    Friend WithEvents Label48 As System.Windows.Forms.Label
    Friend WithEvents FECA223 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents FECA222 As System.Windows.Forms.MaskedTextBox
    ''' <summary>
    ''' FECA235 is a Label, unlike the FECA-numbered MaskedTextBox fields around it, so it shows a
    ''' value rather than accepting one.
    ''' </summary>
    Friend WithEvents FECA235 As System.Windows.Forms.Label
    Friend WithEvents FECA238 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label53 As System.Windows.Forms.Label

    ''' <summary>
    ''' Set once when the form is constructed and ReadOnly afterwards, so the form keeps the
    ''' instance NucleusApplication.NucleusApp returned at that moment.
    ''' </summary>
    Private ReadOnly NucleusApp As NucleusApplication = NucleusApplication.NucleusApp
End Class
