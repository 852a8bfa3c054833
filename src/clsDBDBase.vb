''' <summary>
''' dBase provider on the ACE engine. DataSource is the folder; each .dbf file is a table.
''' </summary>
Public Class clsDBDBase
    Inherits clsDBOleDb

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBDBase
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Sub CreateConnection()
        CreateOleDbConnection(ACEProvider, "dBASE IV")
    End Sub
End Class
