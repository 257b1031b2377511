''' <summary>
''' The VAT rates of the Multidoc database (table [TVA], by [Id]); registers itself on the
''' DefinePlugin, where Works finds it.
''' </summary>
Public Class VATs
    Inherits Plugin_DB

    Public Sub New()
        mCodeFormat = ""
        mCodeDelimitation = "."
        mAutoResizeCodeFormat = False
        mNotHaveTitle = True
        mReadOnly = True
    End Sub

    Public Overrides Function Initializes(ByRef MyDefPlugin As IDefinePlugin) As Boolean
        mNameTable = "TVA"
        mNameColumnOfCode = "Id"
        mTypeQuerySQL = TypeQuerySQL.MSAccess
        mConvertNameColumns.Add("Id", "Code", mNameTable)
        If Not MyBase.Initializes(MyDefPlugin) Then Return False
        DirectCast(MyDefPlugin, DefinePlugin).Vats = Me
        Return True
    End Function
End Class
