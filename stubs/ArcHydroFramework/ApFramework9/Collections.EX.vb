' Stand-in for ApFramework9 (outside library of the same family) as the MODFLOW export tools call
' it besides the common members: the other spellings of a field's must-exist level, the adding of
' fields and layers by value, and the program manager's interface.
Namespace ApFramework9

    ''' <summary>Must-exist levels as the multiplier-file tool spells them.</summary>
    Public Enum enumApFieldMustExist
        apFmeDefault = 0
        apFmeRequired = 1
    End Enum

    ''' <summary>Must-exist levels as the zone-file tool spells them.</summary>
    Public Enum FieldTagExistsEnum
        MustExist = 1
        MustExistError = 1
    End Enum

    ''' <summary>Must-exist levels as the EVT parameter tool spells them.</summary>
    Public Enum esriApMustExistType
        esriApMustExistYes = 1
        esriApMustExistEither = 3
    End Enum

    ''' <summary>Must-exist levels as the LPF parameter tool spells them.</summary>
    Public Enum EnumApFields
        minYes = 1
        minYesOrNull = 3
    End Enum

    Partial Public Class ApFields
        ''' <summary>Add as callers that pass the field and key by value call it.</summary>
        Public Sub Add(ByVal field As Object, ByVal key As Object)
            Dim f As ApField = CType(field, ApField)
            Dim k As String = If(key Is Nothing, Nothing, CStr(key))
            Add(f, k)
        End Sub
    End Class

    Partial Public Class ApLayers
        ''' <summary>Add as callers that pass the layer and key by value call it.</summary>
        Public Sub Add(ByVal layer As Object, ByVal key As Object)
            Dim l As ApLayer = CType(layer, ApLayer)
            Dim k As String = If(key Is Nothing, Nothing, CStr(key))
            Add(l, k)
        End Sub
    End Class

    ''' <summary>The program manager's interface, as callers cast to it.</summary>
    Partial Public Interface _ApProgWorkMgr
        Function LoadXml(ByRef sFileName As String) As String
    End Interface

    Partial Public Class ApProgWorkMgr
        Implements _ApProgWorkMgr

        Private Function LoadXmlOf(ByRef sFileName As String) As String Implements _ApProgWorkMgr.LoadXml
            Return LoadXml(sFileName)
        End Function
    End Class

End Namespace
