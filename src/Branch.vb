''' <summary>
''' Values are stored unchecked, including Nothing.
''' </summary>
Public Class Branch
    Private _branch_id As Integer
    Private _branch_name As String
    ''' <summary>
    ''' The parameters share the fields' names. Me. selects the field; without it, each assignment
    ''' would write the parameter to itself.
    ''' </summary>
    Sub New(ByVal _branch_id As Integer, ByVal _branch_name As String)
        Me._branch_id = _branch_id
        Me._branch_name = _branch_name
    End Sub

    Public Property Branch_id() As Integer
        Get
            Return _branch_id
        End Get
        Set(ByVal value As Integer)
            _branch_id = value
        End Set
    End Property

    Public Property Branch_name() As String
        Get
            Return _branch_name
        End Get
        Set(ByVal value As String)
            _branch_name = value
        End Set
    End Property
End Class
