Imports System.IO
''' <summary>
''' Connecteur pour les bases de données de Euclide©.
''' Euclide© est une marque déposé de Geo Network©.
''' </summary>
Partial Public Class DefinePlugin


    ''' <summary>
    ''' Nom de la base de données
    ''' </summary>
    ''' 
    Public Overloads ReadOnly Property Name() As String Implements ObvaNex.Library.IDefinePlugin.Name
        Get
            Return "Euclide"
        End Get
    End Property

    ''' <summary>
    ''' Description du connecteur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public ReadOnly Property Description() As String Implements ObvaNex.Library.IDefinePlugin.Description
        Get
            Return "Connecteur pour les bases de données de Euclide©." & vbCrLf & "Euclide© est une marque déposé de Geo Network©."
        End Get
    End Property

    ''' <summary>
    ''' Version du connecteur s'il est en mode ReadOnly.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Overloads ReadOnly Property Version() As System.Version Implements ObvaNex.Library.IDefinePlugin.Version
        Get
            ' The version comes from the assembly's own metadata, so it changes only when the
            ' assembly version attribute changes.
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version
        End Get
    End Property

    ''' <summary>
    ''' 1er Représente une compatibilitée avec le logiciel éxecutable, cela permet
    ''' de savoir si les Connecteurs sont compatibles avec cette version de ObvaNex (Command) 
    ''' 2ème verions, a chaque modification apporté, on incrément cette version, elle permet de
    ''' savoir si une mise à jour est disponible pour ObvaNex (logiciel).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property VersionLibrary() As Integer Implements ObvaNex.Library.IDefinePluginLibrary.VersionLibrary
        Get
            ' mVersionLibrary is a constant of the class. Raise it with each change, as the
            ' summary above describes.
            Return mVersionLibrary
        End Get
    End Property


    ''' <summary>
    ''' Logo du Plugin, utilisé pour afficher le logo d'un produit/fournisseur et le logiciel utilisateur
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Logo() As System.Drawing.Image Implements ObvaNex.Library.IDefinePluginLibrary.Logo
        Get
            ' The icon resource is decoded through a stream. Any failure in that path falls back
            ' to converting the icon directly with ToBitmap.
            Try
                Using Str As New MemoryStream
                    My.Resources.euclide.Save(Str)
                    Str.Position = 0
                    ' validateImageData is True, so malformed image data throws here and is caught
                    ' by the fallback rather than failing later.
                    Using Img As System.Drawing.Image = Bitmap.FromStream(Str, True, True)
                        Return New Bitmap(Img)
                    End Using
                End Using

            Catch ex As Exception
                Return My.Resources.euclide.ToBitmap
            End Try
        End Get
    End Property

    ''' <summary>
    '''  Si TRUE, le plugin peut générer un fichier CAD 3D 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property UseLibraryFormatIntoSaleEstimate() As Boolean Implements ObvaNex.Library.IDefinePluginLibrary.UseLibraryFormatIntoSaleEstimate
        Get
            Return True
        End Get
    End Property

End Class
