Imports System.Data.Common
Imports Fennoren.Web.Help

Namespace Global.Fennoren.Shopaid.Data4Sql

    Public Class Setup

        ''' <summary>
        ''' The name of the client that runs the shop, from its setup.
        ''' </summary>
        Public Shared Function GetClientName(ByVal con As DbConnection) As String
            Using cmd As DbCommand = Helper.CreateCommand(con, Nothing, "SELECT client_name FROM client_setup")
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Function

    End Class

End Namespace
