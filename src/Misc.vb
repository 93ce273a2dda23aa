Imports System.IO
Imports System.Xml

Module Misc

    ''' <summary>
    ''' The folder for new documents that the user settings file holds: the text of its
    ''' TemplateFldr element. "" when the file or the element is missing.
    ''' </summary>
    Public Function TemplateFldr(ByVal UserSettingsFile As String) As String
        If Not File.Exists(UserSettingsFile) Then Return ""
        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(UserSettingsFile)
        Dim Node As XmlNode = xmlDoc.SelectSingleNode("//TemplateFldr")
        If Node Is Nothing Then Return ""
        Return Node.InnerText
    End Function

    ''' <summary>
    ''' The pattern an ECON is matched against: E3, six digits, then a letter.
    ''' </summary>
    Public Function RE_ECON(ByVal xp As String) As String
        Return "^E3[0-9]{6}[A-Z]$"
    End Function

End Module
