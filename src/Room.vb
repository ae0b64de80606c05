''' <summary>
''' Holds a room's id and name as strings, set once by the constructor and freely readable and
''' replaceable afterwards through unvalidated properties.
''' </summary>
Public Class Room
    Private _room_id As String
    Private _room_name As String
    Sub New(ByVal _room_id As String, ByVal _room_name As String)
        ' The parameters shadow the fields, so Me is required to assign the fields.
        Me._room_id = _room_id
        Me._room_name = _room_name
    End Sub

    Public Property Room_id() As String
        Get
            Return _room_id
        End Get
        Set(ByVal value As String)
            _room_id = value
        End Set
    End Property

    Public Property Room_name() As String
        Get
            Return _room_name
        End Get
        Set(ByVal value As String)
            _room_name = value
        End Set
    End Property
End Class
