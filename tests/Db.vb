Imports System.Configuration
Imports System.IO
Imports MySqlConnector

''' <summary>Test data on the tcma database of db/tcma.sql, which each test starts from.</summary>
Public Module Db
    Public Const Key As String = "test-key"

    Public Sub Exec(ByVal psSQL As String)
        Scalar(psSQL)
    End Sub

    Public Function Scalar(ByVal psSQL As String) As Object
        Using conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
            conn.Open()
            Return New MySqlCommand(psSQL, conn).ExecuteScalar()
        End Using
    End Function

    Public Sub Reset()
        Exec(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tcma.sql")))
    End Sub

    ''' <summary>The control on a Form, where a ListBox or ComboBox binds.</summary>
    Public Function OnForm(Of T As Control)(ByVal pCtl As T) As T
        Dim f As New Form
        f.Controls.Add(pCtl)
        Return pCtl
    End Function

    Public Function Texts(ByVal plsb As ListBox) As String()
        Return plsb.Items.Cast(Of Object).Select(Function(o) plsb.GetItemText(o)).ToArray()
    End Function
End Module

<CollectionDefinition("db")>
Public Class DbCollection
    Implements ICollectionFixture(Of DbFixture)
End Class

''' <summary>Leaves the database as db/tcma.sql makes it once the tests are done.</summary>
Public Class DbFixture
    Implements IDisposable
    Public Sub Dispose() Implements IDisposable.Dispose
        Reset()
    End Sub
End Class

Public MustInherit Class DbTest
    Sub New()
        Reset()
    End Sub
End Class
