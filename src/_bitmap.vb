''' <summary>
''' Reads every row of a document table, writes each non-null blob to a file under a base folder
''' unless that file already exists, and returns all the filenames. ResolveDocumentPath keeps each
''' target inside the base folder, and names that would land elsewhere are skipped. When the query
''' finds no rows, the function returns Nothing.
''' </summary>
Public Class _bitmap
    Public Shared Function ReadBitMap()
        Try
            Dim command As Object

            Using sqlConn As New System.Data.SqlClient.SqlConnection("Data Source=dbserver.example\PAYROLL; Initial Catalog=tran_Cydaria_Jan2022_Dec2022; Integrated Security=True")
            Dim _sqlQString As String = "select filename,file_data from hrdocuments_tran"
            sqlConn.Open()


            command = New System.Data.SqlClient.SqlCommand(_sqlQString, sqlConn)
            Dim reader = command.ExecuteReader
            If reader.HasRows Then

                Dim files As New List(Of String)
                ' Enumerating the reader yields one record per row, with column 0 as the filename
                ' and column 1 as the data.
                For Each row In reader
                    Dim ms As New System.IO.MemoryStream()
                    ' The name is listed even when its data is null or no file gets written.
                    files.Add(row(0))
                    If Not IsDBNull(row(1)) Then
                        Dim target As String = ResolveDocumentPath("D:/CydariaFiles/", CStr(row(0)))
                        ' Existing files are never overwritten.
                        If Not IsNothing(target) AndAlso Not System.IO.File.Exists(target) Then
                            Dim newMs As New System.IO.MemoryStream(CType(row(1), Byte()))
                            Using fs = New System.IO.FileStream(target, IO.FileMode.Create)
                                newMs.CopyTo(fs)
                            End Using
                        End If
                    End If
                Next
                Return files
            End If
            End Using

        Catch ex As Exception
            Throw
        End Try
        Return Nothing

    End Function

    Private Shared Function ResolveDocumentPath(baseFolder As String, fileName As String) As String
        Dim basePath As String = System.IO.Path.GetFullPath(baseFolder)
        ' The trailing separator stops a sibling folder that shares the prefix, such as
        ' "CydariaFilesX", from passing the StartsWith check.
        If Not basePath.EndsWith(System.IO.Path.DirectorySeparatorChar) Then basePath &= System.IO.Path.DirectorySeparatorChar
        ' GetFullPath collapses ".." segments, so the prefix check sees the real location. For
        ' example, "..\x.pdf" resolves above the base folder and returns Nothing.
        Dim fullPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(basePath, fileName))
        If fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then Return fullPath
        Return Nothing
    End Function


End Class
