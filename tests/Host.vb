' The plug-in as the host joins it, behind the licence check: created once, with its commands,
' on the one document of the host stand-in.
Imports System.IO
Imports Rhino
Imports Rhino.DocObjects
Imports Rhino.Geometry

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Host
    Public ReadOnly PlugIn As New DrawUserTexts.TextAndDesignTools_RH6.TextAndDesignToolsPlugIn()
    Public ReadOnly Doc As RhinoDoc = RhinoDoc.ActiveDoc

    Sub New()
        Runtime.HostUtils.CreateCommands(PlugIn)
    End Sub

    ''' <summary>Empties the document, then adds the curves; returns their ids.</summary>
    Public Function NewDocument(ParamArray curves() As Curve) As List(Of Guid)
        Doc.Objects.UnselectAll()
        For Each obj In Doc.Objects.ToList()
            Doc.Objects.Delete(obj, True)
        Next
        Return curves.Select(Function(c) Doc.Objects.AddCurve(c)).ToList()
    End Function

    Public Function AddCurve(curve As Curve, Optional key As String = Nothing, Optional value As String = Nothing, Optional group As Integer = -1) As Guid
        Dim attributes As New ObjectAttributes
        If key IsNot Nothing Then attributes.SetUserString(key, value)
        If group >= 0 Then attributes.AddToGroup(group)
        Return Doc.Objects.AddCurve(curve, attributes)
    End Function

    Public Function Line(x0 As Double, y0 As Double, x1 As Double, y1 As Double) As LineCurve
        Return New LineCurve(New Point3d(x0, y0, 0), New Point3d(x1, y1, 0))
    End Function

    ''' <summary>Selects the objects, runs the script, and returns what it printed.</summary>
    Public Function Run(script As String, ParamArray selected() As Guid) As String
        For Each id In selected
            Doc.Objects.Select(id)
        Next
        Dim output As String = Capture(Sub() RhinoApp.RunScript(script, True))
        ' A command or a preview that throws is reported by the host on the command line.
        Assert.DoesNotContain("Unable to run command", output)
        Assert.DoesNotContain("Display conduit error", output)
        Return output
    End Function

    Public Function Texts() As List(Of TextEntity)
        Return Doc.Objects.GetObjectList(ObjectType.Annotation).Select(Function(o) o.Geometry).OfType(Of TextEntity).ToList()
    End Function

    Public Function Curves() As List(Of Curve)
        Return Doc.Objects.GetObjectList(ObjectType.Curve).Select(Function(o) CType(o.Geometry, Curve)).ToList()
    End Function
End Module

Public Module Output
    ''' <summary>What the action printed on the command line.</summary>
    Public Function Capture(action As Action) As String
        Dim output As New IO.StringWriter
        Dim previous As IO.TextWriter = Console.Out
        Console.SetOut(output)
        Try
            action()
        Finally
            Console.SetOut(previous)
        End Try
        Return output.ToString()
    End Function
End Module
