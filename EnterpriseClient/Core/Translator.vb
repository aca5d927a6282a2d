Imports EnterpriseCommon.Core
Imports Npgsql

Namespace Core
    ''' <summary>Texts of the Translations table for the current language; a phrase without a row keeps
    ''' its default text.</summary>
    Public Class Translator
        Implements ITranslator

        Public Property Language As SupportedLanguage = SupportedLanguage.en_US Implements ITranslator.Language

        Public Function Translate(ByVal objId As String, ByVal defText As String) As String Implements ITranslator.Translate
            Using conn As NpgsqlConnection = DB.DataAccessor.OpenConnection(), _
                  cmd As New NpgsqlCommand("SELECT ""Text"" FROM ""Translations"" WHERE ""Language"" = @lang AND ""ObjID"" = @id", conn)
                cmd.Parameters.AddWithValue("lang", Language.ToString())
                cmd.Parameters.AddWithValue("id", objId)
                Dim text As Object = cmd.ExecuteScalar()
                Return If(text Is Nothing, defText, CStr(text))
            End Using
        End Function

        ''' <summary>Fills the Text of every phrase of the TranslatorHelper dataset in one query.</summary>
        Public Sub Translate(ByVal ds As DataSet) Implements ITranslator.Translate
            Dim phrases As DataTable = ds.Tables("Phrases")
            Dim ids As New List(Of String)
            For Each row As DataRow In phrases.Rows
                ids.Add(CStr(row("Phrase")))
            Next
            Using conn As NpgsqlConnection = DB.DataAccessor.OpenConnection(), _
                  cmd As New NpgsqlCommand("SELECT ""ObjID"", ""Text"" FROM ""Translations"" WHERE ""Language"" = @lang AND ""ObjID"" = ANY(@ids)", conn)
                cmd.Parameters.AddWithValue("lang", Language.ToString())
                cmd.Parameters.AddWithValue("ids", ids.ToArray())
                Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        phrases.Rows.Find(reader.GetString(0))("Text") = reader.GetString(1)
                    Loop
                End Using
            End Using
        End Sub
    End Class
End Namespace
