''' <summary>
''' Conversions by index type. The base type is in the low twelve bits (WMObjectVariableValueTypeMask),
''' the flags above it; a vector index carries WMObjectVariableValueTypeVector.
''' </summary>
Public Class Helpers

    Public Shared Function IsVectorIndex(IndexType As Integer) As Boolean
        Return (IndexType And Prinemex.WMObjectVariableValueTypeVector) <> 0
    End Function

    ''' <summary>
    ''' Converts Value to the base type of IndexType. Example: type 2 and "5" give the Integer 5.
    ''' A value that does not fit the type throws.
    ''' </summary>
    Public Shared Function ConvertIndexValue(IndexType As Integer, Value As String) As Object
        Select Case IndexType And Prinemex.WMObjectVariableValueTypeMask
            Case Prinemex.WMObjectVariableValueTypeInteger
                Return CInt(Value)
            Case Prinemex.WMObjectVariableValueTypeFloat, Prinemex.WMObjectVariableValueTypeFixedPoint, Prinemex.WMObjectVariableValueTypeTime
                Return CDbl(Value)
            Case Prinemex.WMObjectVariableValueTypeBoolean
                Return CBool(Value)
            Case Prinemex.WMObjectVariableValueTypeDate, Prinemex.WMObjectVariableValueTypeTimeStamp
                Return CDate(Value)
            Case Prinemex.WMObjectVariableValueTypeCurrency
                Return CDec(Value)
            Case Constants.INDEX_TYPE_INTEGER_64BIT
                Return CLng(Value)
            Case Else
                Return Value
        End Select
    End Function

    ''' <summary>
    ''' Converts one element of a vector index: Value goes to the vector's element type.
    ''' </summary>
    Public Shared Function ConvertVectorType(IndexType As Integer, Value As String) As Object
        Return ConvertIndexValue(IndexType And Prinemex.WMObjectVariableValueTypeMask, Value)
    End Function

End Class
