' Upgrades from version 40 to 41 in four stages: it sets column defaults, creates the
' UserParameters table, seeds its settings in Parameters, and adds client civility fields with a
' Civilities lookup. The defaults target the Hidden columns renamed by Conversion_36_37 and the
' name columns added by Conversion_39_40, so both of those steps must already have run.
' UserParameters.Initializes reads the four Parameters rows inserted here.
Option Strict On
Option Explicit On 
Option Infer Off


Imports System.ComponentModel
Imports ObvaNex.Library

Friend Class Conversion_40_41
    Inherits Conversion

    Public Overrides ReadOnly Property FromVersion As Integer
        Get
            Return 40
        End Get
    End Property


    Public Overrides ReadOnly Property ToVersion As Integer
        Get
            Return 41
        End Get
    End Property

    Protected Overrides Sub DoWork(sender As Object, e As DoWorkEventArgs)
        SetProgress(0)
        ' Every flag default is False and every name default is the empty string, which matches
        ' the "" that Conversion_39_40 wrote into existing rows. This whole block reports no
        ' progress until it ends at 10.
        ColumnSetDefault("Articles", "Hidden", False)
        ColumnSetDefault("Articles", "HiddenCode", False)
        ColumnSetDefault("Articles", "HiddenPrice", False)
        ColumnSetDefault("Articles", "HiddenQty", False)

        ColumnSetDefault("BuildingContract", "Hidden", False)
        ColumnSetDefault("BuildingContract", "HiddenCode", False)
        ColumnSetDefault("BuildingContract", "HiddenPrice", False)
        ColumnSetDefault("BuildingContract", "HiddenQty", False)

        ColumnSetDefault("Contractors", "Hidden", False)
        ColumnSetDefault("Contractors", "HiddenCode", False)

        ColumnSetDefault("Dimensions", "Hidden", False)


        ColumnSetDefault("EstimatedSpecifications", "Hidden", False)
        ColumnSetDefault("EstimatedSpecifications", "HiddenCode", False)
        ColumnSetDefault("EstimatedSpecifications", "HiddenPrice", False)
        ColumnSetDefault("EstimatedSpecifications", "HiddenQty", False)
        ColumnSetDefault("EstimatedSpecifications", "BuildingContract_Hidden", False)
        ColumnSetDefault("EstimatedSpecifications", "BuildingContract_HiddenCode", False)
        ColumnSetDefault("EstimatedSpecifications", "BuildingContract_HiddenPrice", False)
        ColumnSetDefault("EstimatedSpecifications", "BuildingContract_HiddenQty", False)

        ColumnSetDefault("Locations", "Hidden", False)

        ColumnSetDefault("Quantitative", "Hidden", False)
        ColumnSetDefault("Quantitative", "HiddenCode", False)

        ColumnSetDefault("TechnicalSpecifications", "Hidden", False)
        ColumnSetDefault("TechnicalSpecifications", "HiddenCode", False)

        ColumnSetDefault("Generalities", "Project_State_Name", "")
        ColumnSetDefault("Generalities", "Project_Country_Name", "")
        ColumnSetDefault("Generalities", "Client_State_Name", "")
        ColumnSetDefault("Generalities", "Client_Country_Name", "")

        ColumnSetDefault("Contractors", "State_Name", "")
        ColumnSetDefault("Contractors", "Country_Name", "")

        SetProgress(10)
        TableCreate("UserParameters", "Code", "text(255)", True)
        SetProgress(20)
        ' These columns leave two optional arguments unset and pass a last value of matching type:
        ' "" for the text columns and 0 for the int and real columns.
        ColumnCreate("UserParameters", "Value", "text", , , "")
        SetProgress(40)
        ColumnCreate("UserParameters", "TypeValue", "int", , , 0)
        SetProgress(60)
        ColumnCreate("UserParameters", "Minimum", "real", , , 0)
        SetProgress(75)
        ColumnCreate("UserParameters", "Maximum", "real", , , 0)
        SetProgress(80)
        ColumnCreate("UserParameters", "Format", "text(255)", , , "")
        SetProgress(85)
        ColumnCreate("UserParameters", "List", "text", , , "")

        SetProgress(90)
        ' These are the Ids that UserParameters.Initializes queries. The auto-resize flag starts
        ' as the text "True", which CBool reads as True, the delimiter starts as ".", and the
        ' format and layout start as empty strings.
        RowInsert("Parameters", {"Id", "Value"}, {"AutoResizeFormatCodeUserParameters", "True"})
        RowInsert("Parameters", {"Id", "Value"}, {"DelimitationCodeUserParameters", "."})
        RowInsert("Parameters", {"Id", "Value"}, {"FormatCodeUserParameters", ""})
        RowInsert("Parameters", {"Id", "Value"}, {"LayoutUserParameters", ""})

        SetProgress(95)
        ColumnCreate("Generalities", "Client_Civility", "text(10)", , , "")
        ColumnCreate("Generalities", "Client_Interlocutor", "text(255)", , , "")

        SetProgress(97)
        ' Civilities uses text(10), the same width as the Client_Civility column added just above,
        ' and is seeded with two entries.
        TableCreate("Civilities", "Name", "text(10)", True)
        RowInsert("Civilities", "Name", "Mr.")
        RowInsert("Civilities", "Name", "Mrs.")

        SetProgress(100)
    End Sub
End Class
