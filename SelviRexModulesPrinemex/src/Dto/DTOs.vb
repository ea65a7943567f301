' Holds plain data carriers for index values and lifecycle period requests. SetLCPeriodDto carries
' the same four values that Prinemex.NewLifecycle_Period takes, and it can flatten them into a
' dictionary keyed by name.
Namespace Dto

    ''' <summary>
    ''' Prinemex Index DTO
    ''' </summary>
    Public Class PrinemexIndexDTO
        Public Value As String
        Public Type As WM_ATTR_VALUE_TYPE
    End Class

    ''' <summary>
    ''' List of prinemex index DTOs
    ''' </summary>
    Public Class PrinemexIndexList
        Inherits List(Of PrinemexIndexDTO)

    End Class

    Public Class SetLCPeriodDto
        Public wmfilepath As String
        Public dateFrom_value As DateTime
        Public date_period As Double
        Public date_unit As String
        ''' <summary>
        ''' Builds a new dictionary on every read. The keys are the field names spelled exactly as
        ''' declared, so consumers must look them up with that spelling.
        ''' </summary>
        Public ReadOnly Property ToDict() As Dictionary(Of String, Object)
            Get
                Dim dict As New Dictionary(Of String, Object) From {
                    {"wmfilepath", wmfilepath},
                    {"dateFrom_value", dateFrom_value},
                    {"date_period", date_period},
                    {"date_unit", date_unit}
                }
                Return dict
            End Get
        End Property
    End Class

End Namespace
