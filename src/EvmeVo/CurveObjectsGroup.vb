Imports Rhino.DocObjects

Namespace DrawUserTexts.EvmeVo
''' <summary>
''' A list of document curve objects that make up one part, with two candidate outlines, the
''' user-chosen base curve indexes and the box used for annotations.
''' </summary>
Public Class CurveObjectsGroup
    Inherits List(Of CurveObject)

    Private _ReferenceAttributeKey As String

    Sub New()
    End Sub

    ''' <summary>
    ''' A group whose reference value is read under the given user-text key.
    ''' </summary>
    Sub New(referenceAttributeKey As String)
        _ReferenceAttributeKey = referenceAttributeKey
    End Sub

    ''' <summary>
    ''' The group's value under its key, on the attributes, then on the geometry, of its first curve
    ''' object; with SearchAllCurves, of the first of its curve objects that has one. Nothing when none has.
    ''' </summary>
    Function GetReferenceValue(SearchAllCurves As Boolean) As String
        For Each crvObj As CurveObject In If(SearchAllCurves, Me, Me.Take(1))
            Dim value As String = SelteRen.RhinoFunctions.GetUserString(crvObj, _ReferenceAttributeKey, Nothing)
            If value IsNot Nothing Then Return value
        Next
        Return Nothing
    End Function

#Region "Properties"

    ''' <summary>
    ''' TextID 
    ''' </summary>
    ''' <returns>PartID</returns>
    Private _PartID As String
    Property PartID() As String
        Get
            ' A group made by reference key is named by its reference value, or Undefined without one.
            If _PartID Is Nothing AndAlso _ReferenceAttributeKey IsNot Nothing Then
                Return If(GetReferenceValue(False), "Undefined")
            End If
            Return _PartID
        End Get
        Set(ByVal value As String)
            _PartID = value
        End Set
    End Property

    ''' <summary>
    ''' Property set when the user ask to inverse the outline's side.
    ''' </summary>
    ''' <returns>True if the outline side was inverted before</returns>
    Private _IsOutlineInversed As Boolean = False
    Property IsOutlineInversed() As Boolean
        Get
            Return _IsOutlineInversed
        End Get
        Set(ByVal value As Boolean)
            _IsOutlineInversed = value
        End Set
    End Property

    ''' <summary>
    ''' Flips which of the two outline lists CurrentOutlines and OtherOutlines return, so calling it
    ''' twice restores the original side.
    ''' </summary>
    Sub SwapOutlineSide()
        _IsOutlineInversed = Not _IsOutlineInversed
    End Sub

    ''' <summary>
    ''' Store the Indexes of user's selected Curves, used to create custom base line on the ground for outlines
    ''' </summary>
    ''' <returns>List(Of Integer)</returns>
    Private _CustomBaseCurveIndexList As New List(Of Integer)
    ''' <summary>
    ''' These indexes point into Curves, the segment-split list, not into the curve objects of this
    ''' group.
    ''' </summary>
    Public Property CustomBaseCurveIndexList() As List(Of Integer)
        Get
            Return _CustomBaseCurveIndexList
        End Get
        Set(ByVal value As List(Of Integer))
            _CustomBaseCurveIndexList = value
        End Set
    End Property


    ''' <summary>
    ''' Return the Curves of the CustomBase
    ''' </summary>
    ''' <remarks>Based on the Indexes list stored in "CustomBaseCurveIndexList"</remarks>
    ''' <returns>List(Of Curve)</returns>
    Public ReadOnly Property CustomBaseCurveOnList() As List(Of Rhino.Geometry.Curve)

        Get
            Dim rslt As New List(Of Rhino.Geometry.Curve)

            For Each Index As Integer In _CustomBaseCurveIndexList
                ' Indexes at or beyond Curves.Count are skipped, so an index left over after the
                ' group's curves change yields no curve instead of an exception.
                If Index < Curves.Count Then
                    rslt.Add(Curves(Index))
                End If
            Next

            Return rslt
        End Get

    End Property

    ''' <summary>
    ''' Returns the Curves of the group that are not used for the CustomBase
    ''' </summary>
    ''' <remarks>Based on the Indexes list stored in "CustomBaseCurveIndexList"</remarks>
    ''' <returns>List(Of Curve)</returns>
    Public ReadOnly Property CustomBaseCurveOffList() As List(Of Rhino.Geometry.Curve)

        Get
            Dim rslt As New List(Of Rhino.Geometry.Curve)

            ' Curves is rebuilt on every access, so every curve returned here is a fresh duplicate
            ' and not the document geometry.
            For i As Integer = 0 To Curves.Count - 1
                If Not _CustomBaseCurveIndexList.Contains(i) Then
                    rslt.Add(Curves(i))
                End If
            Next

            Return rslt
        End Get

    End Property

    ''' <summary>
    ''' Call by the conduit and command to add or remove CurveIndexes from our list
    ''' </summary>
    Sub AddRemoveOutlineBaseCurveIndexes(curveIndex As Integer)
        ' -1 stands for no curve picked and is ignored.
        If curveIndex = -1 OrElse curveIndex >= Curves.Count Then Exit Sub

        ' Works as a toggle: passing the same index twice leaves the list as it was.
        If _CustomBaseCurveIndexList.Contains(curveIndex) Then
            _CustomBaseCurveIndexList.Remove(curveIndex)
        Else
            _CustomBaseCurveIndexList.Add(curveIndex)
        End If

    End Sub


    ''' <summary>
    ''' Return the current used Outline, depending on "_IsOutlineInversed"
    ''' </summary>
    ''' <returns>List of "Curve"</returns>
    ReadOnly Property CurrentOutlines() As List(Of Rhino.Geometry.Curve)
        Get
            ' When not inverted, Outlines1 is the current side.
            If _IsOutlineInversed Then
                Return _Outlines2
            Else
                Return _Outlines1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Return the Outline that is not currently used
    ''' </summary>
    ''' <returns>(Liste(of Curve)</returns>
    ReadOnly Property OtherOutlines() As List(Of Rhino.Geometry.Curve)
        Get
            If Not _IsOutlineInversed Then
                Return _Outlines2
            Else
                Return _Outlines1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Setter only for outlines1
    ''' </summary>
    Public WriteOnly Property Outlines1() As List(Of Rhino.Geometry.Curve)
        Set(ByVal value As List(Of Rhino.Geometry.Curve))
            ' The list is stored as given, so later changes the caller makes to it show in the
            ' preview.
            _Outlines1 = value
        End Set
    End Property

    Public WriteOnly Property Outlines2() As List(Of Rhino.Geometry.Curve)
        Set(ByVal value As List(Of Rhino.Geometry.Curve))
            _Outlines2 = value
        End Set
    End Property

    Private _Outlines1 As New List(Of Rhino.Geometry.Curve)
    Private _Outlines2 As New List(Of Rhino.Geometry.Curve)

    ''' <summary>
    ''' The 3D Bounding Box where Annotations should be added
    ''' </summary>
    ''' <returns>Box</returns>
    Private _Box As Rhino.Geometry.Box
    Property Box() As Rhino.Geometry.Box
        Get
            Return _Box
        End Get
        Set(ByVal value As Rhino.Geometry.Box)
            _Box = value
        End Set
    End Property

    ''' <summary>
    ''' Set to true if the object is part of the fist creation's selection
    ''' </summary>
    Private _HasOnlyOneBorder As Boolean = False
    Property HasOnlyOneBorder() As Boolean
        Get
            Return _HasOnlyOneBorder
        End Get
        Set(ByVal value As Boolean)
            _HasOnlyOneBorder = value
        End Set
    End Property

    ''' <summary>
    ''' Return the the PartId of the current part of CurveObject contained by the CurveObjectGroup
    ''' </summary>
    Public ReadOnly Property Reference As String
        Get
            Dim thisPlugIn As Global.DrawUserTexts.TextAndDesignTools_RH6.TextAndDesignToolsPlugIn = Rhino.PlugIns.PlugIn.Find(New Guid("e11a9e94-04d1-48ba-b72b-97161f04550e"))
            If thisPlugIn Is Nothing Then
                MsgBox("Evmevo failed with code: 4186", MsgBoxStyle.Critical, "MSW Error")
            End If

            ' The attribute key is the group's own when it has one, else it comes from the plugin
            ' settings and falls back to "RhinoStructure:Reference".
            Dim refKey As String = thisPlugIn.Settings.GetString("ReferenceAttrKey", "RhinoStructure:Reference")
            If _ReferenceAttributeKey IsNot Nothing Then refKey = _ReferenceAttributeKey

            ' Only the first curve object is read, so the group must not be empty; Item(0) on an
            ' empty list throws.
            Return SelteRen.RhinoFunctions.GetUserString(Me.Item(0), refKey, Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Merge of all the curves contained by all the CurveObjects of the List
    ''' </summary>
    ''' <remarks>Used to generate the custom Outline and to display each of the curves as preview</remarks>
    ''' <returns>List(of Curve)</returns>
    Public ReadOnly Property Curves() As List(Of Rhino.Geometry.Curve)
        Get
            Dim rslt As New List(Of Rhino.Geometry.Curve)

            For Each crv As Rhino.DocObjects.CurveObject In Me
                ' Multi-segment curves are split so each segment gets its own index. For example,
                ' two objects that split into 3 and 2 segments give indexes 0 to 4.
                Dim crvSegments() As Rhino.Geometry.Curve = crv.CurveGeometry.DuplicateSegments

                If crvSegments IsNot Nothing AndAlso crvSegments.Length > 0 Then
                    rslt.AddRange(crvSegments)
                Else
                    ' When no segments come back, the whole curve is kept as one entry.
                    rslt.Add(crv.CurveGeometry)
                End If
            Next

            Return rslt
        End Get
    End Property

#End Region

    ''' <returns>True if rslt contain an Object with the ID</returns>
    Shared Function CrvObjGroupListContains(ByVal ID As Guid, ByVal rslt As List(Of CurveObjectsGroup)) As Boolean

        ' Linear scan over every curve object of every group.
        For Each crvObjGrp As CurveObjectsGroup In rslt
            For Each crv As CurveObject In crvObjGrp
                If crv.Id = ID Then Return True
            Next
        Next

        Return False

    End Function

End Class
End Namespace
