''' <summary>
''' The clinic's database, MariaDB through MySqlConnector. A query or statement is a String or a
''' MySqlCommand with parameters. Between beginTransaction and bCommitTransaction or
''' bRollBackTransaction every statement runs on this object's one connection, in one transaction.
''' </summary>
Public Class clsDB

    Private Shared sConnection As String
    Private clsErrorLog As New DLL_Error_Log.clsErrorLog
    Private oConnection As New MySqlConnection(getConnectionString())
    Private oTransaction As MySqlTransaction
    Private dtResult As New DataTable

    ''' <summary>Holds a connection and runs nothing yet.</summary>
    Public Sub New()
    End Sub

    ''' <summary>Runs the query and keeps its rows. A failed query is logged and leaves no rows.</summary>
    Public Sub New(ByVal pSQL As Object)
        Try
            Dim oAdapter As New MySqlDataAdapter(getCommand(pSQL))
            oAdapter.Fill(dtResult)
        Catch ex As Exception
            clsErrorLog.errLog(ex)
        End Try
    End Sub

    ReadOnly Property DataTable() As DataTable
        Get
            DataTable = dtResult
        End Get
    End Property

    ReadOnly Property DataView() As DataView
        Get
            DataView = dtResult.DefaultView
        End Get
    End Property

    ''' <summary>
    ''' Runs a statement and returns True, or logs the error and returns False. With
    ''' pbRollBackOnError, a statement that fails inside a transaction rolls the whole transaction
    ''' back.
    ''' </summary>
    Public Function bExNonQuery(ByVal pSQL As Object, Optional ByVal pbRollBackOnError As Boolean = True, Optional ByVal piTimeout As Integer = 30, Optional ByVal psDatabase As String = "") As Boolean
        Try
            openConnection(psDatabase)
            Dim oCommand As MySqlCommand = getCommand(pSQL)
            oCommand.CommandTimeout = piTimeout
            oCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            If pbRollBackOnError AndAlso oTransaction IsNot Nothing Then bRollBackTransaction()
            Return False
        Finally
            If oTransaction Is Nothing Then oConnection.Close()
        End Try
    End Function

    Public Sub beginTransaction()
        openConnection("")
        oTransaction = oConnection.BeginTransaction()
    End Sub

    Public Function bCommitTransaction(Optional ByVal pbClose As Boolean = True) As Boolean
        Try
            oTransaction.Commit()
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        Finally
            oTransaction = Nothing
            If pbClose Then oConnection.Close()
        End Try
    End Function

    Public Function bRollBackTransaction() As Boolean
        Try
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            Return True
        Catch ex As Exception
            clsErrorLog.errLog(ex)
            Return False
        Finally
            oTransaction = Nothing
            oConnection.Close()
        End Try
    End Function

    ''' <summary>The named column of the query's first row, or "" when there is no row.</summary>
    Public Function sExReader(ByVal pSQL As Object, ByVal psColumn As String) As String
        Try
            openConnection("")
            Using oReader As MySqlDataReader = getCommand(pSQL).ExecuteReader()
                If oReader.Read() Then Return oReader(psColumn).ToString
            End Using
            Return ""
        Finally
            If oTransaction Is Nothing Then oConnection.Close()
        End Try
    End Function

    ''' <summary>
    ''' The value of a setting in the clinic's Config file: an XML DataSet whose setting table holds
    ''' name/value rows, read from Documents\.TCMA\Config, else from the Config beside the program.
    ''' </summary>
    Public Shared Function sConfigValue(ByVal psName As String) As String
        Dim sPath As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), ".TCMA", "Config")
        If Not IO.File.Exists(sPath) Then sPath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config")
        Dim dsConfig As New DataSet
        dsConfig.ReadXml(sPath)
        Dim rows() As DataRow = dsConfig.Tables("setting").Select("name = '" & psName & "'")
        Return If(rows.Length > 0, rows(0)("value").ToString.Trim, "")
    End Function

    Private Shared Function getConnectionString() As String
        If sConnection Is Nothing Then sConnection = sConfigValue("ConnectionString")
        Return sConnection
    End Function

    Private Sub openConnection(ByVal psDatabase As String)
        If oConnection.State <> ConnectionState.Open Then oConnection.Open()
        If psDatabase <> "" AndAlso oConnection.Database <> psDatabase Then oConnection.ChangeDatabase(psDatabase)
    End Sub

    Private Function getCommand(ByVal pSQL As Object) As MySqlCommand
        Dim oCommand As MySqlCommand = If(TypeOf pSQL Is MySqlCommand, pSQL, New MySqlCommand(pSQL))
        oCommand.Connection = oConnection
        oCommand.Transaction = oTransaction
        Return oCommand
    End Function

End Class
