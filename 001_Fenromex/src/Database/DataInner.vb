' Pairs a column name with a value for the insert and update calls. The public fields are the
' storage behind the properties, and the one-argument constructor leaves the value Nothing.
Namespace Database
Public Structure DataInner
    Public _ColName As String
    Public _ColValue As Object
#Region "Re_Get Set"
    Public Property ColName() As String
        Get
            Return _ColName
        End Get
        Set(ByVal value As String)
            _ColName = value
        End Set
    End Property
    Public Property ColValue() As Object
        Get
            Return _ColValue
        End Get
        Set(ByVal value As Object)
            _ColValue = value
        End Set
    End Property
#End Region
    Public Sub New(ByVal ColName As String)
        _ColName = ColName
    End Sub
    Public Sub New(ByVal ColName As String, ByVal ColValue As Object)
        _ColName = ColName
        _ColValue = ColValue
    End Sub
End Structure
End Namespace
