' Stand-in for the CAD host's API: the one document, its objects and its tables.
Imports System.Collections.Specialized
Imports System.Drawing
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry

Namespace Rhino
    Public Class RhinoDoc
        ''' <summary>
        ''' This is always the same document and never Nothing, whereas Rhino's ActiveDoc can be
        ''' null when no document is open.
        ''' </summary>
        Public Shared ReadOnly Property ActiveDoc As New RhinoDoc

        Public Shared Event SelectObjects As EventHandler
        Public Shared Event DeselectObjects As EventHandler
        Public Shared Event DeselectAllObjects As EventHandler

        Public ReadOnly Property Objects As ObjectTable
        Public ReadOnly Property Layers As New LayerTable
        Public ReadOnly Property DimStyles As New DimStyleTable
        Public ReadOnly Property Groups As New GroupTable
        Public ReadOnly Property Views As New ViewTable
        ''' <summary>
        ''' This is fixed at 0.001 and read-only here, while Rhino lets each document's tolerance be
        ''' set.
        ''' </summary>
        Public ReadOnly Property ModelAbsoluteTolerance As Double = 0.001

        Private Sub New()
            Objects = New ObjectTable(Me)
        End Sub

        ''' <summary>
        ''' Handlers get EventArgs.Empty with the active document as sender, so they cannot tell
        ''' which objects changed, unlike Rhino's selection event arguments, which carry them.
        ''' </summary>
        Friend Shared Sub OnSelectionChanged(selected As Boolean, all As Boolean)
            If all Then
                RaiseEvent DeselectAllObjects(ActiveDoc, EventArgs.Empty)
            ElseIf selected Then
                RaiseEvent SelectObjects(ActiveDoc, EventArgs.Empty)
            Else
                RaiseEvent DeselectObjects(ActiveDoc, EventArgs.Empty)
            End If
        End Sub
    End Class
End Namespace

Namespace Rhino.DocObjects
    Public Enum ObjectColorSource
        ColorFromLayer = 0
        ColorFromObject = 1
    End Enum

    Public Class ObjectAttributes
        Private ReadOnly UserStrings As New NameValueCollection
        Private ReadOnly Groups As New List(Of Integer)

        Public Property LayerIndex As Integer
        Public Property ColorSource As ObjectColorSource
        Public Property Name As String = ""

        ''' <summary>
        ''' This always returns True and stores a Nothing value as it is, whereas Rhino removes the
        ''' key when the value is null.
        ''' </summary>
        Public Function SetUserString(key As String, value As String) As Boolean
            UserStrings(key) = value
            Return True
        End Function

        Public Function GetUserString(key As String) As String
            Return UserStrings(key)
        End Function

        Public Function GetUserStrings() As NameValueCollection
            Return New NameValueCollection(UserStrings)
        End Function

        Public Sub AddToGroup(groupIndex As Integer)
            If Not Groups.Contains(groupIndex) Then Groups.Add(groupIndex)
        End Sub

        ''' <summary>The groups the object belongs to, or Nothing when none.</summary>
        Public Function GetGroupList() As Integer()
            If Groups.Count = 0 Then Return Nothing
            Return Groups.ToArray()
        End Function

        Public ReadOnly Property GroupCount As Integer
            Get
                Return Groups.Count
            End Get
        End Property

        Public Function Duplicate() As ObjectAttributes
            Dim copy As New ObjectAttributes With {.LayerIndex = LayerIndex, .ColorSource = ColorSource, .Name = Name}
            copy.UserStrings.Add(UserStrings)
            copy.Groups.AddRange(Groups)
            Return copy
        End Function
    End Class

    Public Class RhinoObject
        Private _Attributes As ObjectAttributes

        Friend Sub New(doc As RhinoDoc, geometry As GeometryBase, attributes As ObjectAttributes)
            Document = doc
            Me.Geometry = geometry
            _Attributes = If(attributes, New ObjectAttributes With {.LayerIndex = doc.Layers.CurrentLayerIndex}).Duplicate()
        End Sub

        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public ReadOnly Property Document As RhinoDoc
        Public ReadOnly Property Geometry As GeometryBase
        Friend Property Selected As Boolean

        Public ReadOnly Property Name As String
            Get
                Return _Attributes.Name
            End Get
        End Property

        ''' <summary>A copy of the object's attributes.</summary>
        Public ReadOnly Property Attributes As ObjectAttributes
            Get
                Return _Attributes.Duplicate()
            End Get
        End Property

        Public ReadOnly Property ObjectType As ObjectType
            Get
                Return Geometry.ObjectType
            End Get
        End Property

        Public ReadOnly Property GroupCount As Integer
            Get
                Return _Attributes.GroupCount
            End Get
        End Property
    End Class

    Public Class CurveObject
        Inherits RhinoObject

        Friend Sub New(doc As RhinoDoc, curve As Curve, attributes As ObjectAttributes)
            MyBase.New(doc, curve, attributes)
        End Sub

        Public ReadOnly Property CurveGeometry As Curve
            Get
                Return CType(Geometry, Curve)
            End Get
        End Property
    End Class

    Public Class TextObject
        Inherits RhinoObject

        Friend Sub New(doc As RhinoDoc, text As TextEntity, attributes As ObjectAttributes)
            MyBase.New(doc, text, attributes)
        End Sub
    End Class

    Public Class LeaderObject
        Inherits RhinoObject

        Friend Sub New(doc As RhinoDoc, leader As Leader, attributes As ObjectAttributes)
            MyBase.New(doc, leader, attributes)
        End Sub
    End Class

    Public Class Layer
        Public Property Name As String
        Public Property Color As Color
        Public ReadOnly Property Id As Guid = Guid.NewGuid()
        Public Property Index As Integer = -1

        Public ReadOnly Property HasName As Boolean
            Get
                Return Not String.IsNullOrEmpty(Name)
            End Get
        End Property

        Public ReadOnly Property HasIndex As Boolean
            Get
                Return Index >= 0
            End Get
        End Property
    End Class
