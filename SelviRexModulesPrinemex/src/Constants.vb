''' <summary>
''' Entity, edit mode, event, index type and search type values of the Prinemex API. The index types
''' follow the type constants of Prinemex: base type in the low twelve bits, 4096 marks a vector and
''' 8192 a fulltext index.
''' </summary>
Public Class Constants

    Public Enum WMENTITY
        ENTITY_DOCUMENT = 1
        ENTITY_FOLDER = 2
        ENTITY_INDEX = 3
        ENTITY_CHOICELIST = 4
        ENTITY_USER_WM = 5
        ENTITY_GROUP_WM = 6
        ENTITY_OBJTYPE = 10
    End Enum

    Public Enum WMOBJECTEDITMODE
        EDIT_NONE = 0
    End Enum

    Public Enum WMCOMEvent
        ALL = 1
    End Enum

    ''' <summary>
    ''' Base type of a 64-bit integer, beyond the types that Prinemex names.
    ''' </summary>
    Public Const INDEX_TYPE_INTEGER_64BIT As Integer = 11
    Public Const INDEX_TYPE_FULLTEXT As Integer = Prinemex.WMObjectVariableValueTypeFulltext + Prinemex.WMObjectVariableValueTypeString
    Public Const INDEX_TYPE_VECTOR_STRING As Integer = Prinemex.WMObjectVariableValueTypeVector + Prinemex.WMObjectVariableValueTypeString
    Public Const INDEX_TYPE_VECTOR_INTEGER As Integer = Prinemex.WMObjectVariableValueTypeVector + Prinemex.WMObjectVariableValueTypeInteger
    Public Const INDEX_TYPE_VECTOR_FLOAT As Integer = Prinemex.WMObjectVariableValueTypeVector + Prinemex.WMObjectVariableValueTypeFloat
    Public Const INDEX_TYPE_VECTOR_BOOLEAN As Integer = Prinemex.WMObjectVariableValueTypeVector + Prinemex.WMObjectVariableValueTypeBoolean
    Public Const INDEX_TYPE_VECTOR_DATE As Integer = Prinemex.WMObjectVariableValueTypeVector + Prinemex.WMObjectVariableValueTypeDate
    Public Const INDEX_TYPE_VECTOR_DATE_TIME As Integer = Prinemex.WMObjectVariableValueTypeVector + Prinemex.WMObjectVariableValueTypeTimeStamp
    Public Const INDEX_TYPE_VECTOR_INTEGER_64BIT As Integer = Prinemex.WMObjectVariableValueTypeVector + INDEX_TYPE_INTEGER_64BIT
    ''' <summary>
    ''' A vector of hash strings, kept with the fulltext flag.
    ''' </summary>
    Public Const INDEX_TYPE_HASH As Integer = INDEX_TYPE_VECTOR_STRING + Prinemex.WMObjectVariableValueTypeFulltext

    Public Const OBJECT_TYPE_DEFAULT As String = "Standard"
    Public Const HISTORY_NEW_FROM_VERSION As String = "HISTORY_New_From_Version"

    ''' <summary>
    ''' Target ProgIDs of a search profile, upper-cased as GetSearchDocuments compares them.
    ''' </summary>
    Public Const SEARCH_TYPE_QUICK_SEARCH As String = "WMOSRCH.WMQUICKSEARCH"
    Public Const SEARCH_TYPE_INDEX_SEARCH As String = "WMOSRCH.WMINDEXSEARCH"
    Public Const SEARCH_TYPE_OBJECTTYPE_SEARCH As String = "WMOSRCH.WMOBJECTTYPESEARCH"

End Class
