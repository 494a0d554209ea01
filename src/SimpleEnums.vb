''' <summary>
''' Keeps enum metadata as space-separated text and turns it into objects. Each definition string is
''' split on runs of spaces: the first token is a type name, and the remaining tokens are either a
''' field name (EnumVarInfo) or the enum's values in order (EnumInfo). The Typical arrays hold raw
''' definitions in those two forms for later construction. ESheerAxisInfo is built once when the
''' module initializes, and struct parsing looks up its values by a raw byte.
''' </summary>
Public Module SimpleEnums
    Public Class EnumVarInfo
        Public VarName As String
        Public EnumName As String
        Public Sub New()

        End Sub
        Public Sub New(ByVal definition As String)
            ' RemoveEmptyEntries collapses repeated spaces. A string with fewer than two tokens
            ' throws when parsed(1) is read, and any tokens after the second are ignored.
            Dim parsed As String() = definition.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            EnumName = parsed(0)
            VarName = parsed(1)
        End Sub
    End Class
    Public Class EnumInfo
        Public Name As String
        Public Values As String()
        Public Sub New()

        End Sub
        Public Sub New(ByVal definition As String)
            ' An empty or all-space definition leaves parsed empty, so parsed(0) throws.
            Dim parsed As String() = definition.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Name = parsed(0)
            ' Values gets one slot per token after the name; a lone name gives an empty array.
            ' Example: the ESheerAxis line has 8 tokens, so there are 7 values and SHEER_None is
            ' 0.
            ReDim Values(parsed.GetUpperBound(0) - 1)
            ' The value at index e comes from token e + 1, so a value's array position equals its
            ' enum ordinal.
            For e As Integer = 0 To Values.GetUpperBound(0)
                Values(e) = parsed(e + 1)
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Each entry has the "EnumType FieldName" form that the EnumVarInfo constructor expects.
    ''' </summary>
    Public TypicalEnumVars As String() = {"ECsgOper CsgOper", "ENetRole Role", "EPhysics Physics", "EDrawType DrawType", "ERenderStyle Style", "EMusicTransition Transition", "ELightType LightType", "ELightEffect LightEffect"}
    ''' <summary>
    ''' Each entry has the form that EnumInfo parses, and list order gives the ordinals: for
    ''' example, ROLE_Authority is 4 and DT_Mesh is 2.
    ''' </summary>
    Public TypicalEnums As String() = {"ECsgOper CSG_Active CSG_Add CSG_Subtract CSG_Intersect CSG_Deintersect", "ENetRole ROLE_None ROLE_DumbProxy ROLE_SimulatedProxy ROLE_AutonomousProxy ROLE_Authority", "EPhysics PHYS_None PHYS_Walking PHYS_Falling PHYS_Swimming PHYS_Flying PHYS_Rotating PHYS_Projectile PHYS_Rolling PHYS_Interpolating PHYS_MovingBrush PHYS_Spider PHYS_Trailer", "EDrawType DT_None DT_Sprite DT_Mesh DT_Brush DT_RopeSprite DT_VerticalSprite DT_Terraform DT_SpriteAnimOnce", "ERenderStyle STY_None STY_Normal STY_Masked STY_Translucent STY_Modulated STY_AlphaBlend", "EMusicTransition MTRAN_None MTRAN_Instant MTRAN_Segue MTRAN_Fade MTRAN_FastFade MTRAN_SlowFade", "ELightType LT_None LT_Steady LT_Pulse LT_Blink LT_Flicker LT_Strobe LT_BackdropLight LT_SubtlePulse LT_TexturePaletteOnce LT_TexturePaletteLoop", "ELightEffect LE_None LE_TorchWaver LE_FireWaver LE_WateryShimmer LE_Searchlight LE_SlowWave LE_FastWave LE_CloudCast LE_StaticSpot LE_Shock LE_Disco LE_Warp LE_Spotlight LE_NonIncidence LE_Shell LE_OmniBumpMap LE_Interference LE_Cylinder LE_Rotor"}
    Public ESheerAxisInfo As New EnumInfo("ESheerAxis SHEER_None SHEER_XY SHEER_XZ SHEER_YX SHEER_YZ SHEER_ZX SHEER_ZY")
End Module
