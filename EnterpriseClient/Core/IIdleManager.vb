Namespace Core
    ''' <summary>Raises Idle when the host has finished writing values, so pending field logic runs.</summary>
    Public Interface IIdleManager
        Event Idle As EventHandler
    End Interface

    ''' <summary>Makes the idle manager of each business object (set by the host through DB.IdleManagerFactory).</summary>
    Public Interface IIdleManagerFactory
        Function CreateIdleManager() As IIdleManager
    End Interface
End Namespace
