''' <summary>
''' Excel provider on the ACE engine. DataSource is the workbook; each sheet is a table.
''' </summary>
Public Class clsDBExcel
    Inherits clsDBOleDb

    Public Overrides Function Clone() As clsDB
        Dim newDBObj As clsDB = New clsDBExcel
        CloneSelf(newDBObj)
        Return newDBObj
    End Function

    Public Overrides Sub CreateConnection()
        CreateOleDbConnection(ACEProvider, IIf(DataSource.EndsWith(".xls", StringComparison.OrdinalIgnoreCase), "Excel 8.0;HDR=YES", "Excel 12.0 Xml;HDR=YES"))
    End Sub
End Class
