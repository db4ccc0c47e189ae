' Stand-in for the connection to the licence server, which can't be had here.
' It keeps the four values that it is made with and refuses every request, always.

Namespace DrawUserTexts.SelteRen
    Public Class SelteRen_SqlConnexion

        Public ReadOnly Property Database As String
        Public ReadOnly Property Server As String
        Public ReadOnly Property User As String
        Private ReadOnly Password As String

        Public Sub New(database As String, server As String, user As String, password As String)
            Me.Database = database
            Me.Server = server
            Me.User = user
            Me.Password = password
        End Sub

        ''' <summary>
        ''' Runs a query whose values are given as parameters and returns its first value.
        ''' The stand-in refuses every request.
        ''' </summary>
        Public Function ExecuteScalar(sql As String, parameters As Dictionary(Of String, Object)) As Object
            Throw New InvalidOperationException($"the licence server {Server} refused the request of {User} on {Database}")
        End Function

    End Class
End Namespace
