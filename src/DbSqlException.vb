''' <summary>
''' Used by all database classes  to wrap exceptions thrown during the execution of DB commands. This allows exceptions from 
''' different types of database to be handled identically. Some useful T-SQL queries to help trouble shoot issues reported 
''' with SQL Server:
''' 
''' Find out how many database connections are open by all connection pools:
''' SELECT * FROM SYS.SYSPROCESSES
''' 
''' For DbSQLErrors, the SQL field will return the SQL text displayed in the Data Query shown from the Table Detail dialog box. 
''' the formatting used can make it painful to copy into SQL Server Management Studio. You can remove the white space to allow 
''' simplified copy and paste as follows:
''' 
''' UPDATE Errors SET SQL = REPLACE(REPLACE(REPLACE(REPLACE(sql, CHAR(9), ''), CHAR(13), ''), CHAR(10), ''), CHAR(32), '')
''' WHERE ErrorID = 1
''' </summary>
''' <remarks></remarks>
Public Class DbSqlException
    Inherits System.Exception

    Sub New()
    End Sub

    Sub New(ByVal ErrorMsg As String)
        MyBase.New(ErrorMsg)
    End Sub

    Sub New(ByVal ErrorMsg As String, ByRef ex As Exception)
        ' Any timeout found in the inner chain is put before the caller's message.
        MyBase.New(TimeoutMsg(ex) & ErrorMsg, ex)
    End Sub

    Sub New(ByVal ErrorMsg As String, ByVal SQLString As String)
        MyBase.New(String.Format("{0}\n\nThe SQL string was:\n\n{1}".Replace("\n", vbCrLf), ErrorMsg, modDB.FormatSQL(SQLString)))
    End Sub

    Sub New(ByVal ErrorMsg As String, ByVal SQLString As String, ByRef ex As Exception)
        ' The SQL section is left out entirely when SQLString is empty. The inner exception's
        ' message is always appended. The SQL goes in as an argument, so its braces are kept.
        MyBase.New(String.Format(CStr("{0}\n\n" & IIf(SQLString = "", "", "The SQL string was:\n\n{2}\n\n") & _
                                 "The detailed error was:\n\n{1}").Replace("\n", vbCrLf), TimeoutMsg(ex) & ErrorMsg, ex.Message, modDB.FormatSQL(SQLString)), ex)
    End Sub

    ''' <summary>
    ''' Walks the whole InnerException chain. A case-insensitive "timeout" at any level returns
    ''' the warning, otherwise an empty string.
    ''' </summary>
    Public Shared Function TimeoutMsg(ByVal ex As Exception) As String
        Do
            If ex.Message.ToLower.Contains("timeout") Then
                Return "Warning! A database timeout error occurred. You can increase the command timeout setting under Project Preferences to allow longer queries to execute without error. " & _
                    "In addition, consider adding indices to your data tables to speed up queries." & vbCrLf & vbCrLf
            End If

            ex = ex.InnerException
        Loop While ex IsNot Nothing

        Return ""
    End Function
End Class
