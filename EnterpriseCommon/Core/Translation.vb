Namespace Core
    ''' <summary>Translates user-interface phrases into the current language.</summary>
    Public Interface ITranslator
        Property Language As SupportedLanguage

        ''' <summary>The text of one (normalized) phrase, or defText when it has no translation.</summary>
        Function Translate(ByVal objId As String, ByVal defText As String) As String

        ''' <summary>Fills the Text of every phrase of a dataset made by TranslatorHelper.</summary>
        Sub Translate(ByVal ds As DataSet)
    End Interface

    ''' <summary>The phrase dataset of batch translation: one table "Phrases" of (Phrase, Text).</summary>
    Public Class TranslatorHelper
        Private Const TableName As String = "Phrases"

        ''' <summary>A phrase as it is looked up: trimmed.</summary>
        Public Shared Function Normalize(ByVal text As String) As String
            If text Is Nothing Then Return Nothing
            Return text.Trim()
        End Function

        Public Shared Function CreateTranslationDataset() As DataSet
            Dim ds As New DataSet()
            Dim table As DataTable = ds.Tables.Add(TableName)
            Dim phrase As DataColumn = table.Columns.Add("Phrase", GetType(String))
            table.Columns.Add("Text", GetType(String))
            table.PrimaryKey = New DataColumn() {phrase}
            Return ds
        End Function

        ''' <summary>Adds the phrase once, with its own text until it is translated.</summary>
        Public Shared Sub AddPhrase(ByVal text As String, ByVal ds As DataSet)
            Dim phrase As String = Normalize(text)
            If phrase Is Nothing Then Return
            Dim table As DataTable = ds.Tables(TableName)
            If table.Rows.Find(phrase) Is Nothing Then table.Rows.Add(phrase, phrase)
        End Sub

        ''' <summary>The translated text of the phrase, or the text itself when it is not in the dataset.</summary>
        Public Shared Function Translate(ByVal text As String, ByVal ds As DataSet) As String
            Dim phrase As String = Normalize(text)
            If phrase Is Nothing Then Return text
            Dim row As DataRow = ds.Tables(TableName).Rows.Find(phrase)
            If row Is Nothing Then Return text
            Return CStr(row("Text"))
        End Function
    End Class
End Namespace
