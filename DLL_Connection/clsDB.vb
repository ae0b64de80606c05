Imports System.Configuration
Imports DLL_Error_Log
Imports MySqlConnector

''' <summary>A query's result, and statements run on one connection and, after beginTransaction, in its transaction.
''' The connection string is the host program's connectionStrings entry "tcma".</summary>
Public Class clsDB
    Implements IDisposable

    Private moConn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
    Private moTrans As MySqlTransaction
    Private EL As New clsErrorLog

    Public Property DataSet As New DataSet

    Public Property DataTable() As DataTable
        Get
            Return If(DataSet.Tables.Count > 0, DataSet.Tables(0), Nothing)
        End Get
        Set(ByVal value As DataTable)
            DataSet.Tables.Clear()
            DataSet.Tables.Add(value)
        End Set
    End Property

    Public ReadOnly Property DataView() As DataView
        Get
            Return DataTable.DefaultView
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(ByVal psSQL As String)
        Me.New(New MySqlCommand(psSQL))
    End Sub

    Public Sub New(ByVal pCmd As MySqlCommand)
        pCmd.Connection = moConn
        Using da As New MySqlDataAdapter(pCmd)
            da.Fill(DataSet)
        End Using
    End Sub

    ''' <summary>The value of column psCol in the first row, "" when there is none.</summary>
    Public Function sExReader(ByVal pCmd As MySqlCommand, ByVal psCol As String) As String
        Dim bOpened As Boolean = bOpen()
        Try
            pCmd.Connection = moConn
            pCmd.Transaction = moTrans
            Using dr As MySqlDataReader = pCmd.ExecuteReader()
                If dr.Read() Then Return dr(psCol).ToString()
                Return ""
            End Using
        Finally
            If bOpened Then moConn.Close()
        End Try
    End Function

    ''' <summary>Runs pCmd, in this object's transaction when pbTrans; piRows gets the rows affected.</summary>
    Public Function bExNonQuery(ByVal pCmd As MySqlCommand, ByVal pbTrans As Boolean, Optional ByRef piRows As Integer = 0, Optional ByVal psDB As String = "") As Boolean
        Dim bOpened As Boolean = False
        Try
            bOpened = bOpen()
            If psDB <> "" AndAlso moConn.Database <> psDB Then moConn.ChangeDatabase(psDB)
            pCmd.Connection = moConn
            If pbTrans Then pCmd.Transaction = moTrans
            piRows = pCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False
        Finally
            If bOpened Then moConn.Close()
        End Try
    End Function

    ''' <summary>When pbTrans, opens the connection and begins a transaction, rolling back one left open.</summary>
    Public Sub beginTransaction(ByVal pbTrans As Boolean)
        If Not pbTrans Then Return
        rollback()
        bOpen()
        moTrans = moConn.BeginTransaction()
    End Sub

    ''' <summary>Commits the open transaction; closes the connection when pbClose. True when committed.</summary>
    Public Function bCommitTransaction(ByVal pbClose As Boolean) As Boolean
        Try
            If moTrans IsNot Nothing Then moTrans.Commit()
            moTrans = Nothing
            If pbClose Then moConn.Close()
            Return True
        Catch ex As Exception : EL.errLog(ex) : Return False : End Try
    End Function

    ''' <summary>Rolls back what was not committed and closes the connection; the data stays.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        rollback()
        moConn.Close()
    End Sub

    Private Sub rollback()
        If moTrans Is Nothing Then Return
        moTrans.Rollback()
        moTrans = Nothing
    End Sub

    ''' <summary>Opens the connection when it is closed; True when it did.</summary>
    Private Function bOpen() As Boolean
        If moConn.State = ConnectionState.Open Then Return False
        moConn.Open()
        Return True
    End Function
End Class
