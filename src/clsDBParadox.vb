''' <summary>
''' Paradox provider on the ACE engine. DataSource is the folder; each .db file is a table.
''' </summary>
Public Class clsDBParadox
    Inherits clsDBOleDb

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBParadox
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Sub CreateConnection()
        CreateOleDbConnection(ACEProvider, "Paradox 5.x")
    End Sub
End Class
