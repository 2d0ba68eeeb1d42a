' Stand-in for SQL Server (it can't be had here): the shapes the TDS layer (Tds*.vb) and the
' T-SQL executor (Session.vb) hand each other.

''' <summary>One column of a result set; ClrType is one of Integer, Long, Short, Byte, Boolean,
''' Double, Single, Decimal, String, DateTime, Byte(), Guid.</summary>
Public Class ResultColumn
    Public Name As String
    Public ClrType As Type
    Public Precision As Byte = 38
    Public Scale As Byte = 10
End Class

''' <summary>Rows hold DBNull.Value for NULL.</summary>
Public Class ResultTable
    Public Columns As New List(Of ResultColumn)
    Public Rows As New List(Of Object())
End Class

''' <summary>Rows affected by one statement (a DONE token with its count).</summary>
Public Class ResultCount
    Public Count As Long
End Class

''' <summary>An error as SQL Server reports it (an ERROR token); the batch stops there.</summary>
Public Class ResultError
    Public Number As Integer = 50000
    Public Severity As Byte = 16
    Public Message As String
End Class
