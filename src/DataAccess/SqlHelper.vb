' Static helpers that run SQL Server commands and return a data reader, a filled DataSet, a scalar
' or an affected-row count. Each operation has six overloads. Four of them build a SqlCommand from
' text plus an array or a list of parameters, and run it on either a new connection made from a
' connection string or a connection the caller supplies. A fifth takes a ready command with a
' connection string. All five funnel into the last overload, which takes a connection and a
' command, opens the connection if it is not already open, binds the command, runs it, and uses
' leaveConnOpen to decide who closes the connection.
Imports System.Data.SqlClient

Namespace DataAccess
    ''' <summary>
    ''' Declared MustInherit and holding only Shared members, so it is used through the class name
    ''' and never instantiated.
    ''' </summary>
    Public MustInherit Class SqlHelper

        ''' <summary>
        ''' Opens a connection it creates itself. Because leaveConnOpen stays at False, that
        ''' connection closes only when the caller closes the returned reader, so the caller must
        ''' close the reader. CommandType keeps its Text default, so commandText runs as a SQL
        ''' batch.
        ''' </summary>
        Public Shared Function GetReader(ByVal connString As String, _
                                         ByVal commandText As String, _
                                         ByVal params() As SqlParameter) As SqlDataReader

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            ' params must not be Nothing, because For Each over Nothing throws; an empty array
            ' simply adds no parameters. Each SqlParameter is attached to this command, so the
            ' same parameter object cannot be added to another command while this one holds it.
            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetReader(conn, cmd)

        End Function

        Public Shared Function GetReader(ByVal connString As String, _
                                         ByVal commandText As String, _
                                         ByVal params As List(Of SqlParameter)) As SqlDataReader

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetReader(conn, cmd)

        End Function

        ''' <summary>
        ''' Runs on the caller's connection. With leaveConnOpen at its default of False, closing the
        ''' returned reader also closes that connection, even if it was open when passed in, so pass
        ''' True to keep using it.
        ''' </summary>
        Public Shared Function GetReader(ByRef connObj As SqlConnection, _
                                         ByVal commandText As String, _
                                         ByVal params() As SqlParameter, _
                                         Optional ByVal leaveConnOpen As Boolean = False) As SqlDataReader

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetReader(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function GetReader(ByRef connObj As SqlConnection, _
                                         ByVal commandText As String, _
                                         ByVal params As List(Of SqlParameter), _
                                         Optional ByVal leaveConnOpen As Boolean = False) As SqlDataReader

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetReader(connObj, cmd, leaveConnOpen)

        End Function

        ''' <summary>
        ''' Takes a command the caller has already built, with its own text, type and parameters;
        ''' only the connection is supplied here, and it closes together with the reader.
        ''' </summary>
        Public Shared Function GetReader(ByVal connString As String, _
                                         ByRef cmdObj As SqlCommand) As SqlDataReader

            Dim conn As New SqlConnection(connString)

            Return GetReader(conn, cmdObj)

        End Function

        Public Shared Function GetReader(ByRef connObj As SqlConnection, _
                                         ByRef cmdObj As SqlCommand, _
                                         Optional ByVal leaveConnOpen As Boolean = False) As SqlDataReader

            Dim Reader As SqlDataReader

            ' An already open connection is reused as it is; a closed one is opened here, so a bad
            ' connection string or an unreachable server throws before the command runs.
            If connObj.State <> ConnectionState.Open Then
                connObj.Open()
            End If

            ' Replaces any connection the command already had, so the command runs on connObj.
            cmdObj.Connection = connObj

            Try
                If leaveConnOpen = True Then
                    Reader = cmdObj.ExecuteReader()
                Else
                    ' CloseConnection makes closing the reader close connObj as well, and on
                    ' success this is the only way the connection gets closed, because the reader
                    ' is returned still open.
                    Reader = cmdObj.ExecuteReader(CommandBehavior.CloseConnection)
                End If

            Catch

                ' On failure there is no reader to close the connection, so it is closed here
                ' unless the caller asked to keep it open.
                If leaveConnOpen = False Then
                    connObj.Close()
                End If

                ' Rethrows the original exception with its stack trace intact.
                Throw

            End Try

            Return Reader

        End Function

        ''' <summary>
        ''' Fills a DataSet on a new connection, which is closed again before returning because
        ''' every row has already been read into memory.
        ''' </summary>
        Public Shared Function GetDataSet(ByVal connString As String, _
                                          ByVal commandText As String, _
                                          ByVal params() As SqlParameter) As DataSet

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetDataSet(conn, cmd)

        End Function

        Public Shared Function GetDataSet(ByVal connString As String, _
                                          ByVal commandText As String, _
                                          ByVal params As List(Of SqlParameter)) As DataSet

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetDataSet(conn, cmd)

        End Function

        ''' <summary>
        ''' Leaves the caller's connection open only if leaveConnOpen is True; an open connection
        ''' passed with the default False comes back closed.
        ''' </summary>
        Public Shared Function GetDataSet(ByRef connObj As SqlConnection, _
                                          ByVal commandText As String, _
                                          ByVal params() As SqlParameter, _
                                          Optional ByVal leaveConnOpen As Boolean = False) As DataSet

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetDataSet(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function GetDataSet(ByRef connObj As SqlConnection, _
                                          ByVal commandText As String, _
                                          ByVal params As List(Of SqlParameter), _
                                          Optional ByVal leaveConnOpen As Boolean = False) As DataSet

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return GetDataSet(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function GetDataSet(ByVal connString As String, _
                                          ByRef cmdObj As SqlCommand) As DataSet

            Dim conn As New SqlConnection(connString)

            Return GetDataSet(conn, cmdObj)

        End Function

        Public Shared Function GetDataSet(ByRef connObj As SqlConnection, _
                                          ByRef cmdObj As SqlCommand, _
                                          Optional ByVal leaveConnOpen As Boolean = False) As DataSet

            Dim ds As New DataSet
            Dim da As New SqlDataAdapter

            ' The connection is opened beforehand so Fill finds it open and leaves it open;
            ' closing is left to the Finally block below.
            If connObj.State <> ConnectionState.Open Then
                connObj.Open()
            End If

            cmdObj.Connection = connObj
            da.SelectCommand = cmdObj
            Try
                ' Adds one DataTable for each result set the command returns, so a batch of two
                ' SELECTs yields two tables, named Table and Table1.
                da.Fill(ds)
            Finally
                ' Runs whether or not Fill succeeds, so with the default False the connection is
                ' closed on both paths; with True it stays open for the caller.
                If leaveConnOpen = False Then
                    connObj.Close()
                End If
            End Try

            Return ds

        End Function

        ''' <summary>
        ''' Opens a new connection, runs the command and closes the connection again before
        ''' returning the single value.
        ''' </summary>
        Public Shared Function ExecuteScalar(ByVal connString As String, _
                                             ByVal commandText As String, _
                                             ByVal params() As SqlParameter) As Object

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteScalar(conn, cmd)

        End Function

        Public Shared Function ExecuteScalar(ByVal connString As String, _
                                             ByVal commandText As String, _
                                             ByVal params As List(Of SqlParameter)) As Object

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteScalar(conn, cmd)

        End Function

        Public Shared Function ExecuteScalar(ByRef connObj As SqlConnection, _
                                             ByVal commandText As String, _
                                             ByVal params() As SqlParameter, _
                                             Optional ByVal leaveConnOpen As Boolean = False) As Object

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteScalar(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function ExecuteScalar(ByRef connObj As SqlConnection, _
                                             ByVal commandText As String, _
                                             ByVal params As List(Of SqlParameter), _
                                             Optional ByVal leaveConnOpen As Boolean = False) As Object

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteScalar(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function ExecuteScalar(ByVal connString As String, _
                                             ByRef cmdObj As SqlCommand) As Object

            Dim conn As New SqlConnection(connString)

            Return ExecuteScalar(conn, cmdObj)

        End Function

        Public Shared Function ExecuteScalar(ByRef connObj As SqlConnection, _
                                             ByRef cmdObj As SqlCommand, _
                                             Optional ByVal leaveConnOpen As Boolean = False) As Object

            Dim ReturnValue As Object

            If connObj.State <> ConnectionState.Open Then
                connObj.Open()
            End If

            cmdObj.Connection = connObj
            Try
                ' Returns the first column of the first row. It gives Nothing when the command
                ' yields no rows and DBNull.Value when that cell is NULL, so callers must check
                ' for both before converting.
                ReturnValue = cmdObj.ExecuteScalar()
            Finally
                ' Closes the connection after success or failure unless leaveConnOpen is True; the
                ' value has already been read, so closing here does not affect it.
                If leaveConnOpen = False Then
                    connObj.Close()
                End If
            End Try

            Return ReturnValue

        End Function

        ''' <summary>
        ''' Runs statements that return no rows on a new connection, which is closed before
        ''' returning.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(ByVal connString As String, _
                                               ByVal commandText As String, _
                                               ByVal params() As SqlParameter) As Integer

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteNonQuery(conn, cmd)
        End Function

        Public Shared Function ExecuteNonQuery(ByVal connString As String, _
                                               ByVal commandText As String, _
                                               ByVal params As List(Of SqlParameter)) As Integer

            Dim conn As New SqlConnection(connString)
            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteNonQuery(conn, cmd)
        End Function

        ''' <summary>
        ''' The same leaveConnOpen rule applies: with the default False, the caller's connection is
        ''' closed after the statement runs, even when it fails.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(ByRef connObj As SqlConnection, _
                                               ByVal commandText As String, _
                                               ByVal params() As SqlParameter, _
                                               Optional ByVal leaveConnOpen As Boolean = False) As Integer

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteNonQuery(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function ExecuteNonQuery(ByRef connObj As SqlConnection, _
                                               ByVal commandText As String, _
                                               ByVal params As List(Of SqlParameter), _
                                               Optional ByVal leaveConnOpen As Boolean = False) As Integer

            Dim cmd As New SqlCommand()
            cmd.CommandText = commandText

            For Each p As SqlParameter In params
                cmd.Parameters.Add(p)
            Next

            Return ExecuteNonQuery(connObj, cmd, leaveConnOpen)

        End Function

        Public Shared Function ExecuteNonQuery(ByVal connString As String, _
                                               ByRef cmdObj As SqlCommand) As Object

            Dim conn As New SqlConnection(connString)

            Return ExecuteNonQuery(conn, cmdObj)

        End Function

        Public Shared Function ExecuteNonQuery(ByRef connObj As SqlConnection, _
                                               ByRef cmdObj As SqlCommand, _
                                               Optional ByVal leaveConnOpen As Boolean = False) As Integer

            Dim result As Integer

            If connObj.State <> ConnectionState.Open Then
                connObj.Open()
            End If

            cmdObj.Connection = connObj
            Try
                ' Gives the number of rows affected by INSERT, UPDATE and DELETE statements; for
                ' other statements, or under SET NOCOUNT ON, SQL Server reports -1.
                result = cmdObj.ExecuteNonQuery()
            Finally
                If leaveConnOpen = False Then
                    connObj.Close()
                End If
            End Try

            Return result

        End Function

    End Class
End Namespace
