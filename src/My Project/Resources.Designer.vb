'------------------------------------------------------------------------------
' The strongly typed resources of the plug-in (My.Resources).
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property STD_SelectCurves() As String
            Get
                Return ResourceManager.GetString("STD_SelectCurves", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Attribute() As String
            Get
                Return ResourceManager.GetString("STD_Attribute", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_TextHeight() As String
            Get
                Return ResourceManager.GetString("STD_TextHeight", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_FontName() As String
            Get
                Return ResourceManager.GetString("STD_FontName", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_No() As String
            Get
                Return ResourceManager.GetString("STD_No", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Yes() As String
            Get
                Return ResourceManager.GetString("STD_Yes", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Layer() As String
            Get
                Return ResourceManager.GetString("STD_Layer", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Marks() As String
            Get
                Return ResourceManager.GetString("STD_Marks", Culture)
            End Get
        End Property

        Friend ReadOnly Property STD_Offset() As String
            Get
                Return ResourceManager.GetString("STD_Offset", Culture)
            End Get
        End Property

        Friend ReadOnly Property AddRef_UseCurveLayer() As String
            Get
                Return ResourceManager.GetString("AddRef_UseCurveLayer", Culture)
            End Get
        End Property

        Friend ReadOnly Property AddRef_ExistingAttributes() As String
            Get
                Return ResourceManager.GetString("AddRef_ExistingAttributes", Culture)
            End Get
        End Property

        Friend ReadOnly Property AddRef_SelectAttribute() As String
            Get
                Return ResourceManager.GetString("AddRef_SelectAttribute", Culture)
            End Get
        End Property

        Friend ReadOnly Property AddRef_GeneratingAnnotations() As String
            Get
                Return ResourceManager.GetString("AddRef_GeneratingAnnotations", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Outline() As String
            Get
                Return ResourceManager.GetString("OTL_Outline", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Arrow() As String
            Get
                Return ResourceManager.GetString("OTL_Arrow", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Texts() As String
            Get
                Return ResourceManager.GetString("OTL_Texts", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_OtherLayer() As String
            Get
                Return ResourceManager.GetString("OTL_OtherLayer", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_ChangeSide() As String
            Get
                Return ResourceManager.GetString("OTL_ChangeSide", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_ChangeAllSides() As String
            Get
                Return ResourceManager.GetString("OTL_ChangeAllSides", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_ManualCurvesPick() As String
            Get
                Return ResourceManager.GetString("OTL_ManualCurvesPick", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_LengthBeetweenOffsets() As String
            Get
                Return ResourceManager.GetString("OTL_LengthBeetweenOffsets", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_LengthOffset() As String
            Get
                Return ResourceManager.GetString("OTL_LengthOffset", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_AngleArrow() As String
            Get
                Return ResourceManager.GetString("OTL_AngleArrow", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_LengthArrow() As String
            Get
                Return ResourceManager.GetString("OTL_LengthArrow", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_AddReferences() As String
            Get
                Return ResourceManager.GetString("OTL_AddReferences", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_PickTracesLayer() As String
            Get
                Return ResourceManager.GetString("OTL_PickTracesLayer", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Str_PickItemForManualUpdate() As String
            Get
                Return ResourceManager.GetString("OTL_Str_PickItemForManualUpdate", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Str_PickCurveAsOutlineBase() As String
            Get
                Return ResourceManager.GetString("OTL_Str_PickCurveAsOutlineBase", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Str_AttributePartIdMissing() As String
            Get
                Return ResourceManager.GetString("OTL_Str_AttributePartIdMissing", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Str_DetectionUnsafe() As String
            Get
                Return ResourceManager.GetString("OTL_Str_DetectionUnsafe", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_Str_UserDefinedCurves() As String
            Get
                Return ResourceManager.GetString("OTL_Str_UserDefinedCurves", Culture)
            End Get
        End Property

        Friend ReadOnly Property OTL_err_FailedCreateOutlines() As String
            Get
                Return ResourceManager.GetString("OTL_err_FailedCreateOutlines", Culture)
            End Get
        End Property

        Friend ReadOnly Property Icon_Undefined() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_Undefined", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Icon_Unmanaged() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_Unmanaged", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Icon_Error() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_Error", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Icon_UserDefined() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_UserDefined", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Logo_Plugin_Annotation() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Logo_Plugin_Annotation", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Table_Dihedral() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Table_Dihedral", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
