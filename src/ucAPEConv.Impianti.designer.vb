Option Strict Off
Option Explicit On


Imports C1.WPF
Imports C1.WPF.FlexGrid
Imports System.Windows


Partial Public Class ucAPEConv
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' WithEvents lets Handles clauses in other parts of this partial class bind to these controls.
    ''' Assigning a new instance to one of these fields moves its handlers to that instance and
    ''' leaves the old control unhandled. Friend makes every field reachable from anywhere in the
    ''' assembly.
    ''' </summary>
    Friend WithEvents lblASol As System.Windows.Controls.Label
    Friend WithEvents lblYIE As System.Windows.Controls.Label
    Friend WithEvents PbAddH As System.Windows.Controls.Button
    Friend WithEvents PbDuplicaH As System.Windows.Controls.Button
    Friend WithEvents PbEliminaH As System.Windows.Controls.Button
    Friend WithEvents lblEPRenH As System.Windows.Controls.Label
    Friend WithEvents lblEPnRenH As System.Windows.Controls.Label
    Friend WithEvents PbAddC As System.Windows.Controls.Button
    Friend WithEvents PbDuplicaC As System.Windows.Controls.Button
    Friend WithEvents PbEliminaC As System.Windows.Controls.Button
    Friend WithEvents lblEPRenC As System.Windows.Controls.Label
    Friend WithEvents lblEPnRenC As System.Windows.Controls.Label
    Friend WithEvents PbAddW As System.Windows.Controls.Button
    Friend WithEvents PbDuplicaW As System.Windows.Controls.Button
    Friend WithEvents PbEliminaW As System.Windows.Controls.Button
    Friend WithEvents lblEpRenW As System.Windows.Controls.Label
    Friend WithEvents lblEPnRenW As System.Windows.Controls.Label
    Friend WithEvents txtAnnoInst6 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto6 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom6 As System.Windows.Controls.TextBox
    Friend WithEvents txtAnnoInst7 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto7 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom7 As System.Windows.Controls.TextBox
    Friend WithEvents txtAnnoInst8 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto8 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom8 As System.Windows.Controls.TextBox
    Friend WithEvents txtAnnoInst9 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto9 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom9 As System.Windows.Controls.TextBox
    Friend WithEvents lblEpRenVent As System.Windows.Controls.Label
    Friend WithEvents lblEPnRenVent As System.Windows.Controls.Label
    Friend WithEvents txtAnnoInst10 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto10 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom10 As System.Windows.Controls.TextBox
    Friend WithEvents lblEpRenIll As System.Windows.Controls.Label
    Friend WithEvents lblEPnRenIll As System.Windows.Controls.Label
    Friend WithEvents txtAnnoInst11 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto11 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom11 As System.Windows.Controls.TextBox
    Friend WithEvents txtAnnoInst12 As System.Windows.Controls.TextBox
    Friend WithEvents txtCatasto12 As System.Windows.Controls.TextBox
    Friend WithEvents txtPotNom12 As System.Windows.Controls.TextBox
End Class
