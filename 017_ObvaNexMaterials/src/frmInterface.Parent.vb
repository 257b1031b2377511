' Exposes the form's mMaterials field through a read-only Parent property.
Partial Friend Class frmInterface
    Inherits Library.frmIFORM

    Public ReadOnly Property Parent() As Materials_Class
        Get
            Return mMaterials
        End Get
    End Property

End Class
