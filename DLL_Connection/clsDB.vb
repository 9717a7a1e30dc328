Option Explicit On

Imports DLL_Error_Log

''' <summary>
''' Runs queries and statements against the tcma database that the environment variable TCMA_DB
''' names as a connection string. A constructor with a query fills DataSet and throws when the
''' query fails.
''' </summary>
Public Class clsDB

    Private EL As New DLL_Error_Log.clsErrorLog
    Private mConnection As MySqlConnection
    Private mDataSet As New DataSet

    Public Sub New()
        mConnection = New MySqlConnection(Environment.GetEnvironmentVariable("TCMA_DB"))
    End Sub

    Public Sub New(ByVal psSQL As String)
        Me.New(New MySqlCommand(psSQL))
    End Sub

    Public Sub New(ByVal pCmd As MySqlCommand)
        Me.New()
        pCmd.Connection = mConnection
        Using daData As New MySqlDataAdapter(pCmd)
            daData.Fill(mDataSet)
        End Using
    End Sub

    Public ReadOnly Property DataSet As DataSet
        Get
            Return mDataSet
        End Get
    End Property

    Public ReadOnly Property DataTable As DataTable
        Get
            Return mDataSet.Tables(0)
        End Get
    End Property

    Public ReadOnly Property DataView As DataView
        Get
            Return DataTable.DefaultView
        End Get
    End Property

    Public ReadOnly Property Connection As MySqlConnection
        Get
            Return mConnection
        End Get
    End Property

    ''' <summary>
    ''' Runs one statement. A failure returns False and is logged when pbLog is set.
    ''' </summary>
    Public Function bExNonQuery(ByVal pCmd As MySqlCommand, ByVal pbLog As Boolean) As Boolean
        Try
            pCmd.Connection = mConnection
            mConnection.Open()
            pCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            If pbLog Then
                EL.errLog(ex)
            End If
            Return False
        Finally
            mConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs the query on pConnection into a new DataSet, so a view taken from the earlier result
    ''' keeps its table. A failure leaves the new DataSet empty and is logged when pbLog is set.
    ''' </summary>
    Public Sub setClsDB(ByVal pCmd As MySqlCommand, ByVal pConnection As MySqlConnection, ByVal pbLog As Boolean)
        mConnection = pConnection
        mDataSet = New DataSet
        Try
            pCmd.Connection = mConnection
            Using daData As New MySqlDataAdapter(pCmd)
                daData.Fill(mDataSet)
            End Using
        Catch ex As Exception
            If pbLog Then
                EL.errLog(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' psPrefix followed by the named key's current value in primary_key.
    ''' </summary>
    Public Function sGetPrimaryKey(ByVal psKeyName As String, ByVal psPrefix As String) As String
        Dim cmd As New MySqlCommand("SELECT key_value FROM primary_key WHERE key_name = @key_name")
        cmd.Parameters.AddWithValue("@key_name", psKeyName)
        Return psPrefix & CStr((New clsDB(cmd)).DataTable.Rows(0)("key_value"))
    End Function

    Public Function bIncreasePrimaryKey(ByVal psKeyName As String, ByVal psPrefix As String) As Boolean
        Dim cmd As New MySqlCommand("UPDATE primary_key SET key_value = key_value + 1 WHERE key_name = @key_name")
        cmd.Parameters.AddWithValue("@key_name", psKeyName)
        Return bExNonQuery(cmd, True)
    End Function

    ''' <summary>
    ''' True when psTable holds psValue in psColumn. The table and column are names, not values.
    ''' </summary>
    Public Function bHasPrimaryKey(ByVal psTable As String, ByVal psColumn As String, ByVal psValue As String) As Boolean
        Dim cmd As New MySqlCommand("SELECT COUNT(*) FROM `" & psTable & "` WHERE `" & psColumn & "` = @value")
        cmd.Parameters.AddWithValue("@value", psValue)
        Return CInt((New clsDB(cmd)).DataTable.Rows(0)(0)) > 0
    End Function
End Class
