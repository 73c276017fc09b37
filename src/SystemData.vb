Namespace Global.SystemData
    ''' <summary>
    ''' The system tables that describe the structure: Relation, ShortText and Integer, read from
    ''' the resources of the same names.
    ''' </summary>
    Public Class SystemProvider
        Public Function GetSystemData() As DataSet
            Dim data As New DataSet
            For Each table In {"Relation", "ShortText", "Integer"}
                data.Tables.Add(SQLDataProvider.DataAccess.ConvertToDataTable(table))
            Next
            Return data
        End Function
    End Class
End Namespace
