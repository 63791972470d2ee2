' Stand-in for Helm's base assembly (SOLTAVIK.Base): the process's translator, set by the host program.
Imports SOLTAVIK.Language

Namespace SOLTAVIK.Base

    ''' <summary>Holds the translator the core's texts go through; a plain Translator until one is set.</summary>
    Public NotInheritable Class TranslationEngine

        Private Shared ReadOnly _instance As New TranslationEngine()
        Private _translator As Translator = New Translator()

        Private Sub New()
        End Sub

        Public Shared Function GetInstance() As TranslationEngine
            Return _instance
        End Function

        Public ReadOnly Property Translation() As Translator
            Get
                Return _translator
            End Get
        End Property

        Public Sub SetTranslator(ByVal TranslatorRef As Translator)
            If TranslatorRef IsNot Nothing Then _translator = TranslatorRef
        End Sub

    End Class

End Namespace
