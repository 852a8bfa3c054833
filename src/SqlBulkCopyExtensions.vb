Imports System.Data.SqlClient
Module SqlBulkCopyExtensions

    ''' <summary>
    ''' Adds a column mapping to the underlying 
    ''' SqlBulkCopy object, and returns a reference to this
    ''' SqlBulkCopyColumnMapping object.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function AddColumnMapping(ByVal sbc As SqlBulkCopy, ByVal sourceColumnOrdinal As Integer, ByVal targetColumnOrdinal As Integer) As SqlBulkCopyColumnMapping
        ' Ordinals are zero-based. SqlBulkCopy will not write when one mapping set mixes ordinals
        ' and names, so use a single overload per copy.
        Dim sbcMap As New SqlBulkCopyColumnMapping(sourceColumnOrdinal, targetColumnOrdinal)
        sbc.ColumnMappings.Add(sbcMap)
        Return sbcMap
    End Function


    ''' <summary>
    ''' Adds a column mapping to the underlying 
    ''' SqlBulkCopy object, and returns a reference to this
    ''' SqlBulkCopyColumnMapping object.
    ''' </summary>
    <Runtime.CompilerServices.Extension>
    Public Function AddColumnMapping(ByVal sbc As SqlBulkCopy, ByVal sourceColumn As String, ByVal targetColumn As String) As SqlBulkCopyColumnMapping
        ' Names are matched against source and destination column names.
        Dim sbcMap As New SqlBulkCopyColumnMapping(sourceColumn, targetColumn)
        sbc.ColumnMappings.Add(sbcMap)
        Return sbcMap
    End Function

End Module
