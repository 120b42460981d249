''' <summary>
''' Pairs a Boolean status with result text; setters store values unchecked.
''' </summary>
Public Class ResultsData
    Public Property Status() As Boolean
        Get
            Return _Status
        End Get
        Set(value As Boolean)
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Private _Status As Boolean

    Public Property ResultText() As String
        Get
            Return _ResultText
        End Get
        Set(value As String)
            _ResultText = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing until assigned, so readers must allow null.
    ''' </summary>
    Private _ResultText As String
End Class
