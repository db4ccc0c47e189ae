' Stand-in for the CAD host's API: the base of every geometry, with its user strings.
Imports System.Collections.Specialized

Namespace Rhino.DocObjects
    <Flags>
    Public Enum ObjectType As UInteger
        None = 0
        Point = 1
        Curve = 4
        Annotation = 512
        AnyObject = &HFFFFFFFFUI
    End Enum
End Namespace

Namespace Rhino.Geometry
    Public MustInherit Class GeometryBase
        Private ReadOnly _UserStrings As New NameValueCollection

        Public MustOverride ReadOnly Property ObjectType As DocObjects.ObjectType

        Public Function SetUserString(key As String, value As String) As Boolean
            _UserStrings(key) = value
            Return True
        End Function

        Public Function GetUserString(key As String) As String
            Return _UserStrings(key)
        End Function

        Public Function GetUserStrings() As NameValueCollection
            Return New NameValueCollection(_UserStrings)
        End Function

        ''' <summary>Copies the user strings of this geometry onto another one.</summary>
        Protected Sub CopyUserStringsTo(other As GeometryBase)
            other._UserStrings.Add(_UserStrings)
        End Sub
    End Class
End Namespace
