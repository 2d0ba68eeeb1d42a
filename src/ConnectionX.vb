Imports System.Data.SqlClient

Public Interface ConnectionX
    Property ConnectionString() As String
    Property Database() As String
    Property NetConnection() As SqlConnection
    Property NetConnectionString() As String
    Property NetTransaction() As SqlTransaction
    Property Server() As String
    Property uid() As String
    Property pwd() As String
    ''' <summary>
    ''' State is a Byte, not the ConnectionState enum used by SqlConnection.
    ''' </summary>
    ReadOnly Property State As Byte
    Property ConnectionTimeout As Long

    ''' <summary>
    ''' Every argument is optional: byContador defaults to 0, byTeste to False and byPooling to
    ''' False.
    ''' </summary>
    Sub Open(Optional ByVal byContador As Short = 0, Optional ByVal byTeste As Boolean = False, Optional ByVal byPooling As Boolean = False)
    Sub Close()
    Sub Execute(ByVal Source As String)
    Sub BeginTrans()
    Sub CommitTrans()
End Interface
