''' <summary>
''' Text provider on the ACE engine. DataSource is the folder; each tab-delimited file is a table.
''' </summary>
Public Class clsDBText
    Inherits clsDBOleDb

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBText
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Sub CreateConnection()
        CreateOleDbConnection(ACEProvider, "text;HDR=Yes;FMT=TabDelimited")
    End Sub
End Class
