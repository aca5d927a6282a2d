Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util

Namespace Edit
    ''' <summary>A node of the session's tree of edit states: Root, then one state per open form.</summary>
    Public Interface IDataEditState
        ReadOnly Property Key As DBDataKey
        ReadOnly Property BusinessObject As BusinessObject
        ''' <summary>Unique in the session; resolved back by EditFacade.GetStateByIndex.</summary>
        ReadOnly Property Index As Integer
        Property Url As String
        ReadOnly Property Parent As IDataEditState
        ReadOnly Property Children As IDataEditState()
        ''' <summary>The state's row (a List's first row).</summary>
        ReadOnly Property RowView As DataRowView
        ''' <summary>The view of the state's table.</summary>
        ReadOnly Property DataView As DataView
        ''' <summary>A per-state bag of values; Nothing for an unset name.</summary>
        Default Property Item(ByVal name As String) As Object

        ''' <summary>The child with an equal key, made when there is none.</summary>
        Function GetChildState(ByVal key As DBDataKey) As IDataEditState
        Sub Save()
        Sub PartialAccept()
        Sub Accept()
        Sub Reject()
        Function PerformAction(ByVal name As String, ByVal keys() As FilterSet, ByVal additionalParams As FilterSet, ByRef outputParams As FilterSet, ByVal needFlush As Boolean) As IAction
        Function Lock(ByVal userName As String, ByVal tableName As String, ByVal bLock As Boolean) As Boolean
    End Interface

    ''' <summary>The result of PerformAction.</summary>
    Public Interface IAction
        ReadOnly Property NeedRebind As Boolean
    End Interface

    ''' <summary>The data of a state failed validation; TargetState is the state holding the bad row.</summary>
    Public Class StateValidationException
        Inherits Exception

        Public Sub New(ByVal targetState As IDataEditState, ByVal message As String)
            MyBase.New(message)
            Me.TargetState = targetState
        End Sub

        Public ReadOnly Property TargetState As IDataEditState
    End Class

    ''' <summary>The tree of edit states of the current ASP.NET session.</summary>
    Public Class EditFacade
        Private Const SessionKey As String = "EnterpriseClient.Edit.States"

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property Tree As StateTree
            Get
                Dim t As StateTree = CType(SessionWrapper.Item(SessionKey), StateTree)
                If t Is Nothing Then
                    t = New StateTree(Config.GetSetting("RootUrl", "~/Default.aspx"))
                    SessionWrapper.Item(SessionKey) = t
                End If
                Return t
            End Get
        End Property

        Public Shared ReadOnly Property Root As IDataEditState
            Get
                Return Tree.Root
            End Get
        End Property

        Public Shared Function IsRoot(ByVal state As IDataEditState) As Boolean
            Return state IsNot Nothing AndAlso state.Key.TableType = DBTableType.Root
        End Function

        ''' <summary>The state of the index in this session, or Nothing.</summary>
        Public Shared Function GetStateByIndex(ByVal index As Integer) As IDataEditState
            Dim state As DataEditState = Nothing
            Tree.States.TryGetValue(index, state)
            Return state
        End Function
    End Class

    ''' <summary>The states of one session by index.</summary>
    Friend Class StateTree
        Public ReadOnly States As New Dictionary(Of Integer, DataEditState)
        Public ReadOnly Root As DataEditState
        Private m_NextIndex As Integer

        Public Sub New(ByVal rootUrl As String)
            Root = New DataEditState(Me, Nothing, New DBDataKey("", "", DBTableType.Root, False, EditMode.None))
            Root.Url = rootUrl
        End Sub

        Public Function Register(ByVal state As DataEditState) As Integer
            Dim index As Integer = m_NextIndex
            m_NextIndex += 1
            States(index) = state
            Return index
        End Function
    End Class
End Namespace
