''' <summary>
''' CSV provider on the ACE engine. DataSource is the folder; each comma-delimited file is a table.
''' </summary>
Public Class clsDBCsv
    Inherits clsDBOleDb

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBCsv
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Sub CreateConnection()
        CreateOleDbConnection(ACEProvider, "text;HDR=Yes;FMT=Delimited")
    End Sub
End Class
