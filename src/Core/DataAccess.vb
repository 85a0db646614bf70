Imports System.Configuration
Imports Mono.Data.Sqlite

Namespace Cylaza.Mediware.CAS.Core

    ' Runs one SQL statement against the database named in Web.config; values bind to @p0, @p1, ... in order.
    Public Class DataAccess
        ''' <summary>
        ''' Each call opens its own connection and disposes the connection, command and adapter
        ''' before returning, so no connection outlives the call.
        ''' </summary>
        Public Shared Function GetDataTable(ByVal Sql As String, ByVal ParamArray Values() As Object) As DataTable
            Dim _Dt As New DataTable
            Using _Con As New SqliteConnection(ConfigurationManager.ConnectionStrings("Insurance").ConnectionString)
                Using _Cmd As New SqliteCommand(Sql, _Con)
                    For i = 0 To Values.Length - 1
                        ' Nothing is bound as ''. The callers' "@pN = ''" tests read that as "no
                        ' filter". A name used several times in the SQL binds the same value each
                        ' time.
                        _Cmd.Parameters.AddWithValue("@p" & i, If(Values(i), ""))
                    Next
                    Using _Adapter As New SqliteDataAdapter(_Cmd)
                        _Adapter.Fill(_Dt)
                    End Using
                End Using
            End Using
            Return _Dt
        End Function
    End Class

End Namespace
