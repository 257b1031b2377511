Imports ObvaNex.Library
Imports System.ComponentModel
Imports ObvaNex.SaleEstimates
<System.Runtime.InteropServices.ComVisible(False)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmParameters
    Inherits ObvaNex.Library.frmIOkCancel

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so that handlers using a Handles clause can attach to these controls;
    ''' the technical codification group is a table layout holding a format box, a delimitation box,
    ''' their two labels and an auto-resize check box.
    ''' </summary>
    Friend WithEvents tlpTechCodification As TableLayoutPanel
    Friend WithEvents txtTechFormat As Library.TextFormat
    Friend WithEvents txtTechDelimitation As TextBox
    Friend WithEvents lblTechFormat As Label
    Friend WithEvents lblTechDelimitation As Label
    ''' <summary>
    ''' Declared Friend, so other code in the same assembly can read or set this check box directly.
    ''' </summary>
    Friend WithEvents chkTechAutoResize As CheckBox
    ''' <summary>
    ''' The quantities group repeats the same six-control pattern as the technical group above.
    ''' </summary>
    Friend WithEvents tlpQuantitiesCodification As TableLayoutPanel
    Friend WithEvents txtQuantitiesFormat As Library.TextFormat
    Friend WithEvents txtQuantitiesDelimitation As TextBox
    Friend WithEvents lblQuantitiesFormat As Label
    Friend WithEvents lblQuantitiesDelimitation As Label
    Friend WithEvents chkQuantitiesAutoResize As CheckBox
    ''' <summary>
    ''' The locations group follows the same pattern again.
    ''' </summary>
    Friend WithEvents tlpLocationsCodification As TableLayoutPanel
    Friend WithEvents txtLocationsFormat As Library.TextFormat
    Friend WithEvents txtLocationsDelimitation As TextBox
    Friend WithEvents lblLocationsFormat As Label
    Friend WithEvents lblLocationsDelimitation As Label
    Friend WithEvents chkLocationsAutoResize As CheckBox
    ''' <summary>
    ''' The user group is the last of the four identical codification groups.
    ''' </summary>
    Friend WithEvents tlpUserCodification As TableLayoutPanel
    Friend WithEvents txtUserFormat As Library.TextFormat
    Friend WithEvents txtUserDelimitation As TextBox
    Friend WithEvents lblUserFormat As Label
    Friend WithEvents lblUserDelimitation As Label
    Friend WithEvents chkUserAutoResize As CheckBox

    ''' <summary>
    ''' Dim at class level makes these fields Private. tFileName below has no ReadOnly, so unlike
    ''' mTemplateFileName it can change after construction.
    ''' </summary>
    Dim mPlugin As DefinePluginProject
    ''' <summary>
    ''' Holds the sale estimate; with no ReadOnly, it can be reassigned after construction.
    ''' </summary>
    Dim mSale As SaleEstimates.SaleEstimates_Class

End Class
