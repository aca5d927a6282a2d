Namespace Core
    ''' <summary>The kind of form an edit state serves.</summary>
    Public Enum DBTableType
        ''' <summary>A list of the object's main-table rows.</summary>
        List
        ''' <summary>One record of an object (a form that holds locks).</summary>
        Detail
        ''' <summary>A row of another table of an object, below its parent's row.</summary>
        Child
        ''' <summary>The root of the state tree.</summary>
        Root
        ''' <summary>Alias of List.</summary>
        Regular = List
        ''' <summary>Alias of Detail.</summary>
        BusinessLogic = Detail
    End Enum

    ''' <summary>Languages of the user interface; the names are language codes with "_".</summary>
    Public Enum SupportedLanguage
        en_US
        de_DE
    End Enum
End Namespace
