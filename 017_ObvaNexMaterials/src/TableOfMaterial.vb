''' <summary>
''' Lists the material tables and gives each one a display name in the current language through the
''' shared Translator. ToString(Index) maps a table member to its translated name, and the overload
''' without parameters builds an array by calling it for each position.
''' </summary>
Public Class TableOfMaterial

    ''' <summary>
    ''' All = -1 stands apart from the table members, which are numbered 0 to 6.
    ''' </summary>
    Public Enum Name
        All = -1
        Works = 0
        Articles = 1
        BuildingContract = 2
        TechnicalSpecifications = 3
        Contractors = 4
        Dimensions = 5
        VAT = 6
    End Enum

    ''' <summary>
    ''' Returns one string per Name member. Positions 0 to 7 are passed as indexes: 0 to 6 give
    ''' table names, and 7 falls to Case Else and gives an empty string.
    ''' </summary>
    Public Shared Function ToString() As String()
        Dim IndexName() As Integer
        Dim IndexOf As Integer

        'Enumerating indeces
        IndexName = System.Enum.GetValues(GetType(TableOfMaterial.Name))
        'Adding the table names to colElencoFuncts
        Dim colElencoFuncts As New List(Of String)
        For IndexOf = 0 To IndexName.Length - 1
            colElencoFuncts.Add(ToString(IndexOf))
        Next
        'Returning list of table names
        Return colElencoFuncts.ToArray
    End Function

    Public Shared Function ToString(ByVal Index As Name) As String
        Select Case Index
            Case Name.Works
                Return Translator.Translate(Library.Translation.Message.TbName_Works)
            Case Name.Articles
                Return Translator.Translate(Library.Translation.Message.TbName_Articles)
            Case Name.BuildingContract
                Return Translator.Translate(Library.Translation.Message.TbName_BuildingContract)
            Case Name.TechnicalSpecifications
                Return Translator.Translate(Library.Translation.Message.TbName_TechnicalSpecifications)
            Case Name.Contractors
                Return Translator.Translate(Library.Translation.Message.TbName_Contractors)
            Case Name.Dimensions
                Return Translator.Translate(Library.Translation.Message.TbName_Dimensions)
            Case Name.VAT
                Return Translator.Translate(Library.Translation.Message.TbName_VAT)
            ' All, and any value outside 0 to 6, has no table name and yields an empty string.
            Case Else
                Return ""
        End Select
    End Function
End Class
