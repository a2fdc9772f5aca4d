Imports System.Data.Common
Imports Npgsql

Namespace Global.Fennoren.Web.Help

    Public Enum ErrorMsgFormat
        HTML
    End Enum

    Public Class Helper

        Private Shared ReadOnly Ones() As String = {"", "One", "Two", "Three", "Four", "Five", "Six", "Seven", "Eight", "Nine", "Ten",
            "Eleven", "Twelve", "Thirteen", "Fourteen", "Fifteen", "Sixteen", "Seventeen", "Eighteen", "Nineteen"}
        Private Shared ReadOnly Tens() As String = {"", "", "Twenty", "Thirty", "Forty", "Fifty", "Sixty", "Seventy", "Eighty", "Ninety"}
        ' Rupee amounts are read in the Indian way: crores, lakhs, thousands and hundreds.
        Private Shared ReadOnly UnitValues() As Integer = {10000000, 100000, 1000, 100}
        Private Shared ReadOnly UnitNames() As String = {"Crore", "Lakh", "Thousand", "Hundred"}

        ''' <summary>
        ''' A new, closed connection to the shop's database, from the "Shopaid" connection string.
        ''' </summary>
        Public Shared Function GetConnection() As DbConnection
            Return New NpgsqlConnection(ConfigurationManager.ConnectionStrings("Shopaid").ConnectionString)
        End Function

        ''' <summary>
        ''' A command on the connection whose values are the parameters @p0, @p1, ... in order.
        ''' </summary>
        Friend Shared Function CreateCommand(ByVal con As DbConnection, ByVal trans As DbTransaction, ByVal sql As String, ByVal ParamArray values() As Object) As DbCommand
            Dim cmd As DbCommand = con.CreateCommand()
            cmd.Transaction = trans
            cmd.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                Dim param As DbParameter = cmd.CreateParameter()
                param.ParameterName = "p" & i
                param.Value = values(i)
                cmd.Parameters.Add(param)
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' The value of a store's option, by its type and number; Nothing when the store lacks it.
        ''' </summary>
        Public Shared Function GetOptionValue(ByVal optionType As Integer, ByVal optionNumber As Integer, ByVal storeCode As Integer, ByVal con As DbConnection, ByVal trans As DbTransaction) As Object
            Using cmd As DbCommand = CreateCommand(con, trans, "SELECT option_value FROM store_option WHERE option_type = @p0 AND option_number = @p1 AND store_code = @p2", optionType, optionNumber, storeCode)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The value of a store's option, by its key; Nothing when the store lacks it.
        ''' </summary>
        Public Shared Function GetOptionValue4ParamKey(ByVal paramKey As String, ByVal storeCode As Integer, ByVal con As DbConnection, ByVal trans As DbTransaction) As String
            Using cmd As DbCommand = CreateCommand(con, trans, "SELECT option_value FROM store_option WHERE param_key = @p0 AND store_code = @p1", paramKey, storeCode)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' The format string that Format() takes for a number of decimals: "2" gives "F2".
        ''' </summary>
        Public Shared Function GetPrecision4FormatFnc(ByVal precision As String) As String
            Return "F" & CInt(precision)
        End Function

        ''' <summary>
        ''' Runs a stored procedure that takes one value, on a connection of its own, and returns
        ''' its text.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal procedureName As String, ByVal value As Object) As String
            Using con As DbConnection = GetConnection()
                con.Open()
                Using cmd As DbCommand = CreateCommand(con, Nothing, "SELECT " & procedureName & "(@p0)", value)
                    Return Convert.ToString(cmd.ExecuteScalar())
                End Using
            End Using
        End Function

        ''' <summary>
        ''' A whole rupee amount in English words, such as "Rupees One Lakh Twenty Thousand Only".
        ''' </summary>
        Public Shared Function AmountInWords(ByVal amount As Integer) As String
            Return "Rupees " & If(amount = 0, "Zero", NumberInWords(amount)) & " Only"
        End Function

        Private Shared Function NumberInWords(ByVal number As Integer) As String
            Dim words As New List(Of String)
            For i As Integer = 0 To UnitValues.Length - 1
                If number >= UnitValues(i) Then
                    words.Add(NumberInWords(number \ UnitValues(i)) & " " & UnitNames(i))
                    number = number Mod UnitValues(i)
                End If
            Next
            If number >= 20 Then
                words.Add((Tens(number \ 10) & " " & Ones(number Mod 10)).Trim())
            ElseIf number > 0 Then
                words.Add(Ones(number))
            End If
            Return String.Join(" ", words)
        End Function

        ''' <summary>
        ''' The exception's message, for the page to show.
        ''' </summary>
        Public Shared Function FormatErrorMessage(ByVal ex As Exception, ByVal format As ErrorMsgFormat) As String
            Return "<p class=""error"">" & HttpUtility.HtmlEncode(ex.Message) & "</p>"
        End Function

    End Class

End Namespace