End Namespace

Namespace Rhino.DocObjects.Tables
    Public Class ObjectTable
        Implements IEnumerable(Of RhinoObject)

        Private ReadOnly Doc As RhinoDoc
        Private ReadOnly Items As New List(Of RhinoObject)

        Friend Sub New(doc As RhinoDoc)
            Me.Doc = doc
        End Sub

        Public Function AddCurve(curve As Curve) As Guid
            Return AddCurve(curve, Nothing)
        End Function

        Public Function AddCurve(curve As Curve, attributes As ObjectAttributes) As Guid
            Return Add(New CurveObject(Doc, curve.DuplicateCurve(), attributes))
        End Function

        ''' <summary>
        ''' The TextEntity here, like the Leader in AddLeader, is stored as given rather than
        ''' duplicated as AddCurve does, so later changes to the caller's object show in the
        ''' document. Rhino keeps its own copy.
        ''' </summary>
        Public Function AddText(text As TextEntity, attributes As ObjectAttributes) As Guid
            Return Add(New TextObject(Doc, text, attributes))
        End Function

        Public Function AddLeader(leader As Leader, attributes As ObjectAttributes) As Guid
            Return Add(New LeaderObject(Doc, leader, attributes))
        End Function

        Private Function Add(obj As RhinoObject) As Guid
            Items.Add(obj)
            Return obj.Id
        End Function

        Public Function Delete(obj As RhinoObject, quiet As Boolean) As Boolean
            If obj Is Nothing Then Return False
            Return Delete(obj.Id, quiet)
        End Function

        ''' <summary>
        ''' The quiet argument is ignored, and the object simply leaves the list. Rhino instead
        ''' marks it deleted so that undo can restore it.
        ''' </summary>
        Public Function Delete(objectId As Guid, quiet As Boolean) As Boolean
            Dim obj As RhinoObject = Find(objectId)
            If obj Is Nothing Then Return False
            Items.Remove(obj)
            Return True
        End Function

        Public Function Find(objectId As Guid) As RhinoObject
            Return Items.FirstOrDefault(Function(o) o.Id = objectId)
        End Function

        Public Function FindByObjectType(filter As ObjectType) As RhinoObject()
            Return GetObjectList(filter).ToArray()
        End Function

        Public Function GetObjectList(filter As ObjectType) As IEnumerable(Of RhinoObject)
            Return Items.Where(Function(o) (o.ObjectType And filter) <> 0).ToList()
        End Function

        ''' <summary>
        ''' includeLights and includeGrips are ignored here, since this table holds no lights or
        ''' grips.
        ''' </summary>
        Public Function GetSelectedObjects(includeLights As Boolean, includeGrips As Boolean) As IEnumerable(Of RhinoObject)
            Return Items.Where(Function(o) o.Selected).ToList()
        End Function

        Public Function [Select](objectId As Guid) As Boolean
            Return [Select](objectId, True)
        End Function

        Public Function [Select](objectId As Guid, selected As Boolean) As Boolean
            Dim obj As RhinoObject = Find(objectId)
            If obj Is Nothing Then Return False
            If obj.Selected <> selected Then
                obj.Selected = selected
                RhinoDoc.OnSelectionChanged(selected, False)
            End If
            Return True
        End Function

        Public Function UnselectAll() As Integer
            Dim selected = Items.Where(Function(o) o.Selected).ToList()
            For Each obj In selected
                obj.Selected = False
            Next
            If selected.Count > 0 Then RhinoDoc.OnSelectionChanged(False, True)
            Return selected.Count
        End Function

        Public Function GetEnumerator() As IEnumerator(Of RhinoObject) Implements IEnumerable(Of RhinoObject).GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Private ReadOnly Items As New List(Of Layer)

        Friend Sub New()
            Add("Default", Color.Black)
        End Sub

        Public Property CurrentLayerIndex As Integer

        Public ReadOnly Property CurrentLayer As Layer
            Get
                Return Items(CurrentLayerIndex)
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As Layer
            Get
                Return Items(index)
            End Get
        End Property

        ''' <summary>The new layer's index, or -1 when the name is taken.</summary>
        Public Function Add(layerName As String, layerColor As Color) As Integer
            If FindName(layerName) IsNot Nothing Then Return -1
            Items.Add(New Layer With {.Name = layerName, .Color = layerColor, .Index = Items.Count})
            Return Items.Count - 1
        End Function

        Public Function FindIndex(index As Integer) As Layer
            If index < 0 OrElse index >= Items.Count Then Return Nothing
            Return Items(index)
        End Function

        Public Function FindId(layerId As Guid) As Layer
            Return Items.FirstOrDefault(Function(l) l.Id = layerId)
        End Function

        Public Function FindName(layerName As String) As Layer
            Return FindName(layerName, 0)
        End Function

        Public Function FindName(layerName As String, startIndex As Integer) As Layer
            Return Items.Skip(Math.Max(startIndex, 0)).FirstOrDefault(Function(l) String.Equals(l.Name, layerName, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    Public Class DimStyleTable
        Implements IEnumerable(Of DimensionStyle)

        Private ReadOnly Items As New List(Of DimensionStyle)

        Friend Sub New()
            Add(New DimensionStyle With {.Name = "Default"}, False)
        End Sub

        ''' <summary>The new style's index, or -1 when its name is taken.</summary>
        Public Function Add(dimstyle As DimensionStyle, reference As Boolean) As Integer
            ' The reference argument is ignored. In Rhino it marks the style as a reference style,
            ' which is not saved with the file.
            If FindName(dimstyle.Name) IsNot Nothing Then Return -1
            dimstyle.Index = Items.Count
            Items.Add(dimstyle)
            Return dimstyle.Index
        End Function

        Public Function FindIndex(index As Integer) As DimensionStyle
            If index < 0 OrElse index >= Items.Count Then Return Nothing
            Return Items(index)
        End Function

        Public Function FindId(styleId As Guid) As DimensionStyle
            Return Items.FirstOrDefault(Function(s) s.Id = styleId)
        End Function

        Public Function FindName(styleName As String) As DimensionStyle
            Return Items.FirstOrDefault(Function(s) String.Equals(s.Name, styleName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DimensionStyle) Implements IEnumerable(Of DimensionStyle).GetEnumerator
            Return Items.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class GroupTable
        Private Count As Integer

        ''' <summary>A new group's index; objects join it through their attributes.</summary>
        Public Function Add() As Integer
            Count += 1
            Return Count - 1
        End Function
    End Class

    ''' <summary>
    ''' The views: a redraw draws every enabled display conduit; the draw calls of the last redraw,
    ''' and the count of redraws, stay readable.
    ''' </summary>
    Public Class ViewTable
        Public ReadOnly Property RedrawCount As Integer
        Public ReadOnly Property LastDrawCalls As New List(Of String)

        ''' <summary>
        ''' This draws in one synchronous pass with a single pipeline and viewport, calling
        ''' PostDrawObjects on every enabled conduit before any DrawForeground. Rhino instead calls
        ''' conduits for each view it draws and through more channels. An exception in one conduit
        ''' is written to the command line, and the remaining conduits still draw.
        ''' </summary>
        Public Sub Redraw()
            Dim pipeline As New Display.DisplayPipeline
            Dim e As New Display.DrawEventArgs(pipeline)
            Dim conduits = Display.DisplayConduit.EnabledConduits.ToList()
            For Each drawStep As Action(Of Display.DisplayConduit) In {
                    Sub(c As Display.DisplayConduit) c.DrawPostObjects(e),
                    Sub(c As Display.DisplayConduit) c.DrawOnForeground(e)}
                For Each conduit In conduits
                    Try
                        drawStep(conduit)
                    Catch ex As Exception
                        RhinoApp.WriteLine($"Display conduit error: {ex}")
                    End Try
                Next
            Next
            LastDrawCalls.Clear()
            LastDrawCalls.AddRange(pipeline.Calls)
            _RedrawCount += 1
        End Sub
    End Class
End Namespace
