''' <summary>
''' Objects (pictures, documents) kept in a table's Object_Value column, with their kind in
''' Object_Type. On export and import each object stands as a file beside the tab-delimited file,
''' named after it with the record number, and with the kind as its extension.
''' </summary>
Public Class clsBlob
    Public Enum enumObjectType
        Unknown
        BMP
        GIF
        JPG
        PNG
        TIF
        PDF
        DOC
        XLS
        TXT
    End Enum

    ''' <summary>
    ''' The kind that an Object_Type text (a file extension, in any case) names; Unknown when it
    ''' names none of them.
    ''' </summary>
    Public Shared Function ObjectType(ByVal ObjectName As String) As enumObjectType
        For Each Kind As enumObjectType In [Enum].GetValues(GetType(enumObjectType))
            If String.Equals(Kind.ToString, ObjectName, StringComparison.OrdinalIgnoreCase) Then Return Kind
        Next
        Return enumObjectType.Unknown
    End Function

    ''' <summary>
    ''' The Object_Type text stored for a kind: its file extension, in lower case as ExportTable
    ''' names the files.
    ''' </summary>
    Public Shared Function ObjectName(ByVal ObjectType As enumObjectType) As String
        Return ObjectType.ToString.ToLower
    End Function

    ''' <summary>
    ''' Reads the object's file, giving its bytes with the file's date and size; Nothing when the
    ''' kind is unknown or there is no such file.
    ''' </summary>
    Public Shared Function LoadBlob(ByVal ObjectType As enumObjectType, ByVal FileName As String, ByRef FileDate As Date, ByRef Size As Integer) As Byte()
        If ObjectType = enumObjectType.Unknown OrElse Not My.Computer.FileSystem.FileExists(FileName) Then Return Nothing
        Dim Blob As Byte() = My.Computer.FileSystem.ReadAllBytes(FileName)
        FileDate = IO.File.GetLastWriteTime(FileName)
        Size = Blob.Length
        Return Blob
    End Function

    ''' <summary>
    ''' Writes the object's bytes to the file, dated with the record's date when it has one. An
    ''' object of unknown kind is not written, as LoadBlob would not read it back.
    ''' </summary>
    Public Shared Sub SaveBlob(ByVal ObjectTypeName As String, ByVal FileName As String, ByVal Blob As Byte(), ByVal FileDate As Date)
        If ObjectType(ObjectTypeName) = enumObjectType.Unknown Then Exit Sub
        My.Computer.FileSystem.WriteAllBytes(FileName, Blob, False)
        If FileDate <> Nothing Then IO.File.SetLastWriteTime(FileName, FileDate)
    End Sub
End Class
