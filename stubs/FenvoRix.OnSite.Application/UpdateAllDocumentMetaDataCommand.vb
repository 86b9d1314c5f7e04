' Stand-in for the OnSite Companion application layer (not to be had here): the MediatR command
' that refreshes the cached metadata of every companion document.
Imports MediatR

Namespace Documents.Commands.UpdateAllDocumentMetaData

    ''' <summary>
    ''' Answers (documents updated, or -2 when no file could be read; document entries processed;
    ''' directories in which no document could be read).
    ''' </summary>
    Public Class UpdateAllDocumentMetaDataCommand
        Implements IRequest(Of (Integer, Integer, HashSet(Of String)))
    End Class

End Namespace
