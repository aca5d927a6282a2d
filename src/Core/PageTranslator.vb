' Translates UI text into the session language through an ITranslator obtained from DataAccessor.
' It works either one phrase at a time, through a cache shared by all requests, or in one batch
' for all the controls a page registered. Each entry point first follows PageBase.Language, so a
' session that switches language is picked up on its next call. The object is serializable for
' ViewState, but the database translator is not and is fetched again lazily.
Imports System.Web.UI
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util
Imports EnterpriseClient.Core.DB

Namespace Core
    <Serializable()> _
    Public Class PageTranslator
        <NonSerialized()> _
        Private m_Translator As ITranslator
        Private m_Language As SupportedLanguage = SupportedLanguage.en_US
        Private ds As DataSet = Nothing
        <NonSerialized()> _
        Private Shared s_Translations As New Dictionary(Of SupportedLanguage, Hashtable)

        Public ReadOnly Property Translator() As ITranslator
            Get
                ' Fetched on first use, and again after the object comes back from ViewState
                ' because the field is not serialized. A Nothing result ends in an exception.
                If m_Translator Is Nothing Then
                    m_Translator = DataAccessor.GetTranslator()
                End If
                If m_Translator Is Nothing Then
                    Throw New Exception("ITranslator interface can't be retrieved")
                End If
                Return m_Translator
            End Get
        End Property

        Public Property Language() As SupportedLanguage
            Get
                Return m_Language
            End Get
            Set(ByVal Value As SupportedLanguage)
                ' Any language change on any instance empties the shared cache for every language,
                ' not only the one being left.
                If m_Language <> Value Then
                    m_Language = Value
                    SyncLock s_Translations
                        s_Translations.Clear()
                    End SyncLock
                End If
            End Set
        End Property

        ''' <summary>
        ''' The cache is shared by all requests: the dictionary is used under its lock, and a table
        ''' is written under its own (a Hashtable takes readers beside one writer).
        ''' </summary>
        Private Shared Function GetTranslationTable(ByVal lang As SupportedLanguage) As Hashtable
            SyncLock s_Translations
                If s_Translations.ContainsKey(lang) Then
                    Return s_Translations(lang)
                Else
                    Dim table As New Hashtable
                    s_Translations(lang) = table
                    Return table
                End If
            End SyncLock
        End Function

        Public Function Translate(ByVal ObjID As String, ByVal DefText As String, ByVal DesignMode As Boolean) As String
            If Language <> PageBase.Language Then
                Language = PageBase.Language
            End If
            Translator.Language = Language
            ObjID = TranslatorHelper.Normalize(ObjID)

            Dim table As Hashtable = GetTranslationTable(m_Language)
            ' The cache key is the normalized ID only, so the first default text cached for an ID
            ' is what later calls get for it. In design mode the untranslated default is cached as
            ' well.
            If table.ContainsKey(ObjID) Then
                Return table(ObjID).ToString
            Else
                Dim text As String
                If DesignMode Then
                    text = DefText
                Else
                    text = Translator.Translate(ObjID, DefText)
                End If
                SyncLock table
                    table(ObjID) = text
                End SyncLock
                Return text
            End If
        End Function

        ''' <summary>
        ''' Uses the ID itself as the default text, outside design mode.
        ''' </summary>
        Public Function Translate(ByVal ObjID As String) As String
            Return Translate(ObjID, False)
        End Function

        Public Function Translate(ByVal ObjID As String, ByVal DesignMode As Boolean) As String
            Return Translate(ObjID, ObjID, DesignMode)
        End Function

        Public Sub Translate(ByVal parent As Control, ByVal Controls As Dictionary(Of String, ControlInfo))
            If Language <> PageBase.Language Then
                Language = PageBase.Language
            End If
            Translator.Language = Language

            ' All registered phrases go to the translator in a single dataset call that bypasses
            ' the shared cache. The results are then written into the controls.
            ds = TranslatorHelper.CreateTranslationDataset()
            For Each info As ControlInfo In Controls.Values
                TranslatorHelper.AddPhrase(info.TextToTransalte, ds)
            Next

            Translator.Translate(ds)
            TranslateControls(parent, ds, Controls)
        End Sub

        Private Sub TranslateControls(ByVal parent As Control, ByVal ds As DataSet, ByVal Controls As Dictionary(Of String, ControlInfo))
            For Each ctl As Control In parent.Controls
                ' Matching is by the short ID, not the unique ID, so controls with the same ID in
                ' different naming containers all receive that translation. The walk visits every
                ' control below the parent.
                If ctl.ID IsNot Nothing AndAlso Controls.ContainsKey(ctl.ID) Then
                    Dim info As ControlInfo = Controls(ctl.ID)
                    ReflectionHelper.SetProperty(ctl, info.PropertyToTranslate, TranslatorHelper.Translate(info.TextToTransalte, ds))
                End If
                TranslateControls(ctl, ds, Controls)
            Next
        End Sub
    End Class
End Namespace
