' Stand-in for the OnSite Companion application layer (not to be had here): the handler that
' refreshes the cached metadata (size and last change) of every companion document from its file.
Imports System.IO
Imports System.Threading
Imports FenvoRix.Foundation
Imports FenvoRix.OnSiteBusinessEntities
Imports MediatR

Namespace Documents.Commands.UpdateAllDocumentMetaData

    Public Class UpdateAllDocumentMetaDataCommandHandler
        Implements IRequestHandler(Of UpdateAllDocumentMetaDataCommand, (Integer, Integer, HashSet(Of String)))

        Public Function Handle(request As UpdateAllDocumentMetaDataCommand, cancellationToken As CancellationToken) As Task(Of (Integer, Integer, HashSet(Of String))) Implements IRequestHandler(Of UpdateAllDocumentMetaDataCommand, (Integer, Integer, HashSet(Of String))).Handle
            Using connection = OnSiteBusinessEntityBase.Connectivity.GetSqlConnection()
                connection.Open()
                Dim documents As New List(Of (Guid, String))
                Using cmd As New SqlClient.SqlCommand("SELECT [DocumentID], [FilePath] FROM [dbo].[Document]", connection)
                    Using reader = cmd.ExecuteReader()
                        While reader.Read()
                            documents.Add((reader.GetGuid(0), reader.GetString(1)))
                        End While
                    End Using
                End Using
                Dim updated = 0
                Dim readableDirectories As New HashSet(Of String)
                Dim directories As New HashSet(Of String)
                For Each document In documents
                    Dim directory = Path.GetDirectoryName(document.Item2)
                    directories.Add(directory)
                    Dim file As New FileInfo(document.Item2)
                    Try
                        Using file.OpenRead()
                        End Using
                    Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                        Continue For
                    End Try
                    readableDirectories.Add(directory)
                    updated += SqlHelper.Execute("UPDATE [dbo].[Document] SET [FileSize] = @p0, [FileModifiedUTC] = @p1 WHERE [DocumentID] = @p2", connection, Nothing,
                                                 New Object() {file.Length, file.LastWriteTimeUtc, document.Item1})
                Next
                directories.ExceptWith(readableDirectories)
                Return Task.FromResult((If(documents.Count > 0 AndAlso updated = 0, -2, updated), documents.Count, directories))
            End Using
        End Function
    End Class

End Namespace
