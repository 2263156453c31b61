''' <summary>
''' One row of the comment list, search and user comment list windows. The GridView columns bind
''' to these by name, so they are properties. index is the row's position in the list it was
''' made from.
''' </summary>
Public Class clsCommentListItem
    Public Property index As Integer
    Public Property vpos As String
    Public Property comment As String
    Public Property postDate As String
    Public Property no As String
    Public Property userId As String
End Class
