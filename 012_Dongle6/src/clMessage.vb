Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Environment

Friend Class clMessage
    Private Doc As New XmlDocument


    ''' <summary>
    ''' Ecrire un fichier Erreur.txt On met l'erreur pendant le développement de l'application 
    ''' apres avoir vérifier toutes erreurs, on met l'erreur en standard. fichier Erreur.xml en prenant la langue du pc
    ''' </summary>
    ''' <param name="Section"></param>
    ''' <param name="Descriptif"></param>
    ''' <param name="vErr"></param>
    ''' <param name="vResult"></param>
    ''' <remarks></remarks>
    Public Sub Erreur(ByVal Section As String, ByVal Descriptif As String, ByVal vErr As String, ByVal vResult As Integer)

        ' Logging must never raise. If the append fails, the entry is silently lost.
        On Error Resume Next

        ' Message.txt is concatenated with no separator added here.
        Dim FichierStr As String = Path() & "Message.txt"
        ' The answer code is written on its own line after the details.
        System.IO.File.AppendAllText(FichierStr, Now.ToString & " ----------------------------------------------------------- " & vbNewLine & Section & vbTab & Descriptif & vbNewLine & vErr & vbNewLine & vResult & vbNewLine & vbNewLine)

    End Sub

    ''' <summary>
    ''' Ecrire un fichier Erreur.txt On met l'erreur pendant le développement de l'application 
    ''' apres avoir vérifier toutes erreurs, on met l'erreur en standard. fichier Erreur.xml en prenant la langue du pc
    ''' </summary>
    ''' <param name="Section">Le nom de la procédure
    ''' Ex: Modem_Light/Sub Connexion()</param>
    ''' <param name="Descriptif">Le nom du traitement en cours
    ''' Ex: Open()</param>
    ''' <param name="Ex">Texte du message que la m'ethode Exception.ToString()</param>
    ''' <param name="vResult"></param>
    ''' <remarks></remarks>
    Public Sub Erreur(ByVal Section As String, ByVal Descriptif As String, ByVal Ex As Exception, ByVal vResult As Integer)

        On Error Resume Next

        Dim FichierStr As String = Path() & "Message.txt"
        System.IO.File.AppendAllText(FichierStr, Now.ToString & " ----------------------------------------------------------- " & vbNewLine & Section & vbTab & Descriptif & vbNewLine & ExceptionToString(Ex) & vbNewLine & vResult & vbNewLine & vbNewLine)

    End Sub

    ''' <summary>
    ''' Ecrire un message de type MsgBox
    ''' </summary>
    ''' <param name="Texte">Texte à afficher
    ''' Les caractère ""|0"" seront remplacés pas un saute de ligne</param>
    ''' <param name="vErr"></param> 
    ''' <param name="Section">Le nom de la procédure
    ''' Ex: Modem_Light/Sub Connexion()</param>
    ''' <param name="vType">Type du MsgBox
    ''' Default MsgBoxStyle.Critical</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Message(ByVal Texte As String, ByVal vErr As String, ByVal Section As String, Optional ByVal vType As MsgBoxStyle = MsgBoxStyle.Critical) As MsgBoxResult

        On Error Resume Next

        Dim v As MsgBoxResult
        ' The title uses only the major version, e.g. 3.2 gives "Dongle 3".
        v = MsgBox(Texte, vType, "Dongle " & My.Application.Info.Version.Major)

        ' Every box is logged once it closes, whatever its style, with the button the user chose.
        Erreur(Section, Texte, vErr, CInt(v))

        Return v

    End Function

    ''' <summary>
    ''' Ecrire un message de type MsgBox
    ''' </summary>
    ''' <param name="Texte">Texte à afficher
    ''' Les caractère ""|0"" seront remplacés pas un saute de ligne</param>
    ''' <param name="Ex">Texte du message que la méthode Exception.ToString()</param>
    ''' <param name="Section">Le nom de la procédure
    ''' Ex: Modem_Light/Sub Connexion()</param>
    ''' <param name="vType">Type du MsgBox
    ''' Default MsgBoxStyle.Critical</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Message(ByVal Texte As String, ByVal Ex As Exception, ByVal Section As String, Optional ByVal vType As MsgBoxStyle = MsgBoxStyle.Critical) As MsgBoxResult

        On Error Resume Next

        Dim v As MsgBoxResult
        v = MsgBox(Texte, vType, "Dongle " & My.Application.Info.Version.Major)

        Erreur(Section, Texte, Ex, CInt(v))

        Return v

    End Function

    ''' <summary>
    ''' Recupére le texte d'une varible dans un fichier XML
    ''' </summary>
    ''' <param name="Key">La variable XML</param>
    ''' <param name="Text">Le texte a remplacer dans la variable Key
    ''' ex: "1" ou ""Vous voulez arrêter?"
    '''     Si on veut mettre des guiillemets dans le texte Text, il faut doubler ces guillement
    '''     ""Etes-vous sûr de vouloir arrêter""</param>
    ''' <param name="DefaultValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Lang(ByVal Key As String, ByVal Text As String, ByVal DefaultValue As String) As String

        Try
            ' The first child whose name equals Key wins. With no document loaded, DocumentElement
            ' is Nothing and the Catch returns the default.
            For Each item As XmlNode In Doc.DocumentElement.ChildNodes
                If item.Name = Key Then
                    Dim retour As String = item.InnerText
                    ' "|0" is replaced before "|1", so a "|0" inside Text stays literal. Example:
                    ' "Stop|0|1?" with Text "now" gives "Stop", a newline, then "now?".
                    retour = Replace(retour, "|0", vbNewLine)
                    retour = Replace(retour, "|1", Text)
                    Return retour
                End If
            Next

            ' The default gets the same placeholder handling as a text found in the file.
            DefaultValue = Replace(DefaultValue, "|0", vbNewLine)
            DefaultValue = Replace(DefaultValue, "|1", Text)
            Return DefaultValue

        Catch ex As Exception
            DefaultValue = Replace(DefaultValue, "|0", vbNewLine)
            DefaultValue = Replace(DefaultValue, "|1", Text)
            Return DefaultValue
        End Try

    End Function

    Public Function AlphabetPhonetiqueInternational(ByVal Caractere As Char) As String

        Try
            For Each item As XmlNode In Doc.DocumentElement.ChildNodes
                If item.Name = "AlphbetPhonetiqueInternational" Then
                    For Each item2 As XmlNode In item.ChildNodes
                        ' The element name must equal the character itself, so only characters
                        ' valid as XML element names can match. A digit never does.
                        If item2.Name = Caractere.ToString Then
                            Dim retour As String = item2.InnerText
                            retour = Replace(retour, "|0", vbNewLine)
                            Return retour
                        End If
                    Next
                    ' Only the first group with this name is searched.
                    Exit For
                End If
            Next

            Return ""

        Catch ex As Exception
            ' Unlike Lang, a failure here is written to the log before returning "".
            Erreur("AlphbetPhonetiqueInternational", Caractere, ex, 0)
            Return ""
        End Try
    End Function

    Public Sub New()

        ' Tries the full culture folder first (e.g. "fr-FR\Message.xml"), then the language only
        ' ("fr\Message.xml"). There is no further fallback.
        Dim FichierStr As String = Path() & My.Application.Culture.Name.Trim & "\Message.xml"
        Dim Culture() As String

        If My.Computer.FileSystem.FileExists(FichierStr) = False Then
            Culture = Split(My.Application.Culture.Name, "-")
            Dim d As String = Culture(0).Trim
            FichierStr = Path() & Culture(0) & "\Message.xml"
        End If

        Try
            ' With no resolver, external DTDs or entities referenced by the file are not fetched.
            Doc.XmlResolver = Nothing
            ' If loading fails, Doc stays empty and every lookup falls back to its default or "".
            Doc.Load(FichierStr)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Walks the InnerException chain. The outer exception is labelled "Unhandled", each nested one
    ''' "Inner".
    ''' </summary>
    Private Function ExceptionToString(ByRef ex As System.Exception) As String

        If ex Is Nothing Then Return ""

        Try
            Dim sb As New StringBuilder(1024) ' 1K helps avoid more allocations later
            Dim baseText As String = "Unhandled "
            Dim tempEx As Exception = ex

            Do While tempEx IsNot Nothing
                sb.AppendFormat("{0}Exception: {1}", baseText, tempEx.GetType.FullName)
                ' Skipped when empty so no dangling ": " is written.
                If tempEx.Message.Length > 0 Then
                    sb.AppendFormat(": {0}", tempEx.Message)
                End If
                sb.Append(Environment.NewLine)
                sb.Append(tempEx.StackTrace)
                sb.Append(Environment.NewLine)
                baseText = "Inner "
                tempEx = tempEx.InnerException
            Loop

            Return sb.ToString()

        Catch e As Exception
            ' Any failure gives "", so the log entry is still written.
            Return ""
        End Try
    End Function

End Class
