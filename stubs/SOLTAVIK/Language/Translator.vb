' Stand-in for Helm's language assembly (SOLTAVIK.Language). Helm's language files can't be had, so a
' text stands as its key (category:code), followed by its variables where it has any.
Namespace SOLTAVIK.Language

    ''' <summary>Turns a translation file, category and code into text.</summary>
    Public Class Translator

        ''' <summary>The text of the code in the category of the translation file (named by its GUID);
        ''' Variables are name=value pairs that fill it.</summary>
        Public Function Translate(ByVal TranslationFile As String, ByVal Category As String, ByVal Code As Integer, Optional ByVal Variables As String = "") As String
            Dim key As String = String.Concat(Category, ":", Code)
            If String.IsNullOrEmpty(Variables) Then Return key
            Return String.Concat(key, " (", Variables, ")")
        End Function

        ''' <summary>A text that names itself (a friendly name or description) stands as it is.</summary>
        Public Function Translate(ByVal Text As String) As String
            Return Text
        End Function

    End Class

End Namespace
