Imports EnterpriseCommon.Core

Namespace Core
    ''' <summary>Texts of the Translations table for the current language; a phrase without a row keeps
    ''' its default text.</summary>
    Public Class Translator
        Implements ITranslator

        Public Property Language As SupportedLanguage = SupportedLanguage.en_US Implements ITranslator.Language

        Public Function Translate(ByVal objId As String, ByVal defText As String) As String Implements ITranslator.Translate
            Dim texts As DataTable = DB.DataAccessor.Query("SELECT ""Text"" FROM ""Translations"" WHERE ""Language"" = @p0 AND ""ObjID"" = @p1",
                                                           New Object() {Language.ToString(), objId})
            Return If(texts.Rows.Count = 0, defText, CStr(texts.Rows(0)(0)))
        End Function

        ''' <summary>Fills the Text of every phrase of the TranslatorHelper dataset in one query.</summary>
        Public Sub Translate(ByVal ds As DataSet) Implements ITranslator.Translate
            Dim phrases As DataTable = ds.Tables("Phrases")
            Dim ids As New List(Of String)
            For Each row As DataRow In phrases.Rows
                ids.Add(CStr(row("Phrase")))
            Next
            Dim texts As DataTable = DB.DataAccessor.Query("SELECT ""ObjID"", ""Text"" FROM ""Translations"" WHERE ""Language"" = @p0 AND ""ObjID"" = ANY(@p1)",
                                                           New Object() {Language.ToString(), ids.ToArray()})
            For Each t As DataRow In texts.Rows
                phrases.Rows.Find(t(0))("Text") = t(1)
            Next
        End Sub
    End Class
End Namespace
