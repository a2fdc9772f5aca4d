Namespace Global.Fennoren.Shopaid.Interfaces

    ''' <summary>
    ''' A bill print: the caller sets the bill's store, date, series and number, then CreatePrint
    ''' returns the filled report, or throws when the print fails.
    ''' </summary>
    Public Interface IBillPrint
        Property StoreCode() As Integer
        Property TerminalNumber() As Integer
        Property TransactionDate() As DateTime
        Property TransactionNumber() As Integer
        Property TransactionSeries() As String
        Property [Type]() As String
        Property FilePath() As String
        Property Mode() As String
        Function CreatePrint() As Object
    End Interface

End Namespace
