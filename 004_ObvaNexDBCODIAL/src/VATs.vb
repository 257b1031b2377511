' Exposes the FA4_TVA table as a read-only list keyed by CODE_TVA. Before the base initialisation
' runs, it maps the code and rate columns to the application names Code and Rate. Rows have no
' title.
Option Strict On
Public Class VATs : Inherits Library.Plugin_DB
	Public Sub New()
		MyBase.mCodeFormat = ""
		MyBase.mCodeDelimitation = "."
		MyBase.mAutoResizeCodeFormat = False
		MyBase.mNotHaveTitle = True
		MyBase.mReadOnly = True
	End Sub

#Region " Interface "
	Overrides Function Initializes(ByRef MyDefPlugin As Library.IDefinePlugin) As Boolean
		MyBase.mNameTable = "FA4_TVA"
		MyBase.mNameColumnOfCode = "CODE_TVA"
		MyBase.mTypeQuerySQL = Library.TypeQuerySQL.Reader
		
		
		MyBase.mConvertNameColumns.Add("CODE_TVA", "Code", MyBase.mNameTable)
		MyBase.mConvertNameColumns.Add("TAUX_TVA", "Rate", MyBase.mNameTable)
		
		Return MyBase.Initializes(MyDefPlugin)
	End Function
#End Region
	
End Class
