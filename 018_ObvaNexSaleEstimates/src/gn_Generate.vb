' Provides the base for estimate document generators. Derived classes must supply Initialize,
' Generate and both GetParameters overloads. The base keeps the Simplified flag in the protected
' field mSimplified so subclasses can read it directly. Shared factory methods create an adapter
' or command for an OleDb, Odbc or SqlClient connection and return it as the common
' System.Data.Common base type. The connection's type picks the overload at compile time.
Option Strict On
Option Explicit On
Option Infer Off

Imports ObvaNex.Library

''' <summary>
''' Defines a base class for all ObvaNex plugin that want to create documents
''' with estimates [Devis].
''' </summary>
Public MustInherit Class gn_Generate : Implements IGenerate
    ''' <summary>
    ''' Backing field for Simplified. It is protected so derived generators can test it without
    ''' going through the property.
    ''' </summary>
    Protected mSimplified As Boolean = False

    Public MustOverride Function Initialize(ByRef Sale As Object) As Boolean Implements IGenerate.Initialize
    Public MustOverride Sub Generate() Implements IGenerate.Generate
    Public MustOverride Function GetParameters(ByVal Before As String) As String() Implements IGenerate.GetParameters
    Public MustOverride Sub GetParameters(ByRef Into As System.Windows.Forms.TreeNode) Implements IGenerate.GetParameters

    ''' <summary>
    ''' Overridable so each generator can report its own name. "Generate" is returned only when a
    ''' subclass does not override it.
    ''' </summary>
    Public Overridable ReadOnly Property Name() As String Implements IGenerate.Name
        Get
            Return "Generate"
        End Get
    End Property
    ''' <summary>
    ''' 设置或获取是否精简版
    ''' </summary>
    Public Property Simplified() As Boolean Implements IGenerate.Simplified
        Set(ByVal value As Boolean)
            mSimplified = value
        End Set
        Get
            Return mSimplified
        End Get
    End Property
    ''' <summary>
    ''' Only suppresses finalization. Derived classes that hold resources override this to release
    ''' them.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' 创建一个 System.Data.Common.DbDataAdapter 对象。
    ''' </summary>
    Public Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As System.Data.OleDb.OleDbConnection) As System.Data.Common.DbDataAdapter
        ' Returns the OleDb adapter typed as DbDataAdapter, so calling code can fill data without
        ' depending on the provider.
        Return New System.Data.OleDb.OleDbDataAdapter(Requete, Connexion)
    End Function
    ''' <summary>
    ''' 创建一个 System.Data.Common.DbCommand 对象
    ''' </summary>
    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As System.Data.OleDb.OleDbConnection) As System.Data.Common.DbCommand
        Return New System.Data.OleDb.OleDbCommand(Requete, Connexion)
    End Function
    ''' <summary>
    ''' 创建一个 System.Data.Common.DbDataAdapter 对象。
    ''' </summary>
    Public Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As System.Data.Odbc.OdbcConnection) As System.Data.Common.DbDataAdapter
        ' Same pattern for Odbc. The query text is passed through unchanged to the provider's
        ' constructor.
        Return New System.Data.Odbc.OdbcDataAdapter(Requete, Connexion)
    End Function
    ''' <summary>
    '''   创建一个 System.Data.Common.DbCommand 对象
    ''' </summary>
    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As System.Data.Odbc.OdbcConnection) As System.Data.Common.DbCommand
        Return New System.Data.Odbc.OdbcCommand(Requete, Connexion)
    End Function
    ''' <summary>
    '''  创建一个 System.Data.Common.DbDataAdapter 对象。
    ''' </summary>
    Public Shared Function GetAdapter(ByVal Requete As String, ByVal Connexion As System.Data.SqlClient.SqlConnection) As System.Data.Common.DbDataAdapter
        ' The SqlClient variant. All three GetAdapter overloads differ only in the connection type
        ' that selects them.
        Return New System.Data.SqlClient.SqlDataAdapter(Requete, Connexion)
    End Function
    ''' <summary>
    '''   创建一个 System.Data.Common.DbCommand 对象
    ''' </summary>
    Public Shared Function GetCommand(ByVal Requete As String, ByVal Connexion As System.Data.SqlClient.SqlConnection) As System.Data.Common.DbCommand
        Return New System.Data.SqlClient.SqlCommand(Requete, Connexion)
    End Function

End Class
