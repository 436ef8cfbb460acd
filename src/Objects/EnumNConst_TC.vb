Namespace Objects
    Public Class EnumNConst_TC
        ''' <summary>0 is a single period; TIET_GHEP marks a combined-period event.</summary>
        Public Enum eLOAI_TIET
            TIET_GHEP = 1
        End Enum
    End Class
End Namespace
