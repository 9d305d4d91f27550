' Carries a named query parameter. Binding.SelectSql adds each one by name and value and turns a
' Nothing value into DBNull. A DbType can be stored with it, and constructors without one leave it
' at the default DbType value. The one-argument form leaves the value Nothing.
Namespace Database
Public Structure DataSel
    Property VariableType As DbType
    Public _VariableName As String
    Public _ColValue As Object
#Region "Re_Get Set"
    Public Property VariableName() As String
        Get
            Return _VariableName
        End Get
        Set(ByVal value As String)
            _VariableName = value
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
    Public Sub New(ByVal ColName As String, ByVal ColValue As Object, ByVal VarType As DbType)
        _VariableName = ColName
        Me.VariableType = VarType
        _ColValue = ColValue
    End Sub
    Public Sub New(ByVal ColName As String)
        _VariableName = ColName
    End Sub
    Public Sub New(ByVal ColName As String, ByVal ColValue As Object)
        _VariableName = ColName
        _ColValue = ColValue
    End Sub
End Structure
End Namespace
