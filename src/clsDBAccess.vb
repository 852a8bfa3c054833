''' <summary>
''' Access provider on the Jet engine, which runs only in a 32-bit process. DataSource is the .mdb file.
''' </summary>
Public Class clsDBAccess
    Inherits clsDBOleDb

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBAccess
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Sub CreateConnection()
        CreateOleDbConnection(JetProvider, "")
    End Sub
End Class
